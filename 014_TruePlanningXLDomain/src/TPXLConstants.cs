using System;

namespace TruePlanningXLDomain
{
    /// <summary>
    /// Contains constants used by the True Planning software.
    /// </summary>
    public class TPXLConstants
    {
        // INPUTS:
        /// <summary>
        /// Inputs will have units. Appended to an Input heading cell, makes a column
        /// with the units for that input value.
        ///
        /// Example: A Cost Object has Size and NewSize metrics without a associated input header in Row1.
        /// </summary>
        public const String UnitsStr = ".Unit";
        /// <summary>
        /// The leading space and dash are part of the value, so "Labor" plus this gives "Labor -
        /// Temporal".
        /// </summary>
        public const String InputTemporalDecoration = " - Temporal";

        /// <summary>
        /// "Temporal" is also the start of "Temporal Input", so a prefix or contains test on
        /// "Temporal" matches both type names.
        /// </summary>
        public const String InputTypeTemporal = "Temporal";
        public const String InputTypeInput = "Input";
        public const String InputTypeTemporalInput = "Temporal Input";
        public const String InputTypeMetric = "Metric";
        /// <summary>
        /// "Unit" has no leading dot, unlike UnitsStr (".Unit"), so the two do not match each
        /// other.
        /// </summary>
        public const String InputTypeUnit = "Unit";

        /// <summary>
        /// String constant used to match on "Activities" colunm header.
        /// If this column header exists, then there will be resources and phases columns.
        /// </summary>
        public const String ActivityHeader = "Activities";
        /// <summary>
        /// String constant used to match on "Resources" colunm header.
        /// </summary>
        public const String ResourceHeader = "Resources";

        /// <summary>
        /// String constant used to match on "Estimated Cost" colunm header.
        /// </summary>
        public const String EstimatedCost = "Estimated Cost";
        /// <summary>
        /// String constant used to match on "Labor Requirement" column header.
        /// </summary>
        public const String LaborReq = "Labor Requirement";
        /// <summary>
        /// String constant used to match on "Start Date" column header.
        /// </summary>
        public const String StartDate = "Start Date";
        /// <summary>
        /// String constant used to match on "End Date" column header.
        /// </summary>
        public const String EndDate = "End Date";
        /// <summary>
        /// String constant used to match on "Calculated Start Date" column header.
        /// </summary>
        public const String CalcStartDate = "Calculated Start Date";
        /// <summary>
        /// String constant used to match on "Calculated End Date" column header.
        /// </summary>
        public const String CalcEndDate = "Calculated End Date";
        /// <summary>
        /// String constant used to match on "Phase" column header.
        /// </summary>
        public const String Phase = "Phase";
        /// <summary>
        /// String constant used to match on "Resource Type" column header.
        /// </summary>
        public const String ResType = "Resource Type";
        /// <summary>
        /// String constant used to match on "Activity Name" column header.
        /// </summary>
        public const String ActivityNameHeader = "Activity Name";

        /// <summary>
        /// Used to find calculator columns.
        /// </summary>
        public const String CalculatorType = "Calculator";
    }
}
