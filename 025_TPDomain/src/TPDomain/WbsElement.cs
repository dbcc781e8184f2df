/*
 * Models one element of a work breakdown tree and the resources charged to it, and turns
 * timephased source tables into per-resource hours and costs, then into spreadsheet rows, task
 * lines and activity records. BuildTree shapes the tree from parallel Id and Desc lists,
 * AddResources attaches resource paths by matching each element's Path, and AddResPercents sets
 * each resource's labor and non-labor percentages. One of the Calc methods then fills the yearly
 * or monthly lists by scaling source values with those percentages. Each of these public passes
 * recurses into children, so they are called once on the root and in that order; percentages not
 * yet set are still 0 and would zero every result. The fill, row-count, task-line and BOE methods
 * then only read the filled lists, and resource paths and monthly keys are split on the D
 * separator.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace TPDomain {
    /// <summary>
    /// This class holds all the information about a single WBS Element from the 
    /// Timephased data.
    /// 
    /// It contains references to child WBS Elements, and lists of Reosources and its percentages
    /// that need to be used to calculate Labor Hours and various Costs.
    /// </summary>
    public class WbsElement {
        #region Fields
        /// <summary>
        /// Text parts used to build lookup keys into the percent, hours and cost tables handed to
        /// AddResPercents and the Calc methods; a key only matches if the caller built the table
        /// keys with exactly the same text.
        /// </summary>
        private const string pctLaborKey = "PctLabor";
        private const string pctNonLaborKey = "PctNonLabor";
        private const string LaborHoursKey = "Labor";
        private const string MaterialCostKey = "Material";
        private const string OtherCostKey = "Other Cost";
        private const string hoursKey = "Hours";
        /// <summary>
        /// Separator between the segments of a resource path and between the year and month of a
        /// monthly key. Regex.Split treats it as a pattern, and it splits literally because none of
        /// its characters is a regex metacharacter.
        /// </summary>
        private const string D = "~!~";

        /// <summary>
        /// Optional status sink shared with every child built by BuildTree; SetStatus checks it for
        /// null, so an element built without one runs without reporting.
        /// </summary>
        private GenStatus myGS;
        /// <summary>
        /// The Id of the WBS Element
        /// </summary>
        public string Id {
            // Raw dotted Id such as 1.5.6; its dot count gives Level, and its dots are escaped
            // only in the copy placed into Path.
            get;
            set;
        }
        /// <summary>
        /// The WBS Element's Description
        /// </summary>
        public string Desc {
            get;
            set;
        }
        /// <summary>
        /// The Order that the WBS Element appeared in the data structure
        /// </summary>
        public int Order {
            // Index of this element's row in the source Id and Desc lists, set by BuildTree.
            get;
            set;
        }
        /// <summary>
        /// What level of the WBS Structure this element is.  0 is top level, beginning with "1
        /// </summary>
        public int Level {
            get;
            set;
        }

        /// <summary>
        /// The concatenation all of the Level Descriptions from the Top down, used for string comparisons with
        /// in-memory data
        /// </summary>
        public string Path {
            // Built by BuildTree as the parent path, a dot, then the escaped Id, a space and the
            // escaped Desc. AddResources and AddResPercents look up keys that contain it, so its
            // exact text must match what the caller used.
            get;
            set;
        }

        /// <summary>
        /// The name of the WBS Structure, either PMO or DEV
        /// </summary>
        public string WbsName {
            // Set by the constructor and handed unchanged to every child; AddResPercents places it
            // in front of Path in its lookup key.
            get;
            set;
        }

        /// <summary>
        /// One resource charged to this element: its full path, the two allocation percentages, and
        /// the yearly and monthly lists filled by the Calc methods. Yearly lists are keyed by
        /// fiscal year; monthly lists by a year, D, month string that GetStartDate, GetEndDate and
        /// GetMonthByMonthNum parse.
        /// </summary>
        private class Resource {
            /// <summary>
            /// The name of the resource
            /// </summary>
            public string Name {
                get;
                private set;
            }
            /// <summary>
            /// The full Path for this resource used for string comparisons with the in-memory
            /// data
            /// </summary>
            public string Path {
                // The whole separator-joined string from the resource table. The CalcFancy methods
                // split it and read four parts, and the task builders read three, so shorter paths
                // throw an index error there.
                get;
                private set;
            }
            /// <summary>
            /// The Percent Labor for this resource
            /// </summary>
            public double PctLab {
                // On a 0 to 100 scale: every calculation divides it by 100, so a value of 25 turns
                // a source figure of 80 into 20. It stays 0 unless AddResPercents finds a key for
                // it.
                get;
                set;
            }
            /// <summary>
            /// The Percent Non-Labor for this resource
            /// </summary>
            public double PctNLab {
                get;
                set;
            }
            /// <summary>
            /// The labor cost for each year of the cost.  Indexed by Fiscal Year
            /// </summary>
            public SortedList<int, double> LabCost {
                get;
                set;
            }
            /// <summary>
            /// The Non-Labor cost for each year of the cost.  Indexed by Fiscal Year
            /// </summary>
            public SortedList<int, double> NLabCost {
                get;
                set;
            }
            /// <summary>
            /// Monthly labor hours by month key, filled by CalcMonthHoursResults or
            /// CalcFancyMonthHoursResults and read by the monthly fill, row-count, date-range and
            /// resource-line builders.
            /// </summary>
            public SortedList<string, double> MonthLabHours {
                get;
                set;
            }
            /// <summary>
            /// Filled only by CalcFancyMonthCostResults from the labor-hours source scaled by
            /// PctLab; among the output methods only the BOE totals read it.
            /// </summary>
            public SortedList<string, double> MonthLabCost {
                get;
                set;
            }
            /// <summary>
            /// Monthly material cost scaled by PctNLab, from CalcMonthCostResults or
            /// CalcFancyMonthCostResults.
            /// </summary>
            public SortedList<string, double> MonthMatCost {
                get;
                set;
            }
            /// <summary>
            /// Monthly other cost scaled by PctNLab, from the same two methods as material cost.
            /// </summary>
            public SortedList<string, double> MonthOthCost {
                get;
                set;
            }
            /// <summary>
            /// The Labor Hours for each year of the cost.  Indexed by Fiscal Year
            /// </summary>
            public SortedList<int, double> Hours {
                get;
                set;
            }

            /// <summary>
            /// Every list starts empty rather than null, so the Calc methods can test ContainsKey
            /// directly and each total below returns 0.0 for a resource with no data.
            /// </summary>
            public Resource() {
                LabCost = new SortedList<int, double>();
                NLabCost = new SortedList<int, double>();
                Hours = new SortedList<int, double>();

                MonthLabHours = new SortedList<string, double>();
                MonthMatCost = new SortedList<string, double>();
                MonthOthCost = new SortedList<string, double>();
                MonthLabCost = new SortedList<string, double>();
            }

            /// <summary>
            /// Keeps the whole string as Path and takes the text after the last separator as Name:
            /// for A~!~B~!~C, Name is C, and a string with no separator becomes its own Name. The
            /// parameter D hides the class constant of the same name.
            /// </summary>
            public void SetNamePath(string inVal, string D) {
                Path = inVal;
                string[] data = Regex.Split(inVal, D);
                Name = data[data.Length - 1]; //Just the last element
            }

            /// <summary>
            /// Sums every month held, whatever month list was used to fill it; an empty list gives
            /// 0.0. The three totals below work the same way and feed GetBoeActivityData.
            /// </summary>
            public double GetTotalLabCost() {
                double res = 0.0;
                foreach(KeyValuePair<string, double> kvp in MonthLabCost) {
                    res += kvp.Value;
                }
                return res;
            }
            public double GetTotalMaterialCost() {
                double res = 0.0;
                foreach (KeyValuePair<string, double> kvp in MonthMatCost) {
                    res += kvp.Value;
                }
                return res;
            }
            public double GetTotalOtherCost() {
                double res = 0.0;
                foreach (KeyValuePair<string, double> kvp in MonthOthCost) {
                    res += kvp.Value;
                }
                return res;
            }

            public double GetTotalLabor() {
                double res = 0.0;
                foreach(KeyValuePair<string, double> kvp in MonthLabHours) {
                    res += kvp.Value;
                }
                return res;
            }
        }

        //Directly owned Resources
        private List<Resource> myRes;

        //Child WBS Elements to this WBS Element
        public List<WbsElement> children;
        #endregion
        #region Constructors
        /// <summary>
        /// Default Constructor
        /// </summary>
        public WbsElement(string inWbsName, GenStatus inGS) {
            WbsName = inWbsName;
            // Children and resources start empty, and Id, Desc, Path and Level stay unset until
            // BuildTree runs; Path must exist before AddResources or AddResPercents is called.
            children = new List<WbsElement>();
            myRes = new List<Resource>();
            myGS = inGS;
        }
        #endregion
        #region Functions

        /// <summary>
        /// Builds the Tree using the given data.
        /// Returns a tuple <WbsElement, int> which contains the updated WBS Element and last processed index of the WBS Element
        /// </summary>
        public Tuple<WbsElement, int> BuildTree(Wbs data, string curPath, int curIndex, string inWbsName) {
            // Reads the parallel Id and Desc lists in order. curIndex is the index already
            // consumed, so each call first steps forward to its own row, and a caller starting at
            // the first row passes -1. Both lists must be at least as long as the rows walked, or
            // indexing throws.
            List<string> allIds = data.Ids;
            List<string> allDescs = data.Desc;

            //Set the current Id, Desc, and calculated Level
            curIndex++;
            Id = allIds[curIndex];
            Desc = allDescs[curIndex];
            // Dots in Desc are escaped so Path can serve as a regex; the escaped text is also what
            // status messages, indented names and BOE records show.
            Desc = Desc.Replace(".", "\\.");    //escape dots for regex
            Order = curIndex;
            SetStatus("Added new WBS Element: " + Id + " " + Desc);

            //Add on to the current path to build the full path of this WBS Element
            if (curPath.Length > 0) {
                // Example: parent path 1 Top, Id 1.2 and Desc Build give 1 Top.1\.2 Build, so only
                // the dots that separate levels stay unescaped.
                Path = curPath + "." + Id.Replace(".","\\.") + " " + Desc;
            }
            else {
                Path = Id.Replace(".","\\.") + " " + Desc;
            }
            
            // Level steers the loop below; an empty Id gives -1, which is shallower than any real
            // row.
            Level = CalcLevelFromId(Id);

            //While this element has children WBS element in the data structure
            //Add those elements to the children list; the top element also takes the top-level
            //elements after it, each with a path of its own, so that none is left out
            while(curIndex + 1 < allIds.Count() && (CalcLevelFromId(allIds[curIndex + 1]) > this.Level || (curPath.Length == 0 && CalcLevelFromId(allIds[curIndex + 1]) == this.Level))) {
                WbsElement child = new WbsElement(inWbsName, myGS);
                // The child starts from the index this element last consumed and returns the last
                // index it consumed, so sibling subtrees read consecutive rows without overlap or
                // gaps.
                Tuple<WbsElement, int> info = child.BuildTree(data, CalcLevelFromId(allIds[curIndex + 1]) > this.Level ? Path : string.Empty, curIndex, inWbsName);
                //Next element should be a child WBS Element
                children.Add(child);
                
                //Update Curindex to the last processed element
                curIndex = info.Item2;
            }

            //Return a copy the object and the curIndex
            return new Tuple<WbsElement, int>(this, curIndex);
        }

        public void AddResources(SortedList<string, List<string>> wbsData, string wbsName, string d) {
            // Resource lists are keyed by the wbsName argument, a dot, then the escaped Path. An
            // element with no matching key gets no resources, but its children are still searched.
            string searchParam = wbsName + "." + Path;
            //Add resources for this wbs Element
            if(wbsData.ContainsKey(searchParam))
            {
                foreach (string resString in wbsData[searchParam]) {
                    // Each listed string becomes its own Resource, so a path listed twice yields
                    // two resources that are both counted, filled and written.
                    Resource newRes = new Resource();
                    newRes.SetNamePath(resString, D);
                    myRes.Add(newRes);
                    SetStatus(Id + " " + Desc + " added resource: " + newRes.Name);
                }
            }

            //Have children add resources
            foreach (WbsElement e in children) {
                e.AddResources(wbsData, wbsName, d);
            }
        }

        /// <summary>
        /// Update all resources for this wbs element (and all children) with their resource
        /// allocation percents
        /// </summary>
        public void AddResPercents(SortedList<string, double> pctData, string d) {
            SetStatus("Adding Resource percents for: " + Id + " " + Desc);
            foreach (Resource r in myRes) {
                // Key shape: resource path, d, WbsName, a dot, Path, d, PctLabor. An absent key
                // leaves the percentage as it was, which is 0 for a new resource.
                string search = r.Path + d + WbsName + "." + this.Path + d + pctLaborKey;
                if (pctData.ContainsKey(search)) {
                    r.PctLab = pctData[search];
                }
                search = r.Path + d + WbsName + "." + this.Path + d + pctNonLaborKey;
                if (pctData.ContainsKey(search)) {
                    r.PctNLab = pctData[search];
                }
            }

            foreach (WbsElement child in children) {
                child.AddResPercents(pctData, d);
            }
        }

        /// <summary>
        /// For each resource and fiscal year, looks up resource path, d, PctNonLabor, d, year and
        /// adds the value scaled by PctNLab into NLabCost. Values are added, not assigned, so
        /// running it twice doubles them; for example a source of 1000 with PctNLab 25 adds 250 for
        /// that year.
        /// </summary>
        public void CalcCostResults(SortedList<string, double> CData, List<int> fyList, string d) {
            SetStatus("Calculating costs for: " + Id + " " + Desc);
            List<string> keyList = CData.Keys.ToList();
            foreach (Resource r in myRes) {
                foreach (int fy in fyList) {
                    string key = r.Path + d + pctNonLaborKey + d + fy.ToString();
                    // A year with no key gets no NLabCost entry, which FillData later reads as no
                    // value for that year.
                    if (keyList.Where(z => z == key).Any()) {
                        if (!r.NLabCost.ContainsKey(fy)) {
                            r.NLabCost.Add(fy, 0.0);
                        }
                        r.NLabCost[fy] += (CData[key] * (r.PctNLab/100.0));
                    }
                }
            }

            //Have children calc cost results
            foreach (WbsElement e in children) {
                e.CalcCostResults(CData, fyList, d);
            }
        }

        /// <summary>
        /// Same accumulation as CalcCostResults but per month key and for two categories, Material
        /// and Other Cost, both scaled by PctNLab; the list called fyList here holds month keys,
        /// not years.
        /// </summary>
        public void CalcMonthCostResults(SortedList<string, double> CData, List<string> fyList, string d) {
            SetStatus("Calculating costs for: " + Id + " " + Desc);
            List<string> keyList = CData.Keys.ToList();
            foreach (Resource r in myRes) {
                foreach (string fy in fyList) {
                    string key = r.Path + d + MaterialCostKey + d + fy;
                    if (keyList.Where(z => z == key).Any()) {
                        if (!r.MonthMatCost.ContainsKey(fy)) {
                            r.MonthMatCost.Add(fy, 0.0);
                        }
                        r.MonthMatCost[fy] += (CData[key] * (r.PctNLab / 100.0));
                    }

                    //Other Costs
                    key = r.Path + d + OtherCostKey + d + fy;
                    if (keyList.Where(z => z == key).Any()) {
                        if (!r.MonthOthCost.ContainsKey(fy)) {
                            r.MonthOthCost.Add(fy, 0.0);
                        }
                        r.MonthOthCost[fy] += (CData[key] * (r.PctNLab / 100.0));
                    }
                }
            }

            //Have children calc cost results
            foreach (WbsElement e in children) {
                e.CalcMonthCostResults(CData, fyList, d);
            }
        }

        /// <summary>
        /// Rather than composite keys, splits each resource path into its first four parts and asks
        /// the TPCo source for a month-to-value list per category. Entries are assigned, so a
        /// repeated call replaces values instead of adding; a null or empty result leaves that list
        /// as it was.
        /// </summary>
        public void CalcFancyMonthCostResults(TPCo CData, List<string> fyList, string d) {
            SetStatus("Calculating costs for: " + Id + " " + Desc);
            foreach(Resource r in myRes) {
                //Material Costs
                string[] resData = Regex.Split(r.Path, d);
                string wbsId = resData[0];
                string wbsDesc = resData[1];
                string taskName = resData[2];
                string resName = resData[3];
                // The months written are whatever keys the source returns, so this list can hold
                // months that a caller's month list does not.
                SortedList<string, double> result = CData.GetData(wbsId, wbsDesc, taskName, resName, MaterialCostKey);
                if (result != null) {
                    if(result.Count() > 0) {
                        foreach(KeyValuePair<string, double> res in result) {
                            r.MonthMatCost[res.Key] = (res.Value * (r.PctNLab / 100.0));
                        }
                    }
                }
                //Other Costs
                result = CData.GetData(wbsId, wbsDesc, taskName, resName, OtherCostKey);
                if (result != null) {
                    if (result.Count() > 0) {
                        foreach (KeyValuePair<string, double> res in result) {
                            r.MonthOthCost[res.Key] = (res.Value * (r.PctNLab / 100.0));
                        }
                    }
                }

                //Labor Hours 
                result = CData.GetData(wbsId, wbsDesc, taskName, resName, LaborHoursKey);
                if (result != null) {
                    if (result.Count() > 0) {
                        foreach (KeyValuePair<string, double> res in result) {
                            // Labor-hours source values scaled by PctLab go into MonthLabCost
                            // here; CalcFancyMonthHoursResults stores the same scaled values in
                            // MonthLabHours.
                            r.MonthLabCost[res.Key] = (res.Value * (r.PctLab / 100.0));
                        }
                    }
                }
            }

            //Have children calc cost results
            foreach (WbsElement e in children) {
                e.CalcFancyMonthCostResults(CData, fyList, d);
            }
        }

        /// <summary>
        /// Yearly hours: key resource path, d, PctLabor, d, year, scaled by PctLab and added into
        /// Hours. Example: 400 source hours at PctLab 50 add 200.
        /// </summary>
        public void CalcHoursResults(SortedList<string, double> HData, List<int> fyList, string d) {
            SetStatus("Calculating hours for: " + Id + " " + Desc);
            List<string> keyList = HData.Keys.ToList();
            foreach (Resource r in myRes) {
                foreach (int fy in fyList) {
                    string key = r.Path + d + pctLaborKey + d + fy.ToString();
                    if (keyList.Where(z => z == key).Any()) {
                        if (!r.Hours.ContainsKey(fy)) {
                            r.Hours.Add(fy, 0.0);
                        }
                        r.Hours[fy] += (HData[key] * (r.PctLab/100.0));
                    }
                }
            }

            //Have children calc results
            foreach (WbsElement e in children) {
                e.CalcHoursResults(HData, fyList, d);
            }
        }


        /// <summary>
        /// Monthly counterpart of CalcHoursResults that adds into MonthLabHours; like it, repeated
        /// calls accumulate, while the fancy variant assigns.
        /// </summary>
        public void CalcMonthHoursResults(SortedList<string, double> HData, List<string> monthList, string d) {
            SetStatus("Calculating hours for: " + Id + " " + Desc);
            List<string> keyList = HData.Keys.ToList();
            foreach (Resource r in myRes) {
                foreach (string month in monthList) {
                    string key = r.Path + d + pctLaborKey + d + month;
                    if (keyList.Where(z => z == key).Any()) {
                        if (!r.MonthLabHours.ContainsKey(month)) {
                            r.MonthLabHours.Add(month, 0.0);
                        }
                        r.MonthLabHours[month] += (HData[key] * (r.PctLab / 100.0));
                    }
                }
            }

            //Have children calc results
            foreach (WbsElement e in children) {
                e.CalcMonthHoursResults(HData, monthList, d);
            }
        }

        /// <summary>
        /// Assigns scaled labor hours per month from the TPCo source, overwriting any month already
        /// present; the path must have at least four parts.
        /// </summary>
        public void CalcFancyMonthHoursResults(TPCo CData, List<string> fyList, string d) {
            SetStatus("Calculating costs for: " + Id + " " + Desc);
            foreach (Resource r in myRes) {
                string[] resData = Regex.Split(r.Path, d);
                string wbsId = resData[0];
                string wbsDesc = resData[1];
                string taskName = resData[2];
                string resName = resData[3];
                SortedList<string, double> result = CData.GetData(wbsId, wbsDesc, taskName, resName, LaborHoursKey);
                if (result != null) {
                    if (result.Count() > 0) {
                        foreach (KeyValuePair<string, double> res in result) {
                            r.MonthLabHours[res.Key] = (res.Value * (r.PctLab / 100.0));
                        }
                    }
                }
            }

            //Have children calc cost results
            foreach (WbsElement e in children) {
                e.CalcFancyMonthHoursResults(CData, fyList, d);
            }
        }

        /// <summary>
        /// Calculate the number of "Rows" (WBS Elements + Resources) held by this WBS Element and all children
        /// </summary>
        public void GetRowCnt(ref int rowCnt) {
            //All children contribute their rows first
            foreach (WbsElement child in this.children) {
                child.GetRowCnt(ref rowCnt);
            }
            //Each resource counts as a row
            foreach(Resource r in myRes) {
                rowCnt++;
            }
            //plus 1 for itself
            rowCnt++;
        }

        public void GetRowCntWithValues(ref int rowCnt) {
            foreach (WbsElement child in this.children) {
                child.GetRowCntWithValues(ref rowCnt);
            }
            foreach (Resource r in myRes) {
                // Hours and costs are summed together only to test for any positive value; a
                // resource whose entries total zero or less is not counted, while the element
                // itself always adds one.
                double totalBurdenMonthCost = r.MonthLabHours.Values.Sum() + r.MonthMatCost.Values.Sum() + r.MonthOthCost.Values.Sum();

                if (totalBurdenMonthCost > 0.0) {
                    rowCnt++;
                }
            }
            rowCnt++;
        }

        /// <summary>
        /// Writes this element's subtree into values from startRow and returns the first row after
        /// it. Column 0 holds the name, column 1 the total, and columns from 3 one per fiscal year
        /// in fy order; column 2 is not written. The array needs enough rows, which GetRowCnt
        /// gives, and 3 plus fy.Count columns.
        /// </summary>
        public int FillData(ref object[,] values, int startRow, List<int> fy) {
            SetStatus("Filling Data for: " + Id + " " + Desc);
            int col = 0;
            int curRow = startRow;

            // The element's own row carries only its indented name; no totals are written for it.
            values[curRow, 0] = GetIndentedName();
            curRow++;
            
            // Rows are keyed by resource Name, so resources sharing a name merge by adding their
            // yearly values, and the SortedList emits them in name order rather than resource
            // order.
            SortedList<string, List<double>> resData = new SortedList<string, List<double>>();
            SortedList<string, string> labLabor = new SortedList<string, string>();
            foreach(Resource r in myRes) {
                col = 0;
                // This cell is on the row that the loop further down writes next, so it is
                // overwritten whenever any resource produced data; otherwise a child's name row
                // lands on it.
                values[curRow, col] = r.Name;
                col = 3;
                double totalCost = 0.0;
                for(int i = 0; i < fy.Count(); i++) {
                    //Either L or NL
                    if (r.Hours.ContainsKey(fy[i])) {
                        double val = r.Hours[fy[i]];
                        totalCost += val;

                        if (!resData.ContainsKey(r.Name)) {
                            resData.Add(r.Name, new List<double>());
                        }
                            
                        // labLabor remembers which names had hours, for the check in the non-labor
                        // branch.
                        if(!labLabor.ContainsKey(r.Name)) labLabor.Add(r.Name, "L");

                        // Pads with zeros so index i exists. Only years up to the last one with
                        // data are padded, so later year columns stay unwritten: with three years
                        // and hours only in the second the list is 0 then h, columns 3 and 4 are
                        // written and column 1 gets h.
                        while (resData[r.Name].Count() < i + 1) {
                            resData[r.Name].Add(0.0);
                        }

                        resData[r.Name][i] += val;
                    }
                }

                // Non-labor cost is used only when this resource's hours sum to exactly zero. If
                // another resource with the same name already had hours, finding non-labor cost
                // here throws.
                if (totalCost == 0.0) {
                    for (int i = 0; i < fy.Count(); i++) {
                        //Either L or NL
                        if (r.NLabCost.ContainsKey(fy[i])) {
                            double val = r.NLabCost[fy[i]];
                            if (labLabor.ContainsKey(r.Name)) {
                                throw new Exception(r.Path + " has labor and non labor values... this shouldn't happen");
                            }

                            if (!resData.ContainsKey(r.Name)) {
                                resData.Add(r.Name, new List<double>());
                            }

                            while (resData[r.Name].Count() < i + 1) {
                                resData[r.Name].Add(0.0);
                            }

                            resData[r.Name][i] += val;
                        }
                    }
                }

            }
            foreach(KeyValuePair<string, List<double>> res in resData) {
                col = 0;
                values[curRow, col] = GetResourceIndentedName(res.Key);
                double totalCost = 0.0;
                col = 3;
                // Values are copied out before being placed into the array, one column per list
                // position from column 3, with their sum in column 1.
                List<double> copyOfValues = res.Value.ToList();
                for(int i = 0; i < copyOfValues.Count(); i++) {
                    values[curRow, col + i] = copyOfValues[i];
                    totalCost += copyOfValues[i];
                }
                values[curRow, 1] = totalCost;
                curRow++;
            }

            //Have children add resources at the current row number
            foreach (WbsElement e in children) {
                // Children write below this element's rows, each returning the next free row, so
                // the sheet lists elements in depth-first order with each element's resources
                // under its name.
                curRow = e.FillData(ref values, curRow, fy);
            }

            return curRow;
        }

        /// <summary>
        /// Monthly version of FillData with the same column layout, one column per entry of
        /// monthList. Resources with no monthly entries at all are skipped. Labor hours are used
        /// first; material and then other cost are taken only when those hours sum to zero.
        /// </summary>
        public int FillMonthData(ref object[,] values, int startRow, List<string> monthList) {
            SetStatus("Filling Data for: " + Id + " " + Desc);
            int col = 0;
            int curRow = startRow;

            values[curRow, 0] = GetIndentedName();
            curRow++;

            SortedList<string, List<double>> resData = new SortedList<string, List<double>>();
            SortedList<string, string> labLabor = new SortedList<string, string>();
            foreach (Resource r in myRes) {
                // A resource with entries whose values are all zero still gets a row here, unlike
                // the count from GetRowCntWithValues.
                if(r.MonthLabHours.Count() + r.MonthMatCost.Count() + r.MonthOthCost.Count() != 0) {
                    col = 0;
                    values[curRow, col] = r.Name;
                    col = 3;
                    double totalCost = 0.0;
                    for (int i = 0; i < monthList.Count(); i++) {
                        if (r.MonthLabHours.ContainsKey(monthList[i])) {
                            double val = r.MonthLabHours[monthList[i]];
                            totalCost += val;

                            if (!resData.ContainsKey(r.Name)) {
                                resData.Add(r.Name, new List<double>());
                            }

                            if (!labLabor.ContainsKey(r.Name)) labLabor.Add(r.Name, "L");

                            while (resData[r.Name].Count() < i + 1) {
                                resData[r.Name].Add(0.0);
                            }

                            resData[r.Name][i] += val;
                        }
                    }

                    if (totalCost == 0.0) {
                        for (int i = 0; i < monthList.Count(); i++) {
                            //Either L or NL
                            if (r.MonthMatCost.ContainsKey(monthList[i])) {
                                double val = r.MonthMatCost[monthList[i]];
                                if (labLabor.ContainsKey(r.Name)) {
                                    throw new Exception(r.Path + " has labor and non labor values... this shouldn't happen");
                                }

                                if (!resData.ContainsKey(r.Name)) {
                                    resData.Add(r.Name, new List<double>());
                                }

                                while (resData[r.Name].Count() < i + 1) {
                                    resData[r.Name].Add(0.0);
                                }

                                resData[r.Name][i] += val;
                            }
                        }
                    }

                    // totalCost is still the labor sum here, because the material loop does not
                    // raise it, so other cost is added even after material cost was found; a
                    // resource with both shows their sum per month.
                    if (totalCost == 0.0) {
                        for (int i = 0; i < monthList.Count(); i++) {
                            //Either L or NL
                            if (r.MonthOthCost.ContainsKey(monthList[i])) {
                                double val = r.MonthOthCost[monthList[i]];
                                if (labLabor.ContainsKey(r.Name)) {
                                    throw new Exception(r.Path + " has labor and non labor values... this shouldn't happen");
                                }

                                if (!resData.ContainsKey(r.Name)) {
                                    resData.Add(r.Name, new List<double>());
                                }

                                while (resData[r.Name].Count() < i + 1) {
                                    resData[r.Name].Add(0.0);
                                }

                                resData[r.Name][i] += val;
                            }
                        }
                    }
                }
            }
            foreach (KeyValuePair<string, List<double>> res in resData) {
                col = 0;
                values[curRow, col] = GetResourceIndentedName(res.Key);
                double totalCost = 0.0;
                col = 3;
                List<double> copyOfValues = res.Value.ToList();
                for (int i = 0; i < copyOfValues.Count(); i++) {
                    values[curRow, col + i] = copyOfValues[i];
                    totalCost += copyOfValues[i];
                }
                values[curRow, 1] = totalCost;
                curRow++;
            }

            //Have children add resources at the current row number
            foreach (WbsElement e in children) {
                curRow = e.FillMonthData(ref values, curRow, monthList);
            }

            return curRow;
        }


        /// <summary>
        /// Appends one task line per CO grouping of this element's own resources and one sub-line
        /// per activity, numbered taskId and taskId.n. It reads only this element, not its
        /// children, while its start and end come from the whole subtree's monthly data. Dates are
        /// written as month/day/year without zero padding.
        /// </summary>
        public void GetProPricerTaskDataOrig(SortedList<string, TPCo> attrData, string burdenPoolName, SortedList<int, List<int>> sysList, ref List<string> taskList, ref int taskId) {
            // With no monthly data in the subtree these are the DateTime.MaxValue and MinValue
            // sentinels, and they are formatted as they are.
            DateTime prTaskStart = this.GetStartDate();
            DateTime prTaskEnd = this.GetEndDate();
            string prTaskStartString = string.Format("{0}/{1}/{2}", prTaskStart.Month, prTaskStart.Day, prTaskStart.Year);
            string prTaskEndString = string.Format("{0}/{1}/{2}", prTaskEnd.Month, prTaskEnd.Day, prTaskEnd.Year);

            List<TPCo> coList = new List<TPCo>();
            this.GetProPricerTasks(attrData, ref coList);

            //Task List Format
            //Order~Task Name~Start Date~End Date~Cost Eq Base~Ceiling~Materials Eq Base~Materials Ceiling~WBS~ACT#~CLIN#
            //This is the WBS, not the task#... 
            //0~TaskName0~2/20/2013~3/22/2013~ATTR 9 PM~~ATTR 9 MATERIALS~~1.2.3.6-MS-1~A1~CLIN 1

            //Task 1 is the WBS Element
            foreach (TPCo co in coList) {
                // The CO line's CLIN is the first space-separated word of the CO name; activity
                // lines below use each activity's own CLIN instead.
                string[] txt = Regex.Split(co.Name, " ");
                String clin = txt[0];
                

                string myName = co.Order + " " + co.Name;
                // Eleven fields: id, name, start, end, burden pool, three empty fields, this
                // element's Id, an empty field and the CLIN, matching the format shown above.
                string taskLine = string.Format("{0}~{1}~{2}~{3}~{4}~~~~{5}~~{6}",
                                                taskId, myName, prTaskStartString, prTaskEndString, burdenPoolName, this.Id, clin);

                taskList.Add(taskLine);
                int actCnt = 1;
                foreach (TPAct act in co.myAct) {
                    string actName = myName + " " + act.Name;
                    clin = act.Clin;

                    string idString = string.Format("{0}.{1}", taskId, actCnt);
                    taskLine = (idString) + "~" + actName + "~" + prTaskStartString + "~" + prTaskEndString + "~" + burdenPoolName + "~~~~" + this.Id + "~~" + clin;
                    taskList.Add(taskLine);
                    actCnt++;
                }

                // taskId is shared by reference, so numbering continues across calls and each CO
                // takes the next whole number.
                taskId++;
            }

        }

        /// <summary>
        /// Recursive variant that keeps only resources with a nonzero allocation and records which
        /// resource paths belong to each activity line. The CO's CLIN comes from attrData under the
        /// key order, D, name: empty when the key is absent and the text CLIN when the entry lacks
        /// a CLIN attribute. The cost base field is the CLIN followed by _BurdenPool.
        /// </summary>
        public void GetProPricerTaskData(SortedList<string, TPCo> attrData, string burdenPoolName, List<TPCo> sysList, ref List<string> taskList, ref int taskId, ref SortedList<string, List<string>> taskToResList) {
            DateTime prTaskStart = this.GetStartDate();
            DateTime prTaskEnd = this.GetEndDate();
            // A sentinel means no monthly data anywhere in this subtree, so fixed fallback dates
            // are used for the line instead.
            if (prTaskStart == DateTime.MaxValue || prTaskStart == DateTime.MinValue) prTaskStart = new DateTime(2019, 1, 1);
            if (prTaskEnd == DateTime.MaxValue || prTaskEnd == DateTime.MinValue) prTaskEnd = new DateTime(2032, 1, 1);
            string prTaskStartString = string.Format("{0}/{1}/{2}", prTaskStart.Month, prTaskStart.Day, prTaskStart.Year);
            int month = prTaskEnd.Month;
            int year = prTaskEnd.Year;
            // The end year is raised by one with month and day kept; only a string is built, so no
            // calendar check is made on the result.
            year++;
            string prTaskEndString = string.Format("{0}/{1}/{2}", month, prTaskEnd.Day, year);

            List<TPCo> coList = new List<TPCo>();
            this.GetProPricerTasksWithAssignments(attrData, ref coList);

            //Task List Format
            //Order~Task Name~Start Date~End Date~Cost Eq Base~Ceiling~Materials Eq Base~Materials Ceiling~WBS~ACT#~CLIN#
            //This is the WBS, not the task#... 
            //0~TaskName0~2/20/2013~3/22/2013~ATTR 9 PM~~ATTR 9 MATERIALS~~1.2.3.6-MS-1~A1~CLIN 1

            //Task 1 is the WBS Element
            foreach (TPCo co in coList) {
                string[] txt = Regex.Split(co.Name, " ");
                String clin = String.Empty; //Default to an empty clin if there is no attributes for it
                string key = co.Order + D + co.Name;
                if (attrData.ContainsKey(key)) {
                    //Get the CLIN from the dictionary
                    if (attrData[key].attributes.ContainsKey("CLIN")) {
                        clin = attrData[key].attributes["CLIN"];
                    }
                    else {
                        clin = "CLIN"; //Shouldn't happen
                    }
                }
                string myName = co.Order + " " + co.Name;

                string end = clin + "_BurdenPool";
                string taskLine = string.Format("{0}~{1}~{2}~{3}~{4}~~~~{5}~~{6}",
                                                taskId, myName, prTaskStartString, prTaskEndString, end, this.Id, clin);

                taskList.Add(taskLine);
                int actCnt = 1;
                foreach (TPAct act in co.myAct) {
                    string actName = myName + " " + act.Name;
                    //If there are no PR Tasks for this WBS Element, use the CLIN from the Control Account
                    clin = act.Clin;
                    string idString = string.Format("{0}.{1}", taskId, actCnt);
                    taskLine = (idString) + "~" + actName + "~" + prTaskStartString + "~" + prTaskEndString + "~" + end + "~~~~" + this.Id + "~~" + clin;

                    //Add the list of resources for the current activity to the taskTOResList
                    if (!taskToResList.ContainsKey(idString)) { taskToResList.Add(idString, new List<String>()); }
                    foreach(TPRes res in act.myRes) {
                        taskToResList[idString].Add(res.Name);
                    }
                    taskList.Add(taskLine);
                    actCnt++;
                }

                taskId++;
            }

            // Children continue the shared taskId and lists, so ids stay unique across the tree
            // when the call starts at the root.
            foreach(WbsElement child in children) {
                child.GetProPricerTaskData(attrData, burdenPoolName, sysList, ref taskList, ref taskId, ref taskToResList);
            }

        }

        /// <summary>
        /// Same body as FillMonthData for this element, and children are handed to FillMonthData,
        /// so it writes the same rows and returns the same next row as a FillMonthData call from
        /// that row.
        /// </summary>
        public int OldGetProPricerResourceHoursCostInfo(ref object[,] values, int startRow, List<string> monthList) {
            SetStatus("Filling Data for: " + Id + " " + Desc);
            int col = 0;
            
            int curRow = startRow;

            values[curRow, 0] = GetIndentedName();
            curRow++;

            SortedList<string, List<double>> resData = new SortedList<string, List<double>>();
            SortedList<string, string> labLabor = new SortedList<string, string>();
            foreach (Resource r in myRes) {
                if (r.MonthLabHours.Count() + r.MonthMatCost.Count() + r.MonthOthCost.Count() != 0) {
                    col = 0;
                    values[curRow, col] = r.Name;
                    col = 3;
                    double totalCost = 0.0;
                    for (int i = 0; i < monthList.Count(); i++) {
                        if (r.MonthLabHours.ContainsKey(monthList[i])) {
                            double val = r.MonthLabHours[monthList[i]];
                            totalCost += val;

                            if (!resData.ContainsKey(r.Name)) {
                                resData.Add(r.Name, new List<double>());
                            }

                            if (!labLabor.ContainsKey(r.Name)) labLabor.Add(r.Name, "L");

                            while (resData[r.Name].Count() < i + 1) {
                                resData[r.Name].Add(0.0);
                            }

                            resData[r.Name][i] += val;
                        }
                    }

                    if (totalCost == 0.0) {
                        for (int i = 0; i < monthList.Count(); i++) {
                            //Either L or NL
                            if (r.MonthMatCost.ContainsKey(monthList[i])) {
                                double val = r.MonthMatCost[monthList[i]];
                                if (labLabor.ContainsKey(r.Name)) {
                                    throw new Exception(r.Path + " has labor and non labor values... this shouldn't happen");
                                }

                                if (!resData.ContainsKey(r.Name)) {
                                    resData.Add(r.Name, new List<double>());
                                }

                                while (resData[r.Name].Count() < i + 1) {
                                    resData[r.Name].Add(0.0);
                                }

                                resData[r.Name][i] += val;
                            }
                        }
                    }

                    if (totalCost == 0.0) {
                        for (int i = 0; i < monthList.Count(); i++) {
                            //Either L or NL
                            if (r.MonthOthCost.ContainsKey(monthList[i])) {
                                double val = r.MonthOthCost[monthList[i]];
                                if (labLabor.ContainsKey(r.Name)) {
                                    throw new Exception(r.Path + " has labor and non labor values... this shouldn't happen");
                                }

                                if (!resData.ContainsKey(r.Name)) {
                                    resData.Add(r.Name, new List<double>());
                                }

                                while (resData[r.Name].Count() < i + 1) {
                                    resData[r.Name].Add(0.0);
                                }

                                resData[r.Name][i] += val;
                            }
                        }
                    }
                }
            }
            foreach (KeyValuePair<string, List<double>> res in resData) {
                col = 0;
                values[curRow, col] = GetResourceIndentedName(res.Key);
                double totalCost = 0.0;
                col = 3;
                List<double> copyOfValues = res.Value.ToList();
                for (int i = 0; i < copyOfValues.Count(); i++) {
                    values[curRow, col + i] = copyOfValues[i];
                    totalCost += copyOfValues[i];
                }
                values[curRow, 1] = totalCost;
                curRow++;
            }

            //Have children add resources at the current row number
            foreach (WbsElement e in children) {
                curRow = e.FillMonthData(ref values, curRow, monthList);
            }

            return curRow;
        }

        /// <summary>
        /// Turns the task-to-resource map from GetProPricerTaskData into quoted, comma-separated
        /// lines, one for each listed path this element owns whose resource has any monthly entry.
        /// The whole map is offered to every element in the tree, and only an element holding a
        /// resource with that exact path emits a line for it.
        /// </summary>
        public void BuildProPricerTaskToResInfo(SortedList<string, TPCo> attrData, 
                                                SortedList<string, List<string>> taskResInfo,
                                                ref List<string> data) {
            //For each task
            foreach (KeyValuePair<string, List<string>> kvp in taskResInfo) {
                //For each resources (full path)
                foreach (string path in kvp.Value) {
                    //Find the resource...
                    IEnumerable<Resource> resourcesLookup = myRes.Where(z => z.Path == path);
                    // Only the first resource with a matching path is used, so duplicates in myRes
                    // produce one line per listed path, not one per resource.
                    if (resourcesLookup.Any()) {
                        String clin = string.Empty;
                        Resource r = resourcesLookup.First();

                        if (r.MonthLabHours.Count() + r.MonthMatCost.Count() + r.MonthOthCost.Count() != 0) {
                            // The first two path parts form the attrData key, the same order, D,
                            // name shape used by GetProPricerTaskData; here a missing key leaves
                            // the CLIN as the text CLIN rather than empty.
                            string[] data2 = Regex.Split(path, D);
                            string part0 = data2[0]; //CO Order
                            string part1 = data2[1]; //CO Name
                            string key = part0 + D + part1;
                            clin = "CLIN"; //Default clin if there is no attributes for it
                            if (attrData.ContainsKey(key)) {
                                //Get the CLIN from the dictionary
                                if (attrData[key].attributes.ContainsKey("CLIN")) {
                                    clin = attrData[key].attributes["CLIN"];
                                }
                                else {
                                    clin = "CLIN"; //Shouldn't happen
                                }
                            }
                            //Row formatting
                            //            "Task Name", 		"Resource Name", 	"Unit of Measure",	"Pr Unit",	"Cost / Unit"	"Units / Hour",	"Min Units",	"Max Units",	"Start Date",	"Basis of Units",	"FY1",	"FY2",	"FY3",	"FY4",	"FY5"
                            string row = "\"" + kvp.Key + "\",\"" + clin + "_" + r.Name + "\",\"\",\"\",\"\",\"\",";
                            // One category is written per resource: hours if any exist, else
                            // material, else other cost. Hours rows carry H in the next field
                            // while cost rows leave it empty. Values follow in key order, one
                            // field per month that has an entry, with no zero fill for missing
                            // months.
                            if (r.MonthLabHours.Count() > 0) {
                                KeyValuePair<string, double> firstElement = r.MonthLabHours.First();
                                // The start month comes from the first key in the list's sort
                                // order, e.g. "2024~!~03" becomes "2024-Mar".
                                string month = this.GetMonthByMonthNum(firstElement.Key);
                          
                                row += "\"H\",\"D\",\"" + month + "\"";
                                foreach (KeyValuePair<string, double> kvp2 in r.MonthLabHours) {
                                    row += string.Format(",\"{0}\"", kvp2.Value);
                                }
                                data.Add(row);
                            }
                            else if (r.MonthMatCost.Count() > 0) {
                                KeyValuePair<string, double> firstElement = r.MonthMatCost.First();
                                string month = this.GetMonthByMonthNum(firstElement.Key);

                                //Start by assuming its ceilings...
                                string row2 = row + "\"\",\"D\",\"" + month + "\"";
                                foreach (KeyValuePair<string, double> kvp2 in r.MonthMatCost) {
                                    row2 += string.Format(",\"{0}\"", kvp2.Value);
                                }
                                // row is left untouched in this branch, and row2 carries the full
                                // material line.
                                data.Add(row2);
                            }
                            else if (r.MonthOthCost.Count() > 0) {
                                KeyValuePair<string, double> firstElement = r.MonthOthCost.First();
                                string month = this.GetMonthByMonthNum(firstElement.Key);
                        
                                row += "\"\",\"D\",\"" + month + "\"";
                                foreach (KeyValuePair<string, double> kvp2 in r.MonthOthCost) {
                                    row += string.Format(",\"{0}\"", kvp2.Value);
                                }
                                data.Add(row);
                            }
                        }
                    }
                }
            }

            foreach (WbsElement child in children) {
                child.BuildProPricerTaskToResInfo(attrData, taskResInfo, ref data);
            }
        }

        /// <summary>
        /// Builds one TPBOEAct per activity of this element's allocated resources, carrying the
        /// CLIN found for its CO, the CO name and order, this element's Id and escaped Desc, and
        /// per resource the two percentages plus summed hours and costs. Totals cover every month
        /// held, not a chosen range; children append to the same list afterwards.
        /// </summary>
        public void GetBoeActivityData(SortedList<string, TPCo> attrData, ref List<TPBOEAct> boeActList) {
            DateTime prTaskStart = this.GetStartDate();
            DateTime prTaskEnd = this.GetEndDate();
            if (prTaskStart == DateTime.MaxValue || prTaskStart == DateTime.MinValue) prTaskStart = new DateTime(2019, 1, 1);
            if (prTaskEnd == DateTime.MaxValue || prTaskEnd == DateTime.MinValue) prTaskEnd = new DateTime(2032, 1, 1);
            string prTaskStartString = string.Format("{0}/{1}/{2}", prTaskStart.Month, prTaskStart.Day, prTaskStart.Year);
            int month = prTaskEnd.Month;
            int year = prTaskEnd.Year;
            year++;
            string prTaskEndString = string.Format("{0}/{1}/{2}", month, prTaskEnd.Day, year);

            List<TPCo> coList = new List<TPCo>();
            this.GetProPricerTasksWithAssignments(attrData, ref coList);

            foreach (TPCo co in coList) {
                // CLIN lookup follows GetProPricerTaskData: empty without an attrData entry, the
                // text CLIN when the entry has no CLIN attribute.
                string[] txt = Regex.Split(co.Name, " ");
                String clin = String.Empty; //Default to an empty clin if there is no attributes for it
                string key = co.Order + D + co.Name;
                if (attrData.ContainsKey(key)) {
                    //Get the CLIN from the dictionary
                    if (attrData[key].attributes.ContainsKey("CLIN")) {
                        clin = attrData[key].attributes["CLIN"];
                    }
                    else {
                        clin = "CLIN"; //Shouldn't happen
                    }
                }
                
                foreach (TPAct act in co.myAct) {
                    TPBOEAct newBoeAct = new TPBOEAct();
                    newBoeAct.CLIN = clin;
                    newBoeAct.COName = co.Name;
                    newBoeAct.COOrder = co.Order;
                    newBoeAct.CWBS_Desc = this.Desc;
                    newBoeAct.CWBS_Id = this.Id;
                    newBoeAct.Name = act.Name;

                    //Go through the resources in the current action, get the costs and hours, and add it to new Activity
                    foreach(TPRes tpRes in act.myRes) {
                        TPBOERes newRes = new TPBOERes();
                        newRes.Name = tpRes.Name;
                        newRes.SetType(tpRes.Type);
                        // TPRes names hold full resource paths, so this Path can be matched
                        // against this element's resources below.
                        newRes.Path = tpRes.Name;

                        //find the path in my resources
                        IEnumerable<Resource> foundRes = myRes.Where(z => z.Path == newRes.Path);
                        // With duplicate paths the first resource supplies the figures; a path not
                        // found leaves the TPBOERes values at their defaults.
                        if(foundRes.Any()) {
                            newRes.PctLab = foundRes.First().PctLab;
                            newRes.PctNLab = foundRes.First().PctNLab;
                            //Total up all of the existing cost entries for the current path and put in the new activity
                            newRes.Hours = foundRes.First().GetTotalLabor();
                            newRes.LabCost = foundRes.First().GetTotalLabCost();
                            newRes.MatCost = foundRes.First().GetTotalMaterialCost();
                            newRes.OthCost = foundRes.First().GetTotalOtherCost();
                        }
                        newBoeAct.myRes.Add(newRes);
                    }

                    boeActList.Add(newBoeAct);
                }
            }

            foreach (WbsElement child in children) {
                child.GetBoeActivityData(attrData, ref boeActList);
            }
        }
        #endregion
        #region Helper Functions
        /// <summary>
        /// Calculates the Level of a WBS element based on how many dots are in its id.
        /// 1 is level 0.
        /// 1.1 is level 1.
        /// 1.5.6.3.1 is level 4
        /// 
        /// Level is important so the WBS structure can be accurately rebuilt with python data output
        /// 
        /// Level 0 is the Root WBS Element
        /// </summary>
        /// <param name="inId"></param>
        /// <returns></returns>
        private int CalcLevelFromId(string inId) {
            // Null or empty gives -1; otherwise the dot count, so 1.5.6 has two dots and level 2.
            int res = -1;
            if (!string.IsNullOrEmpty(inId)) {
                res = inId.Count(z => z == '.');
            }
            return res;
        }

        /// <summary>
        /// Used to build an indented version of the WBS ID + Description based on the level of the WBS Element.
        /// It is used when exporting xml data to Excel for Debugging purposes.
        /// </summary>
        /// <returns></returns>
        private string GetIndentedName() {
            StringBuilder sb = new StringBuilder();
            // Three spaces for each step from 0 through Level: level 0 gets 3 spaces and level 2
            // gets 9.
            for(int i = 0; i <= Level; i++) {
                sb.Append("   ");
            }
            sb.Append(Id);
            sb.Append(" ");
            sb.Append(Desc);
            return sb.ToString();
        }

        private string GetResourceIndentedName(string resName) {
            StringBuilder sb = new StringBuilder();
            // Four spaces for each step from 0 through Level + 1: a resource under a level 0
            // element gets 8 spaces, so resources sit deeper than their element's name at 3.
            for (int i = 0; i <= Level+1; i++) {
                sb.Append("    ");
            }
            sb.Append(resName);
            return sb.ToString();
        }

        private void SetStatus(string inMsg) {
            // Messages go to the shared sink only when one was supplied.
            if (myGS != null) {
                myGS.SendStatus(inMsg);
            }
        }

        /// <summary>
        /// Earliest month in this subtree, as the first day of that month, across labor hours,
        /// material and other cost. Returns DateTime.MaxValue when no element in the subtree holds
        /// monthly data, which the task and BOE builders test for. Keys must be year, D, month with
        /// numeric parts, or Convert.ToInt32, the index or the DateTime constructor throws.
        /// </summary>
        private DateTime GetStartDate() {
            DateTime res = DateTime.MaxValue;
            foreach (WbsElement child in children) {
                DateTime childStart = child.GetStartDate();
                if (childStart < res) res = childStart;
            }
            foreach (Resource r in myRes) {
                List<SortedList<string, double>> resSets = new List<SortedList<string, double>>() { r.MonthLabHours, r.MonthMatCost, r.MonthOthCost };
                for (int i = 0; i < 3; i++) {
                    if (resSets[i].Count() > 0) {
                        foreach (KeyValuePair<string, double> kvp in resSets[i]) {
                            string[] dates = Regex.Split(kvp.Key, D);
                            string year = dates[0];
                            string month = dates[1];
                            // Only year and month are read; day is fixed at 1, so months compare
                            // by their first day.
                            DateTime dt = new DateTime(Convert.ToInt32(year), Convert.ToInt32(month), 1);
                            if (dt < res) res = dt;
                        }
                    }
                }

            }
            return res;
        }

        /// <summary>
        /// Latest month in the subtree, again as the first day of that month, or DateTime.MinValue
        /// when the subtree has none; data ending in some month gives the first of that month, not
        /// its last day.
        /// </summary>
        private DateTime GetEndDate() {
            DateTime res = DateTime.MinValue;
            foreach (WbsElement child in children) {
                DateTime childStart = child.GetEndDate();
                if (childStart > res) res = childStart;
            }
            foreach (Resource r in myRes) {
                List<SortedList<string, double>> resSets = new List<SortedList<string, double>>() { r.MonthLabHours, r.MonthMatCost, r.MonthOthCost };
                for(int i = 0; i < 3; i++) {
                    if (resSets[i].Count() > 0) {
                        foreach (KeyValuePair<string, double> kvp in resSets[i]) {
                            string[] dates = Regex.Split(kvp.Key, D);
                            string year = dates[0];
                            string month = dates[1];
                            DateTime dt = new DateTime(Convert.ToInt32(year), Convert.ToInt32(month), 1);
                            if (dt > res) res = dt;
                        }
                    }
                }
                
            }
            return res;
        }

        /// <summary>
        /// Collects the first space-separated word of each resource path's second part for this
        /// element only, skipping words already in the list.
        /// </summary>
        private void GetCLINList(ref List<string> clinList) {
            foreach (Resource r in myRes) {
                string[] data = Regex.Split(r.Path, D);
                string[] taskData = Regex.Split(data[1], " ");
                if (!clinList.Contains(taskData[0])) clinList.Add(taskData[0]);
            }
        }

        /// <summary>
        /// Adds one pair per resource, duplicates included: the first three path parts joined by
        /// underscores, and the first word of the second part.
        /// </summary>
        private void GetActivityByCOList(ref List<Tuple<string,string>> actList) {
            foreach (Resource r in myRes) {
                string[] pathParts = Regex.Split(r.Path, D);
                string[] taskData = Regex.Split(pathParts[1], " ");

                string part0 = pathParts[0] + "_" + pathParts[1] + "_" + pathParts[2];
                string part1 = taskData[0];
                Tuple<string, string> newRes = new Tuple<string, string>(part0, part1);
                actList.Add(newRes);
            }
        }

        /// <summary>
        /// Groups this element's resources into TPCo entries by the first two path parts and into
        /// activities by the third, in the order first met. An activity takes the CLIN looked up
        /// for the resource that creates it; later resources of the same activity add nothing.
        /// </summary>
        private void GetProPricerTasks(SortedList<string, TPCo> attrData, ref List<TPCo> coList) {
            foreach (Resource r in myRes) {
                string[] pathParts = Regex.Split(r.Path, D);

                string coOrder = pathParts[0];
                string[] coData = Regex.Split(pathParts[1], " ");
                string coName = pathParts[1];
                string actName = pathParts[2];

                string key = coOrder + D + coName;
                String clin = string.Empty; //Default to an empty clin if there is no attributes for it
                if (attrData.ContainsKey(key)) {
                    //Get the CLIN from the dictionary
                    if (attrData[key].attributes.ContainsKey("CLIN")) {
                        clin = attrData[key].attributes["CLIN"];
                    }
                    else {
                        clin = "CLIN"; //Shouldn't happen
                    }
                }

                TPCo myCO = null;
                // coList may already hold entries from the caller, and matching ones are reused
                // rather than duplicated.
                IEnumerable<TPCo> foundCO = coList.Where(z => z.Order == coOrder && z.Name == coName);
                if (!foundCO.Any()) {
                    //None found, need to create, set as the found CO now
                    TPCo newCo = new TPCo() {
                        Order = coOrder,
                        Name = coName
                    };
                    coList.Add(newCo);
                    myCO = newCo;
                }
                else {
                    myCO = foundCO.First();
                }

                IEnumerable<TPAct> foundAct = myCO.myAct.Where(z => z.Name == actName);
                if (!foundAct.Any()) {
                    TPAct newAct = new TPAct() {
                        Name = actName,
                        Clin = clin
                    };
                    myCO.myAct.Add(newAct);
                }
            }
        }

        /// <summary>
        /// Same grouping as GetProPricerTasks, limited to resources whose two percentages add to
        /// more than zero, and each kept resource is also attached to its activity as a TPRes named
        /// by its full path.
        /// </summary>
        private void GetProPricerTasksWithAssignments(SortedList<string, TPCo> attrData, ref List<TPCo> coList) {
            //Get all tasks that have resources that have percents != 0
            foreach (Resource r in myRes) {
                // A resource with no allocation yields no task, activity or BOE entry, even if it
                // holds monthly values.
                if (r.PctLab + r.PctNLab <= 0.0) continue;

                string[] pathParts = Regex.Split(r.Path, D);

                string coOrder = pathParts[0];
                string[] coData = Regex.Split(pathParts[1], " ");
                string coName = pathParts[1];
                string actName = pathParts[2];

                string key = coOrder + D + coName;
                String clin = string.Empty; //Default to an empty clin if there is no attributes for it
                if (attrData.ContainsKey(key)) {
                    //Get the CLIN from the dictionary
                    if (attrData[key].attributes.ContainsKey("CLIN")) {
                        clin = attrData[key].attributes["CLIN"];
                    }
                    else {
                        clin = "CLIN"; //Shouldn't happen
                    }
                }

                TPCo myCO = null;
                IEnumerable<TPCo> foundCO = coList.Where(z => z.Order == coOrder && z.Name == coName);
                if (!foundCO.Any()) {
                    //None found, need to create, set as the found CO now
                    TPCo newCo = new TPCo() {
                        Order = coOrder,
                        Name = coName
                    };
                    coList.Add(newCo);
                    myCO = newCo;
                }
                else {
                    myCO = foundCO.First();
                }

                IEnumerable<TPAct> foundAct = myCO.myAct.Where(z => z.Name == actName);
                if (!foundAct.Any()) {
                    TPAct newAct = new TPAct() {
                        Name = actName,
                        Clin = clin
                    };
                    TPRes newRes = new TPRes() {
                        Name = r.Path
                    };
                    newAct.myRes.Add(newRes);
                    myCO.myAct.Add(newAct);
                }
                else {
                    TPRes newRes = new TPRes() {
                        Name = r.Path
                    };
                    // Further resources of an existing activity are appended in resource order, so
                    // one activity can list several paths.
                    foundAct.First().myRes.Add(newRes);
                }
            }
        }

        /// <summary>
        /// Key is year, D, month. Example: "2024~!~03" (or "2024~!~3") gives "2024-Mar". A month
        /// part other than 1 to 12 leaves the name empty and gives "2024-".
        /// </summary>
        private string GetMonthByMonthNum(string inNumbFull) {
            // A key with no separator throws at temp[1]; only the first two parts are read.
            string[] temp = Regex.Split(inNumbFull, D);
            string inNumb = temp[1];
            string res = string.Empty;
            
            // Only leading zeros are removed, so 10 stays 10 while 03 becomes 3; 00 trims to empty
            // and matches no case.
            switch (inNumb.TrimStart('0')) {
                case "1":
                    res = "Jan";
                    break;
                case "2":
                    res = "Feb";
                    break;
                case "3":
                    res = "Mar";
                    break;
                case "4":
                    res = "Apr";
                    break;
                case "5":
                    res = "May";
                    break;
                case "6":
                    res = "Jun";
                    break;
                case "7":
                    res = "Jul";
                    break;
                case "8":
                    res = "Aug";
                    break;
                case "9":
                    res = "Sep";
                    break;
                case "10":
                    res = "Oct";
                    break;
                case "11":
                    res = "Nov";
                    break;
                case "12":
                    res = "Dec";
                    break;
            }

            res = temp[0] + "-" + res;

            return res;
        }
        #endregion
    }
}
