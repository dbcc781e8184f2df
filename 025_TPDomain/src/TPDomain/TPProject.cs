/*
 * Loads a project through the version-specific ITPData object and turns it into flat rows: either
 * pivot-table cost strings from a cost-object tree, or per-resource worksheet-set values. Both
 * exporters follow the same sequence: get the data object from TPDataFactory, set the project
 * name, load and calculate, read, then close the project and the session. The factory's State must
 * yield a non-null object for the requested version, because each method calls into it at once.
 */
using System;
using System.Collections.Generic;
using System.Linq;


namespace TPDomain
{
    public class TPProject : ITPProject
    {
        public string Name { get; set; }
        public string Country { get; set; }
        public string Escalation { get; set; }
        public DateTime StartDate { get; set; }
        public DateTime EndDate { get; set; }
        public string FiscalYear { get; set; }
        public bool IsApplyEscalation { get; set; }
        public DateTime OutputYear { get; set; }
        public DateTime EconBaseYear { get; set; }
        public DateTime ExchangeRateYear { get; set; }

        public List<string> GetFullProjectDumpForPivot(string projectNameIn, string tpVersion, bool includeChildren)
        {
            string projectName = projectNameIn;
            bool isFile = false;
            // A name containing the file marker loses its first seven characters, the marker's
            // length, so "FILE~!~Plan" is opened as the file "Plan". A name without the marker is
            // rejected, after the project name has already been set.
            if (projectName.Contains("FILE~!~"))
            {
                projectName = projectName.Remove(0, 7);
                isFile = true;
            }

            ITPData data = TPDataFactory.GetTPData(tpVersion);
            data.SetProjectName(projectName);
            if (isFile)
                data.LoadAndCalcProjectFromFile(projectName);
            else
                throw new Exception("TPPivot does not support database stored projects");

            // The fiscal year is kept as text on this object and parsed back to an int for
            // FillActivityList, so GetFiscalYear must give a value whose string form is a whole
            // number.
            FiscalYear = data.GetFiscalYear().ToString();

            TPCostObjectNode COTree = GetNodesFromProject(data);
            data.FillActivityList(COTree, Convert.ToInt32(FiscalYear));

            List<string> pivotTableData = new List<string>();
            // The tree appends its rows to the list passed by reference.
            COTree.GetPivotTableCostData(ref pivotTableData);

            data.CloseProject();
            data.CloseSessionAndApp();
            return pivotTableData;
        }

        /// <summary>
        /// AssignParentness runs on the list before the tree is built from it. The list's first
        /// entry becomes the root, with no parent. An empty list makes First throw
        /// InvalidOperationException.
        /// </summary>
        public TPCostObjectNode GetNodesFromProject(ITPData data)
        {
            TPCostObjectList cost = data.GetCostObjectList();
            cost.AssignParentness();
            TPCostObjectNode root = new TPCostObjectNode(cost.coList.First(), null);
            root.SendMessage += GetMsgFromNodes;
            root.BuildTree(cost, false);

            return root;
        }

        void GetMsgFromNodes(object sender, EventArgs e)
        {
        }

        //TP version utility function
        public List<string> DBConnectionsFound()
        {
            List<string> dbConnections = new List<string>();

            if (TPDataFactory.GetTPData(TPUtility.TP2014SR2Name).DBConnectionsExist())
            {
                dbConnections.Add(TPUtility.TP2014SR2Name);
            }
            if (TPDataFactory.GetTPData(TPUtility.TP2016Name).DBConnectionsExist())
            {
                dbConnections.Add(TPUtility.TP2016Name);
            }

            return dbConnections;
        }

        public List<List<String>> GetResourceData(string projectName, string tpVersion)
        {
            ITPData data = TPDataFactory.GetTPData(tpVersion);
            data.SetProjectName(projectName);
            data.LoadAndCalcProject(projectName);
            List<TPWorksheetSetResource> worksheetSetResources = data.GetWorksheetSetResources();

            // Groups the resources by worksheet set name; the sorted dictionary makes the sets
            // come out in key order.
            SortedDictionary<string, List<TPWorksheetSetResource>> worksheetSetToResources = new SortedDictionary<string, List<TPWorksheetSetResource>>();
            foreach (TPWorksheetSetResource tmpRes in worksheetSetResources)
            {
                if(!worksheetSetToResources.Keys.Contains(tmpRes.WorksheetSetName))
                {
                    worksheetSetToResources[tmpRes.WorksheetSetName] = new List<TPWorksheetSetResource>();
                }

                worksheetSetToResources[tmpRes.WorksheetSetName].Add(tmpRes);
            }

            List<List<String>> ret = new List<List<string>>();
            // One dictionary is reused across sets and cleared for each one. Within a set, only
            // the first resource seen under each name is kept, and rows follow name order.
            // Example: set A holding Pipe twice and Bolt once yields one row for Bolt, then one
            // for Pipe.
            SortedDictionary<string, TPWorksheetSetResource> resourceInstancesInSet = new SortedDictionary<string, TPWorksheetSetResource>();
            foreach(KeyValuePair<string, List<TPWorksheetSetResource>> worksheetSetPair in worksheetSetToResources)
            {
                resourceInstancesInSet.Clear();
                foreach(TPWorksheetSetResource tmpRes in worksheetSetPair.Value)
                {
                    if(!resourceInstancesInSet.Keys.Contains(tmpRes.ResourceName))
                    {
                        resourceInstancesInSet.Add(tmpRes.ResourceName, tmpRes);
                    }
                }

                foreach(KeyValuePair<string, TPWorksheetSetResource> resKvp in resourceInstancesInSet)
                {
                    List<string> vals = resKvp.Value.GetAllValues();
                    ret.Add(vals);
                }
            }

            data.CloseProject();
            data.CloseSessionAndApp();
            return ret;
        }
    }
}
