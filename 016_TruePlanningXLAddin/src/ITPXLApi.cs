/*
 * Dual COM interface (IDispatch plus vtable, from InterfaceIsDual), so scripts that bind late and
 * clients that bind early reach the add-in through the same members. The members fall into project
 * jobs (open, save, create, close), calibration and calculation runs, stepwise versions of the
 * Inputs/Metrics, Calculators and Temporals selector dialogs, and readers that return sheet data
 * or status. Members that return object[,] reach COM callers as two-dimensional SAFEARRAYs, which
 * VBA receives as Variant arrays.
 */
using System.Runtime.InteropServices;

namespace TruePlanningXLAddin
{
    /// <summary>
    /// What the add-in offers automation callers through Excel's COM add-ins list; TPXLApi
    /// implements it.
    /// </summary>
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface ITPXLApi
    {
        void RunModelCenterProject();
        void OpenProject(string projectPath, bool calculate, string saveDialogOption, string saveAsFileName);
        void CloseApplication(string workbookFileName, bool calculate, bool saveWorkbook, string saveDialogOption, string saveAsFileName);
        void SaveProject(bool calculate);
        void SaveAsProject(bool calculate, string fileName);
        void CreateProject(string countryName, string escName, string pppYear, string fileName, bool isMetricDefault = false);
        /// <summary>
        /// The calibration setup is passed in one call. The cost object and input to adjust and the
        /// cost object and metric to match come as strings, with the tolerance and try limit after
        /// them, followed by flags for sheet update, double calibration, failure highlighting and
        /// applying results.
        /// </summary>
        void SetupCalibration(string co_A, string inputA, string coMetric, string metric, double tolerance, int maxTries, bool updateSheet, bool doubleCalib, bool highlightFailures, bool applyCalibrations);
        /// <summary>
        /// The defaults go into the type library as optional parameters, so a late-bound caller may
        /// leave them out and get true.
        /// </summary>
        void RunCalibration(bool worksheetSetsChanged = true);
        void Calculate(bool worksheetSetsChanged = true);
        void RunCalculators();
        /// <summary>
        /// The lookup members address a cell by sheet name, row and column, as the ribbon's Lookup
        /// button does with the active cell.
        /// </summary>
        string[] LookUpValueInputValues(string sheetName, int row, int col);
        string[] LookUpValueInputInfo(string sheetName, int row, int col);
        void LookUpValueSelectValue(string sheetName, int row, int col, string value);
        void LaunchInputMetricSelector();
        void SelectInputsMetrics_ImportFromPBS();
        void SelectInputsMetrics_SetCurrentColumn(int colNumb);
        void SelectInputsMetrics_AddColumn();
        void SelectInputsMetrics_ClearCurrentColumn();
        void SelectInputsMetrics_RemoveCurrentColumn();
        void SelectInputsMetrics_AddUnit();
        /// <summary>
        /// When the dialog drives this step, it passes a tree path as the value and "PBS" as the
        /// type.
        /// </summary>
        void SelectInputsMetrics_SetColumnData(string value, string type);
        /// <summary>
        /// The object[,] readers return whole blocks of cells. A caller reads both bounds of the
        /// array rather than assuming a size.
        /// </summary>
        object[,] SelectInputsMetrics_GetColumnData();
        object[,] SelectInputsMetrics_GetTreeData(string path);
        void SelectInputsMetrics_RemoveAllColumns();
        void SelectInputsMetrics_OK();
        void SelectInputsMetrics_Cancel();
        void SelectInputsMetrics_IncludeAllInputs(bool includeAllInputs);
        void SelectInputsMetrics_OnlyUpdateOutputsOnCalculate(bool onlyUpdate);
        void SelectInputsMetrics_OnlyUpdateOutputsOnOpen(bool onlyUpdate);
        void LaunchCalculatorSelector();
        void SelectCalculators_OK();
        void SelectCalculators_Clear();
        void SelectCalculators_SelectForAdd(string calculator);
        void SelectCalculators_SelectForRemoval(string calculator);
        void SelectCalculators_Add();
        void SelectCalculators_Remove();
        void SelectCalculators_Cancel();
        object[,] SelectCalculators_GetSelectedCalculators();
        object[,] SelectCalculators_GetTreeData(string path);
        void LaunchTemporalSelector();
        void SelectTemporals_OK();
        void SelectTemporals_Clear();
        void SelectTemporals_SelectForAdd(string temporal);
        void SelectTemporals_SelectForRemoval(string temporal);
        void SelectTemporals_Add();
        void SelectTemporals_Remove();
        void SelectTemporals_Cancel();
        object[,] SelectTemporals_GetSelectedTemporals();
        object[,] SelectTemporals_GetTreeData(string path);
        void SelectProjectData(bool projectProperties, bool worksheetSets, bool escalations, bool uncertainty, bool attributes, bool notes);
        void InputDiff();
        void GenerateFindingsSheet();
        void SetUpMCOptimizer();
        void DetailedMCResults();
        /// <summary>
        /// The sheet readers return either a whole sheet or a single column or row of the named
        /// sheet.
        /// </summary>
        object[,] GetSheetData(string sheetName);
        object[,] GetColumn(int column, string sheetName);
        object[,] GetRow(int row, string sheetName);
        string GetCurrentProject();
        object[,] GetReport(string wbName, int row, string favoriteName);
        bool GetCalculatedFlag();
        bool GetProjectSavedFlag();
        object[,] GetButtonStates();
        /// <summary>
        /// Together with SetDisplayErrorMsgs, this lets an automation caller read messages back
        /// rather than have them shown.
        /// </summary>
        string GetAPIMessage();
        void SetDisplayErrorMsgs(bool displayErrorMsgs);
    }
}
