/*
 * Holds a tree of cost-object kinds: each kind has a list of child kinds and a list of activities,
 * and each activity has a list of resources. The Add methods append without checking for
 * duplicates. The Get methods hand back the live lists, so a caller that changes a returned list
 * changes the tree.
 */
using System.Collections.Generic;

namespace EMViewerLib.Domain
{
    /// <summary>
    /// The global cost-object tree: each kind of cost object once, with its activities and
    /// resources, used to map by kind rather than by instance.
    /// </summary>
    public class GCOTreeCostObject
    {
        private readonly List<GCOTreeCostObject> children = new List<GCOTreeCostObject>();
        private readonly List<GCOTreeActivity> acts = new List<GCOTreeActivity>();

        public string Name { get; set; }
        public string InternalName { get; set; }

        /// <summary>
        /// Children keep the order in which they were appended; nothing here sorts them.
        /// </summary>
        public void AddChild(GCOTreeCostObject child) { children.Add(child); }
        public void AddActivity(GCOTreeActivity act) { acts.Add(act); }
        public List<GCOTreeCostObject> GetChildNodes() { return children; }
        public List<GCOTreeActivity> GetActs() { return acts; }
    }

    public class GCOTreeActivity
    {
        private readonly List<GCOTreeResource> resources = new List<GCOTreeResource>();

        public string Name { get; set; }
        public string InternalName { get; set; }

        public void AddResource(GCOTreeResource res) { resources.Add(res); }
        public List<GCOTreeResource> GetResources() { return resources; }
    }

    public class GCOTreeResource
    {
        /// <summary>
        /// Undefined is the first member, so it is the default value of Type on a new resource.
        /// </summary>
        public enum ResourceType
        {
            Undefined,
            Labor,
            Material,
            Other,
            Expense
        }

        public string Name { get; set; }
        public string InternalName { get; set; }
        public ResourceType Type { get; set; }
    }
}
