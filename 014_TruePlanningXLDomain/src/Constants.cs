/*
 * Collects the fixed strings the domain code works with: sheet identifiers, column headers and
 * their JSON key counterparts, Excel command names, calibration labels and messages, registry
 * paths and file names, form button text, and TruePlanning input and option names. Everything
 * except ValidationIgnoreList is a public const string, so it is read through the type, as
 * Constants.Delimiter, and can serve as a switch case label. A const value is copied into each
 * assembly that reads it when that assembly is built, so changing a value means rebuilding its
 * readers. Comparing with == is ordinal and case-sensitive, so the spacing and case of each value
 * matter.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace TruePlanningXLDomain
{
    /// <summary>
    /// The class is not static, so it can be instantiated; an instance is only needed to reach
    /// ValidationIgnoreList, which belongs to each instance.
    /// </summary>
    public class Constants
    {
        /// <summary>
        /// Sheet identifiers are display strings with spaces; SheetIdCostObject has the same value
        /// as FindingsSheetName, so code that matches on the text cannot tell the two apart.
        /// </summary>
        public const string SheetIdCostObject = "Cost Objects";
        public const string SheetIdProjectProperties = "Project Properties";
        public const string SheetIdWorksheetSets = "Worksheet Sets";
        public const string SheetIdEscalations = "Escalations";
        public const string SheetIdScheduleData = "Schedule Data";
        public const string SheetIdActivities = "Activities";
        public const string SheetIdResources = "Resources";
        public const string SheetIdUncertaintyData = "Uncertainty Data";
        public const string SheetIdPivotTable = "Pivot Table Data";
        public const string SheetIdAttributes = "Attributes";
        /// <summary>
        /// This value includes the TPXL prefix and a spaced dash, and a match needs both.
        /// </summary>
        public const string SheetIdNotes = "TPXL - Notes";
        public const string SheetIdTemporalCO = "Temporal Cost Object";
        public const string SheetIdCalculator = "Calculator";
        public const string SheetIdWizard = "Wizard";

        /// <summary>
        /// InputDiffSheetName holds the same text, so either constant matches this sheet.
        /// </summary>
        public const string SheetIdInputDiff = "Input Diff";
        /// <summary>
        /// Values and units come in pairs, once for the entered inputs and once for the defaults.
        /// </summary>
        public const string SheetIdInputValues = "Input Values";
        public const string SheetIdInputUnits = "Input Units";
        public const string SheetIdDefaultValues = "Default Values";
        public const string SheetIdDefaultUnits = "Default Units";

        public const string SheetIdMCOptimizerData = "MC Optimizer Data";

        /// <summary>
        /// Both chart identifiers end in " - Chart", with a space on each side of the dash.
        /// </summary>
        public const string SheetIdTotalCostChart = "Total Cost - Chart";
        public const string SheetIdCostEffectivenessChart = "Cost Effectiveness - Chart";

        /// <summary>
        /// PBSSheetName is all capitals; with ==, a sheet named "pbs" would not match.
        /// </summary>
        public const string PBSSheetName = "PBS";
        public const string ReportSheetName = "Report";
        public const string FindingsSheetName = "Cost Objects";
        public const string InputDiffSheetName = "Input Diff";

        /// <summary>
        /// Multi-character separator: "Hardware Component~!~Equipment Type" split with the
        /// string-separator overload of Split gives "Hardware Component" and "Equipment Type",
        /// while splitting on the char '~' would give "Hardware Component", "!" and "Equipment
        /// Type".
        /// </summary>
        public const string Delimiter = "~!~";
        /// <summary>
        /// A single period, so a name that has periods of its own, such as "a.b.c", gives three
        /// parts when split on it.
        /// </summary>
        public const string CalculatorNameDelimiter = ".";

        /// <summary>
        /// Two capital letters; "na" or "N/A" are different strings.
        /// </summary>
        public const string NotApplicable = "NA";

        /// <summary>
        /// These are bare file names with no directory part; Path.Combine(dir, inputFileName), for
        /// example, gives dir\InputList.txt.
        /// </summary>
        public const string inputFileName = "InputList.txt";
        public const string metricFileName = "MetricList.txt";

        public const string preferenceFile = "TPExcelSolPrefs.txt";
        /// <summary>
        /// In a regular literal each doubled backslash stands for one character, so the value is
        /// Software\PRICE Systems.
        /// </summary>
        public const string RegPRICESubKey = "Software\\PRICE Systems";
        /// <summary>
        /// Wow6432Node is the key under which Windows keeps the 32-bit registry view on 64-bit
        /// systems, and this path names that view directly.
        /// </summary>
        public const string RegPRICESubKeyWow = "Software\\Wow6432Node\\PRICE Systems";
        public const string RegTPInstallDirKeyName = "InstallDir";

        /// <summary>
        /// Also a bare file name, like the list and preference files above.
        /// </summary>
        public const string LogFile = "TruePlanningXLLog.txt";
    
        /// <summary>
        /// The _16_2 ending also appears in RegVersionTP2016_2, RegPathToAddin and
        /// RegBridge_AddInName, so moving to another release touches each of these strings.
        /// </summary>
        public const string TPMidAppExeName = "TPMidApp_16_2.exe";


        public const string RegVersionTP2016_1 = "TruePlanning_16_2";
        public const string RegVersionTP2016_2 = "TruePlanning_16_2";

        /// <summary>
        /// Uppercase and compared as written: "close" would not equal it under ==.
        /// </summary>
        public const string ClosePipeCommand = "CLOSE";

        /// <summary>
        /// AboutMsg and currentProject end in ": ", so text appended directly reads as a label
        /// followed by its value.
        /// </summary>
        public const string AboutMsg = "TruePlanningXL Version: ";
        public const string currentProject = "Current Project: ";
        /// <summary>
        /// List entries that are not inputs or metrics; an input actually named "Blank" would
        /// compare equal to InputMetricSelectionBlank.
        /// </summary>
        public const string InputMetricSelectionBlank = "Blank";
        public const string InputMetricSelectionAddInpMet = "Add Input or Metric";


        public const string CatalogHeader = "Catalog";
        /// <summary>
        /// CostObjectHeader is singular and differs by one letter from the "Cost Objects" sheet
        /// identifier, so the two never compare equal.
        /// </summary>
        public const string CostObjectHeader = "Cost Object";

        public const string DisabledButtonToolTip = "Open or create a workbook to enable.";

        /// <summary>
        /// Registry path under Excel's Addins key; Office add-in registrations keep the deployment
        /// manifest location in a value named Manifest, as RegKeyIdToAddin gives, and
        /// RegBridge_AddInName ends in .vsto to match.
        /// </summary>
        public const string RegPathToAddin = "SOFTWARE\\Microsoft\\Office\\Excel\\Addins\\TruePlanningXLAddin_16_2";
        public const string RegKeyIdToAddin = "Manifest";

        public const string DefaultPath = "c:\\untitled.tpprj";

        /// <summary>
        /// A JSON file name, bare like the other file names.
        /// </summary>
        public const string MasterInputVisFileName = "MasterList.json";
        public const string TPAppDataRegKey = "AppDataPath";
        /// <summary>
        /// TPRegCUHive and TPTopRegPath keep hive and key apart with no separator, while
        /// RegBridge_RegCU already ends in a backslash, so RegBridge_RegCU + TPTopRegPath gives
        /// HKEY_CURRENT_USER\SOFTWARE\PRICE Systems. The registry ignores case in key names, but ==
        /// does not, so "SOFTWARE" here and "Software" in RegPRICESubKey are different strings.
        /// </summary>
        public const string TPTopRegPath = "SOFTWARE\\PRICE Systems";
        public const string TPRegCUHive = "HKEY_CURRENT_USER";
        public const string TPXLAppDataSubDir = "TPXL";

        public const string RegNoVal = "NoVal";

        /// <summary>
        /// camelCase, like the other Json constants.
        /// </summary>
        public const string JsonInputDiffData = "inputDiffData";

        #region ---------------InputDiff Sheet Headers and TPXLCalculator Names---------------

        /// <summary>
        /// Each header here has a camelCase JSON key below: "Cost Object Name" pairs with
        /// costObjectName, "Default Value" with defaultValue, and so on for all seven; the JSON set
        /// adds row and costObjectType, which have no header. "Cost Object Name" is also the text
        /// of TPGridOptionsCreateProjHeader_CompId and AC_CostObjectHeader.
        /// </summary>
        public const string InputDiffCostObjectName = "Cost Object Name";
        public const string InputName = "Input Name";
        public const string DefaultValue = "Default Value";
        public const string DefaultUnits = "Default Units";
        /// <summary>
        /// UncertaintyValue holds the same text.
        /// </summary>
        public const string Value = "Value";
        public const string Units = "Units";
        public const string Notes = "Notes";

        /// <summary>
        /// The keys start in lowercase and capitalise later words, so under ordinal comparison a
        /// key written "CostObjectName" would not match.
        /// </summary>
        public const string JsonRow = "row";
        public const string JsonCostObjectName = "costObjectName";
        public const string JsonCostObjectType = "costObjectType";
        public const string JsonInputName = "inputName";
        public const string JsonDefaultValue = "defaultValue";
        public const string JsonDefaultUnits = "defaultUnits";
        public const string JsonValue = "value";
        public const string JsonUnits = "units";
        public const string JsonNotes = "notes";

        #endregion

        #region ---------------PBS Sheet Headers and OLE names---------------
        /// <summary>
        /// CostObjectName is just "Name", the same text as TPGridOptionsCreateProjHeader_Name and
        /// AC_NameHeader.
        /// </summary>
        public const string Order = "Order";
            public const string Level = "Level";
            public const string CostObjectName = "Name";
            public const string CostObjectDefName = "Cost Object Type";
            /// <summary>
            /// A brace pair: "{" + text + "}" gives "{text}". In a string.Format pattern these
            /// characters mark placeholders, and there they must be written as {{ and }}.
            /// </summary>
            public const string UnitOpen = "{";
            public const string UnitClose = "}";
        #endregion

            /// <summary>
            /// Link and LinkPath share a prefix, so StartsWith(Link) matches both; only equality
            /// tells them apart.
            /// </summary>
            public const string Link = "Link";
            public const string LinkPath = "LinkPath";
            public const string Include = "Include";
            public const string SkipRun = "SkipRun";


            /// <summary>
            /// UnitValue is "Unit", singular, while the Units header is "Units".
            /// </summary>
            public const string MetricId = "Metric";
            public const string OutputId = "Output";
            public const string UnitValue = "Unit";

        #region --------Calibration Constants--------------
            /// <summary>
            /// Every calibration label below starts with this word, so StartsWith(CalibrationId)
            /// matches each of them, CalibrationNotRun included.
            /// </summary>
            public const string CalibrationId = "Calibration";

            public const string CalibrationTarget = "Calibration Target";
            public const string CalibrationInputA = "Calibration Input A";
            public const string CalibrationInputB = "Calibration Input B";
            public const string CalibrationFinalValue = "Calibration Value";
            /// <summary>
            /// These labels use the same words as CalibrationData's CalibrationTolerance and
            /// CalibrationMaxTries properties, whose constructor defaults are 0.01 and 100.
            /// </summary>
            public const string CalibrationTolerance = "Calibration Tolerance";
            public const string CalibrationMaxTries = "Calibration Max Tries";
            public const string CalibrationResults = "Calibration Results";
            public const string CalibrationComplete = "Calibration Complete";
            public const string CalibrationNotRun = "Calibration Not Run";

            /// <summary>
            /// Success is the short "OK", and the zero-target message starts with "Failed", so
            /// StartsWith(CalibrationFail) matches both the plain and the detailed failure.
            /// </summary>
            public const string CalibrationSuccess = "OK";
            public const string CalibrationFail = "Failed";
            /// <summary>
            /// "Greater than zero" rules out a target of exactly 0 as well as negative ones.
            /// </summary>
            public const string CalibrationFailTargetValueZero = "Failed: target value must be greater than zero";
            public const string CalibrationStarted = "Calibration Started";
            
            /// <summary>
            /// The four DoubleCalib values name a cost object type, two inputs and a metric;
            /// "Hardware Component" also heads the first ValidationIgnoreList entry, and "Estimated
            /// Cost" equals AC_EstimatedCostHeader.
            /// </summary>
            public const string DoubleCalibCOTarget = "Hardware Component";
            /// <summary>
            /// These input names lack the "Calibration"/"Calibrated" start of
            /// calibrationManufacturingComplexity and
            /// calibratedManufacturingComplexityforElectronics, so == never treats them as the same
            /// input.
            /// </summary>
            public const string DoubleCalibInputTargetA = "Manufacturing Complexity for Structure";
            public const string DoubleCalibInputTargetB = "Manufacturing Complexity for Electronics";
            public const string DoubleCalibTargetMetric = "Estimated Cost";

            /// <summary>
            /// This value repeats its own identifier, like the ExcelCmd values, rather than display
            /// text.
            /// </summary>
            public const string DoubleCalibSetupValid = "DoubleCalibSetupValid";

            /// <summary>
            /// The same text as opSpec in the input-name region.
            /// </summary>
            public const string DoubleCalibOpSpec = "Operating Specification";
            public const string DoubleCalibWS = "Weight of Structure";
            public const string DOubleCalibWE = "Weight of Electronics";

        #endregion
            /// <summary>
            /// Most ExcelCmd values repeat the constant's own identifier, so a command string seen
            /// at run time maps straight back to its constant.
            /// </summary>
            public const string ExcelCmd_ReformatSheetWithHeaders = "ExcelCmd_ReformatSheetWithHeaders";
            public const string ExcelCmd_ReformatSheetWithHeadersBySheetName = "ExcelCmd_ReformatSheetWithHeadersBySheetName";
            public const string ExcelCmd_FillSheetFromTPData = "ExcelCmd_FillSheetFromTPData";
            public const string ExcelCmd_DumpDataToFile = "ExcelCmd_DumpDataToFile";
            public const string ExcelCmd_GetDataFromSheet = "ExcelCmd_GetDataFromSheet";          // replaces "ReadPBS"
            public const string ExcelCmd_GetTPFileName = "ExcelCmd_GetTPFileName";
            public const string ExcelCmd_GetDataFromSheetNoHeaders = "ExcelCmd_GetDataFromSheetNoHeaders";
            public const string ExcelCmd_GetHeadersFromSheet = "ExcelCmd_GetHeadersFromSheet";
            public const string ExcelCmd_UpdateSingleColumn = "ExcelCmd_UpdateSingleColumn";
            public const string ExcelCmd_GetSingleColumn = "ExcelCmd_GetSingleColumn";
            public const string ExcelCmd_GetSingleColumnRowCnt = "ExcelCmd_GetSingleColumnRowCnt";
            public const string ExcelCmd_AppendColumns = "ExcelCmd_AppendColumns";
            public const string ExcelCmd_ReplaceOrAppendColumnByHeader = "ExcelCmd_ReplaceOrAppendColumnByHeader";
            public const string ExcelCmd_CheckForSheet = "ExcelCmd_CheckForSheet";
            /// <summary>
            /// This value lacks the identifier's WithId ending, so a string built from the
            /// identifier would not match it.
            /// </summary>
            public const string ExcelCmd_GetHeadersFromAllSheetsWithId = "ExcelCmd_GetHeadersFromAllSheets";
            public const string ExcelCmd_GetAllSheetInfo = "ExcelCmd_GetAllSheetInfo";
            public const string ExcelCmd_SetExcelScreenUpdating = "ExcelCmd_SetExcelScreenUpdating";
            public const string ExcelCmd_CreateTemporalSheetIfNeeded = "ExcelCmd_CreateTemporalSheetIfNeeded";
            public const string ExcelCmd_NameCells = "ExcelCmd_NameCells";
            public const string ExcelCmd_GetModelCenterTPFileName = "ExcelCmd_GetModelCenterTPFileName";
            public const string ExcelCmd_FillTemporalSheetWithData = "ExcelCmd_FillTemporalSheetWithData";
            public const string ExcelCmd_GetHeadersFromTemporalSheetsWithId = "ExcelCmd_GetHeadersFromTemporalSheetsWithId";
            public const string ExcelCmd_GetDataFromSheetBySheetName = "ExcelCmd_GetDataFromSheetBySheetName";
            public const string ExcelCmd_GetTemporalSheetDataByInputName = "ExcelCmd_GetTemporalSheetDataByInputName";
            public const string ExcelCmd_SetSelectedSheet = "ExcelCmd_SetSelectedSheet";
            public const string ExcelCmd_GetCurrentlySelectedSheet = "ExcelCmd_GetCurrentlySelectedSheet";
            public const string ExcelCmd_GetListOfExistingSheets = "ExcelCmd_GetListOfExistingSheets";
            public const string ExcelCmd_SelectSheetNameBySheetId = "ExcelCmd_SelectSheetNameBySheetId";
            /// <summary>
            /// The InvariantCulture command differs from this one only by that suffix, so
            /// StartsWith on this value matches both.
            /// </summary>
            public const string ExcelCmd_FillSheetWithDataNoFormattingClear = "ExcelCmd_FillSheetWithDataNoFormattingClear";
            public const string ExcelCmd_FillSheetWithDataNoFormattingClearInvariantCulture = "ExcelCmd_FillSheetWithDataNoFormattingClearInvariantCulture";
            public const string ExcelCmd_CreateCalculatorSheetIfNeeded = "ExcelCmd_CreateCalculatorSheetIfNeeded";
            public const string ExcelCmd_FillCalculatorSheetWithData = "ExcelCmd_FillCalculatorSheetWithData";
            public const string ExcelCmd_GetHeadersFromCalculatorSheetsWithId = "ExcelCmd_GetHeadersFromCalculatorSheetsWithId";
            public const string ExcelCmd_CopyAndInsertColumn = "ExcelCmd_CopyAndInsertColumn";
            public const string ExcelCmd_AddColumn = "ExcelCmd_AddColumn";
            public const string ExcelCmd_DeleteColumn = "ExcelCmd_DeleteColumn";
            public const string ExcelCmd_UpdateSingleCell = "ExcelCmd_UpdateSingleCell";
            /// <summary>
            /// The value ends in a space and equals only strings that keep that trailing space.
            /// </summary>
            public const string ExcelCmd_GetHeadersFromSheetBySheetName = "ExcelCmd_GetHeadersFromSheetBySheetName ";
            public const string ExcelCmd_AddCalibrationFailedFormatting = "ExcelCmd_AddCalibrationFailedFormatting";
            public const string ExcelCmd_CreateMCOptimizationCharts = "ExcelCmd_CreateMCOptimizationCharts";
            public const string ExcelCmd_ClearSheet = "ExcelCmd_ClearSheet";
            public const string ExcelCmd_GetDecimalSeparator = "ExcelCmd_GetDecimalSeparator";

            public const string ExcelCmd_FormatCell = "ExcelCmd_FormatCell";

            public const string ExcelCmd_GetReport = "ExcelCmd_GetReport";

        #region ---------------TPGrid header constants used in CreateProject---------------
            /// <summary>
            /// The CompId header is the text "Cost Object Name"; Indent and Name repeat
            /// AC_IndentHeader and AC_NameHeader.
            /// </summary>
            public const string TPGridOptionsCreateProjHeader_CompId = "Cost Object Name";
            public const string TPGridOptionsCreateProjHeader_Indent = "Indent";
            public const string TPGridOptionsCreateProjHeader_Name = "Name";
        #endregion

        #region ---------------Temporal Sheet Constants---------------
            /// <summary>
            /// The same text as AC_StartDateHeader.
            /// </summary>
            public const string TemporalStartDateHeader = "Start Date";
            /// <summary>
            /// The Month and Year headers end in a space, so appending a number gives, for example,
            /// "Month 1" or "Year 2"; trimming the constant would lose that space.
            /// </summary>
            public const string TemporalMonthHeader = "Month ";
            public const string TemporalYearHeader = "Year ";
            public const string TemporalYearlyValue = "Yearly";

            /// <summary>
            /// Begins with an underscore and holds no spaces; Excel defined names can't contain
            /// spaces, so a name built with it stays valid only if its base has none.
            /// </summary>
            public const string CellNameAppendage = "_TPXL";
        #endregion

            public const string CostObjectNotesHeader = "Cost Object Notes";

        #region ---------------SaveAs Status Return Constants---------------
        //Used by UICtrl.DetermineTPXLProjectSaveAsStatus
        public const string ExcelProjectSame = "ExcelProjectSame";
        /// <summary>
        /// Each value carries its group, Excel project or project file, and its result, Same,
        /// Different or None, so one string tells both which comparison was made and how it came
        /// out.
        /// </summary>
        public const string ExcelProjectDifferent = "ExcelProjectDiferent";
        public const string ExcelProjectNone = "ExcelProjectNone";
        public const string ProjectFileSame = "ProjectFileSame";
        public const string ProjectFileDifferent = "ProjectFileDifferent";
        public const string ProjectFileNone = "ProjectFileNone";
        #endregion

        public const string ProjectNameNoneOpen = "No Project Open";

        #region ---------------Project Dirty Form Button Text---------------
        //Used by ProjectDirty form
        public const string ProjectDirtySave = "Save";
        /// <summary>
        /// "SaveAs" has no space. ProjectDirtyIgnore and IgnoreBeforeSave both read "Discard", so
        /// the text alone doesn't tell which form a click came from.
        /// </summary>
        public const string ProjectDirtySaveAs = "SaveAs";
        public const string ProjectDirtyIgnore = "Discard";
        public const string ProjectDirtyCancel = "Cancel";
        #endregion
        #region ---------------BeforeSaveAs Form Button Text---------------
        //Used by BeforeSaveAs form
        public const string CalcBeforeSave = "Calculate";
        public const string IgnoreBeforeSave = "Discard";

        #endregion

            /// <summary>
            /// Several AC headers repeat text held elsewhere in this class: Indent, Name, Cost
            /// Object Name, Estimated Cost and Start Date.
            /// </summary>
            public const string AC_IndentHeader = "Indent";
            public const string AC_RowHeader = "Row";
            public const string AC_NameHeader = "Name";
            public const string AC_CostObjectHeader = "Cost Object Name";
            public const string AC_ActivityNameHeader = "Activity Name";
            public const string AC_ActivityDefNameHeader = "Activity Definition Name";
            public const string AC_ActivityTypeHeader = "Activity Type";
            public const string AC_ResourceNameHeader = "Resource Header";
            public const string AC_ResourceDefNameHeader = "Resource Definition Name";
            public const string AC_ResourceTypeHeader = "Resource Type";
            public const string AC_EstimatedCostHeader = "Estimated Cost";
            public const string AC_LaborRequirementHeader = "Labor Requirement";
            public const string AC_StartDateHeader = "Start Date";
            public const string AC_EndDateHeader = "End Date";
            /// <summary>
            /// The calculated dates put "Calculated " before the plain date headers, so
            /// EndsWith("End Date") matches both end-date headers.
            /// </summary>
            public const string AC_CalcStartDateHeader = "Calculated Start Date";
            public const string AC_CalcEndDateHeader = "Calculated End Date";

        #region =========Registry Bridge items=========

        //  These items are moved from the RegistryBridge class
        public const string RegBridge_TruePlanningName = "TruePlanning";
        /// <summary>
        /// A single backslash, the registry path separator; RegBridge_RegCU already ends in one.
        /// </summary>
        public const string RegBridge_PathSeparator = "\\";
        public const string RegBridge_RegCU = "HKEY_CURRENT_USER\\";
        /// <summary>
        /// The file name of the add-in's VSTO manifest, with the same _16_2 suffix as
        /// RegPathToAddin.
        /// </summary>
        public const string RegBridge_AddInName = "TruePlanningXLAddin_16_2.vsto";
        /// <summary>
        /// A complete message with no placeholders, so nothing is formatted into it.
        /// </summary>
        public const string RegBridge_NoAppDataErr = "RegBridge.GetTPAppDataDirectory - Could not get AppData directory from environment class or curTPVersion is null";
        /// <summary>
        /// A verbatim literal keeps the single backslash as written, giving Client\TruePlanner,
        /// where a regular literal would need \\.
        /// </summary>
        public const string RegBridge_TPClientTruePlannerKey = @"Client\TruePlanner";
        public const string RegBridge_DefaultCountryKey = "DefaultCountry";
        public const string RegBridge_DefaultEscalationKey = "DefaultEscalation";

        #endregion


        #region ---------------Uncertainty Constants---------------
        /// <summary>
        /// UncertaintyValue is "Value", the same text as the Input Diff Value header.
        /// </summary>
        public const string UncertaintyInputName = "Input";
        public const string UncertaintyOptimistic = "Optimistic";
        public const string UncertaintyPessimistic = "Pessimistic";
        public const string UncertaintyValue = "Value";

        #endregion
        /// <summary>
        /// An instance field, not const or static: each new Constants() builds its own list, and
        /// callers can add or remove entries. Its non-empty entries are either a cost object type
        /// alone or a type and an input name joined by Delimiter.
        /// </summary>
        public List<string> ValidationIgnoreList = new List<string>
        {
          "Hardware Component~!~Equipment Type",
          "Hardware COTS~!~Equipment Type",
          "Application Development Services New Projects~!~Development Application Type",
          "Application Development Services Operations",
          "Application Services New Projects",
          "Application Services Operations",
          "Infrastructure Services New Projects",
          "",
          "",
          "",
          "",
          "",
          "",
          "",
          ""
        };

        #region ---------------Input enums---------------

        /// <summary>
        /// Input names and option texts; some repeat other constants, as opSpec equals
        /// DoubleCalibOpSpec.
        /// </summary>
        public const string opSpec = "Operating Specification";

        public const string calibrationFactor = "Calibration Factor";

        public const string function = "Function";

        public const string equipmentType = "Equipment Type";

        public const string heritageStructure = "Heritage Structure";

        public const string material = "Material";

        public const string weightRange = "Weight Range";

        public const string MaintenanceConcept = "Maintenance Concept";

        public const string SelectAllowableMC = "Select Allowable Maintenance Concepts";

        public const string OptimalMC = "Optimal Maintenance Concept";

        public const string TotalCost = "Total Cost";

        public const string SystemOperationalReadiness = "System Operational Readiness";

        public const string techType = "Structural Technology Type";

        public const string techDetail = "Structural Technology Detail";

        public const string GraphiteComposites = "Graphite Composites";

        public const string MechAssemblies = "Other Mechanical Assemblies";

        public const string ShipStructures = "Ship Structures";

        public const string construction = "Construction";

        public const string primaryMaterial = "Primary Material";

        public const string numberOfParts = "Number of Parts";

        public const string machinabilityIndex = "Machinability Index";

        public const string calibrationManufacturingComplexity = "Calibration Manufacturing Complexity"; // CMC for structure

        public const string equipmentSubtype = "Equipment Subtype";

        public const string technology = "Technology";

        /// <summary>
        /// The question mark is part of the name and a match must include it.
        /// </summary>
        public const string platedThruHoles = "Plated Thru-holes?";

        public const string totalNumberofLayers = "Total Number of Layers";

        /// <summary>
        /// These names follow "group - scale" with a spaced dash: splitting "Digital - Very High
        /// Speed Integrated Circuits-Gate Array" on " - " gives two parts, since the inner hyphen
        /// has no spaces.
        /// </summary>
        public const string AudioDiscretes = "Analog Audio - Discretes";

        public const string AudioSmall = "Analog Audio - Small Scale Integrated Circuits";

        public const string AudioMedium = "Analog Audio - Medium Scale Integrated Circuits";

        public const string AudioLarge = "Analog Audio - Large Scale Integrated Circuits";

        public const string AudioVeryLarge = "Analog Audio - Very Large Scale Integrated Circuits";

        public const string AnalogDiscretes = "Analog RF/Video - Discretes";

        public const string AnalogSmall = "Analog RF/Video - Small Scale Integrated Circuits";

        public const string AnalogMedium = "Analog RF/Video - Medium Scale Integrated Circuits";

        public const string AnalogLarge = "Analog RF/Video - Large Scale Integrated Circuits";

        public const string DigitalDiscretes = "Digital - Discretes";

        public const string DigitalSmall = "Digital - Small Scale Integrated Circuits";

        public const string DigitalMedium = "Digital - Medium Scale Integrated Circuits";

        public const string DigitalLarge = "Digital - Large Scale Integrated Circuits";

        public const string DigitalVeryLarge = "Digital - Very Large Scale Integrated Circuits";

        public const string DigitalVeryHighGateArray = "Digital - Very High Speed Integrated Circuits-Gate Array";

        public const string DigitalVeryHighMemory = "Digital - Very High Speed Integrated Circuits-Memory";

        public const string DisplayDiscretes = "Display - Discretes";

        public const string DisplaySmall = "Display - Small Scale Integrated Circuits";

        public const string DisplayMedium = "Display - Medium Scale Integrated Circuits";

        public const string DisplayLarge = "Display - Large Scale Integrated Circuits";

        public const string DisplayVeryLarge = "Display - Very Large Scale Integrated Circuits";

        public const string DisplayVeryHighGateArray = "Display - Very High Speed Integrated Circuits-Gate Array";

        public const string DisplayVeryHighMemory = "Display - Very High Speed Integrated Circuits-Memory";

        /// <summary>
        /// "Display no CRT" begins with "Display", so StartsWith("Display") matches both display
        /// groups.
        /// </summary>
        public const string DisplaynoCRTDiscretes = "Display no CRT - Discretes";

        public const string DisplaynoCRTSmall = "Display no CRT - Small Scale Integrated Circuits";

        public const string DisplaynoCRTMedium = "Display no CRT - Medium Scale Integrated Circuits";

        public const string DisplaynoCRTLarge = "Display no CRT - Large Scale Integrated Circuits";

        public const string DisplaynoCRTVeryLarge = "Display no CRT - Very Large Scale Integrated Circuits";

        public const string DisplaynoCRTVeryHighGateArray = "Display no CRT - Very High Speed Integrated Circuits-Gate Array";

        public const string DisplaynoCRTVeryHighMemory = "Display no CRT - Very High Speed Integrated Circuits-Memory";

        public const string TransmitterDiscretes = "Transmitter - Discretes";

        public const string TransmitterSmall = "Transmitter - Small Scale Integrated Circuits";

        public const string TransmitterMedium = "Transmitter - Medium Scale Integrated Circuits";

        public const string TransmitterLarge = "Transmitter - Large Scale Integrated Circuits";

        public const string TransmitterVeryLarge = "Transmitter - Very Large Scale Integrated Circuits";

        /// <summary>
        /// The group name contains a slash, so splitting on '/' would cut "Power Supply/VLSI
        /// Memory" in two.
        /// </summary>
        public const string PowerSupplyDiscretes = "Power Supply/VLSI Memory - Discretes";

        public const string PowerSupplySmall = "Power Supply/VLSI Memory - Small Scale Integrated Circuits";

        public const string PowerSupplyMedium = "Power Supply/VLSI Memory - Medium Scale Integrated Circuits";

        public const string PowerSupplyLarge = "Power Supply/VLSI Memory - Large Scale Integrated Circuits";

        public const string PowerSupplyVeryLarge = "Power Supply/VLSI Memory - Very Large Scale Integrated Circuits";

        public const string QualityAdjustment = "Quality Adjustment";

        /// <summary>
        /// The whole sentence is the name, and a match needs it in full.
        /// </summary>
        public const string percentofSurfaceMountedDevices = "Percentage of Surface Mounted Devices that populate the board";

        public const string densityAdjustment = "Density Adjustment";

        public const string calibratedManufacturingComplexityforElectronics = "Calibrated Manufacturing Complexity for Electronics";

        public const string mode = "Mode";

        public const string platformType = "Platform Type";

        public const string hardwarePlatform = "Hardware Platform";

        public const string softwarePlatform = "Software Platform";

        public const string reliability = "Reliability";

        public const string portability = "Portability";

        public const string security = "Security";

        public const string documentation = "Documentation";

        public const string testing = "Testing";

        public const string standard = "Standard";

        /// <summary>
        /// The parentheses and the abbreviation inside them are part of the name.
        /// </summary>
        public const string designAssuranceLevel = "Design Assurance Level (DAL)";

        public const string softwareClassification = "Software Classification";

        public const string operatingEnvironment = "Operating Environment";

        public const string totalWeight = "Total Weight";

        public const string subsystemType = "Subsystem Type";

        public const string componentType = "Component Type";

        public const string allComponentTypes = "All Component Types";

        public const string platform = "Platform";

        public const string partsClass = "Parts Class";

        public const string componentInputs = "Component Inputs";

        public const string unitMass = "Unit Mass";

        public const string numberFlightUnits = "Number of Flight Units";

        public const string numberSpares = "Number of Spares";

        public const string numberPrototypes = "Number of Prototypes";

        public const string heritageElectronics = "Heritage Electronics";

        public const string advancedTechnologyDevelopment = "Advanced Technology Development";

        public const string softwareHeritage = "Software Heritage";

        public const string chemistry = "Chemistry";

        public const string type = "Type";

        public const string frequencyBand = "Frequency Band";

        public const string antenna = "Antenna";

        public const string materialType = "Material Type";

        public const string manufacturingFabricationProcess = "Manufacturing/Fabrication Process";

        public const string partGeometricComplexity = "Part Geometric Complexity";

        public const string numberOfLayers = "Number of Layers";

        #endregion
    }
}
