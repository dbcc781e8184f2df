/*
 * Keeps the CER selection for a whole cost object type. It is a JSON record with the same
 * camelCase keys as the per-object selection, but without the mapping item, cost object id, Guid
 * and cost object name. What is left is the definition name, the input name and the four names for
 * each chart axis.
 */
using Newtonsoft.Json;

namespace TrueBOE.Model
{//this class is to keep selection for the cost object type.
    public class CERSelectionForCostObjectType
    {
        [JsonProperty(PropertyName = "costObjectDefinitionName")]
        public string CostObjectDefinitionName { get; set; }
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
        /// All ten strings start empty, so none is null until it is set. Keys missing from the JSON
        /// keep these values, because Newtonsoft.Json calls this constructor first. Unlike the
        /// per-object selection, this class has no Copy method, so duplicating one means copying
        /// each property by hand.
        /// </summary>
        public CERSelectionForCostObjectType()
        {
            this.CostObjectDefinitionName = string.Empty;          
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

    }
}
