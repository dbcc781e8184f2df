/*
 * Holds one cost object's data and its activities, inputs and metrics, and answers lookups by id
 * or internal name over the activities and their resources. The Set methods replace a whole list
 * and turn null into an empty list, so the getters and loops never meet null. Activities are kept
 * in the order given, and the InOrder methods return new lists sorted by Order.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace EMViewerLib.Domain
{
    /// <summary>
    /// A cost object of the PBS as read from the project: its place in the flat list (Order,
    /// Indent), its activities, inputs and metrics.
    /// </summary>
    public class PBSTreeCO
    {
        private IEMVLog log;
        private List<PBSTreeAct> acts = new List<PBSTreeAct>();
        private List<PBSTreeInput> inputs = new List<PBSTreeInput>();
        private List<PBSTreeMetric> metrics = new List<PBSTreeMetric>();

        public PBSTreeCO(IEMVLog inLog)
        {
            log = inLog;
        }

        public Guid Id { get; set; }
        public Guid UniqueId { get; set; }
        public string Name { get; set; }
        public string DefinitionName { get; set; }
        public string InternalName { get; set; }
        public int Order { get; set; }
        public int Indent { get; set; }
        public bool isParent { get; set; }
        public double EstimatedCost { get; set; }
        public double EstimatedCostLabor { get; set; }
        public double LaborRequirement { get; set; }
        public string Note { get; set; }

        public void SetActList(List<PBSTreeAct> list) { acts = list ?? new List<PBSTreeAct>(); }
        public void SetInputsList(List<PBSTreeInput> list) { inputs = list ?? new List<PBSTreeInput>(); }
        public void SetMetrics(List<PBSTreeMetric> list) { metrics = list ?? new List<PBSTreeMetric>(); }
        public List<PBSTreeInput> GetInputs() { return inputs; }
        public List<PBSTreeMetric> GetMetrics() { return metrics; }

        /// <summary>
        /// LINQ OrderBy is stable, so activities with equal Order keep their stored order.
        /// </summary>
        public List<PBSTreeAct> GetAllActivitiesInOrder() { return acts.OrderBy(a => a.Order).ToList(); }

        /// <summary>
        /// Activities without cost are left out unless showZeroActs is set.
        /// </summary>
        public List<PBSTreeAct> GetActivitiesInOrder(bool showZeroActs)
        {
            // An activity whose cost is zero or negative is dropped unless showZeroActs is set.
            return GetAllActivitiesInOrder().Where(a => showZeroActs || a.EstimatedCost > 0.0).ToList();
        }

        public bool DoesActivityExist(Guid actId) { return acts.Any(a => a.Id == actId); }
        public bool DoesResourceExist(Guid resId) { return acts.Any(a => a.DoesResourceExist(resId)); }
        public PBSTreeAct GetActivity(Guid actId) { return acts.FirstOrDefault(a => a.Id == actId); }

        public PBSTreeAct GetActivityByInternalName(string internalName)
        {
            // When internal names repeat, the first match in stored order wins; the result is null
            // when none matches.
            return acts.FirstOrDefault(a => a.InternalName == internalName);
        }

        public PBSTreeResource GetResource(Guid resId)
        {
            // Returns the first resource with the id, searching activities in stored order rather
            // than by Order, and null when no activity has it.
            foreach (var a in acts)
            {
                PBSTreeResource r = a.GetResource(resId);
                if (r != null) return r;
            }
            return null;
        }

        /// <summary>
        /// "CO.Activity.Resource" in internal names, one for each resource.
        /// </summary>
        public List<string> GetInternalNamePaths()
        {
            List<string> paths = new List<string>();
            foreach (var a in GetAllActivitiesInOrder())
                foreach (var r in a.myRes) paths.Add(InternalName + "." + a.InternalName + "." + r.InternalName);
            return paths;
        }
    }
}
