using System.Collections.Generic;
using Newtonsoft.Json;

namespace TrueBOE.Model
{
    /// <summary>
    /// The user's choices that are saved with the project (as JSON in its BOE configuration): the
    /// options, the chosen mapping and the CER selections per cost object type and per WBS item.
    /// </summary>
    public class UserConfiguration
    {
        [JsonProperty(PropertyName = "options")]
        public Options Options { get; set; } = new Options();
        [JsonProperty(PropertyName = "selectMappingName")]
        public string SelectMappingName { get; set; } = string.Empty;
        [JsonProperty(PropertyName = "cerSelectionsForCostObjectTypes")]
        public List<CERSelectionsForCostObjectType> CERSelectionsForCostObjectTypes { get; set; } = new List<CERSelectionsForCostObjectType>();
        [JsonProperty(PropertyName = "wbsCERSelectionForCostObjects")]
        public List<WBSCERSelectionForCostObject> WBSCERSelectionForCostObjects { get; set; } = new List<WBSCERSelectionForCostObject>();
        [JsonProperty(PropertyName = "wbsCERSelectionJalvelinForCostObjects")]
        public List<WbsCERSelectionJalvelinForCostObject> WBSCERSelectionJalvelinForCostObjects { get; set; } = new List<WbsCERSelectionJalvelinForCostObject>();

        /// <summary>A mapping is chosen: the report is grouped by its WBS items.</summary>
        public bool HasMapping()
        {
            return !string.IsNullOrEmpty(SelectMappingName);
        }

        public bool IsGroupByWBS()
        {
            return HasMapping();
        }

        /// <summary>Without a mapping the report is grouped by the project's cost objects (PBS).</summary>
        public bool IsGroupByPBS()
        {
            return !HasMapping();
        }

        public void Clear()
        {
            Options.Clear();
            SelectMappingName = string.Empty;
            CERSelectionsForCostObjectTypes.Clear();
            WBSCERSelectionForCostObjects.Clear();
            WBSCERSelectionJalvelinForCostObjects.Clear();
        }
    }

    /// <summary>The CER selections per cost object type of one mapping.</summary>
    public class CERSelectionsForCostObjectType
    {
        [JsonProperty(PropertyName = "mappingName")]
        public string MappingName { get; set; } = string.Empty;
        [JsonProperty(PropertyName = "cerSelectionForCostObjectTypes")]
        public List<CERSelectionForCostObjectType> CERSelectionForCostObjectTypes { get; set; } = new List<CERSelectionForCostObjectType>();
    }

    /// <summary>The CER selections per cost object of one mapping (an empty name holds the general ones).</summary>
    public class WBSCERSelectionForCostObject
    {
        [JsonProperty(PropertyName = "mappingName")]
        public string MappingName { get; set; } = string.Empty;
        [JsonProperty(PropertyName = "cerSelectionForCostObjects")]
        public List<CERSelectionForCostObject> CERSelectionForCostObjects { get; set; } = new List<CERSelectionForCostObject>();
    }

    /// <summary>The CER selections per cost object under each WBS activity of one mapping.</summary>
    public class WbsCERSelectionJalvelinForCostObject
    {
        [JsonProperty(PropertyName = "mappingName")]
        public string MappingName { get; set; } = string.Empty;
        [JsonProperty(PropertyName = "cerSelectionJalvelinForCostObjects")]
        public List<CERSelectionForCostObject> CERSelectionJalvelinForCostObjects { get; set; } = new List<CERSelectionForCostObject>();
    }

    /// <summary>A ProPricer task: one WBS element and the mapping items of its resources.</summary>
    public class Task
    {
        public string Id { get; set; } = string.Empty;
        public string Name { get; set; } = string.Empty;
        public int Indent { get; set; }
        public List<string> ResourceIds { get; } = new List<string>();
    }
}
