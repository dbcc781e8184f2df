/*
 * Creates the version-specific ITPData object for a version string and reports the newest version
 * name. State is static and shared by every caller; it starts as Prod, the enum's zero value, so
 * GetTPData builds objects even before Setup is called.
 */
using System;

namespace TPDomain
{
    public static class TPDataFactory
    {
        public enum DataFactoryType
        {
            Prod,
            Test,
            Undefined
        }

        public static DataFactoryType State { get; set; }

        public static void Setup(DataFactoryType type)
        {
            State = type;
        }

        /// <summary>
        /// Each call returns a new instance. Only the four version constants below are accepted,
        /// and any other string throws. When State is not Prod, the version is not examined and
        /// null is returned.
        /// </summary>
        public static ITPData GetTPData(string targetVersion)
        {
            ITPData ret = null;

            if (State == DataFactoryType.Prod)
            {
                switch (targetVersion)
                {
                    case TPUtility.TP2014SR2Name:
                        ret = new TPData2014SR2();
                        break;
                    case TPUtility.TP2016Name:
                        ret = new TPData2016();
                        break;
                    case TPUtility.TP2016SR1Name:
                        ret = new TPData2016SR1();
                        break;
                    case TPUtility.TP2016SR2Name:
                        ret = new TPData2016SR2();
                        break;
                    default:
                        throw new Exception("Invalid TP version in factory");
                }
            }
            return ret;
        }

        public static string GetLatestVersion()
        {
            return TPUtility.TP2016SR2Name;
        }
    }

}
