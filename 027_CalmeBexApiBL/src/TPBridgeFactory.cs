/*
 * Picks the bridge implementation for a version string and returns a fixed key name string.
 */
using TruePlanningApi_16_2;

namespace CalmeBexApiBL
{
    public static class TPBridgeFactory
    {
        /// <summary>
        /// Matching is exact and case-sensitive. "TP2016" and any unlisted string leave the bridge
        /// null, so callers get null rather than an exception.
        /// </summary>
        public static ITruePlanningBridge GetTPBridge(string TPVersion)
        {
            
            ITruePlanningBridge TPBridge = null;
            switch (TPVersion)
            {
                case "TP2014":
                    TPBridge = new TP2014Bridge();
                    break;
                case "TP2014SR2":
                    TPBridge = new TP2014SR2Bridge();
                    break;
                case "TP2016":
                    break;
                case "TP2016SR1":
                    TPBridge = new TP2016SR1Bridge();
                    break;
                case "TP2016SR2":
                    TPBridge = new TP2016SR2Bridge();
                    break;
            }
            return TPBridge;
        }
        public static string GetCurrentRegKey()
        {
            return "TruePlanning_16_2";
        }
    }
}
