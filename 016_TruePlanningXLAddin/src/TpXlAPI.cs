namespace TruePlanningXLAddin
{
    using System;
    using System.Linq;
    using System.Windows.Forms;


    using Microsoft.Office.Interop.Excel;
    using Microsoft.Office.Tools.Ribbon;

    using TruePlanningXLVM.ViewModels;



    using TruePlanningXLAddin.Engine;

    #region TpXlAPI
    ///<remarks>This class is exposed to COM.</remarks>
    ///<summary>This class acts as the API for TruePlanning DLL</summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.None)]
    public class TPXLApi : ITPXLApi, IDisposable
    {
        /// <summary>
        /// Every COM method goes through myVM. The constructor stores whatever is passed without a
        /// null check, so a null here makes each call throw.
        /// </summary>
        TruePlanningXLVM.ViewModels.MainViewModel myVM = null;
        TruePlanningXLAddin.Engine.TpXlEngine myEng = null;

        /// <summary>
        /// These hold the selector view models returned by the Launch methods. Each Launch replaces
        /// the stored instance, and the SelectInputsMetrics_, SelectCalculators_ and
        /// SelectTemporals_ methods act on whichever instance was stored last.
        /// </summary>
        SelInputMetricsViewModel mySelInptMetVM = null;
        CalculatorSelectedViewModel myCalcSelectVM = null;

        TemporalSelectedViewModel myTempSelectVM = null;





        /// <summary>
        /// Only Dispose(bool) reads or sets this flag; the API methods run the same whether or not
        /// it is set.
        /// </summary>
        bool disposed = false;

        /// <summary>
        /// This defaults to false, so until SetDisplayErrorMsgs(true) is called every call runs the
        /// VM with IsAPI true. Each method reads it on entry, so a change applies from the next
        /// call on.
        /// </summary>
        bool displayErrorMsgs;

        public string status;

        #region TpXlApi Construction

        /// <summary>
        /// Initializes a new instance of the TPXLApi class.
        /// </summary>
        /// <param name="inVM">The MainViewModel associated with this API object.</param>
        /// <param name="inE">The engine associated with this API object.</param>
        public TPXLApi(MainViewModel inVM, TpXlEngine inE)
        {
            disposed = false;

            // inVM and inE are stored as given. Dispose does not release them, so their lifetime
            // stays with the caller.
            myVM = inVM;
            myEng = inE;

            // Error display starts switched off for automation callers; SetDisplayErrorMsgs
            // changes it.
            displayErrorMsgs = false;
            
        }//TPXLApi()


        #endregion

        #region Top level functions

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to run an open project in ModelCenter.</summary>
        public void RunModelCenterProject()
        {
           
            // Every API method wraps its VM work the same way. IsAPI is set to the opposite of
            // displayErrorMsgs on entry and put back to false on exit. With the default
            // displayErrorMsgs = false the VM runs with IsAPI true. With true it runs with IsAPI
            // false, the same value it holds between calls.
            myVM.SetIsAPI(!displayErrorMsgs);

            // The workbook name comes from whatever workbook Excel has active at call time, so the
            // caller must activate the target workbook first. With no workbook open,
            // ActiveWorkbook is null and this line throws; every method that reads ActiveWorkbook
            // has the same precondition.
            myVM.OpenProjectForModelCenter(Globals.ThisAddIn.Application.ActiveWorkbook.Name);

            // This reset is reached only when the VM call above returns. If that call throws,
            // IsAPI keeps the value set on entry.
            myVM.SetIsAPI(false);
        }//RunModelCenterProject()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="projectPath">The filepath to the project to open.</param>
        /// <param name="calculate">True means Calculate upon open.</param>
        /// <param name="saveDialogOption">Either "Prompt".  Else (any other value) do not save.</param>
        /// <param name="saveAsFileName">Filename to save the workbook as if the user answers "Yes" to a save if saveDialogOption = "Prompt".</param>
        /// <summary>Calls existing functions to open a project.</summary>
        public void OpenProject(string projectPath, bool calculate, string saveDialogOption, string saveAsFileName)
        {
            
            myVM.SetIsAPI(!displayErrorMsgs);

            myVM.OpenProject(Globals.ThisAddIn.Application.ActiveWorkbook.Name, projectPath, calculate, saveDialogOption, saveAsFileName);

            myVM.SetIsAPI(false);
        }//OpenProject()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="workbookFileName">The file name to save the workbook as if saveWorkbook = true and 
        /// saveDialogOption != "Prompt" or if the answer to the save dialog = "Yes".
        /// </param>
        /// <param name="calculate">True means calculate upon close, false means don't.</param>
        /// <param name="saveWorkbook">False means don't save the file, true means do if saveDialogOption = "Prompt", in this
        /// case we close the workbook and handle close options accordingly.  Else (saveDialogOption != "Prompt"), we save the
        /// (already saved) project and close the workbook and set SaveWorkbookFlag to true to avoid double saves on close.
        /// </param>
        /// <param name="saveDialogOption">Either "Prompt".  Else (any other value) do not save.</param>
        /// <param name="saveAsFileName">Filename to save the workbook as if the user answers "Yes" to a save if saveDialogOption = "Prompt".</param>
        /// <summary>Sets variables on the VM to control close behaviors, then calls Workbook.Close().
        /// This will trigger the BeforeClose event which has an instance assigned to CloseAppVM
        /// for processing.</summary>
        public void CloseApplication(string workbookFileName, bool calculate, bool saveWorkbook, string saveDialogOption, string saveAsFileName)
        {
            myVM.SetIsAPI(!displayErrorMsgs);

            // BeforeClose is raised by the Close call below and reads these variables, so they
            // must be set before Close runs. The workbook name is taken here, while this workbook
            // is still the active one.
            myVM.SetCloseApplicationVariables(Globals.ThisAddIn.Application.ActiveWorkbook.Name,
                                              calculate, saveDialogOption, saveAsFileName);

            // BeforeClose is raised inside this call while IsAPI still holds its entry value.
            // saveWorkbook and workbookFileName go straight to Excel's own Close, separately from
            // the save options handed to the VM above.
            Globals.ThisAddIn.Application.ActiveWorkbook.Close(saveWorkbook, workbookFileName);

            // After Close the active workbook may be another one or none at all, so nothing after
            // this point reads ActiveWorkbook.
            myVM.SetIsAPI(false);
        }//CloseApplication()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="calculate">True means calculate upon close, false means don't.</param>
        /// <summary>For Save, Save As, and Close Workbook.  Handles the calculate, save dialog, and saving/closing of the workbook.</summary>
        public void SaveProject(bool calculate)
        {
            myVM.SetIsAPI(!displayErrorMsgs);

            myVM.SaveProject(Globals.ThisAddIn.Application.ActiveWorkbook.Name, calculate);

            myVM.SetIsAPI(false);
        }//SaveProject()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="fileName">Name to of file to use for Save As.  If an empty string is passed, prompts for file name.</param>
        /// <param name="calculate">True means calculate upon close, false means don't.  Ignored if fileName is empty.</param>
        /// <summary>This method does not use the BeforeSave Event.  It handles everything itself.</summary>
        public void SaveAsProject(bool calculate, string fileName)
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            myVM.SaveAsProject(Globals.ThisAddIn.Application.ActiveWorkbook.Name, calculate, fileName);
            myVM.SetIsAPI(false);
        }//SaveAsProject()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="countryName">The name of the client.</param>
        /// <param name="escName">The base year.</param>
        /// <param name="pppYear">The PPP year</param>
        /// <param name="isMetricDefault">Indicates whether this is a metric project or not.</param>
        /// <param name="fileName">The file name to save the created TPXL project as.</param>
        /// <summary>Calls existing functions to create a new project.</summary>
        public void CreateProject(string countryName, string escName, string pppYear, string fileName, bool isMetricDefault = false)
        {
            myVM.SetIsAPI(!displayErrorMsgs);

            // The VM takes isMetricDefault before fileName, the reverse of this method's parameter
            // order. Keep the positions matched when editing either signature.
            myVM.CreateProject(Globals.ThisAddIn.Application.ActiveWorkbook.Name, countryName, escName, pppYear, isMetricDefault, fileName, true);

            myVM.SetIsAPI(false);
        }//CreateProject()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="co_A">The user selected calibration criteria (selected from combobox). Metric Tolerances vs. HWBS & CES Tolerances
        /// Or we allow the user to set the precision on specific inputs and CES.  OnlyHWBS, OnlyCES, None, &lt;PBS Item&gt;_GroupID, &lt;WF_ID&gt;_NodeID
        /// </param>
        /// <param name="inputA">The input GroupID to calibrate.  0 for System Level Calibration.  OnlyHWBS or 0 for Standard Calibration</param>
        /// <param name="coMetric">The user selected precision metric criteria (selected from combobox).  Metric Tolerances vs. HWBS & CES Tolerances.</param>
        /// <param name="metric">The metric Group ID in the Metrics Table that will be used for calibration.</param>
        /// <param name="tolerance">The user selected tolerance, a percentage.</param>
        /// <param name="maxTries">The number of tries through the iteration loop before declaring the calibration unsolvable.</param>
        /// <param name="updateSheet">The user selected option of whether to automatically save new Multipliers to the sheet.</param>
        /// <param name="doubleCalib">The user selected option of whether to automatically run calibration a second time.</param>
        /// <param name="highlightFailures">The user selected option of whether to automatically highlight failed inputs.</param>
        /// <param name="applyCalibrations">If true, apply calibration factors to the sheet, else reset to 1.0.</param>
        public void SetupCalibration(string co_A, string inputA,
                                     string coMetric, string metric,
                                     double tolerance, int maxTries,
                                     bool updateSheet, bool doubleCalib, bool highlightFailures,
                                     bool applyCalibrations)
        {
            myVM.SetIsAPI(!displayErrorMsgs);

            // The calibration settings are handed over without a workbook name. RunCalibration
            // below is the call that names the workbook.
            myVM.SetupCalibrationForApi(co_A, inputA, coMetric, metric, tolerance, maxTries, updateSheet, doubleCalib, highlightFailures, applyCalibrations);

            myVM.SetIsAPI(false);
        }//SetupCalibration()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="worksheetSetsChanged">
        /// true if new outputs/Gantt charts have been created as a result of this function, false otherwise.
        /// Passed in with true as a default value since a change in the Project Bar is the most common case.
        /// </param>
        /// <summary>Calls exisiting functions to perform calibration.</summary>
        public void RunCalibration(bool worksheetSetsChanged = true)
        {
            myVM.SetIsAPI(!displayErrorMsgs);

            // worksheetSetsChanged defaults to true when a COM caller omits it.
            myVM.RunCalibration(Globals.ThisAddIn.Application.ActiveWorkbook.Name, worksheetSetsChanged);

            myVM.SetIsAPI(false);
        }//RunCalibration()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="worksheetSetsChanged">
        /// true if new outputs/Gantt charts have been created as a result of this function, false otherwise.
        /// Passed in with true as a default value since a change in the Project Bar is the most common case.
        /// </param>
        /// <summary>Calls existing functions to perform calculation.</summary>
        public void Calculate(bool worksheetSetsChanged = true)
        {
            myVM.SetIsAPI(!displayErrorMsgs);

            // worksheetSetsChanged defaults to true when a COM caller omits it, as in
            // RunCalibration.
            myVM.CalculateProject(Globals.ThisAddIn.Application.ActiveWorkbook.Name, worksheetSetsChanged);

            myVM.SetIsAPI(false);
        }//Calculate()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Run the selected calculators tied to the selected temporals.</summary>
        public void RunCalculators()
        {
            myVM.SetIsAPI(!displayErrorMsgs);

            myVM.RunCalculators(Globals.ThisAddIn.Application.ActiveWorkbook.Name);

            myVM.SetIsAPI(false);
        }//RunCalculators()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="sheetName">The name of the worksheet on which the cell being looked up exists.</param>
        /// <param name="row">The row of the cell being looked up.</param>
        /// <param name="col">The column of the cell being looked up.</param>
        /// <returns>values array of the values of the lookup cell in the TPLookupValues.txt file.</returns>
        /// <summary>Calls existing functions to return all of the options for selecting values to a particular lookup cell.</summary>
        public string[] LookUpValueInputValues(string sheetName, int row, int col)
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            // LookUpValueInputInfo on the VM returns a pair. This method returns Item2, the
            // values, and the method of the same name below returns Item1 from the same call.
            // Swapping the Item numbers would swap what the two COM methods return.
            string[] ret = myVM.LookUpValueInputInfo(Globals.ThisAddIn.Application.ActiveWorkbook.Name, sheetName, row, col).Item2;
            myVM.SetIsAPI(false);
            return ret;
        }//LookUpValueInputValues()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="sheetName">The name of the worksheet on which the cell being looked up exists.</param>
        /// <param name="row">The row of the cell being looked up.</param>
        /// <param name="col">The column of the cell being looked up.</param>
        /// <returns>inputInfo array of the descriptions in the TPLookupValues.txt file to the cell being looked up.</returns>
        /// <summary>Calls existing functions to return the options for selecting a particular value for a particular lookup cell.</summary>
        public string[] LookUpValueInputInfo(string sheetName, int row, int col)
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            string[] ret = myVM.LookUpValueInputInfo(Globals.ThisAddIn.Application.ActiveWorkbook.Name, sheetName, row, col).Item1;
            myVM.SetIsAPI(false);
            return ret;
        }//LookUpValueInputInfo()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="sheetName">The name of the worksheet on which the cell being looked up exists.</param>
        /// <param name="row">The row of the cell being looked up.</param>
        /// <param name="col">The column of the cell being looked up.</param>
        /// <param name="value">The value of the lookup cell in the TPLookupValues.txt file.</param>
        /// <summary>Calls existing functions to look up a calculator given an input descriptioin (desc) from the TPLookupValues.txt file.</summary>
        public void LookUpValueSelectValue(string sheetName, int row, int col, string value)
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            myVM.LookupCalcValues(Globals.ThisAddIn.Application.ActiveWorkbook.Name, sheetName, row, col, value);
            myVM.SetIsAPI(false);
        }//LookUpValueSelectValue()

        #endregion

        #region Input/Metric Selector

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to launch the Input/Metric selector.  Also sets mySelInptMetVM 
        /// as a reference to the SelInputMetricsViewModel object created (for calling functions on it).</summary>
        public void LaunchInputMetricSelector()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            // The returned instance is stored so that later SelectInputsMetrics_ calls act on this
            // selector.
            mySelInptMetVM = myVM.LaunchInputMetricSelect(false, false);
            myVM.SetIsAPI(false);
        }//LaunchInputMetricSelector()

        //----------------------------------------------------------------------------------------------------

        public void SelectInputsMetrics_ImportFromPBS()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            // mySelInptMetVM is null until LaunchInputMetricSelector has run. Calling this or any
            // other SelectInputsMetrics_ method before that throws NullReferenceException.
            mySelInptMetVM.ImportFromPBS();
            myVM.SetIsAPI(false);
        }//SelectInputsMetrics_ImportFromPBS()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="colNumb">The column to set as the current column.</param>
        /// <summary>Calls existing functions to set the active column.</summary>
        public void SelectInputsMetrics_SetCurrentColumn(int colNumb)
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            mySelInptMetVM.SetCurrentColumn(colNumb);
            myVM.SetIsAPI(false);
        }//SelectInputsMetrics_SetCurrentColumn()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to add a new column.</summary>
        public void SelectInputsMetrics_AddColumn()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            mySelInptMetVM.AddColClicked();
            myVM.SetIsAPI(false);
        }//SelectInputsMetrics_AddColumn()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to clear the current column.</summary>
        public void SelectInputsMetrics_ClearCurrentColumn()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            mySelInptMetVM.ClearColumn();
            myVM.SetIsAPI(false);
        }//SelectInputsMetrics_ClearCurrentColumn()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to remove the current column.</summary>
        public void SelectInputsMetrics_RemoveCurrentColumn()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            mySelInptMetVM.RemoveColumn();
            myVM.SetIsAPI(false);
        }//SelectInputsMetrics_RemoveCurrentColumn()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to add a new unit.</summary>
        public void SelectInputsMetrics_AddUnit()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            mySelInptMetVM.AddUnit();
            myVM.SetIsAPI(false);
        }//SelectInputsMetrics_AddUnit()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="value">The value to be added to the column.</param>
        /// <param name="type">The type of inputs to be added, PBS or CES.</param>
        /// <summary>Calls existing functions to set the value for the current column at the specified level.</summary>
        public void SelectInputsMetrics_SetColumnData(string value, string type)
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            mySelInptMetVM.SetColumnData(value, type);
            myVM.SetIsAPI(false);
        }//SelectInputsMetrics_SetColumnData()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to retrieve the current column data.</summary>
        public object[,] SelectInputsMetrics_GetColumnData()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            object[,] data = mySelInptMetVM.GetColumnData();
            myVM.SetIsAPI(false);
            return data;
        }//SelectInputsMetrics_GetColumnData()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="path">The path to extract data from.</param>
        /// <summary>Calls existing functions to retrieve the data from the tree at the specified path.</summary>
        public object[,] SelectInputsMetrics_GetTreeData(string path)
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            object[,] data = mySelInptMetVM.GetTreeData(path);
            myVM.SetIsAPI(false);
            return data;
        }//SelectInputsMetrics_GetTreeData()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to remove all columns (reset to project start).</summary>
        public void SelectInputsMetrics_RemoveAllColumns()
        {
            myVM.SetIsAPI(!displayErrorMsgs);

            string state = System.Threading.Thread.CurrentThread.GetApartmentState().ToString();
            mySelInptMetVM.RemoveAllColumns();

            myVM.SetIsAPI(false);
        }//SelectInputsMetrics_RemoveAllColumns()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to perform selection.</summary>
        public void SelectInputsMetrics_OK()
        {

            myVM.SetIsAPI(!displayErrorMsgs);
            mySelInptMetVM.OKClicked();
            myVM.SetIsAPI(false);
        }//SelectInputsMetrics_OK()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to cancel input/metric selection.</summary>
        public void SelectInputsMetrics_Cancel()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            mySelInptMetVM.CancelClicked();
            myVM.SetIsAPI(false);
        }//SelectInputsMetrics_Cancel()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="includeAllInputs">Flag to include all inputs or not.</param>
        /// <summary>Calls existing functions to change the state of 'Include Single Value Inputs' radio button.</summary>
        public void SelectInputsMetrics_IncludeAllInputs(bool includeAllInputs)
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            mySelInptMetVM.IncludeAllInputsChanged(includeAllInputs);
            myVM.SetIsAPI(false);
        }//SelectInputsMetrics_IncludeAllInputs()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="onlyUpdate">
        /// Flag to only update output/Gantts on a calculate or not.
        /// OK, don't update.  Preview, update
        /// </param>
        /// <summary>Sets whether to just update outputs/Gantts on Calculate or not.</summary>
        public void SelectInputsMetrics_OnlyUpdateOutputsOnCalculate(bool onlyUpdate)
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            mySelInptMetVM.UpdateOutputsOnlyOnCalculate(onlyUpdate);
            myVM.SetIsAPI(false);
        }//SelectInputsMetrics_OnlyUpdateOutputsOnCalculate()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="onlyUpdate">
        /// Flag to only update to update outputs/Gantts on open or not.
        /// OK, don't update on open.  Preview, update on open.
        /// </param>
        /// <summary>Sets whether to just update outputs/Gantts on project open or not.</summary>
        public void SelectInputsMetrics_OnlyUpdateOutputsOnOpen(bool onlyUpdate)
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            mySelInptMetVM.UpdateOutputsOnlyOnOpen(onlyUpdate);
            myVM.SetIsAPI(false);
        }//SelectInputsMetrics_OnlyUpdateOutputsOnOpen()

        #endregion

        #region Calculator Selector

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to launch the calculator selector.  Also sets the myCalcSelectVM as a reference
        /// to the myCalcSelectVM object created.</summary>
        public void LaunchCalculatorSelector()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            string state = System.Threading.Thread.CurrentThread.GetApartmentState().ToString();
            // The returned instance is stored so that later SelectCalculators_ calls act on this
            // selector.
            myCalcSelectVM = myVM.LaunchCalculatorSelector(false);
            myVM.SetIsAPI(false);
        }//LaunchCalculatorSelector()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to perform calculator selection.</summary>
        public void SelectCalculators_OK()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            // myCalcSelectVM is set only by LaunchCalculatorSelector. Before that it is null, and
            // every SelectCalculators_ method throws NullReferenceException.
            myCalcSelectVM.OKClicked();
            myVM.SetIsAPI(false);
        }//SelectCalculators_OK()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to clear all selected calculators.</summary>
        public void SelectCalculators_Clear()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            myCalcSelectVM.ClearButtonPressed();
            myVM.SetIsAPI(false);
        }//SelectCalculators_Clear()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="calculator">The calculator name to add.</param>
        /// <summary>Calls existing functions to select the calculator to add.</summary>
        public void SelectCalculators_SelectForAdd(string calculator)
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            myCalcSelectVM.SelectedToBeTreeNode(calculator);
            myVM.SetIsAPI(false);
        }//SelectCalculators_SelectForAdd()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="calculator">The calculator name to remove.</param>
        /// <summary>Calls existing functions to select the calcuator to remove.</summary>
        public void SelectCalculators_SelectForRemoval(string calculator)
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            myCalcSelectVM.CalculatorSelectedForRemoval(calculator);
            myVM.SetIsAPI(false);
        }//SelectCalculators_SelectForRemoval()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to add the calculator selected with SelectCalculators_SelectForAdd().</summary>
        public void SelectCalculators_Add()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            myCalcSelectVM.AddButtonPressed();
            myVM.SetIsAPI(false);
        }//SelectCalculators_Add()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to remove the calculator selected with calc.SelectCalculators_SelectForRemoval</summary>
        public void SelectCalculators_Remove()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            myCalcSelectVM.RemoveButtonPressed();
            myVM.SetIsAPI(false);
        }//SelectCalculators_Remove()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to cancel calculator selection.</summary>
        public void SelectCalculators_Cancel()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            myCalcSelectVM.CancleClicked();
            myVM.SetIsAPI(false);
        }//SelectCalculators_Cancel()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to retrieve the selected calculators (tied with selected temporals).</summary>
        public object[,] SelectCalculators_GetSelectedCalculators()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            object[,] data = myCalcSelectVM.GetSelectedCalculators();
            myVM.SetIsAPI(false);
            return data;
        }//SelectCalculators_GetSelectedCalculators()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="path">The path to extract data from.</param>
        /// <summary>Calls existing functions to retrieve the data from the tree at the specified path.</summary>
        public object[,] SelectCalculators_GetTreeData(string path)
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            object[,] data = myCalcSelectVM.GetTreeData(path);
            myVM.SetIsAPI(false);
            return data;
        }//SelectCalculators_GetTreeData()

        #endregion

        #region Temporal Selector

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to launch the Temporal selector</summary>
        public void LaunchTemporalSelector()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            // The returned instance is stored so that later SelectTemporals_ calls act on this
            // selector.
            myTempSelectVM = myVM.LaunchTemporalSelect(false);
            myVM.SetIsAPI(false);
        }//LaunchTemporalSelector()

        //----------------------------------------------------------------------------------------------------


        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to perform selection.</summary>
        public void SelectTemporals_OK()
        {
            
            myVM.SetIsAPI(!displayErrorMsgs);
            // myTempSelectVM is set only by LaunchTemporalSelector. Before that it is null, and
            // every SelectTemporals_ method throws NullReferenceException.
            myTempSelectVM.OKClicked();
            myVM.SetIsAPI(false);
        }//SelectTemporals_OK()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to clear all selected temporals.</summary>
        public void SelectTemporals_Clear()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            myTempSelectVM.ClearButtonPressed();
            myVM.SetIsAPI(false);
        }//SelectTemporals_Clear()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="temporal">The temporal name to add.</param>
        /// <summary>Calls existing functions to select the temporal to add.</summary>
        public void SelectTemporals_SelectForAdd(string temporal)
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            myTempSelectVM.SelectedToBeTreeNode(temporal);
            myVM.SetIsAPI(false);
        }//SelectTemporals_SelectForAdd()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="temporal">The temporal name to remove.</param>
        /// <summary>Calls existing functions to select the temporal to remove.</summary>
        public void SelectTemporals_SelectForRemoval(string temporal)
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            myTempSelectVM.InputSelectedForRemoval(temporal);
            myVM.SetIsAPI(false);
        }//SelectTemporals_SelectForRemoval()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to add the temporal selected with SelectTemporals_SelectForAdd().</summary>
        public void SelectTemporals_Add()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            myTempSelectVM.AddButtonPressed();
            myVM.SetIsAPI(false);
        }//SelectTemporals_Add()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to remove the temporal selected with SelectTemporals_SelectForRemoval().</summary>
        public void SelectTemporals_Remove()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            myTempSelectVM.RemoveButtonPressed();
            myVM.SetIsAPI(false);
        }//SelectTemporals_Remove()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to cancel selection.</summary>
        public void SelectTemporals_Cancel()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            myTempSelectVM.CancleClicked();
            myVM.SetIsAPI(false);
        }//SelectTemporals_Cancel()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to retrieve the selected temporals.</summary>
        public object[,] SelectTemporals_GetSelectedTemporals()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            object[,] data = myTempSelectVM.GetSelectedTemporals();
            myVM.SetIsAPI(false);
            return data;
        }//SelectTemporals_GetSelectedTemporals()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="path">The path to extract the data from.</param>
        /// <summary>Calls existing functions to retrieve the data from the tree at the specified path.</summary>
        public object[,] SelectTemporals_GetTreeData(string path)
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            object[,] data = myTempSelectVM.GetTreeData(path);
            myVM.SetIsAPI(false);
            return data;
        }//SelectTemporals_GetTreeData()


        #endregion


        #region Data Selector

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="projectProperties">Flag to work on PBS Selector or not.</param>
        /// <param name="worksheetSets">Flag to work on Outputs Selector or not.</param>
        /// <param name="escalations">Flag to work on Escalation Selector or not.</param>
        /// <param name="uncertainty">Flag to work on Uncertainty Selector or not.</param>
        /// <param name="attributes">Flag to work on Attributes or not.</param>
        /// <param name="notes">Flag to work on Notes or not.</param>
        /// <summary>Calls existing functions to perform Project Data Selection Preview or OK.</summary>
        public void SelectProjectData(bool projectProperties, bool worksheetSets, bool escalations, bool uncertainty, bool attributes, bool notes)
        {
            
            myVM.SetIsAPI(!displayErrorMsgs);
            // No workbook name is passed here either; the VM works from its own current project.
            myVM.SelectProjectData(projectProperties, worksheetSets, escalations,  uncertainty,  attributes, notes);
            myVM.SetIsAPI(false);
        }//SelectProjectData()

        #endregion

        #region Other

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to perform Input Difference.</summary>
        public void InputDiff()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            myVM.InputDiff(Globals.ThisAddIn.Application.ActiveWorkbook.Name);
            myVM.SetIsAPI(false);
        }//InputDiff()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to perform Findings Report.</summary>
        public void GenerateFindingsSheet()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            myVM.FindingsFullLoad(Globals.ThisAddIn.Application.ActiveWorkbook.Name);
            myVM.SetIsAPI(false);
        }//GenerateFindingsSheet()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to perform MC Setup Optimizer.</summary>
        public void SetUpMCOptimizer()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            myVM.SetupMCOptimizer(Globals.ThisAddIn.Application.ActiveWorkbook.Name);
            myVM.SetIsAPI(false);
        }//SetUpMCOptimizer()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <summary>Calls existing functions to perform MC Results Detailed.</summary>
        public void DetailedMCResults()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            // The row and sheet come from the current Excel selection. The caller must select the
            // row of interest on the intended sheet before calling.
            int row = Globals.ThisAddIn.Application.ActiveCell.Row;
            // The cast throws InvalidCastException when the active sheet is not a Worksheet, such
            // as a chart sheet.
            string sheetName = ((Microsoft.Office.Interop.Excel.Worksheet)Globals.ThisAddIn.Application.ActiveSheet).Name;
            myVM.DetailedMCResults(Globals.ThisAddIn.Application.ActiveWorkbook.Name, row, sheetName);
            myVM.SetIsAPI(false);
        }//DetailedMCResults()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="sheetName">Name of the sheet to retrieve.</param>
        /// <returns>The sheet data.</returns>
        /// <summary>Calls existing functions to retrieve worksheet values for the specific worksheet.</summary>
        public object[,] GetSheetData(string sheetName)
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            // No workbook name is passed here, unlike the project calls; the VM alone decides
            // which workbook supplies the sheet.
            object[,] data = myVM.GetSheetDataByName(sheetName);
            myVM.SetIsAPI(false);
            return data;
        }//GetSheetData()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="column">Name of the column to retrieve.</param>
        /// <param name="sheetName">Name of the sheet to retrieve.</param>
        /// <returns>The column data.</returns>
        /// <summary>Calls existing functions to retrieve worksheet values for a column.</summary>
        public object[,] GetColumn(int column, string sheetName)
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            // The VM receives column - 1, so a caller asking for column 1 reaches the VM as index
            // 0. Callers number columns one higher than the VM does.
            object[,] data = myVM.GetColumn(column - 1, sheetName);
            myVM.SetIsAPI(false);
            return data;
        }//GetColumn()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="row">Name of the rof to retrieve.</param>
        /// <param name="sheetName">Name of the sheet to retrieve.</param>
        /// <returns>The row data.</returns>
        /// <summary>Calls existing functions to retrieve worksheet values for a row.</summary>
        public object[,] GetRow(int row, string sheetName)
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            // Same shift as in GetColumn: a caller's row 3 is passed to the VM as 2.
            object[,] data = myVM.GetRow(row - 1, sheetName);
            myVM.SetIsAPI(false);
            return data;
        }//GetRow()



        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <returns>A string from MainVM representing a message concerning the current project, 
        /// including project name, PBS file, and Escalation</returns>
        /// <summary>Calls an existing function to get the EXE's VM's message about the current project.</summary>
        public string GetCurrentProject()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            string currProj = myVM.GetCurrentProject();
            myVM.SetIsAPI(false);
            return currProj;
        }//GetCurrentProject()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="wbName">Workbook Name.</param>
        /// <param name="row">The active row.</param>
        /// <param name="favoriteName">The favorite Name</param>
        /// <returns>A report in an object.</returns>
        /// <summary>Get a favorite report without the dialog box being displayed.</summary>
        public object[,] GetReport(string wbName, int row, string favoriteName)
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            // This uses the caller's wbName rather than the active workbook, so the report can
            // come from a workbook that is not active.
            object[,] data = myVM.FavoritesReportWithoutDialog(wbName, row, favoriteName);
            myVM.SetIsAPI(false);
            return data;
        }//GetReport()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <returns>True if there are n0 Input changes since last calculate, false otherwise.</returns>
        /// <summary>Calls an existing function to determine if there are no Input changes since Calculate.</summary>
        public bool GetCalculatedFlag()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            bool calc = myVM.GetCalculatedFlag();
            myVM.SetIsAPI(false);
            return calc;
        }//GetCalculatedFlag()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <returns>True if there are no Input changes since last save, false otherwise.</returns>
        /// <summary>Calls an existing function to determine if there are no Input changes since last save.</summary>
        public bool GetProjectSavedFlag()
        {
            myVM.SetIsAPI(!displayErrorMsgs);
            bool calc = myVM.GetProjectSavedFlag();
            myVM.SetIsAPI(false);
            return calc;
        }//GetProjectSavedFlag()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <returns>Pairs of label and enabled state for the ribbon controls:
        ///          1) Open, 2) Save, 3) Save As,
        ///          4) Create New Project, 5) Calculate,
        ///          6) Run Calculators, 7) Calculator Lookup,
        ///          8) Setup Calibration, 9) Calibrate,
        ///          10) Select Inputs/Metrics, 11) Select Calculators,
        ///          12) Select Temporals, 13) Preferences
        ///          14) Findings
        ///          15) Input Difference
        ///          16) Monte Carlo
        ///          17) Pivot
        ///          18) Help
        /// </returns>
        /// Shows whether the associated control is enabled or not.
        public object[,] GetButtonStates()
        {
            myVM.SetIsAPI(!displayErrorMsgs);

            // This is a fixed 18-by-2 array. Column 0 holds the control's Label and column 1 its
            // Enabled flag. Row k (0-based) is item k+1 in the list above, so ret[4, 0] is the
            // Calculate label. COM callers read by position, so a new control belongs at the end
            // and existing rows must keep their order. Two rows come from menus (menu_MC,
            // menu_Help) rather than buttons.
            object[,] ret = {{ Globals.Ribbons.TpXlRibbon.btn_Open.Label, Globals.Ribbons.TpXlRibbon.btn_Open.Enabled },
                                   { Globals.Ribbons.TpXlRibbon.btn_Save.Label, Globals.Ribbons.TpXlRibbon.btn_Save.Enabled },
                                   { Globals.Ribbons.TpXlRibbon.btn_SaveAs.Label, Globals.Ribbons.TpXlRibbon.btn_SaveAs.Enabled },
                                   { Globals.Ribbons.TpXlRibbon.btn_Create.Label, Globals.Ribbons.TpXlRibbon.btn_Create.Enabled },
                                   { Globals.Ribbons.TpXlRibbon.btn_Calc.Label, Globals.Ribbons.TpXlRibbon.btn_Calc.Enabled },
                                   { Globals.Ribbons.TpXlRibbon.btn_RunCalc.Label, Globals.Ribbons.TpXlRibbon.btn_RunCalc.Enabled },
                                   { Globals.Ribbons.TpXlRibbon.btn_calcLookup.Label, Globals.Ribbons.TpXlRibbon.btn_calcLookup.Enabled },
                                   { Globals.Ribbons.TpXlRibbon.btn_SetupCalibration.Label, Globals.Ribbons.TpXlRibbon.btn_SetupCalibration.Enabled },
                                   { Globals.Ribbons.TpXlRibbon.btn_RunCalib.Label, Globals.Ribbons.TpXlRibbon.btn_RunCalib.Enabled },
                                   { Globals.Ribbons.TpXlRibbon.btn_SelInpMet.Label, Globals.Ribbons.TpXlRibbon.btn_SelInpMet.Enabled },
                                   { Globals.Ribbons.TpXlRibbon.btn_SelCalculators.Label, Globals.Ribbons.TpXlRibbon.btn_SelCalculators.Enabled },
                                   { Globals.Ribbons.TpXlRibbon.btn_SelTemporals.Label, Globals.Ribbons.TpXlRibbon.btn_SelTemporals.Enabled },
                                   { Globals.Ribbons.TpXlRibbon.btn_Prefs.Label, Globals.Ribbons.TpXlRibbon.btn_Prefs.Enabled },
                                   { Globals.Ribbons.TpXlRibbon.btn_findingsFull.Label, Globals.Ribbons.TpXlRibbon.btn_findingsFull.Enabled},
                                   { Globals.Ribbons.TpXlRibbon.btn_InputDiff.Label, Globals.Ribbons.TpXlRibbon.btn_InputDiff.Enabled},
                                   { Globals.Ribbons.TpXlRibbon.menu_MC.Label, Globals.Ribbons.TpXlRibbon.menu_MC.Enabled },
                                   { Globals.Ribbons.TpXlRibbon.btn_GetPivot.Label, Globals.Ribbons.TpXlRibbon.btn_GetPivot.Enabled },
                                   { Globals.Ribbons.TpXlRibbon.menu_Help.Label, Globals.Ribbons.TpXlRibbon.menu_Help.Enabled }};

            myVM.SetIsAPI(false);

            return ret;
        }//GetButtonStates()

        //----------------------------------------------------------------------------------------------------

        /// <remarks>This method is exposed to COM.</remarks>
        /// <returns>Any error messages that are currently in the apiMessage field of MainViewModel.</returns>
        /// <summary>Returns any error messages associated with the validity flags after method calls.</summary>
        public string GetAPIMessage()
        {
            // This is the only API method that leaves IsAPI untouched. It just reads the message
            // the VM currently holds, so it can be called right after another method to see what
            // that call left.
            return myVM.GetAPIMessage();
        }//GetAPIMessage()

        #endregion


        #region IDisposable Members


        /// <remarks>This method is not exposed to COM.</remarks>
        /// <summary>Calls Dispose(bool disposing), then calls GC.SuppressFinalize(this).</summary>
        public void Dispose()
        {
            Dispose(true);
            // Dispose has already run, so the garbage collector is told not to call a finalizer
            // for this object.
            GC.SuppressFinalize(this);
        }

        /// <remarks>This method is exposed to COM.</remarks>
        /// <param name="displayErrorMsgs">
        /// True means error messages will be displayed.
        /// False means error message will not be displayed.
        /// Default value is false.
        /// </param>
        /// <summary>Sets whether we will display errors from the Excel side or not.</summary>
        public void SetDisplayErrorMsgs(bool displayErrorMsgs)
        {
            // The VM is not touched here. The new value takes effect when the next API method
            // reads it on entry.
            this.displayErrorMsgs = displayErrorMsgs;
        }//SetDisplayErrorMsgs()

        /// <remarks>This method is not exposed to COM.</remarks>
        /// <param name="disposing">True if called by Dispose().</param>
        /// <summary>Marks this object as disposed.</summary>
        protected virtual void Dispose(bool disposing)
        {
            // A second Dispose returns here without doing anything more.
            if (this.disposed)
            {
                return;
            }

            // Dispose releases nothing held in the fields; it only records that it has run.
            this.disposed = true;  //so we won't dispose twice

        }//Dispose()



        #endregion
    }//TPXLApi

    #endregion
}
