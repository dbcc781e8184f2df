/*
 * Looks up the native name and description of a configuration function chosen by the
 * ConfigFunction enum.
 */
using WeldeMex.Aceit.AcesFile;

namespace WeldeMex.Aceit.AceEngine
{
    public class ConfigFunctions
    {
        unsafe public static string GetFunctionName(ConfigFunction Function)
        {
            // The enum is cast by number to TConfigFunctionList.TConfigFunction, and the returned
            // null-terminated native text is copied into a managed string.
            return new string(TConfigFunctionList.TConfigFunction_GetName((TConfigFunctionList.TConfigFunction)Function));
        }

        unsafe public static string GetFunctionDescription(ConfigFunction Function)
        {
            return new string(TConfigFunctionList.TConfigFunction_GetDescription((TConfigFunctionList.TConfigFunction)Function));
        }

        /// <summary>
        /// Numbers must match the native TConfigFunction values; 15 and 16 are skipped.
        /// </summary>
        public enum ConfigFunction
        {
            Unknow = 0,
            BaseYear = 1,
            Units = 2,
            UnitFactor = 3,
            Curency = 4,
            RiskIter = 5,
            RiskConf = 6,
            RiskAlloc = 7,
            RiskActGroup = 8,
            FYFirst = 9,
            FYLast = 10,
            SystemInf = 11,
            CustomInf = 12,
            CalcTime = 13,
            CalcDate = 14,
            SessionName = 17,
            SessionPath = 18,
            SessionTime = 19,
            SessionDate = 20,
            Case = 21,
            PVProjectYear = 22,
            PVPeriodOfAnalysis = 23,
            PVDiscountRate = 24,
            PVDiscountMethod = 25,
        }

    }
}
