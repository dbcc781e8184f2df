/*
 * Settings model that Newtonsoft.Json maps to camelCase keys: a finding file name, default finding
 * and finding content ids, and a list of linked finding contents. Each linked content ties a
 * content id to a cost object, an item type and an item name. The constructor and Clear both leave
 * every string empty and the list empty, never null.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace EvroRix
{
    public class AppParameter
    {
        [JsonProperty("findingFileName")]
        public string FindingFileName { get; set; }

        [JsonProperty("defaultFindingId")]
        public string DefaultFindingId { get; set; }

        [JsonProperty("defaultFindingContentId")]
        public string DefaultFindingContentId { get; set; }

        [JsonProperty("linkedFindingContents")]
        public List<LinkedFindingContent> LinkedFindingContents { get; set; }

        public AppParameter()
        {
            this.FindingFileName = "";
            this.DefaultFindingId = "";
            this.DefaultFindingContentId = "";
            this.LinkedFindingContents = new List<LinkedFindingContent>();
        }

        public void Clear()
        {
            this.FindingFileName = "";
            this.DefaultFindingId = "";
            this.DefaultFindingContentId = "";
            // The existing list instance is emptied rather than replaced, so any other holder of
            // this list sees it emptied too.
            this.LinkedFindingContents.Clear();
        }
    }

    public class LinkedFindingContent
    {
        [JsonProperty("linkedFindingContentId")]
        public string LinkedFindingContentId { get; set; }

        [JsonProperty("linkedCostObject")]
        public string LinkedCostObject { get; set; }

        [JsonProperty("linkedItemType")]
        public string LinkedItemType { get; set; }

        [JsonProperty("linkedItemName")]
        public string LinkedItemName { get; set; }

    }
}
