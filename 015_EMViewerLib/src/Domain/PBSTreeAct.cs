/*
 * Holds one activity of a cost object with its resources, and sums what those resources' WBS
 * assignments carry. Mapping calls fan out to every resource in myRes, and each resource keeps its
 * own assignments. Cost queries add the resources' buckets together, then turn the labor and
 * non-labor amounts into percents of the activity's own estimates. CalcPercentUsed relies on
 * EstimatedCost being set before it runs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using LaunchPadUtility;

namespace EMViewerLib.Domain
{
    /// <summary>
    /// An activity of a cost object in the PBS with its resources.
    /// </summary>
    public class PBSTreeAct
    {
        public enum ActivityType
        {
            Undefined,
            Development,
            Production,
            Maintenance
        }

        private IStringMapper myStringMapper;
        private IEMVLog log;

        public PBSTreeAct(IStringMapper sm, IEMVLog inLog)
        {
            myStringMapper = sm;
            log = inLog;
            // myRes starts empty rather than null, so the lookups and loops below work before any
            // resource is added.
            myRes = new List<PBSTreeResource>();
            Type = ActivityType.Undefined;
        }

        public Guid Id { get; set; }
        public Guid ActivityId { get; set; }
        public Guid ActivityAssignmentDefinitionId { get; set; }
        public Guid ParentId { get; set; }
        public string Name { get; set; }
        public string DefinitionName { get; set; }
        public string InternalName { get; set; }
        public string TypeStr { get; set; }
        public ActivityType Type { get; set; }
        public int Order { get; set; }
        public double EstimatedCost { get; set; }
        public double EstimatedCostLabor { get; set; }
        public double LaborRequirement { get; set; }
        /// <summary>Percent of the activity's cost mapped so far (set by CalcPercentUsed).</summary>
        public double PercentUsed { get; set; }
        public List<PBSTreeResource> myRes { get; set; }

        public bool DoesResourceExist(Guid resId) { return myRes.Any(r => r.Id == resId); }

        public PBSTreeResource GetResource(Guid resId) { return myRes.FirstOrDefault(r => r.Id == resId); }

        public PBSTreeResource GetResourceByInternalName(string internalName)
        {
            return myRes.FirstOrDefault(r => r.InternalName == internalName);
        }

        public void ClearAssignments() { foreach (var r in myRes) r.ClearAssignments(); }

        /// <summary>The assignments of all the activity's resources.</summary>
        public System.Data.DataTable GetUsageInfo()
        {
            System.Data.DataTable dt = PBSTreeResource.NewUsageTable();
            foreach (var r in myRes) r.AddUsageRows(dt);
            return dt;
        }

        /// <summary>One line a resource: its name, cost and the percentage of it mapped.</summary>
        public List<List<string>> GetResourceContextMenuData()
        {
            List<List<string>> ret = new List<List<string>>();
            foreach (var r in myRes)
                ret.Add(new List<string> { r.Name, r.EstimatedCost.ToString("N0"), r.PercentUsed().ToString("0.##") + "%" });
            return ret;
        }

        /// <summary>
        /// Maps every resource of the activity onto the WBS element.
        /// </summary>
        public void AddAssignment(Guid wbsId, int order, PbsTreeWbsAssignmentElement.PbsTreeWbsAssignmentElementType type,
            double percentLabor, double percentNonLabor, bool hoursSpecified, double hours, string wbsName)
        {
            // Given hours reach only labor resources; a non-labor resource always gets
            // hoursSpecified false.
            foreach (var r in myRes) r.AddAssignment(wbsId, order, type, percentLabor, percentNonLabor, hoursSpecified && r.IsLabor, hours, wbsName);
        }

        public CostBucket GetCostDataForWBSElement(Guid wbsId)
        {
            CostBucket cb = new CostBucket();
            // A resource with no assignment to wbsId returns an empty bucket, so unmapped
            // resources add nothing.
            foreach (var r in myRes) cb.AddCostFromOtherBucket(r.GetCostDataForWBSElement(wbsId));
            SetPercents(cb);
            return cb;
        }

        /// <summary>
        /// All that the activity's assignments carry, over every WBS element.
        /// </summary>
        public CostBucket GetTotalAppliedCost()
        {
            CostBucket cb = new CostBucket();
            foreach (var r in myRes)
                foreach (var a in r.AssignmentElements.Values) r.AddAssignedCost(cb, a);
            SetPercents(cb);
            return cb;
        }

        private void SetPercents(CostBucket cb)
        {
            // Example: EstimatedCost 1000 and EstimatedCostLabor 400 give a non-labor base of 600,
            // so a bucket holding 200 labor and 300 non-labor gets 50 and 50 percent. A zero or
            // negative base gives 0 instead of dividing. These values overwrite the percents the
            // resources set.
            double nonLabor = EstimatedCost - EstimatedCostLabor;
            cb.LaborPercent = EstimatedCostLabor > 0.0 ? Math.Round(cb.LaborCost / EstimatedCostLabor * 100.0, 2) : 0.0;
            cb.NonLaborPercent = nonLabor > 0.0 ? Math.Round(cb.NonLaborCost / nonLabor * 100.0, 2) : 0.0;
        }

        public void CalcPercentUsed()
        {
            // Measures total applied cost against EstimatedCost, and stays 0 when there is no
            // estimate. Example: 250 mapped of 1000 gives 25.
            PercentUsed = EstimatedCost > 0.0 ? GetTotalAppliedCost().TotalCost / EstimatedCost * 100.0 : 0.0;
        }
    }
}
