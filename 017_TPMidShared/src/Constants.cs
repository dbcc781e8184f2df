/*
 * Defines the shared string vocabulary used to build and read JSON messages: command names, result
 * codes, grid option keys, grid type identifiers, registry and file locations, and the JSON
 * property tags. Constants holds all of these except the JSON tags, which are in JsonTags. Every
 * member except InputsToIgnoreInValidation is a compile-time const, so code on either side of a
 * message matches against the exact string values.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace TPMidShared
{
    /// <summary>
    /// Const string values are copied into every assembly that references them when that assembly
    /// is compiled, so changing a value here takes effect elsewhere only after those assemblies are
    /// rebuilt.
    /// </summary>
    public class Constants
    {
        /// <summary>
        /// The command values are not named consistently: some drop the "Cmd" prefix (this one is
        /// "GetInputData"), and most others keep it. Matching code must use the exact value, not a
        /// value rebuilt from the constant's name.
        /// </summary>
        public const string CmdGetInputData = "GetInputData";
        public const string CmdGetAllInputHeaders = "GetAllInputHeaders";

        public const string CmdGetAllMetricHeaders = "GetAllMetricHeaders";
 
        public const string CmdGetInputSubset = "GetInputSubset";
        public const string CmdGetMetricData = "GetMetricData";
        public const string CmdGetMetricSubset = "GetMetricSubset";
        /// <summary>
        /// From here on, most command values repeat the constant name with its "Cmd" prefix, so
        /// "CmdGetWorksheetSetData" is sent as it stands.
        /// </summary>
        public const string CmdGetWorksheetSetData = "CmdGetWorksheetSetData";
        public const string CmdGetAttributeData = "CmdGetAttributeData";
        /// <summary>
        /// Same command as CmdGetAttributeData except for the suffix. These are two separate
        /// strings, so each needs its own match in any dispatch code.
        /// </summary>
        public const string CmdGetAttributeDataNoHeaders = "CmdGetAttributeDataNoHeaders";
        public const string CmdGetAllAttributeHeaders = "CmdGetAllAttributeHeaders";
        public const string CmdGetAllNoteHeaders = "CmdGetAllNoteHeaders";
        public const string CmdGetNotesData = "CmdGetNotesData";
        public const string CmdUpdateNoteData = "CmdUpdateNoteData";
        public const string CmdSaveAsProject = "CmdSaveAsProject";
        public const string CmdGetActResData = "CmdGetActResData";
        public const string CmdGetActResDataSubset = "CmdGetActResDataSubset";
        /// <summary>
        /// The value keeps the "SubSet" capitalization, unlike CmdGetActResDataSubset above. An
        /// ordinal comparison treats "Subset" and "SubSet" as different strings.
        /// </summary>
        public const string CmdSetActResDataSubSet = "CmdSetActResDataSubSet";
        public const string CmdGetCalcDefData = "CmdGetCalcDefData";
        public const string CmdGetCalculatorInputData = "CmdGetCalculatorInputData";
        public const string CmdGetCalculatorInputUnitsData = "CmdGetCalculatorInputUnitsData";
        public const string CmdGetCalculatorOutputData = "CmdGetCalculatorOutputData";
        public const string CmdGetCalculatorOutputUnitsData = "CmdGetCalculatorOutputUnitsData";
        public const string CmdUpdateCalculatorData = "CmdUpdateCalculatorData";
        public const string CmdUpdateCalculatorUnitsData = "CmdUpdateCalculatorUnitsData";
        public const string CmdGetPivotData = "CmdGetPivotData";
        public const string CmdGetEscData = "CmdGetEscData";
        public const string CmdGetDefaultCountryEscNames = "CmdGetDefaultCountryEscNames";
        public const string CmdSetDefaultCountryEscNames = "CmdSetDefaultCountryEscNames";
        public const string CmdGetProjectPropertyData = "CmdGetProjectPropertyData";
        public const string CmdGetUncertaintyData = "CmdGetUncertaintyData";
        public const string CmdGetActivityData = "CmdGetActivityData";
        public const string CmdGetResourceData = "CmdGetResourceData";
        public const string CmdGetInputSubsetUnits = "CmdGetInputSubsetUnits";
        public const string CmdGetMetricSubsetUnits = "CmdGetMetricSubsetUnits";
        public const string CmdGetWizardData = "CmdGetWizardData";
        public const string CmdUpdateWizardData = "CmdUpdateWizardData";
        public const string CmdGetInputDiffData = "CmdGetInputDiffData";
        public const string CmdGetCostObjects = "CmdGetCostObjects";
        public const string CmdGetCalcInputDefinitionData = "CmdGetCalcInputDefinitionData";
        public const string CmdGetCOInputDefinitionData = "CmdGetCOInputDefinitionData";
        public const string CmdGetCOOutputDefinitionData = "CmdGetCOOutputDefinitionData";
        public const string CmdGetDataUnitConversions = "CmdGetDataUnitConversions";
        public const string CmdGetDataTypes = "CmdGetDataTypes";
        public const string CmdGetGlobalCVFactors = "CmdGetGlobalCVFactors";
        public const string CmdGetGlobalEscalations = "CmdGetGlobalEscalations";
        public const string CmdGetSelectionLists = "CmdGetSelectionLists";
        public const string CmdGetVisibleCalcInfo = "CmdGetVisibleCalcInfo";
        public const string CmdGetInputDiff = "CmdGetInputDiff";
        public const string CmdGetMCOptimizerData = "CmdGetMCOptimizerData";
        /// <summary>
        /// The value "CmdGetReport" is shorter than the constant name, so a receiver that matches
        /// on "CmdGetReportData" will not see this command.
        /// </summary>
        public const string CmdGetReportData = "CmdGetReport";
        public const string CmdGetReportNames = "CmdGetReportNames";
        
        
        /// <summary>
        /// This project and temporal group again leaves out the "Cmd" prefix in its values, as in
        /// "UpdateProject".
        /// </summary>
        public const string CmdUpdateProject = "UpdateProject";
        public const string CmdUpdateProjectTemporals = "UpdateProjectTemporals";
        public const string CmdGetProjectTemporals = "GetProjectTemporals";
        public const string CmdUpdateWorksheetSetData = "CmdUpdateWorksheetSetData";
        public const string CmdUpdateAttributeData = "CmdUpdateAttributeData";
        public const string CmdUpdateEscData = "CmdUpdateEscData";
        public const string CmdAddNewEsc = "CmdAddNewEsc";
        public const string CmdAddGlobalEsc = "CmdAddGlobalEsc";
        public const string CmdRemoveGlobalEsc = "CmdRemoveGlobalEsc";
        public const string CmdUpdateGlobalEsc = "CmdUpdateGlobalEsc";
        public const string CmdUpdateActivityData = "CmdUpdateActivityData";
        public const string CmdAddNewWorksheetSet = "CmdAddNewWorksheetSet";
        public const string CmdUpdateProjectPropertyData = "CmdUpdateProjectPropertyData";
        public const string CmdUpdateUncertaintyData = "CmdUpdateUncertaintyData";
        public const string CmdUpdateInputUnitData = "CmdUpdateInputUnitData";
 
        public const string CmdUpdateCalibrationData = "CmdUpdateCalibrationData";
        public const string CmdRunCalibrations = "CmdRunCalibrations";
  
       /// <summary>
       /// The lifecycle commands and the status words below share one string space, so a command
       /// field can hold "Success" or "Error" as well as an actual command.
       /// </summary>
       public const string CmdOpenProject = "OpenProject";
       public const string CmdSaveProject = "SaveProject";
       public const string CmdCalculateProject = "CalculateProject";
       public const string CmdCreateproject = "CreateProject";
       public const string CmdNoCommand = "NoCommand";
       /// <summary>
       /// Has the same value as Result_Success, and CmdError matches Result_Error, so a string
       /// comparison cannot tell whether "Success" or "Error" came from the Cmd or the Result
       /// constant.
       /// </summary>
       public const string CmdSuccess = "Success";
       public const string CmdError = "Error";
       /// <summary>
       /// This is the only all-uppercase command value. A case-sensitive match needs "CLOSE"
       /// exactly.
       /// </summary>
       public const string CmdClose = "CLOSE";
       public const string CmdBootstrap = "Bootstrap";

        public const string Result_Success = "Success";
       public const string Result_Error = "Error";

       /// <summary>
       /// Differs from TPGridOptionFeatureProjectTokenForFavorites only in the case of its first
       /// letter. Ordinal comparison keeps the two apart, but a case-insensitive dictionary or
       /// comparison would treat them as one key.
       /// </summary>
       public const string TPGridOptionFeatureProjectToken = "ProjectToken";
       public const string TPGridOptionFeatureProjectTokenForFavorites = "projectToken"; //need to separate the feature for favorites, used by UI
       public const string TPGridOptionFeatureProjectElementToken = "ProjectElementToken";
       public const string TPGridOptionApplicationSpaceToken = "ApplicationSpaceToken";
       public const string TPGridOptionGridName = "GridName";
       public const string TPGridOptionName = "Name";
       /// <summary>
       /// The Value, Units, Optimistic and Pessimistic option strings share the
       /// TPGridOptionGridName prefix in their constant names, but their values are short plain
       /// words.
       /// </summary>
       public const string TPGridOptionGridNameValue = "Value";
       public const string TPGridOptionGridNameUnit = "Units";
       public const string TPGridOptionGridNameOptimistic = "Optimistic";
       public const string TPGridOptionGridNamePessimistic = "Pessimistic";
       public const string TPGridOptionGridNameSelectionListId = "SelectionListId";
       /// <summary>
       /// The option key is "GetDefault", so the constant name and its value differ here.
       /// </summary>
       public const string TPGridOptionDefault = "GetDefault";
       public const string TPGridOptionLicensedOnly = "LicensedOnly";
       public const string TPGridOptionIncludeUnitsAndType = "IncludeUnitsAndType";
       /// <summary>
       /// The constant name says ShortNameList, but the key actually sent is "InputList".
       /// </summary>
       public const string TPGridOptionShortNameList = "InputList";
       public const string TPGridOptionFamilyName = "FamilyName";
       public const string TPGridOptionCatalogName = "CatalogName";
       public const string TPGridOptionCostObjectName = "CostObjectName";
       public const string TPGridOptionInputName = "InputName";
       public const string TPGridOptionCalculatorName = "CalculatorName";

       /// <summary>
       /// These three keys carry project default settings and are separate from the Default option
       /// above.
       /// </summary>
       public const string TPGridOptionValueDefaultCountry = "DefaultCountry";
       public const string TPGridOptionValueDefaultEscalation = "DefaultEscalation";
       public const string TPGridOptionValueDefaultPPPYear = "DefaultPPPYear";
       public const string TPGridOptionCatalogShortName = "CatalogShortName";

       /// <summary>
       /// This is the only option key that contains spaces. Code that splits or tokenizes keys on
       /// whitespace would break it into pieces.
       /// </summary>
       public const string TPGridOptionCostObjectUserName = "Cost Object User Name";
       /// <summary>
       /// The grid type values are class-style identifiers. The strings themselves are what gets
       /// compared, so they must stay exactly as written.
       /// </summary>
       public const string TPGridTypeInputs = "CProjectElementInputDataEngine";
       public const string TPGridTypeMetrics = "CProjectElementMetricDataEngine";
       public const string TPGridTypeAttributes = "CProjectElementAttributeDataEngine";
       public const string TPGridTypeWorksheetSet = "CWorksheetDataViewLogic";
       public const string TPGridTypeNotes = "CProjectElementNotesViewEngine";
       public const string TPGridTypeActRes = "CProjectElementActResDetailDataEngine";
       /// <summary>
       /// TPGridTypeActivityData has the same value as this constant. Because of that, the two
       /// cannot both be case labels in one switch, since C# rejects duplicate constant case
       /// labels.
       /// </summary>
       public const string TPGridTypeActivities = "CProjectElementActivityDataEngine";
       public const string TPGridTypeResources = "CProjectElementResourceDataEngine";
       public const string TPGridTypeGetCalcDefinition = "CProjectElementCalculatorDefinitionDataEngine";
       public const string TPGridTypeGetCalcInputs = "CProjectElementCalculatorInputDataEngine";
       public const string TPGridTypeGetCalcOutputs = "CProjectElementCalculatorOutputDataEngine";
       public const string TPGridTypeGetPivotData = "CProjectElementPivotTableDataEngine";
       public const string TPGridTypeEscalationData = "CProjectEscalationDataEngine";
       public const string TPGridTypeActivityData = "CProjectElementActivityDataEngine";
       public const string TPGridTypeGlobalEscalationData = "CGlobalEscalationDataEngine";
       /// <summary>
       /// Note the "GRid" capitalization in the constant name. References must use it as written.
       /// </summary>
       public const string TPGRidTypeProjectProperties = "CProjectDataEngine";
       public const string TPGridTypeWizardData = "CProjectElementWizardInputDataEngine";
       public const string TPGridTypeCostObjects = "CCostObjectDefinitionListEngine";
       /// <summary>
       /// This is an option key even though it sits among the grid type values.
       /// </summary>
       public const string TPGridOptionIncludeSystemFolder = "IncludeSystemFolder";
       public const string TPGridTypeCalcInputDefinition = "CCalculatorInputDefinitionListEngine";
       public const string TPGridTypeCOInputDefinitions = "CCostObjectInputDefinitionView";
       public const string TPGridTypeCOOutputDefinitions = "CCostObjectOutputDefinitionView";
       public const string TPGridTypeDataUnitConversions = "CDataUnitConversionView";
       public const string TPGridTypeDataTypes = "CDataTypeView";
       public const string TPGridTypeGlobalCVFactor = "CGlobalCVFactorView";
       public const string TPGridTypeGlobalEscalation = "CGlobalEscalationView";
       public const string TPGridTypeSelectionGridView = "CSelectionGridViewBuilder";
       public const string TPGridTypeCalculatorDynamicBehaviorView = "CCalculatorDynamicBehaviorView";
       public const string TPGridTypeCalibrationData = "CProjectCalibrationDataEngine";
       public const string TPGridTypeInputDiff = "CProjectElementInputDiffDataEngine";
       public const string TPGridTypeMCOptimizer = "CProjectElementMCOptimizerDataEngine";
       /// <summary>
       /// The reports and report-favorites views are separate grid types. The favorites view
       /// relates to the lowercase projectToken option defined above.
       /// </summary>
       public const string TPGridTypeReports = "CReportsView";
       public const string TPGridTypeReportFavorites = "CReportFavoritesView";


        //Adding a a App specific log file says where XL stores things
        public const string LogPath = "TPMidAppLog_16_2.txt";
        /// <summary>
        /// A verbatim literal, so each backslash is a literal registry path separator.
        /// SharedRegKeyIdToAddin names the value read from under this key.
        /// </summary>
        public const string SharedRegPathToAddin = @"SOFTWARE\Microsoft\Office\Excel\Addins\TruePlanningXLAddin_16_2";
        public const string SharedRegKeyIdToAddin = "Manifest";
        /// <summary>
        /// A verbatim literal for a rooted Windows file path. The existing trailing comment
        /// describes when it is used.
        /// </summary>
        public const string SharedDefaultPath = @"c:\untitled.tpprj";   // Path used when default project is created but not saved
        /// <summary>
        /// A bare file name with no directory part. It is resolved against whatever folder the
        /// caller combines it with, such as the app-data subdirectory below.
        /// </summary>
        public const string SharedMasterInputVisFileName = "MasterList.json";
        public const string SharedTPAppDataRegKey = "AppDataPath";
        /// <summary>
        /// The registry subkey that holds the value named by SharedTPAppDataRegKey. The path is
        /// verbatim, so its backslash is a literal separator.
        /// </summary>
        public const string SharedTPTopRegPath = @"SOFTWARE\PRICE Systems";
        public const string SharedTPXLAppDataSubDir = "TPXL";
        public const string SharedRegNoVal = "NoVal";
        /// <summary>
        /// Separator used to join two names into one composite key. It is three characters, so
        /// splitting on it needs the string overload of Split, not a single char.
        /// </summary>
        public const string SharedDelimiter = "~!~";
        /// <summary>
        /// This is a static field, not a const, so its list is created once, when the Constants
        /// type is initialized. Entries are composite keys joined with SharedDelimiter, so this one
        /// is "Hardware Component~!~Equipment Type". List Contains uses case-sensitive ordinal
        /// equality, so a key must match exactly, including case and spacing, to be skipped.
        /// </summary>
        public static List<string> InputsToIgnoreInValidation =
            new List<string>{
                "Hardware Component" + Constants.SharedDelimiter + "Equipment Type"};
    }

    /// <summary>
    /// JSON property names used when building and reading message payloads. Changing a value
    /// changes the JSON itself, so every reader and writer has to agree on it.
    /// </summary>
    public class JsonTags
    {
        /// <summary>
        /// Column, row and value entries use one-letter property names, "c", "r" and "v".
        /// </summary>
        public const string JT_Column = "c";
        public const string JT_Command = "command";
        public const string JT_Data = "data";
        public const string JT_Error = "error";
        public const string JT_Row = "r";
        /// <summary>
        /// The outer property name, "TPData", under which the message contents appear.
        /// </summary>
        public const string JT_Top = "TPData";
        public const string JT_Value = "v";
    }
}
