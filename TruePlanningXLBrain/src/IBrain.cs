/*
 * Declares the contract between the add-in's view model and its model: an enum naming the
 * long-running operation under way, and an interface that groups messaging, preferences, project
 * lifecycle and workbook operations. Only signatures are declared, so behaviour and any required
 * call order belong to the implementing class. SetCurrentOperation is how a caller tells that
 * class which operation is running, so that sheet changes made during it can be treated as the
 * add-in's own.
 */
using System;
using System.Collections.Generic;
using TruePlanningXLDomain;

namespace TruePlanningXLBrain
{
    /// <summary>
    /// The long-running operation the add-in is in; sheet changes made while one runs come from
    /// the add-in itself.
    /// </summary>
    public enum CurrentOperation
    {
        /// <summary>
        /// NONE means no long-running operation is under way.
        /// </summary>
        NONE,
        OPEN,
        CREATE,
        CALC,
        SAVE
    }

    /// <summary>
    /// The model behind MainViewModel: the open TruePlanning project, the workbook's sheets and
    /// the user's preferences.
    /// </summary>
    public interface IBrain
    {
        // Messages
        void SendMsg(string msg);
        void SendStatus(string status);
        void LogMsg(string msg);
        void SendErrMsg(string msg, string detail);
        string LRS(string strName);
        void SetIsAPI(bool isAPI);
        string GetAPIMessage();
        /// <summary>
        /// Takes one of the five CurrentOperation values, NONE included.
        /// </summary>
        void SetCurrentOperation(CurrentOperation op);

        // Preferences
        void LoadPreferences();
        Preferences GetPreferences();
        void UpdatePreferences(Preferences prefs);
        void SavePreferenceData();
        bool AnyInputMetricSelected();
        /// <summary>
        /// Takes one flag for each of six kinds of project data, in the order the parameters list
        /// them.
        /// </summary>
        void SetProjectDataPreferences(bool projectProperties, bool worksheetSets, bool escalations, bool uncertainty, bool attributes, bool notes);
        List<string> GetCreateProjectDefaultValues();
        /// <summary>
        /// The getter returns a list, but the setter takes the values as a single string.
        /// </summary>
        void SetCreateProjectDefaultValues(string values);
        /// <summary>
        /// The three lists are told apart only by their position in the tuple.
        /// </summary>
        Tuple<List<string>, List<string>, List<string>> GetCreateProjectInfoLists();

        // Project
        bool IsProjectOpen();
        bool TestAndNotifyTPProjectOpen();
        string GetTPFileName();
        void SetTPFileName(string fileName);
        bool GetProjectDirty();
        bool OpenTruePlanningProject(string projectPath);
        void ApiOpenProjectForModelCenter();
        void CreateTruePlanningProject(string countryName, string escName, string pppYear, bool isMetricDefault, string fileName);
        void AddGlobalEscalationSet(string escName, string fileName);
        void RemoveGlobalEscalation(string escName);
        void SaveTruePlanningProject();
        bool SaveAsTruePlanningProject(string fileName);
        void StopTruePlanning(string wbName);
        void CalculateProject(bool fillExcel, bool isCreate, bool updateClones);
        bool RunCalculators(bool allCalculators);
        string SheetSetUpForCalibration();
        void CalibrateBasic(bool worksheetSetsChanged);
        void CalibrateDouble(bool worksheetSetsChanged);
        /// <summary>
        /// The answer for the calculator cell at that sheet, row and column comes back as five
        /// strings followed by two string lists, read by position.
        /// </summary>
        Tuple<string, string, string, string, string, List<string>, List<string>> GetCalculatorInputValues(string sheetName, int row, int col);

        // Workbook
        bool GetExcelDirty();
        void SetExcelDirty(bool dirty);
        string GetOriginalWorkBookName();
        void SetOriginalWorkbookName(string wbName);
        /// <summary>
        /// The values arrive as a two-dimensional object array, together with the sheet name and a
        /// row and column.
        /// </summary>
        void SetDirtyDictionary(string sheetName, int row, int col, object[,] values);
        /// <summary>
        /// Takes the same arguments as SetDirtyDictionary but in a different order: row and column
        /// come before the sheet name.
        /// </summary>
        void SetCalculatorRunYes(int row, int col, string sheetName, object[,] values);
        bool ValidPBSSheetExists();
        bool SheetExistsByID(string sheetId);
        ExcelData GetSheetDataByName(string sheetName);
        List<string> GetListOfSheets();
        string GetCurrentSheet();
        void SelectSheetByName(string sheetName);
        void SelectSheetById(string sheetId);
        void UpdateCellOnSheet(string sheetName, int row, int col, string value);
        void CreateCOSheets();
        void CreateCOSheetAllInputs();
        void CreateTemporalSheets();
        void CreateCalculatorSheets();
        void FillExcelFromProject(bool updateInputs);
        void FillExcelFromPreferences();
        void FillPBSSheet();
        void FindingsFullLoad();
        void InputDiff();
        void GetPivotData();
        List<int> FindMCOptimizerColumnsInInpMetData();
        /// <summary>
        /// Takes the rows as lists of strings and returns a list of the same shape.
        /// </summary>
        List<List<string>> AddMCOptimizerColumnstoInpMetData(List<List<string>> inpMetData);
        void GetDetailedMCResults(int row);
        /// <summary>The names TruePlanning offers of one kind: Input, Metric, Calculator or Temporal.</summary>
        List<string> GetCatalog(string type);
        /// <summary>A favourite report of TruePlanning for the cost object on that row of the Cost Objects sheet.</summary>
        object[,] GetReport(string favoriteName, int row);
    }
}
