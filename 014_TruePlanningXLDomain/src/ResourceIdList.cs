namespace TruePlanningXLDomain
{
    /// <summary>
    /// Keys for looking up display strings. Every value repeats its field name exactly; the
    /// summaries show the text a key stands for, where it has one.
    /// </summary>
    public class ResourceIdList
    {
        /// <summary>
        /// Cost Object Definition
        /// </summary>
        public const string    XLHeader_CostObjectType = "XLHeader_CostObjectType";
        /// <summary>
        /// Order
        /// </summary>
        public const string  XLHeader_Order = "XLHeader_Order";
        /// <summary>
        /// Level
        /// </summary>
        public const string  XLHeader_Level = "XLHeader_Level";
        /// <summary>
        /// Cost Object Name
        /// </summary>
        public const string    XLHeader_COName = "XLHeader_COName";
        /// <summary>
        /// WorkSheet Set
        /// </summary>
        public const string    XLHeader_WorksheetSetName = "XLHeader_WorksheetSetName";
        /// <summary>
        /// Do Not Touch.
        /// The resource value should be a valid Excel Tab Name.
        /// Value exceeds Excel Cell Size.
        /// The value of a Resource ID cannot be null.
        /// </summary>
        public const string    Err_ResourceValueNotFound = "Err_ResourceValueNotFound";
        /// <summary>
        /// Excel input file is missing required columns of data. [0]
        /// </summary>
        public const string    Err_RequiredInputColumnsNotFound = "Err_RequiredInputColumnsNotFound";
        /// <summary>
        /// Project has no calibration data entered. Use True Planning UI to enter calibration data.
        /// </summary>
        public const string    Err_NoCalibrationHeaders = "Err_NoCalibrationHeaders";
        /// <summary>
        /// TruePlanning object not instantiated.
        /// </summary>
        public const string    Err_TruePlanningObjectNotInstantiated = "Err_TruePlanningObjectNotInstantiated";
        /// <summary>
        /// Install TruePlanning software locally, or abandon import.
        /// </summary>
        public const string    Err_NoInstalledVersionOfTP = "Err_NoInstalledVersionOfTP";
        /// <summary>
        /// No data to show. Run calculations in TP for: [0]
        /// </summary>
        public const string    Err_NotEnoughDataToOpenSheet = "Err_NotEnoughDataToOpenSheet";
        /// <summary>
        /// Cannot save Excel inputs to a project that is not open.
        /// </summary>
        public const string    Err_TruePlanningProjectNotOpen = "Err_TruePlanningProjectNotOpen";
        /// <summary>
        /// Cannot create TruePlanning inputs.
        /// Please setup calibration in Preferences.
        /// </summary>
        public const string    Err_SetupCalibrationInPreferences = "Err_SetupCalibrationInPreferences";
        /// <summary>
        /// These two calibration keys have no summary text here. Their values still repeat the
        /// field name, like every other key.
        /// </summary>
        public const string    Err_Calibration_CalibrationInputNotSelected = "Err_Calibration_CalibrationInputNotSelected";
        public const string    Err_Calibration_CalibrationMetricNotSelected = "Err_Calibration_CalibrationMetricNotSelected";
        /// <summary>
        /// Project is from an older version of TruePlanning. Use <SaveAs> to upgrade project, and restart operation.
        /// </summary>
        public const string    Err_ProjectFromOlderVersionUseSaveAs = "Err_ProjectFromOlderVersionUseSaveAs";
        /// <summary>
        /// Cannot create XL sheet.
        ///
        /// No selection was made of <Input> and <Metrics> as both are empty.
        /// Choose at least one input and /or one metric.
        /// </summary>
        public const string    Err_NoSelectedInpMet = "Err_NoSelectedInpMet";
        /// <summary>
        /// No data imported.
        ///
        /// Check that the calculator input values are within permissible range.
        /// </summary>
        public const string    Err_CalculatorValidationFailed = "Err_CalculatorValidationFailed";
        /// <summary>
        /// Update cost objects in the Sheet with updated change log values.
        /// </summary>
        public const string    Question_UpdateSheet = "Question_UpdateSheet";
        /// <summary>
        /// Detail Level
        /// </summary>
        public const string    Calc_Detail_Detail = "Calc_Detail_Detail";
        /// <summary>
        /// Calculate Precision
        /// </summary>
        public const string    Calc_Detail_Precision = "Calc_Detail_Precision";
        /// <summary>
        /// System Folder
        /// </summary>
        public const string    CO_SystemFolder = "CO_SystemFolder";
        /// <summary>
        /// Assembly
        /// </summary>
        public const string    CO_Assembly = "CO_Assembly";

    }
}
