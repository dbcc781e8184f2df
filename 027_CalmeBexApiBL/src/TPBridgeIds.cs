using System;
using System.Linq;

namespace CalmeBexApiBL
{
    /// <summary>
    /// String ids for interacting with TruePlanning's API.
    /// </summary>
    public class TPBridgeIds
    {
        // IDs (names) can be found under HKEY_CLASSES_ROOT for Wow6432Node\\Softstar\\TruePlanning_{version}
        // The COM CLSID will be under HKEY_CLASSES_ROOT, under Wow6332Node\\CLSID\\<register name from Softstar\\TruePlanning_{version}>
        public const string TP2014Name = @"TP2014";
        public const string TP2014SR2Name = @"TP2014SR2";
        public const string TP2016Name = @"TP2016";
        public const string TP2016SR1Name = @"TP2016SR1";
        /// <summary>
        /// RegKey values follow the TruePlanning_{version} name used under the registry path above.
        /// </summary>
        public const string TP2016SR1RegKey = "TruePlanning_16_1";
        public const string TP2016SR2Name = @"TP2016SR2";
        public const string TP2016SR2RegKey = @"TruePlanning_16_2";
        

        /// <summary>
        /// Get the current version of TruePlanning.
        /// </summary>
        /// <returns>String identifier of the version of TP to use.</returns>
        public static string GetCurrentVersion()
        {
            // Returns a fixed id. Moving to another version means changing this constant.
            return TP2016SR2Name;
        }
    }
}
