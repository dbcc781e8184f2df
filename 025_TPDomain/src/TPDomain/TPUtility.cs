/*
 * Gathers constants shared across the domain: version name strings, column numbers for cost-object
 * tables, and label text for fields and worksheets. It also lists installed versions from the
 * current user's registry, turns values into strings, and maps numeric data type codes to type
 * names. Everything here is static, so callers use it without creating an instance.
 */
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Linq;

namespace TPDomain
{
    public class TPUtility
    {
        //tp versions
        public const string TP2010SR1Name = "TruePlanning";
        public const string TP2012SR1Name = "TruePlanning_12_1";
        public const string TP2012SR2Name = "TruePlanning_12_2";
        public const string TP2014Name = "TruePlanning_14_0";
        public const string TP2014SR1Name = "TruePlanning_14_1";
        public const string TP2014SR2Name = "TruePlanning_14_2";
        public const string TP2016Name = "TruePlanning_16_0";
        public const string TP2016SR1Name = "TruePlanning_16_1";
        public const string TP2016SR2Name = "TruePlanning_16_2";

        //cost object tablureNameValuePair ordering
        public const int OrderColNumb = 1;
        public const int LevelColNumb = 2;
        public const int CODefNameColNumb = 3;
        public const int COCustomNameColNumb = 4;
        public const int EconBaseYearColNum = 5;
        public const int WorksheetNameColNum = 5;

        /// <summary>
        /// Returns the names of the direct subkeys under a fixed software key in HKEY_CURRENT_USER
        /// that contain the first version name, so a subkey named after any listed version passes.
        /// The match is case-sensitive, and the names come back in the order the registry gives
        /// them.
        /// </summary>
        public static List<string> GetListOfInstalledTPVersions()
        {
            List<string> ret = new List<string>();
            // OpenSubKey opens the key read-only and returns null when it is missing, which the
            // next check turns into an empty list rather than an error.
            RegistryKey tpKey = Registry.CurrentUser.OpenSubKey(@"Software\PRICE Systems");
            if (tpKey == null)
            {
                return ret;
            }
            string[] tpVersions = tpKey.GetSubKeyNames();
            foreach (string tp in tpVersions)
            {
                if (tp.Contains(TPUtility.TP2010SR1Name))
                {
                    ret.Add(tp);
                }
            }
            return ret;
        }

        /// <summary>
        /// The overloads let callers turn any value into text through one method name. A string,
        /// including null, comes back unchanged, while a null passed as object throws
        /// NullReferenceException. Numbers use the current culture's format, so 1.5 may come back
        /// as "1,5"; bools give "True" or "False".
        /// </summary>
        public static string GetString(string value)
        {
            return value;
        }

        public static string GetString(int value)
        {
            return value.ToString();
        }

        public static string GetString(double value)
        {
            return value.ToString();
        }

        public static string GetString(object value)
        {
            return value.ToString();
        }

        public static string GetString(bool value)
        {
            return value.ToString();
        }

        /// <summary>
        /// Maps codes 0 to 29 to data type names; for example, 9 gives "Currency". Any other code,
        /// including a negative one or 30, gives "Text", the same as code 0. Callers such as
        /// TPInputDef.SetTypeUnitInfo pass the raw code straight in, so an unknown code never
        /// fails.
        /// </summary>
        public static string GetTPDataType(int dtValue)
        {
            string dtString = "Text";
            switch (dtValue)
            {
                case 0: dtString = "Text";
                    break;
                case 1: dtString = "Long";
                    break;
                case 2: dtString = "Number";
                    break;
                case 3: dtString = "Date";
                    break;
                case 4: dtString = "Weight";
                    break;
                case 5: dtString = "Volume";
                    break;
                case 6: dtString = "Percentage";
                    break;
                case 7: dtString = "Boolean";
                    break;
                case 8: dtString = "Duration";
                    break;
                case 9: dtString = "Currency";
                    break;
                case 10: dtString = "Software Size";
                    break;
                case 11: dtString = "CurrencyRate";
                    break;
                case 12: dtString = "TimeWorked";
                    break;
                case 13: dtString = "Availability";
                    break;
                case 14: dtString = "Density";
                    break;
                case 15: dtString = "CurrencyPerUnitWeight";
                    break;
                case 16: dtString = "Length";
                    break;
                case 17: dtString = "Lag";
                    break;
                case 18: dtString = "Area";
                    break;
                case 19: dtString = "CurrencyPerArea";
                    break;
                case 20: dtString = "CurrencyPerSoftwareSize";
                    break;
                case 21: dtString = "HoursPerSoftwareSize";
                    break;
                case 22: dtString = "DefectsPerSoftwareSize";
                    break;
                case 23: dtString = "Work";
                    break;
                case 24: dtString = "Hours";
                    break;
                case 25: dtString = "Defects";
                    break;
                case 26: dtString = "Full Time Equivalent";
                    break;
                case 27: dtString = "Hourly";
                    break;
                case 28: dtString = "Weekly";
                    break;
                case 29: dtString = "Monthly";
                    break;

                default: dtString = "Text";
                    break;
            }
            return dtString;
        }

        /// <summary>
        /// Label strings for project, cost-object, resource and settings fields, plus two worksheet
        /// names and the two time-worked unit choices.
        /// </summary>
        public const string Str_Order = "Order";
        public const string Str_Level = "Level";
        public const string Str_CostObjectName = "Cost Object Name";
        public const string Str_CostObjectCustomName = "Cost Object Custom Name";
        public const string Str_EscalationName = "Escalation Name";
        public const string Str_YearofEcon = "Year of Economics";
        public const string Str_StartOfFiscalYear = "Start of Fiscal Year";
        public const string Str_Country = "Country";
        public const string Str_WorksheetName = "Worksheet Name";
        public const string Str_ActivityName = "Activity Name";
        public const string Str_ResourceName = "Resource Name";
        public const string Str_Multiplier = "Multiplier";
        public const string Str_UnitCost = "Unit Cost";
        public const string Str_UnitCostUnit = "Unit Cost Unit";
        public const string Str_Overhead = "Overhead";
        public const string Str_Overtime = "Overtime";
        public const string Str_CostOfMoney = "Cost Of Money";
        public const string Str_FeeOrProfit = "Fee Or Profit";
        public const string Str_GeneralAndAdministrative = "General And Administrative";
        public const string Str_Escalation = "Escalation";
        public const string Str_EscalationYear = "Escalation Year";
        public const string Str_EconomicBaseYear = "Economic Base Year";
        public const string Str_MaterialBurden = "Material Burden";
        public const string Str_Availability = "Availability";
        public const string Str_AvailabilityUnit = "Availability Unit";
        public const string Str_TimeWorked = "Time Worked";
        public const string Str_TimeWorkedUnit = "Time Worked Unit";
        public const string Str_Distribution = "Distribution";
        public const string Str_ProjectName = "Project Name";
        public const string Str_StartDate = "Start Date";
        public const string Str_EndDate = "End Date";
        public const string Str_FiscalYear = "Fiscal Year";
        public const string Str_ApplyEscalation = "Apply Escalation";
        public const string Str_OutputYear = "Output Year";
        public const string Str_ActivityMultiplier = "Activity Multiplier";
        public const string WksheetName_Settings = "Settings";
        public const string WksheetName_ProjectProperties = "ProjectProperties";
        public const string Str_TimeWorkedUnit_HoursPerWeek = "Hours Per Week";
        public const string Str_TimeWorkedUint_HoursPerYear = "Hours Per Year";
    }
}
