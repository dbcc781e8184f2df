/*
 * Wraps a PBSTreeCO as a tree node whose children come from the subclass, and walks that tree to
 * find cost objects, activities and resources, to add or clear assignments and to sum costs. Most
 * walks go through GetSubTree, which yields this node and then each child's whole subtree, so
 * lookups return the first match in that order. Assignments are stored on PBSTreeResource objects;
 * the methods here only locate the resource and forward the call. SetCOCostAndLabor writes
 * rolled-up totals back into each PBSTreeCO, which the cost properties then report.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace EMViewerLib.Domain
{
    /// <summary>
    /// A cost object in the PBS tree with its children. Assignments live on the resources; the tree
    /// finds them, adds them and sums what they carry.
    /// </summary>
    public abstract class PBSTreeBase
    {
        protected PBSTreeCO myCO;
        protected IEMVLog log;

        public abstract List<PBSTreeBase> GetChildren();
        public abstract string GetPath(Guid Id);

        public PBSTreeBase(PBSTreeCO co, IEMVLog inLog)
        {
            myCO = co;
            log = inLog;
        }

        /// <summary>
        /// A node without a cost object reports an empty id, empty strings and zero costs, so a
        /// root without a PBSTreeCO can still be walked.
        /// </summary>
        public Guid Id { get { return myCO == null ? Guid.Empty : myCO.Id; } }
        public string Name { get { return myCO == null ? string.Empty : myCO.Name; } }
        public string InternalName { get { return myCO == null ? string.Empty : myCO.InternalName; } }
        public string Note { get { return myCO == null ? string.Empty : myCO.Note; } }
        public double EstimatedCost { get { return myCO == null ? 0.0 : myCO.EstimatedCost; } }
        public double LaborRequirement { get { return myCO == null ? 0.0 : myCO.LaborRequirement; } }

        public PBSTreeCO GetCO() { return myCO; }
        public bool IsElementParent() { return myCO != null && myCO.isParent; }

        private List<PBSTreeAct> OwnActs()
        {
            // The cost object returns a new list sorted by Order, so adding to it here does not
            // change the cost object's own list.
            return myCO == null ? new List<PBSTreeAct>() : myCO.GetAllActivitiesInOrder();
        }

        /// <summary>This node and all below it, parents first.</summary>
        public IEnumerable<PBSTreeBase> GetSubTree()
        {
            // Pre-order: this node, then each child's whole subtree before the next child, for
            // example A, A1, A1a, A2.
            yield return this;
            foreach (var c in GetChildren())
                foreach (var d in c.GetSubTree()) yield return d;
        }

        /// <summary>
        /// Nodes without a cost object contribute no activities.
        /// </summary>
        private IEnumerable<PBSTreeAct> AllActs() { return GetSubTree().SelectMany(b => b.OwnActs()); }

        #region Finding
        public PBSTreeBase GetCObyId(Guid coId)
        {
            // The first match in pre-order wins; the result is null when no node in the subtree
            // holds the id.
            return GetSubTree().FirstOrDefault(b => b.myCO != null && b.myCO.Id == coId);
        }

        public PBSTreeBase GetBaseForCO(Guid coId) { return GetCObyId(coId); }

        /// <summary>
        /// Searches the whole subtree, not only this node's own activities.
        /// </summary>
        public PBSTreeAct GetActivity(Guid actId) { return AllActs().FirstOrDefault(a => a.Id == actId); }

        public PBSTreeResource GetResource(Guid resId)
        {
            return AllActs().SelectMany(a => a.myRes).FirstOrDefault(r => r.Id == resId);
        }

        public List<PBSTreeAct> GetPbsActivities() { return OwnActs(); }

        public List<PBSTreeAct> GetActivitiesForBase(Guid coId)
        {
            PBSTreeBase b = GetCObyId(coId);
            // Returns null, not an empty list, when the id is not in this subtree, so callers must
            // check for it.
            return b == null ? null : b.OwnActs();
        }

        public List<PBSTreeInput> GetInputsForBase(Guid coId)
        {
            PBSTreeBase b = GetCObyId(coId);
            // b.myCO cannot be null here, because GetCObyId only matches nodes that have a cost
            // object.
            return b == null ? null : b.myCO.GetInputs();
        }

        public List<PBSTreeMetric> GetMetricsForBase(Guid coId)
        {
            PBSTreeBase b = GetCObyId(coId);
            return b == null ? null : b.myCO.GetMetrics();
        }

        public void GetAllActsForCO(ref List<Guid> acts)
        {
            // Only this node's own activities are added. The ref list is appended to rather than
            // replaced, so ids already in it stay.
            acts.AddRange(OwnActs().Select(a => a.Id));
        }

        public void GetAllActsForCOAndChildrenCOs(ref List<Guid> acts)
        {
            acts.AddRange(AllActs().Select(a => a.Id));
        }

        /// <summary>Ids of every cost object below this one (not this one).</summary>
        public void GetChildCOGuids(ref List<Guid> coIds)
        {
            // Depth-first: each child's id comes before its descendants' ids. A child without a
            // cost object adds Guid.Empty.
            foreach (var c in GetChildren())
            {
                coIds.Add(c.Id);
                c.GetChildCOGuids(ref coIds);
            }
        }

        public void FillPBSTreeList(ref PBSTreeList list)
        {
            // Nodes without a cost object are skipped here, unlike in GetChildCOGuids.
            foreach (var b in GetSubTree()) if (b.myCO != null) list.AddCO(b.myCO);
        }

        public void BuildActivityOrderList(ref SortedDictionary<string, int> actOrder)
        {
            // Each new activity name gets the count of names already present, so the first
            // occurrence in pre-order fixes its position. Names X, Y, X give X=0 and Y=1. A list
            // that already has entries continues numbering from its size.
            foreach (var a in AllActs())
                if (!actOrder.ContainsKey(a.Name)) actOrder.Add(a.Name, actOrder.Count);
        }

        public int GetMaxIndenture(int maxSoFar)
        {
            int max = maxSoFar;
            // Indent is treated as 0-based, so a depth is Indent + 1. Example: a deepest Indent of
            // 3 with maxSoFar 2 returns 4.
            foreach (var b in GetSubTree()) if (b.myCO != null && b.myCO.Indent + 1 > max) max = b.myCO.Indent + 1;
            return max;
        }
        #endregion

        #region Assignments
        public void ClearAssignments()
        {
            // Clears every resource of every activity in the subtree.
            foreach (var a in AllActs()) a.ClearAssignments();
        }

        public void AddAssignment(Guid actId, Guid wbsId, int order, double percentLabor, double percentNonLabor, bool hoursSpecified, double hours, string wbsName)
        {
            PBSTreeAct act = GetActivity(actId);
            // An unknown activity id is ignored. A known one gets the assignment on each of its
            // resources, typed ActivityInstance.
            if (act != null) act.AddAssignment(wbsId, order, PbsTreeWbsAssignmentElement.PbsTreeWbsAssignmentElementType.ActivityInstance, percentLabor, percentNonLabor, hoursSpecified, hours, wbsName);
        }

        public void AddAssignment(Guid resId, Guid actId, Guid wbsId, int order, double percentLabor, double percentNonLabor, bool hoursSpecified, double hours, string wbsName)
        {
            PBSTreeResource res = GetResource(resId);
            // Replaces any earlier assignment of this resource to the same WBS element. Given
            // hours apply only to a labor resource.
            if (res != null) res.AddAssignment(wbsId, order, PbsTreeWbsAssignmentElement.PbsTreeWbsAssignmentElementType.ResourceInstance, percentLabor, percentNonLabor, hoursSpecified && res.IsLabor, hours, wbsName);
        }

        public void AddAssignment(Guid actId, Guid wbsId, int order, double percent, PbsTreeWbsAssignmentElement.PbsTreeWbsAssignmentElementType type, string wbsName)
        {
            PBSTreeAct act = GetActivity(actId);
            // The single percent is used for both labor and non-labor. No hours are given, so a
            // labor resource's hours come from its LaborRequirement.
            if (act != null) act.AddAssignment(wbsId, order, type, percent, percent, false, 0.0, wbsName);
        }

        public void AddResourceAssignment(Guid resId, Guid wbsId, int order, double percent, PbsTreeWbsAssignmentElement.PbsTreeWbsAssignmentElementType type, string wbsName)
        {
            PBSTreeResource res = GetResource(resId);
            if (res != null) res.AddAssignment(wbsId, order, type, percent, percent, false, 0.0, wbsName);
        }

        /// <summary>
        /// Generic assignments name the cost object, activity and resource by internal name; each
        /// goes to every matching resource in the tree.
        /// </summary>
        public void AddGenericAssignments(SortedDictionary<string, PbsTreeWbsAssignmentElement> assignments)
        {
            // Each generic assignment is applied to every cost object with the matching internal
            // name, so one entry can map many instances. A missing activity or resource skips only
            // that instance.
            foreach (var e in assignments.Values)
            {
                foreach (var b in GetSubTree().Where(x => x.myCO != null && x.myCO.InternalName == e.CostObjectInternalName))
                {
                    PBSTreeAct act = b.myCO.GetActivityByInternalName(e.ActivityInternalName);
                    if (act == null) continue;
                    PBSTreeResource res = act.GetResourceByInternalName(e.ResourceInternalName);
                    if (res == null) continue;
                    // Typed Global, and HoursSpecified is passed as given even for a non-labor
                    // resource, unlike the instance overloads.
                    res.AddAssignment(e.WbsElementId, e.WbsElementOrder, PbsTreeWbsAssignmentElement.PbsTreeWbsAssignmentElementType.Global,
                        e.PercentLabor, e.PercentNonLabor, e.HoursSpecified, e.Hours, e.WbsElementName);
                }
            }
        }

        /// <summary>
        /// A drop is refused when a resource it would map is already mapped to an ancestor or a
        /// descendant of the target WBS element: the roll-up would count that cost twice.
        /// </summary>
        public bool DropAllowedByHierarchy(PbsTreeWbsAssignmentElement.PbsTreeWbsAssignmentElementType aType, Guid targetId, Guid wbsId)
        {
            // Without a WBS tree or a known target element there is nothing to check against, so
            // the drop is allowed.
            WbsTreeBase wbsRoot = TPProject.Instance.WbsTree;
            if (wbsRoot == null) return true;
            WbsTreeBase target = wbsRoot.GetWbsElement(wbsId);
            if (target == null) return true;

            List<PBSTreeResource> resources = new List<PBSTreeResource>();
            // targetId is tried as a resource first, then as an activity, whose resources are then
            // all checked. If it is neither, the list stays empty and the drop is allowed.
            PBSTreeResource res = GetResource(targetId);
            if (res != null) resources.Add(res);
            else
            {
                PBSTreeAct act = GetActivity(targetId);
                if (act != null) resources.AddRange(act.myRes);
            }

            List<Guid> below = new List<Guid>();
            target.GetAllChildren(ref below);
            foreach (var r in resources)
            {
                foreach (Guid mapped in r.AssignmentElements.Keys)
                {
                    // An existing mapping to the target itself is no conflict, because adding the
                    // assignment again replaces it.
                    if (mapped == wbsId) continue;
                    if (below.Contains(mapped)) return false;
                    WbsTreeBase other = wbsRoot.GetWbsElement(mapped);
                    if (other == null) continue;
                    List<Guid> otherBelow = new List<Guid>();
                    other.GetAllChildren(ref otherBelow);
                    // Example: a resource mapped to element 1.2 blocks a drop on 1, because 1.2 is
                    // below 1. It also blocks a drop on 1.2.3, because 1.2.3 is below 1.2.
                    if (otherBelow.Contains(wbsId)) return false;
                }
            }
            return true;
        }

        public void CalcPercentUsedForActivities()
        {
            // Updates PercentUsed on every activity in the subtree, so call it again after
            // assignments change.
            foreach (var a in AllActs()) a.CalcPercentUsed();
        }
        #endregion

        #region Costs
        /// <summary>
        /// Sets each cost object's cost, labor cost and hours to those of its own activities plus
        /// those of the cost objects below it, and adds this node's totals to cb.
        /// </summary>
        public void SetCOCostAndLabor(ref CostBucket cb)
        {
            // mine collects this node's own activity totals, and the recursive calls then add each
            // child's rolled-up totals into it. Example: own activities with labor estimates 100
            // and 40 give a LaborCost of 140 before the children are added.
            CostBucket mine = new CostBucket();
            foreach (var a in OwnActs())
            {
                mine.LaborCost += a.EstimatedCostLabor;
                mine.NonLaborCost += a.EstimatedCost - a.EstimatedCostLabor;
                mine.Hours += a.LaborRequirement;
            }
            // Children are summed before this node's fields are written, so each level stores the
            // totals of its whole subtree.
            foreach (var c in GetChildren()) c.SetCOCostAndLabor(ref mine);
            if (myCO != null)
            {
                // Overwrites the cost object's values, so the EstimatedCost property reports the
                // roll-up from now on.
                myCO.EstimatedCost = mine.TotalCost;
                myCO.EstimatedCostLabor = mine.LaborCost;
                myCO.LaborRequirement = mine.Hours;
            }
            cb.AddCostFromOtherBucket(mine);
        }

        /// <summary>
        /// These sum the activity estimates directly and do not depend on the values
        /// SetCOCostAndLabor writes.
        /// </summary>
        public double TPEstimatedCost() { return AllActs().Sum(a => a.EstimatedCost); }
        public double TPEstimatedLaborCost() { return AllActs().Sum(a => a.EstimatedCostLabor); }
        public double TPLaborRequirement() { return AllActs().Sum(a => a.LaborRequirement); }
        public double TPEstimatedCostNoChildren() { return OwnActs().Sum(a => a.EstimatedCost); }
        public double TPEstimatedLaborCostNoChildren() { return OwnActs().Sum(a => a.EstimatedCostLabor); }
        public double TPEstimatedNonLaborCostNoChildren() { return TPEstimatedCostNoChildren() - TPEstimatedLaborCostNoChildren(); }
        public double TPLaborRequirementNoChildren() { return OwnActs().Sum(a => a.LaborRequirement); }

        private static bool OfType(PBSTreeAct a, string actType)
        {
            // A null, empty or "Undefined" filter matches every activity. Otherwise the enum name
            // or the raw TypeStr must equal the filter exactly, case included.
            return string.IsNullOrEmpty(actType) || actType == "Undefined" || a.Type.ToString() == actType || a.TypeStr == actType;
        }

        /// <summary>What every assignment in the tree carries.</summary>
        public void GetTotalAppliedCostForProject(ref CostBucket cb)
        {
            // Adds into cb, so the caller's bucket keeps what it already held.
            foreach (var a in AllActs()) cb.AddCostFromOtherBucket(a.GetTotalAppliedCost());
        }

        /// <summary>What this cost object's own activities have mapped, with the mapped percents.</summary>
        public CostBucket GetTotalAppliedCostForCO()
        {
            CostBucket cb = new CostBucket();
            foreach (var a in OwnActs()) cb.AddCostFromOtherBucket(a.GetTotalAppliedCost());
            // Percents are taken against this node's own activities only, not its children, and a
            // zero base gives 0. Example: labor estimates of 400 with 100 mapped give 25.
            double labor = TPEstimatedLaborCostNoChildren(), nonLabor = TPEstimatedNonLaborCostNoChildren();
            cb.LaborPercent = labor > 0.0 ? Math.Round(cb.LaborCost / labor * 100.0, 2) : 0.0;
            cb.NonLaborPercent = nonLabor > 0.0 ? Math.Round(cb.NonLaborCost / nonLabor * 100.0, 2) : 0.0;
            return cb;
        }

        public CostBucket GetTotalCostForActivity(Guid actId)
        {
            PBSTreeAct a = GetActivity(actId);
            // An unknown id gives an empty bucket rather than null.
            return a == null ? new CostBucket() : a.GetTotalAppliedCost();
        }

        /// <summary>What this cost object's own activities map onto one WBS element.</summary>
        public CostBucket GetCostDataForWBSElement(Guid wbsId, string actType)
        {
            CostBucket cb = new CostBucket();
            // Only this node's own activities count, filtered through OfType.
            foreach (var a in OwnActs().Where(x => OfType(x, actType))) cb.AddCostFromOtherBucket(a.GetCostDataForWBSElement(wbsId));
            return cb;
        }

        /// <summary>What the whole tree maps onto one WBS element.</summary>
        public void GetTotalWBSElementCost(Guid wbsId, ref CostBucket cb)
        {
            // Covers the whole subtree, with no type filter.
            foreach (var a in AllActs()) cb.AddCostFromOtherBucket(a.GetCostDataForWBSElement(wbsId));
        }

        /// <summary>The cost mapped onto each WBS element (not rolled up), for activities of the type.</summary>
        public void GetFullWbsData(ref SortedDictionary<Guid, CostBucket> data, string actType)
        {
            foreach (var a in AllActs().Where(x => OfType(x, actType)))
            {
                foreach (var r in a.myRes)
                {
                    foreach (var e in r.AssignmentElements.Values)
                    {
                        CostBucket cb;
                        // A bucket is created the first time a WBS element is seen and is then
                        // shared by every later assignment to that element.
                        if (!data.TryGetValue(e.WbsElementId, out cb)) { cb = new CostBucket(); data.Add(e.WbsElementId, cb); }
                        r.AddAssignedCost(cb, e);
                    }
                }
            }
        }
        #endregion

        #region WBS copy
        /// <summary>
        /// One bucket for this cost object (and, with includeKids, for each below it, parents
        /// first) holding its resources' assignments.
        /// </summary>
        public void BuildBranchMap(int level, int order, ref List<WbsCopyBucket> buckets, bool includeKids)
        {
            WbsCopyBucket b = new WbsCopyBucket();
            // PbsOrder is the bucket's position in the list, so the buckets are numbered 0, 1, 2
            // and so on in pre-order.
            b.PbsOrder = buckets.Count;
            b.PbsSourceId = Id;
            b.PbsSourceIdString = Id.ToString();
            // Each assignment of each resource of this node's own activities becomes one entry.
            // The activity and resource names are stored so the target can be matched by name.
            foreach (var a in OwnActs())
                foreach (var r in a.myRes)
                    foreach (var e in r.AssignmentElements.Values)
                        b.elementList.Add(new WbsCopyBucketAssignmentElement { ActivityId = a.Id, ActivyName = a.Name, ResourceId = r.Id, ResourceName = r.Name, element = e });
            buckets.Add(b);
            if (includeKids)
                foreach (var c in GetChildren()) c.BuildBranchMap(level + 1, buckets.Count, ref buckets, true);
        }

        /// <summary>
        /// Pairs the source buckets with this branch's cost objects in the same order and returns
        /// the index of the last one paired (-1 when none).
        /// </summary>
        public int CompareBrancheMap(int level, int order, ref List<WbsCopyBucket> buckets, bool includeKids)
        {
            // Pairing is by position only: the i-th source bucket gets the i-th node of this
            // branch in pre-order, so both branches need the same shape. Extras stay unpaired.
            // Example: 5 buckets and 3 nodes pair indexes 0 to 2 and return 2.
            List<PBSTreeBase> targets = includeKids ? GetSubTree().ToList() : new List<PBSTreeBase> { this };
            int n = Math.Min(targets.Count, buckets.Count);
            for (int i = 0; i < n; i++) buckets[i].PbsTargetId = targets[i].Id;
            return n - 1;
        }

        /// <summary>
        /// Copies a source assignment onto the resource of this cost object that has the same
        /// activity and resource names.
        /// </summary>
        public void AddAssignmentByWbsCostBucketAssignmentElement(WbsCopyBucketAssignmentElement source, Guid wbsId, string wbsName, int wbsOrder)
        {
            // Takes the first activity with the source's activity name, then its first resource
            // with the source's resource name, and drops the assignment silently if either is
            // missing. The type, percents and hours are copied; only the WBS element changes.
            PBSTreeAct act = OwnActs().FirstOrDefault(a => a.Name == source.ActivyName);
            if (act == null) return;
            PBSTreeResource res = act.myRes.FirstOrDefault(r => r.Name == source.ResourceName);
            if (res == null) return;
            PbsTreeWbsAssignmentElement e = source.element;
            res.AddAssignment(wbsId, wbsOrder, e.AssignmentType, e.PercentLabor, e.PercentNonLabor, e.HoursSpecified, e.Hours, wbsName);
        }
        #endregion
    }
}
