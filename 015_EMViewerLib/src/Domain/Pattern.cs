using System;
using System.Collections.Generic;
using System.Linq;

namespace EMViewerLib.Domain
{
    /// <summary>
    /// A mapping pattern recorded on one WBS branch: for each WBS element (named by its place under
    /// the branch's top, "1", "1.2", ...) the cost object/activity/resource internal-name paths
    /// mapped onto it and their percentages. It is applied to any branch of the same shape.
    /// </summary>
    public class Pattern
    {
        private IEMVLog log;
        private readonly SortedDictionary<Guid, PatternElement> elements = new SortedDictionary<Guid, PatternElement>();

        public Pattern(Guid topWbsNodeId)
        {
            TopWbsNodeId = topWbsNodeId;
        }

        public Guid TopWbsNodeId { get; private set; }

        public void SetLog(IEMVLog inLog) { log = inLog; }

        public SortedDictionary<Guid, PatternElement> GetPatternElements() { return elements; }

        /// <summary>
        /// Records the WBS element, numbered from the pattern's top node as "1".
        /// </summary>
        public void AddAssignement(WbsTreeNode root, Guid wbsId)
        {
            WbsTreeBase top = root.GetWbsElement(TopWbsNodeId);
            if (top != null) top.AssignDynamicWbsNumber("1");
            WbsTreeBase ele = root.GetWbsElement(wbsId);
            if (ele == null || elements.ContainsKey(wbsId)) return;
            elements.Add(wbsId, new PatternElement { Id = ele.Id, DynamicWbsId = ele.DynamicWbsId, Order = ele.Order });
        }

        public void UpdateAssignmentWithPbsInfo(Guid wbsId, string coInternalName, string actInternalName, string resInternalName, double percent)
        {
            PatternElement e;
            if (!elements.TryGetValue(wbsId, out e)) return;
            e.Paths[coInternalName + "." + actInternalName + "." + resInternalName] = percent;
            if (log != null) log.AddMessage("Pattern: " + e.DynamicWbsId + " " + coInternalName + "." + actInternalName + "." + resInternalName, "Verbose");
        }

        public bool PatternContainsCOType(string coInternalName)
        {
            return elements.Values.Any(e => e.Paths.Keys.Any(p => p.StartsWith(coInternalName + ".")));
        }

        public List<string> GetDynamicWbsIdForPath(string path)
        {
            return elements.Values.Where(e => e.Paths.ContainsKey(path)).Select(e => e.DynamicWbsId).ToList();
        }

        public double GetPercentByDynamicWbsId(string dynamicWbsId, string path)
        {
            PatternElement e = elements.Values.FirstOrDefault(x => x.DynamicWbsId == dynamicWbsId && x.Paths.ContainsKey(path));
            return e == null ? 0.0 : e.Paths[path];
        }
    }

    public class PatternElement
    {
        public string Id { get; set; }
        public string DynamicWbsId { get; set; }
        public int Order { get; set; }
        /// <summary>"CO.Activity.Resource" internal-name path and its percentage.</summary>
        public Dictionary<string, double> Paths { get; private set; }

        public PatternElement() { Paths = new Dictionary<string, double>(); }
    }
}
