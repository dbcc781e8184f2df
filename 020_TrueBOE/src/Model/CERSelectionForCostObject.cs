/*
 * Keeps the CER selection for one cost object as a record that can be written to and read from
 * JSON. It says which mapping item and cost object the selection belongs to, by id, Guid,
 * definition name and name. It also holds the input name and the full, short, group and short
 * group names chosen for the chart's x and y axes. Newtonsoft.Json maps each property to the
 * camelCase key in its JsonProperty attribute, so renaming a C# property keeps the JSON shape, but
 * editing an attribute string changes it. The constructor fills defaults, and Copy duplicates all
 * fourteen values into a new instance.
 */
using System;
using Newtonsoft.Json;

namespace TrueBOE.Model
{//this class is to keep selection for the cost object.
    public class CERSelectionForCostObject
    {
        [JsonProperty(PropertyName = "mappingItemId")]
        public string MappingItemId { get; set; }
        [JsonProperty(PropertyName = "costObjectId")]
        public string CostObjectId { get; set; }
        [JsonProperty(PropertyName = "costObjectGuid")]
        public Guid CostObjectGuid { get; set; }
        [JsonProperty(PropertyName = "costObjectDefinitionName")]
        public string CostObjectDefinitionName { get; set; }
        [JsonProperty(PropertyName = "costObjectName")]
        public string CostObjectName { get; set; }
        [JsonProperty(PropertyName = "inputName")]
        public string InputName { get; set; }
        [JsonProperty(PropertyName = "xAxisItemName")]
        public string XAxisItemName { get; set; }
        [JsonProperty(PropertyName = "xAxisItemShortName")]
        public string XAxisItemShortName { get; set; }
        [JsonProperty(PropertyName = "xAxisItemGroupName")]
        public string XAxisItemGroupName { get; set; }
        [JsonProperty(PropertyName = "xAxisItemGroupShortName")]
        public string XAxisItemGroupShortName { get; set; }
        [JsonProperty(PropertyName = "yAxisItemName")]
        public string YAxisItemName { get; set; }
        [JsonProperty(PropertyName = "yAxisItemShortName")]
        public string YAxisItemShortName { get; set; }
        [JsonProperty(PropertyName = "yAxisItemGroupName")]
        public string YAxisItemGroupName { get; set; }
        [JsonProperty(PropertyName = "yAxisItemGroupShortName")]
        public string YAxisItemGroupShortName { get; set; }

        /// <summary>
        /// Every string starts empty and the Guid starts as Guid.Empty, so no property is null on a
        /// new instance. Newtonsoft.Json runs this constructor before it sets the keys it finds, so
        /// keys missing from the JSON keep these defaults.
        /// </summary>
        public CERSelectionForCostObject()
        {
            this.MappingItemId = string.Empty;
            this.CostObjectId = string.Empty;
            this.CostObjectGuid = Guid.Empty;
            this.CostObjectDefinitionName = string.Empty;
            this.CostObjectName = string.Empty;
            this.InputName = string.Empty;
            this.XAxisItemName = string.Empty;
            this.XAxisItemShortName = string.Empty;
            this.XAxisItemGroupName = string.Empty;
            this.XAxisItemGroupShortName = string.Empty;
            this.YAxisItemName = string.Empty;
            this.YAxisItemShortName = string.Empty;
            this.YAxisItemGroupName = string.Empty;
            this.YAxisItemGroupShortName = string.Empty;
        }

        /// <summary>
        /// Builds a separate instance by assigning each property in turn. Strings are immutable and
        /// the Guid is a value type, so later changes to the copy never reach the original. A
        /// property added to the class must also be added here, or the copy quietly keeps its
        /// constructor default.
        /// </summary>
        public CERSelectionForCostObject Copy()
        {
            CERSelectionForCostObject copy = new CERSelectionForCostObject();
            copy.MappingItemId = this.MappingItemId;
            copy.CostObjectId = this.CostObjectId;
            copy.CostObjectGuid = this.CostObjectGuid;
            copy.CostObjectDefinitionName = this.CostObjectDefinitionName;
            copy.CostObjectName = this.CostObjectName;
            copy.InputName = this.InputName;
            copy.XAxisItemName = this.XAxisItemName;
            copy.XAxisItemShortName = this.XAxisItemShortName;
            copy.XAxisItemGroupName = this.XAxisItemGroupName;
            copy.XAxisItemGroupShortName = this.XAxisItemGroupShortName;
            copy.YAxisItemName = this.YAxisItemName;
            copy.YAxisItemShortName = this.YAxisItemShortName;
            copy.YAxisItemGroupName = this.YAxisItemGroupName;
            copy.YAxisItemGroupShortName = this.YAxisItemGroupShortName;
            return copy;
        }
    }
}
