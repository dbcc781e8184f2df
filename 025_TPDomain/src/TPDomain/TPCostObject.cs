/*
 * Models a tree of cost objects. TPCostObjectBase wraps a TPCostObjectListElement for identity,
 * order and indent, keeps its own activities, and declares abstract tree operations;
 * TPCostObjectLeaf is an implementation with no children. Most queries recurse depth-first through
 * GetChildren and either add into ref parameters (totals, dictionaries, row lists) or return the
 * first non-null result. ParentFolder comes from the element itself for folder types and is
 * otherwise copied from the parent, so parents must be built before their children. Schedule
 * export reads myCO.myActs, while the cost, grid and rollup methods read the separate myActs list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace TPDomain
{
    public class TPCostObjectBaseMsgEventArgs : EventArgs
    {
        /// <summary>
        /// Text passed to SendMessage subscribers.
        /// </summary>
        public string myMsg;

        public TPCostObjectBaseMsgEventArgs(string msg)
        {
            myMsg = msg;
        }
    }
    /// <summary>
    /// Concrete subclasses decide how children are stored; the shared recursive methods reach them
    /// only through GetChildren.
    /// </summary>
    public abstract class TPCostObjectBase
    {
        public event EventHandler SendMessage;
        protected TPCostObjectListElement myCO;
        /// <summary>
        /// Maps input name to input Guid and is read by GetInputId.
        /// </summary>
        private SortedDictionary<string, Guid> inputList;
        protected string path;
        /// <summary>
        /// The node's own activities, separate from myCO.myActs.
        /// </summary>
        private List<TPActivity> myActs;
        private ReportResults myResults;
        /// <summary>
        /// Null for the root, which is where GetListOfParents stops.
        /// </summary>
        private TPCostObjectBase myParent;
        public string ParentFolder { get; set; }
        public ScheduleData myScheduleData { get; set; }
        public List<SpreadInputData> mySpreadInputData { get; set; }
        public WorksheetSetData myWorksheetSetData { get; set; }
        public ProjectProperties myProjectProperties { get; set; }
        public EscalationData myEscalationData { get; set; }

        /// <summary>
        /// A "Folder" or "System Folder" named X sets ParentFolder to X. A non-folder child of it
        /// inherits X, and a non-folder root leaves ParentFolder null.
        /// </summary>
        public TPCostObjectBase(TPCostObjectListElement e, TPCostObjectBase parent)
        {
            myCO = e;
            inputList = new SortedDictionary<string, Guid>();
            path = string.Empty;
            myActs = new List<TPActivity>();
            myResults = null;
            myParent = parent;
            myScheduleData = new ScheduleData();
            mySpreadInputData = new List<SpreadInputData>();
            myWorksheetSetData = new WorksheetSetData();
            myProjectProperties = new ProjectProperties();
            myEscalationData = new EscalationData();

            if ((myCO.COIntName == "Folder") || (myCO.COIntName == "System Folder"))
            {
                ParentFolder = myCO.COCustName;
            }
            else
            {
                if (parent != null)
                {
                    ParentFolder = parent.ParentFolder;
                }
            }
        }

        /// <summary>
        /// Sets up the same state as the two-argument constructor.
        /// </summary>
        public TPCostObjectBase(TPCostObjectListElement e, TPCostObjectBase parent, bool setInputs)
        {
            myCO = e;
            inputList = new SortedDictionary<string, Guid>();
            path = string.Empty;
            myActs = new List<TPActivity>();
            myResults = null;
            myParent = parent;
            myScheduleData = new ScheduleData();
            mySpreadInputData = new List<SpreadInputData>();
            myWorksheetSetData = new WorksheetSetData();
            myProjectProperties = new ProjectProperties();
            myEscalationData = new EscalationData();

            if ((myCO.COIntName == "Folder") || (myCO.COIntName == "System Folder"))
            {
                ParentFolder = myCO.COCustName;
            }
            else
            {
                if (parent != null)
                {
                    ParentFolder = parent.ParentFolder;
                }
            }
        }

        /// <summary>
        /// Can be attached to a child's SendMessage so that the child's messages are raised again
        /// from this node. EventArgs of any other type are dropped.
        /// </summary>
        protected void GetMsgFromNodes(object sender, EventArgs e)
        {
            TPCostObjectBaseMsgEventArgs msg = e as TPCostObjectBaseMsgEventArgs;
            if (msg != null)
            {
                MsgToBeSent(msg);
            }
        }

        /// <summary>
        /// Does nothing when there are no subscribers.
        /// </summary>
        protected virtual void MsgToBeSent(TPCostObjectBaseMsgEventArgs e)
        {
            if (SendMessage != null)
            {
                SendMessage(this, e);
            }
        }

        public string CODefName
        {
            get
            {
                return myCO.CODefName;
            }
        }

        public string COCustName
        {
            get
            {
                return myCO.COCustName;
            }
        }

        public Guid Id
        {
            get
            {
                return myCO.Id;
            }
            set
            {
                myCO.Id = value;
            }
        }

        public int Order
        {
            get
            {
                return myCO.Order;
            }
        }

        public int Indent
        {
            get
            {
                return myCO.Indent;
            }
        }

        public bool isParent
        {
            get
            {
                return myCO.isParent;
            }
        }

        public abstract List<TPCostObjectBase> GetChildren();
        public abstract TPCostObjectBase GetChildByOrder(int order);
        public abstract void SetPath(string parentPath);
        public abstract void GetTPCOBasesAtDepth(int depth, ref List<TPCostObjectBase> baseList);
        public abstract TPCostObjectBase AddChildNode(TPCostObjectBase child);
        public abstract void GetParentSystemCO(ref List<TPCo> sysList, ref SortedList<int, int> curSystems);
        public string Path
        {
            get
            {
                return path;
            }
        }

        public TPCostObjectListElement GetTPCostObjectElement()
        {
            return myCO;
        }

        public ReportResults NodeResults
        {
            get
            {
                return myResults;
            }
            set
            {
                myResults = value;
            }
        }

        public Guid GetInputId(string inputName)
        {
            Guid retVal = Guid.Empty;

            // Returns Guid.Empty for an unknown name, and callers treat that as not found.
            if (inputList.Keys.Contains(inputName))
            {
                retVal = inputList[inputName];
            }

            return retVal;
        }

        /// <summary>
        /// Adds one entry for each node in the subtree that has the input. Two such nodes with the
        /// same Order make sd.Add throw ArgumentException.
        /// </summary>
        public void GetListOfCOsForSpreadInput(string inputName, ref SortedDictionary<int, Guid> sd)
        {
            Guid inputId = GetInputId(inputName);
            if (inputId != Guid.Empty)
            {
                sd.Add(myCO.Order, inputId);
            }
            foreach (TPCostObjectBase child in this.GetChildren())
            {
                child.GetListOfCOsForSpreadInput(inputName, ref sd);
            }
        }

        /// <summary>
        /// Writes one row per node in preorder: Order, Indent, CODefName, COCustName, then null
        /// cells up to headerCnt. actList maps keys such as "Pipe.Design.Start Date" to column
        /// indexes, which must be below the row length.
        /// </summary>
        public void GetScheduleData(ref List<List<string>> data, SortedDictionary<string, int> actList, int headerCnt)
        {
            List<string> row = new List<string>();
            row.Add(this.Order.ToString());
            row.Add(this.Indent.ToString());
            row.Add(this.CODefName);
            row.Add(this.COCustName);
            MsgToBeSent(new TPCostObjectBaseMsgEventArgs("Getting Schedule data for " + this.COCustName));
            for (int colCnt = 4; colCnt < headerCnt; colCnt++)
            {
                row.Add(null);
            }

            foreach (TPActivity at in this.myCO.myActs)
            {
                string startDateIndex = CODefName + "." + at.Name + "." + "Start Date";
                string endDateIndex = CODefName + "." + at.Name + "." + "End Date";
                if (actList.Keys.Contains(startDateIndex))
                {
                    // Dates in year 1900 or earlier, including DateTime.MinValue, leave the cell
                    // null.
                    if (at.StartDate.Year > 1900)
                    {
                        row[actList[startDateIndex]] = at.StartDate.ToShortDateString();
                    }
                }

                if (actList.Keys.Contains(endDateIndex))
                {
                    if (at.EndDate.Year > 1900)
                    {
                        row[actList[endDateIndex]] = at.EndDate.ToShortDateString();
                    }
                }
            }
            // The parent's row is added before the recursion, so it comes before all of its
            // descendants' rows.
            data.Add(row);

            foreach (TPCostObjectBase child in this.GetChildren())
            {
                child.GetScheduleData(ref data, actList, headerCnt);
            }
        }

        /// <summary>
        /// Builds the list root-first: the root is at index 0 and this node is last.
        /// </summary>
        public List<TPCostObjectBase> GetListOfParents()
        {
            List<TPCostObjectBase> retVal = null;

            if (myParent == null)
            {
                retVal = new List<TPCostObjectBase>();
                retVal.Add(this);
            }
            else
            {
                retVal = myParent.GetListOfParents();
                retVal.Add(this);
            }

            return retVal;
        }

        /// <summary>
        /// Copies the items into the existing list, so later changes to aList do not reach this
        /// node.
        /// </summary>
        public void AddActivityList(List<TPActivity> aList)
        {
            myActs.Clear();
            foreach (TPActivity a in aList)
            {
                myActs.Add(a);
            }
        }

        /// <summary>
        /// Each line is the prefix ParentFolder~!~Order~!~COCustName~!~CODefName~!~ followed by one
        /// activity value, for example "F~!~3~!~Pump A~!~Pump~!~" plus the value.
        /// </summary>
        public void GetPivotTableCostData(ref List<string> data)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append(ParentFolder);
            sb.Append("~!~");
            sb.Append(Order);
            sb.Append("~!~");

            sb.Append(COCustName);
            sb.Append("~!~");

            sb.Append(CODefName);
            sb.Append("~!~");

            foreach (TPActivity act in myActs)
            {
                List<string> vals = act.GetPivotTableCostData();
                foreach (string val in vals)
                {
                    data.Add(sb.ToString() + val);
                }
            }

            foreach (TPCostObjectBase kid in this.GetChildren())
            {
                kid.GetPivotTableCostData(ref data);
            }
        }

        /// <summary>
        /// Rolls costs up the tree. First it collects this node's activities into myData, then
        /// merges each child's rolled-up data into it: keys already present are summed with
        /// AddFiscalCost, and new keys get a new TPActivity. Next it merges myData into the
        /// caller's data. On parent nodes it finally writes the totals back into myActs.
        /// </summary>
        public void AddChildCostToTree(ref SortedDictionary<String, TPActivity> data)
        {
            SortedDictionary<string, TPActivity> myData = new SortedDictionary<string, TPActivity>();

            foreach (TPActivity act in myActs)
            {
                act.AddChildCostToTree(CODefName, ref myData);
            }

            foreach (TPCostObjectBase child in GetChildren())
            {
                SortedDictionary<string, TPActivity> kidData = new SortedDictionary<string, TPActivity>();
                child.AddChildCostToTree(ref kidData);

                // Counted again for each child, before that child is merged. With 3 entries in
                // myData, a new child entry whose Order is 2 gets Order 5.
                int myCnt = myData.Count();

                foreach (KeyValuePair<string, TPActivity> actsWRes in kidData)
                {
                    if (myData.Keys.Contains(actsWRes.Key))
                    {
                        myData[actsWRes.Key].AddFiscalCost(actsWRes.Value);
                    }
                    else
                    {
                        // A new TPActivity is built from the child's entry instead of storing that
                        // entry itself.
                        myData[actsWRes.Key] = new TPActivity(actsWRes.Value);
                        myData[actsWRes.Key].Order = myCnt + actsWRes.Value.Order;
                    }
                }
            }

            foreach (KeyValuePair<String, TPActivity> actsWRes in myData)
            {
                if (data.Keys.Contains(actsWRes.Key))
                {
                    data[actsWRes.Key].AddFiscalCost(actsWRes.Value);
                }
                else
                {
                    // Adds a new TPActivity built from the entry, so later changes to data do not
                    // touch myData's object.
                    data[actsWRes.Key] = new TPActivity(actsWRes.Value);
                }
            }

            // Only parent nodes write the rolled-up totals back into their own activities.
            if (this.isParent)
            {
                foreach (KeyValuePair<string, TPActivity> kvp in myData)
                {
                    var ct = myActs.Where(x => x.DefinitionName == kvp.Key);
                    // When no activity, or more than one, has DefinitionName equal to the key, the
                    // rolled-up entry itself is appended to myActs.
                    if (ct.Count() == 1)
                    {
                        var atp = ct.First();
                        if (atp != null)
                        {
                            atp.AssignFiscalCost(kvp.Value);
                        }
                    }
                    else
                    {
                        this.myActs.Add(kvp.Value);
                    }
                }
            }

        }

        /// <summary>
        /// Sums EstimatedCost over every resource of each activity with that DefinitionName in the
        /// subtree. The method only adds, so the caller must set totalCost first.
        /// </summary>
        public void GetTotalCostForActivityByName(string actName, ref double totalCost)
        {
            foreach (TPActivity atp in myActs)
            {
                if (atp.DefinitionName == actName)
                {
                    double myActCost = 0.0;
                    foreach (TPResource res in atp.myRes)
                    {
                        myActCost += res.EstimatedCost;
                    }
                    totalCost += myActCost;
                }
            }

            foreach (TPCostObjectBase child in GetChildren())
            {
                child.GetTotalCostForActivityByName(actName, ref totalCost);
            }
        }

        /// <summary>
        /// Adds the cost of every resource with that DefinitionName, whatever its activity, across
        /// the subtree.
        /// </summary>
        public void GetTotalCostForResourceByName(string resName, ref double totalCost)
        {
            foreach (TPActivity atp in myActs)
            {
                foreach (TPResource res in atp.myRes)
                {
                    if (res.DefinitionName == resName)
                    {
                        totalCost += res.EstimatedCost;
                    }
                }
            }

            foreach (TPCostObjectBase child in GetChildren())
            {
                child.GetTotalCostForResourceByName(resName, ref totalCost);
            }
        }

        /// <summary>
        /// Counts a resource only when both its own DefinitionName and its activity's
        /// DefinitionName match.
        /// </summary>
        public void GetTotalCostForResourceOfActivity(string actName, string resName, ref double totalCost)
        {
            foreach (TPActivity atp in myActs)
            {
                if (atp.DefinitionName == actName)
                {
                    foreach (TPResource res in atp.myRes)
                    {
                        if (resName == res.DefinitionName)
                        {
                            totalCost += res.EstimatedCost;
                        }
                    }
                }
            }

            foreach (TPCostObjectBase child in GetChildren())
            {
                child.GetTotalCostForResourceOfActivity(actName, resName, ref totalCost);
            }
        }

        /// <summary>
        /// Two nodes of the type with the same Order make coList.Add throw.
        /// </summary>
        public void GetListOfCostObjectsOfType(string coTypename, ref SortedDictionary<int, Guid> coList)
        {
            if (this.myCO.CODefName == coTypename)
            {
                coList.Add(this.Order, this.Id);
            }

            foreach (TPCostObjectBase child in GetChildren())
            {
                child.GetListOfCostObjectsOfType(coTypename, ref coList);
            }
        }

        /// <summary>
        /// Returns null when no node in the subtree has Id, and an empty list when the found node
        /// has no activities. The search stops at the first match in preorder.
        /// </summary>
        public List<string> GetActivityListFromCO(Guid Id)
        {
            List<string> actList = null;

            if (this.Id == Id)
            {
                actList = new List<string>();
                foreach (TPActivity atp in this.myActs)
                {
                    actList.Add(atp.DefinitionName);
                }
            }

            if (actList == null)
            {
                foreach (TPCostObjectBase child in this.GetChildren())
                {
                    actList = child.GetActivityListFromCO(Id);
                    if (actList != null)
                    {
                        break;
                    }
                }
            }
            return actList;
        }

        /// <summary>
        /// A found node with no activity named actName returns an empty list, not null, so the
        /// search still stops there.
        /// </summary>
        public List<string> GetResourceListByActivityFromCO(string actName, Guid Id)
        {
            List<string> resList = null;

            if (this.Id == Id)
            {
                resList = new List<string>();
                foreach (TPActivity atp in this.myActs)
                {
                    if (atp.DefinitionName == actName)
                    {
                        foreach (TPResource res in atp.myRes)
                        {
                            resList.Add(res.DefinitionName);
                        }
                    }
                }
            }

            if (resList == null)
            {
                foreach (TPCostObjectBase child in this.GetChildren())
                {
                    resList = child.GetResourceListByActivityFromCO(actName, Id);
                    if (resList != null)
                    {
                        break;
                    }
                }
            }
            return resList;
        }

        /// <summary>
        /// Only raises maxIndent, so the caller's starting value sets the floor.
        /// </summary>
        public void GetMaxIndentOfPbs(ref int maxIndent)
        {
            if (this.Indent > maxIndent)
            {
                maxIndent = this.Indent;
            }

            foreach (TPCostObjectBase child in GetChildren())
            {
                child.GetMaxIndentOfPbs(ref maxIndent);
            }
        }

        /// <summary>
        /// Every node is added, so a duplicate Order anywhere in the subtree throws.
        /// </summary>
        public void GetPbsMap(ref SortedDictionary<int, Guid> map)
        {
            map.Add(this.Order, this.Id);

            foreach (TPCostObjectBase child in GetChildren())
            {
                child.GetPbsMap(ref map);
            }
        }

        /// <summary>
        /// Returns an empty string when the metric is missing.
        /// </summary>
        public string GetMetricValue(string metricName)
        {
            string retVal = string.Empty;

            if (myCO.Metrics.Keys.Contains(metricName))
            {
                retVal = myCO.Metrics[metricName];
            }

            return retVal;
        }

        /// <summary>
        /// Types are kept in the order they are first met in a preorder walk.
        /// </summary>
        public void GetListOfUsedCOTypes(ref List<string> coTypes)
        {
            if (!coTypes.Contains(myCO.CODefName))
            {
                coTypes.Add(myCO.CODefName);
            }
            foreach (TPCostObjectBase child in GetChildren())
            {
                child.GetListOfUsedCOTypes(ref coTypes);
            }
        }

        public List<Tuple<string, List<Tuple<string, string, string>>>> GetActsWithResources()
        {
            List<Tuple<string, List<Tuple<string, string, string>>>> resFormula = new List<Tuple<string, List<Tuple<string, string, string>>>>();
            foreach (TPActivity act in myActs)
            {
                resFormula.Add(act.GetResFormulaData());
            }

            return resFormula;
        }

        /// <summary>
        /// Only the first activity named actName is checked. The result is true when it has a
        /// resource with that name whose Abrev and Formula are both non-empty; a missing activity
        /// gives false.
        /// </summary>
        public bool ResouceHasAbrevAndFormulaData(string actName, string resName)
        {
            bool retVal = true;
            var acts = myActs.Where(z => z.Name == actName);
            if (acts.Any())
            {
                var resources = acts.First().myRes.Where(b => b.Name == resName && !String.IsNullOrEmpty(b.Abrev) && !String.IsNullOrEmpty(b.Formula));
                if (!resources.Any())
                {
                    retVal = false;
                }
            }
            else
            {
                retVal = false;
            }

            return retVal;
        }

        /// <summary>
        /// Rebuilds myActs if it is null, although the constructors always create it.
        /// </summary>
        public void AddActivity(TPActivity inact)
        {
            if (myActs == null)
            {
                myActs = new List<TPActivity>();
            }
            myActs.Add(inact);
        }

        public TPActivity GetTPActivityByName(string actName)
        {
            TPActivity retVal = null;
            var acts = myActs.Where(z => z.Name == actName);
            if (acts.Any())
            {
                retVal = acts.First();
            }

            return retVal;
        }

        /// <summary>
        /// Gives the total resource count across this node's activities, which sets the grid row
        /// count.
        /// </summary>
        public int FullChildCount()
        {
            return myActs.Sum(z => z.GetResCount());
        }

        /// <summary>
        /// Makes one row per resource with the columns CODefName, activity name, resource name,
        /// Abrev and Formula. The rows from GetResourceList must not be more than FullChildCount or
        /// the index runs past the array.
        /// </summary>
        public Tuple<object[,], int, int> GetDataAsGrid()
        {
            int rows = this.FullChildCount();
            int cols = 5;
            object[,] retVal = new object[rows, cols];

            int rcnt = 0;
            foreach (TPActivity act in myActs)
            {
                foreach (TPResource res in act.GetResourceList())
                {
                    retVal[rcnt, 0] = CODefName;
                    retVal[rcnt, 1] = act.Name;
                    retVal[rcnt, 2] = res.Name;
                    retVal[rcnt, 3] = res.Abrev;
                    retVal[rcnt, 4] = res.Formula;
                    rcnt++;
                }
            }
            return new Tuple<object[,], int, int>(retVal, rows, cols);
        }

        /// <summary>
        /// Duplicates are kept, so one Abrev can appear more than once. GetInfoForDupliateUniqueId
        /// finds where such a value occurs.
        /// </summary>
        public List<string> GetUniqueIds()
        {
            List<string> uniqueIds = new List<string>();
            foreach (TPActivity act in myActs)
            {
                foreach (TPResource res in act.GetResourceList())
                {
                    uniqueIds.Add(res.Abrev);
                }
            }
            return uniqueIds;
        }

        public List<Tuple<string, string, string>> GetInfoForDupliateUniqueId(string uniqueId)
        {
            List<Tuple<string, string, string>> coInfo = new List<Tuple<string, string, string>>();
            foreach (TPActivity act in myActs)
            {
                foreach (TPResource res in act.GetResourceList())
                {
                    if (res.Abrev == uniqueId)
                    {
                        Tuple<string, string, string> ltt = new Tuple<string, string, string>(CODefName, act.Name, res.Name);
                        coInfo.Add(ltt);
                    }
                }
            }
            return coInfo;
        }

        /// <summary>
        /// Returns two empty strings when the activity or resource is not found, and only the first
        /// activity with that name is searched.
        /// </summary>
        public Tuple<string, string> GetUniqueIdAndFormula(string actName, string resName)
        {
            string uniqueID = string.Empty;
            string formula = string.Empty;

            var acts = myActs.Where(z => z.Name == actName);
            if (acts.Any())
            {
                TPResource tr = acts.First().GetResourceByName(resName);
                if (tr != null)
                {
                    uniqueID = tr.Abrev;
                    formula = tr.Formula;
                }
            }

            return new Tuple<string, string>(uniqueID, formula);
        }

        /// <summary>
        /// These overloads turn values into strings: numbers through ToString and dates in short
        /// form, while DBNull gives an empty string.
        /// </summary>
        private string GetStr(double val)
        {
            return val.ToString();
        }

        private string GetStr(string val)
        {
            return val;
        }

        private string GetStr(DateTime val)
        {
            return val.ToShortDateString();
        }

        private string GetStr(int val)
        {
            return val.ToString();
        }

        private string GetStr(decimal val)
        {
            return val.ToString();
        }

        private string GetStr(DBNull val)
        {
            return string.Empty;
        }
    }

    //This class will have no children.
    // Activities will be store in the TPCostObjectBase class.
    public class TPCostObjectLeaf : TPCostObjectBase
    {

        /// <summary>
        /// Passes false as setInputs to the base constructor.
        /// </summary>
        public TPCostObjectLeaf(TPCostObjectListElement e, TPCostObjectBase parent)
            : base(e, parent, false)
        {
        }

        public TPCostObjectLeaf(TPCostObjectListElement e, TPCostObjectBase parent, bool setInputs)
            : base(e, parent, setInputs)
        {
        }

        /// <summary>
        /// Returns a new empty list each time, so every recursive walk stops at a leaf.
        /// </summary>
        public override List<TPCostObjectBase> GetChildren()
        {
            return new List<TPCostObjectBase>();
        }

        /// <summary>
        /// A leaf can only match its own Order.
        /// </summary>
        public override TPCostObjectBase GetChildByOrder(int order)
        {
            if (this.Order == order)
            {
                return this;
            }
            else
            {
                return null;
            }
        }

        public override void SetPath(string parentPath)
        {
            // Parent path "Root.Area" and name "Pump" give "Root.Area.Pump".
            path = parentPath + "." + this.COCustName;
        }

        /// <summary>
        /// Adds this node only when its Indent equals depth.
        /// </summary>
        public override void GetTPCOBasesAtDepth(int depth, ref List<TPCostObjectBase> baseList)
        {
            if (this.Indent == depth)
            {
                baseList.Add(this);
            }
        }

        /// <summary>
        /// A leaf stores no children and returns null.
        /// </summary>
        public override TPCostObjectBase AddChildNode(TPCostObjectBase child)
        {
            return null;
        }

        /// <summary>
        /// For System or System Folder nodes it records curSystems[Indent] = Order and finds or
        /// creates the TPCo in sysList with that Order. It then adds a child TPCo with the same
        /// Name and Order, once per call. Any other node only looks for the recorded system with
        /// the smallest Order difference and throws if that system is missing from sysList.
        /// </summary>
        public override void GetParentSystemCO(ref List<TPCo> sysList, ref SortedList<int, int> curSystems)
        {
            if ((myCO.CODefName == "System") || (myCO.CODefName == "System Folder"))
            {
                TPCo theOne = null;
                curSystems[this.myCO.Indent] = this.myCO.Order;
                if (!sysList.Where(z => z.Order == this.myCO.Order.ToString()).Any())
                {
                    theOne = new TPCo() { Name = this.myCO.COCustName, Order = this.myCO.Order.ToString() };
                    sysList.Add(theOne);
                }
                else
                {
                    theOne = sysList.First(z => z.Order == this.myCO.Order.ToString());
                }

                TPCo child = new TPCo() { Name = this.myCO.COCustName, Order = this.myCO.Order.ToString()};
                theOne.kids.Add(child);
            }
            else
            {
                int closestCO = -1;
                int minDel = Int32.MaxValue;
                foreach (var item in curSystems)
                {
                    // With this Order 10 and systems at 4 and 8, the deltas are 6 and 2, so 8 is
                    // picked. A system with a larger Order gives a negative delta and wins.
                    int delta = this.myCO.Order - item.Value;
                    if (delta < minDel)
                    {
                        closestCO = item.Value;
                        minDel = delta;
                    }
                }
                // With curSystems empty, closestCO stays -1, and this throws unless some TPCo has
                // Order "-1".
                if (!sysList.Where(z => z.Order == closestCO.ToString()).Any())
                {
                    throw new Exception(String.Format("{0} : {1} not found in the SysList container, but it should have been found.", myCO.COCustName, myCO.Order));
                }
            }
        }
    }
}
