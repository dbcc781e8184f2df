using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace EvroRix
{
    /// <summary>
    /// Create findings for the application
    /// </summary>
    public class CreateFindingsEngine
    {
        #region fields
        private Dictionary<string, List<Finding>> _findingsDict;
        #endregion fields

        #region constructors
        /// <summary>
        /// Constructor
        /// </summary>
        public CreateFindingsEngine()
        {
            SetDefaultValues();
        }
        #endregion constructors

        #region methods
        /// <summary>
        /// Set default valued for the engine
        /// </summary>
        public void SetDefaultValues()
        {
            // Reuses the dictionary once created, so the constructor and later resets share this
            // path.
            if (_findingsDict == null) _findingsDict = new Dictionary<string, List<Finding>>();
            else _findingsDict.Clear();
        }

        /// <summary>
        /// Generate findings
        /// </summary>
        /// <param name="dt"></param>
        /// <param name="filterConditions"></param>
        /// <param name="findingName"></param>
        /// <param name="groupByColumns"></param>
        /// <param name="minSampleSize"></param>
        public void GenerateFindings(DataTable dt, GlobalDefinitions.FilterConditions filterConditions, string findingName, List<string> groupByColumns, int minSampleSize = 1)
        {
            // Returns early without prompting and without touching findings still pending from an
            // earlier call.
            if (dt == null || dt.Rows.Count == 0 || filterConditions == null) return;

            // Any findings still pending from an earlier call are dropped here.
            _findingsDict.Clear();
            if (groupByColumns == null || groupByColumns.Count == 0)
            {
                // no groupby columns...only create one finding
                var finding = ApplicationSpace.Workspace.CreateFindingForAllNumericColumns(dt, filterConditions, findingName);
                if (finding != null)
                    _findingsDict.Add(finding.Name, new List<Finding> { finding });
            }
            else
            {
                // We want to create findings from all possible permutations of grouping columns.
                // For example, given grouping columns of [A, B, C], we should create following findings:
                // 1.      [A]
                // 2.   [B]          
                // 3.   [C]
                // 4.   [A, B]
                // 5.   [A, C]
                // 6.   [B, C]
                // 7.   [A, B, C]
                var groupByColumnsSet = GetAllCombinations(groupByColumns);
                foreach (var group in groupByColumnsSet)
                {
                    string gstr;
                    // create findings for all one-column groups ([A], [B], and [C])
                    var groupSize = group.Count;
                    if (groupSize == 1)
                    {
                        var groupColumn = group[0];

                        // One-column groups are built from the whole table with an empty prefix
                        // name, so they seed every longer group.
                        var findings = ApplicationSpace.Workspace.CreateFindingsBySingleColumn(dt, filterConditions, string.Empty, groupColumn, minSampleSize);
                        if (findings != null && findings.Count > 0)
                        {
                            _findingsDict.Add(groupColumn, findings);
                        }
                    }
                    // handle groups with more than 1 column ([A, B], [A, C], [B, C], [A, B, C])
                    else
                    {
                        // Builds each group from its prefix. For [A, B, C], i = 1 builds "A, B"
                        // from "A", and i = 2 builds "A, B, C" from "A, B". Keys are joined with
                        // ", ", and prefix lookups only match because they use the same separator.
                        for (int i = 1; i < groupSize; i++)
                        {
                            gstr = string.Join(", ", group.GetRange(0, i + 1));
                            // GetAllCombinations returns smaller groups first, so a shared prefix
                            // such as "A, B" is already built when [A, B, C] is reached and is not
                            // recomputed.
                            if (_findingsDict.ContainsKey(gstr)) continue;
                            var lastGroupColumn = group[i];
                            var preGroup = string.Join(", ", group.GetRange(0, i));

                            // make sure the prefix has findings already; if not then skip
                            if (_findingsDict.ContainsKey(preGroup))
                            {
                                // Because _findingsDict contains one ore more findings for prefix, each of them has a DataGridDataTable from prefix grouping.
                                // We need to find sub-groups from all of them.
                                List<Finding> finalSubFindings = new List<Finding>();
                                foreach (var findingInPreGroup in _findingsDict[preGroup])
                                {
                                    // Each sub-finding is split from the prefix finding's own
                                    // table and filter conditions, and the prefix name is passed
                                    // along.
                                    var subFindings = ApplicationSpace.Workspace.CreateFindingsBySingleColumn(findingInPreGroup.DataGridDataTable, findingInPreGroup.FilterConditions, findingInPreGroup.Name, lastGroupColumn, minSampleSize);
                                    if (subFindings != null && subFindings.Count > 0)
                                    {
                                        finalSubFindings.AddRange(subFindings);
                                    }
                                }
                                
                                if (finalSubFindings.Count > 0)
                                {
                                    _findingsDict.Add(gstr, finalSubFindings);
                                }
                            }
                        }
                    }
                }
            }

            // check to see if existing findings have the same name...if so confirm with user for over-ride
            List<string> overwritingFindingNames = ApplicationSpace.Workspace.GetExistingFindingNamesHavingSameName(_findingsDict);
            // When names overlap, nothing is saved here. The findings stay in _findingsDict, and
            // the message box is tagged with the CreateFinding action so the answer can be handled
            // later.
            if (overwritingFindingNames.Count > 0)
            {
                string concatenatedNames = string.Join(", ", overwritingFindingNames);
                // The action is set before Show so the reply can be matched to this request.
                ApplicationSpace.EvroRixMessageBox.MessageBoxActionEnum = GlobalDefinitions.MessageBoxActionEnum.CreateFinding;
                ApplicationSpace.EvroRixMessageBox.Show("Do you need to overwrite the existing findings (" + concatenatedNames + ")?", "Existing Findings Found", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question);
            }
            else CreateFindings();
        }

        /// <summary>
        /// Create findings
        /// </summary>
        public void CreateFindings()
        {
            ApplicationSpace.Workspace.AddFindingsToCache(_findingsDict);
            // Cleared after caching so a later call cannot add the same findings again.
            _findingsDict.Clear();
        }

        /// <summary>
        /// Return all the combination of a list of string
        /// </summary>
        /// <param name="items"></param>
        /// <returns></returns>
        private List<List<string>> GetAllCombinations(List<string> items)
        {
            // because {A,B,C} = 7 combinations use pow(2,3) - 1
            int combinations = (int)System.Math.Pow(2, items.Count) - 1;
            List<List<string>> result = new List<List<string>>();

            // Bit j of i selects items[j]. For [A, B, C], i = 5 (binary 101) gives [A, C]. i = 0
            // would be the empty set and is skipped.
            for (int i = 1; i < (combinations+1); i++)
            {
                result.Add(new List<string>());
                for (int j = 0; j < items.Count; j++)
                {
                    if ((i >> j) % 2 != 0)
                        result[result.Count - 1].Add(items[j]);
                }
            }

            // sorting to get {A}, {B}, {C}, {A, B}, {A, C}, {B, C}, {A, B, C}
            // Count (its overall size) is the first sort parameter and then the sum of the item positions determines the ordering of combinations of same size       
            // The Tuple is the key and the value is the combination itself            
            Dictionary<string, int> dictItems = new Dictionary<string, int>();
            for (int i = 0; i < items.Count; i++)
            {
                // Item positions drive the sort below. A duplicate column name throws here.
                dictItems.Add(items[i], i);
            }
            // The sort key is (size, sum of positions, generation order). SortedList rejects
            // duplicate keys, and the order counter keeps keys unique. For example, with [A, B, C,
            // D], both [A, D] and [B, C] sum to 3, and [B, C] comes first because it was generated
            // at i = 6, before i = 9.
            System.Collections.Generic.SortedList<Tuple<int, int, int>, List<string>> sortedList = new System.Collections.Generic.SortedList<Tuple<int, int, int>, List<string>>();
            int order = 0;
            foreach (var group in result)
            {
                int lexSum = 0;
                foreach (var item in group)
                {
                    lexSum = lexSum + dictItems[item];
                }
                Tuple<int, int, int> key = new Tuple<int, int, int>(group.Count, lexSum, order++);
                sortedList.Add(key, group);
            }
            List<List<string>> iSortedSetsInArray = new List<List<string>>();
            foreach (var pair in sortedList)
            {
                iSortedSetsInArray.Add(pair.Value);
            }
            return iSortedSetsInArray;
        }
        #endregion methods
    }
}
