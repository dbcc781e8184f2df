using System;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Collections.Generic;
using System.Reflection;
using TruePlanningXLBrain;
using TruePlanningXLDomain;
using System.IO;

/**
 * Main ViewModel serves as a faux Controller from the MVC framework.
 * As such, this will hold reference to the methods that update the Model (the brain.).
 * These methods will be exposed to the outside application (e.g, TruePlanning Excel instance
 * as the public methods to this class.
 * 
 * All events on the View are routed through this controller via the commands that
 * events will be handling, which will be turned into the calls to the methods in this
 * class.  
 *
 */
namespace TruePlanningXLVM.ViewModels
{
    /// <summary>
    /// Every dialog is raised through an event and skipped when no handler is attached. Operations
    /// that set a CurrentOperation reset it to NONE in a finally, and errors are reported through
    /// SendErrMsg rather than thrown.
    /// </summary>
    [SuppressMessage("ReSharper", "UnusedMemberInSuper.Global")]
    [SuppressMessage("ReSharper", "UnusedMemberInSuper.Global")]
    public class MainViewModel
    {
        private IBrain myBrain;  //call the interface which should help unit testing with dependency injection.
        private string resourceValue;  //Test to make sure this project has language references
        private string curTPVersion;  //The "correct" version of TruePlanningXL according to ModelCenter.
        /// <summary>
        /// Set by SetCloseApplicationVariables and read by ExcelClosing. The three fields below
        /// only matter while this is true.
        /// </summary>
        private bool closeFromAPI;  //Represents whether the Excel workbook is closing from an API close command 
        private bool calculateAPIClose;  //Represents whether parameters are to be calculated upon close from the API
        private string saveDialogOptionAPIClose;  //Represents what option to select from the Dirty Project handling dialog box upon close from the API
        private string saveAsFileNameAPIClose;  //Represents the file to be saved upon close if the SaveAs option is to be selected from the Dirty Project handling dialog box

        /// <summary>
        ///     The constructor for this class simply does nothing but set the brain variable.  No business logic happens
        ///     here
        /// </summary>
        /// <param name="inBrain">The brain that holds the model.</param>
        /// <param name="inTPVersion">The correct version of TruePlanningXL according to ModelCenter.</param>
        public MainViewModel(IBrain inBrain, string inTPVersion)
        {
            myBrain = inBrain;
            curTPVersion = inTPVersion;
            try
            {
                // A failure loading preferences is reported, but construction still completes.
                myBrain.LoadPreferences();
            }
            catch (Exception ex)
            {
                myBrain.SendErrMsg(ex.Message, ex.ToString());
            }
        }

        /// <summary>
        ///     Raised to display the preferences dialog.
        /// </summary>
        public event EventHandler<MainViewModel_LaunchPrefsEventArgs> LaunchPreferencesDialogEvent;
        /// <summary>
        ///     Raised to display the inputs/metrics selection dialog.
        /// </summary>
        public event EventHandler<MainViewModel_LaunchInpMetEventArgs> LaunchMainViewInpMetDialogEvent;
        /// <summary>
        ///     Raised to update the menu status text.
        /// </summary>
        public event EventHandler<MainViewModel_SetMenuStatusEventArgs> SetMenuStatusEvent;
        /// <summary>
        ///     Raised to display the calibration setup dialog.
        /// </summary>
        public event EventHandler<MainViewModel_SetupCalibrationEventArgs> LaunchSetupCalibrationEvent;
        /// <summary>
        ///     Raised to display the temporal selector dialog.
        /// </summary>
        public event EventHandler<MainViewModel_SetupTemporalEventArgs> LaunchTemporalsEvent;
        /// <summary>
        ///     Raised to ask the user how to handle a dirty project.
        /// </summary>
        public event EventHandler<MainViewModel_DirtyProjectHanlingEventArgs> DirtyProjectHandlingEvent;
        /// <summary>
        ///     Raised to ask the user how to handle a dirty Excel workbook.
        /// </summary>
        public event EventHandler<MainViewModel_DirtyExcelHandlingEventArgs> DirtyExcelHandlingEvent;
        /// <summary>
        ///     Raised to display the calculator selector dialog.
        /// </summary>
        public event EventHandler<MainViewModel_SelectCalculatorsEventArgs> SelectCalculatorsEvent;
        /// <summary>
        ///     Raised to display the help form.
        /// </summary>
        public event EventHandler<MainViewModel_HelpFormEventArgs> HelpFormEvent;
        /// <summary>
        ///     Raised to display the lookup calculator values dialog.
        /// </summary>
        public event EventHandler<MainViewModel_LaunchLookupCalcValuesEventArgs> LookupCalcValuesEvent;
        /// <summary>
        ///     Raised to display the create project information dialog.
        /// </summary>
        public event EventHandler<MainViewModel_CreateProjectInfoEventArgs> CreateProjectInfoEvent;
        /// <summary>
        ///     Raised to display the reports dialog.
        /// </summary>
        public event EventHandler<MainViewModel_ReportsEventArgs> ReportsEvent;

        /// <summary>
        ///     Method for testing language resources.  This should never be used in the production system, but is here for unit
        ///     tests.
        /// </summary>
        /// <param name="val">The string value that should be returned.</param>
        public void SetResourceValue(string val)
        {
            resourceValue = val;
        }

        /// <summary>
        ///     OpenProject. This method will open a project after prompting the user if the current project is dirty.
        /// </summary>
        /// <param name="wbName">The name of the currently active Excel workbook</param>
        /// <param name="projectPath">The path to the project that the user wants to open.</param>
        /// <param name="calculate">True to calculate the project, false otherwise.</param>
        public void OpenProject(string wbName, string projectPath, bool calculate, string saveDialogOption = null, string saveAsFileName = null)
        {
            try
            {
                LogWorkbookName(wbName, "OpenProject");
                myBrain.LogMsg("MainViewModel.OpenProject - start");
                string previousProjectPath = myBrain.GetTPFileName();
                // Calculates before the dirty-project prompt so that choosing Save there writes
                // calculated values. This is skipped when calculate is false, Excel has no
                // changes, or no project is open.
                if (myBrain.GetExcelDirty() && myBrain.IsProjectOpen() && calculate)
                {
                    CalculateProject(wbName);
                }
                // False means Cancel, or an option that matches nothing, was chosen; no project is
                // opened.
                if (!ContinueWithProjectDirty(wbName, false, calculate, saveDialogOption, saveAsFileName))
                {
                    myBrain.LogMsg("MainViewModel.OpenProject - Project was dirty, user chose not to continue");
                    return;
                }
                // Reset to NONE in the finally on every exit, including the early returns.
                myBrain.SetCurrentOperation(CurrentOperation.OPEN);
                myBrain.SendStatus("Opening project");
                //open project and bail if no project was opended
                if (!myBrain.OpenTruePlanningProject(projectPath))
                {
                    // user could have selected an invalid project
                    // we need to be in a good state or want to roll back to the project that was open
                    //     Either no project open, or project that was open when OpenProject was called
                    if (!String.Equals(previousProjectPath, ""))
                    {
                        // Only an empty previous path counts as "no project was open". Any other
                        // value, null included, is written back so the brain names the project
                        // that was open before.
                        myBrain.SetTPFileName(previousProjectPath);
                    }
                    else
                    {
                        // Nothing was open before either, so the status text and the Excel dirty
                        // flag are reset to the no-project state.
                        myBrain.LogMsg("MainViewModel.OpenProject - Project not opened, bail");
                        myBrain.SendStatus("");
                        myBrain.SetExcelDirty(false);
                        SetProjectStatusMsg("No Project Open");
                        SetProjectStatusMsg("ExcelProjectNone");
                        SetProjectStatusMsg("ProjectFileNone");
                    }
                    //we dont want to continue, we didn't open project. 
                    return;
                }
                OpenProjectInternal();
                // SRS 5.1.25.4 When the project is opened, the first sheet on the active 
                //  workbook will be the Cost Objects sheet when it exists.
                SelectSheetById("Cost Objects");
                // ExcelClosing compares against this name and ignores closes of other workbooks.
                myBrain.SetOriginalWorkbookName(wbName);
                myBrain.LogMsg("MainViewModel.OpenProject - Complete");
            }
            catch (Exception ex)
            {
                myBrain.LogMsg(string.Format("MainViewModel.OpenProject - Error: {0}", ex.ToString()));
                myBrain.SendErrMsg(ex.Message, ex.ToString());
            }
            finally
            {
                myBrain.SetCurrentOperation(CurrentOperation.NONE);
            }
        }
        /// <summary>
        ///     Calculates the current project      
        /// </summary>
        /// <param name="wbName">Name of the current workbook. Used for logging purposes currently</param>
        public bool CalculateProject(string wbName, bool worksheetSetsSheetChanged=true)
        {
            try
            {
                LogWorkbookName(wbName, "CalculateProject");
                // Returns false when the project-open check fails; nothing is calculated.
                if (!myBrain.TestAndNotifyTPProjectOpen())
                {
                    return false;
                }
                // SRS F.5.1.2.2 	The TruePlanningXL shall save the current cell (from which the 
                //  Calculate button is pressed) before clearing the back data entries on the 
                //  workbook.  The TruePlanningXL shall then return to the saved cell after the 
                //  workbooks has been completely loaded with the project contents.   
                // This save cell operation is handled deeeper in the xls brain actually.  However
                // when CalculateProject launches a dialog, the captured cell is lost, thus we do it here.
                string currSheetName = GetCurrentSheet();
                myBrain.SetCurrentOperation(CurrentOperation.CALC);
                // worksheetSetsSheetChanged is passed through as updateClones; it defaults to
                // true.
                myBrain.CalculateProject(true, false, updateClones: worksheetSetsSheetChanged);
                // Runs only when the calculation did not throw. On an exception the active sheet
                // is left wherever the calculation put it.
                SelectSheetByName(currSheetName);
                // Execution gets to this point then the project was calculated. At this time
                // we can say excel is synchronized, and mark it as upated.
                SetProjectStatusMsg("ExcelProjectSame");
                SetProjectStatusMsg("ProjectFileDifferent");
            }
            catch(InputValidationException)
            {
                // A validation failure returns false without calling SendErrMsg. SaveAsProject
                // stops when it gets false.
                return false;
            }
            catch (Exception ex)
            {
                myBrain.SendErrMsg(ex.Message, ex.ToString());
                return false;
            }
            finally
            {
                // just in case we ever exit in a dirty state.. restore to not
                myBrain.SetCurrentOperation(CurrentOperation.NONE);
            }

            // True only when the calculation finished without an exception.
            return true;
        }
        /// <summary>
        ///     SaveProject - Save's the project state to the project file 
        /// </summary>
        /// <param name="wbName">Name of the current workbook. Used for logging purposes currently</param>
        /// <param name="calculate">True to calculate project when save is pressed. Handled by Excel.</param>
        public void SaveProject(string wbName, bool calculate)
        {
            // Logged outside the try, so an exception from logging reaches the caller.
            LogWorkbookName(wbName, "SaveProject");
            try
            {
                if (!myBrain.TestAndNotifyTPProjectOpen())
                {
                    return;
                }
                myBrain.SetCurrentOperation(CurrentOperation.SAVE);
                // cleared synchronization only on if calc specified
                if (myBrain.GetExcelDirty() && myBrain.IsProjectOpen() && calculate)
                {
                    CalculateProject(wbName);
                }
                myBrain.SaveTruePlanningProject();
                // saved work is in sync
                SetProjectStatusMsg("ProjectFileSame");
            }
            catch (Exception ex)
            {
                // The match is on message text, so this branch applies only while the thrown
                // message contains this exact phrase. A project that needs Save As gets the
                // localized hint instead of the error dialog.
                if(ex.Message.Contains("Use Save As method to save current project"))
                {
                    string saveAsMsg = myBrain.LRS(strName: "Err_ProjectFromOlderVersionUseSaveAs");
                    myBrain.SendMsg(msg: saveAsMsg);
                }
                else
                {
                    myBrain.SendErrMsg(ex.Message, ex.ToString());
                }
            }
            finally
            {
                myBrain.SetCurrentOperation(CurrentOperation.NONE);
            }
        }
        /// <summary>
        ///     SaveAsProject - Save's the project state to a project file with a new name
        /// </summary>
        /// <param name="wbName">Name of the current workbook. Used for logging purposes currently</param>
        /// <param name="calculate">True to calculate project when save-as is pressed. Handled by Excel.</param>
        public void SaveAsProject(string wbName, bool calculate, string saveAsFileName = null)
        {
            LogWorkbookName(wbName, "SaveAsProject");
            try
            {
                if (!myBrain.TestAndNotifyTPProjectOpen())
                {
                    return;
                }
                myBrain.SetCurrentOperation(CurrentOperation.SAVE);
                // cleared synchronization only on if calc specified
                if (myBrain.GetExcelDirty() && myBrain.IsProjectOpen() && calculate)
                {   
                    bool calcSuccess = CalculateProject(wbName);
                    // A failed calculation stops the Save As before SaveAsTruePlanningProject is
                    // called, so no file is written.
                    if (!calcSuccess)
                    {
                        return;
                    }
                }
                // The statuses change only when SaveAsTruePlanningProject returns true; a false
                // result leaves them as they were.
                if (myBrain.SaveAsTruePlanningProject(saveAsFileName))
                {
                    // saved work is in sync
                    SetProjectStatusMsg("ProjectFileSame");
                    // since this is a new project name, then also update the title too
                    SetProjectStatusMsg(myBrain.GetTPFileName());
                }
            }
            catch (Exception ex)
            {
                myBrain.SendErrMsg(ex.Message, ex.ToString());
            }
            finally
            {
                myBrain.SetCurrentOperation(CurrentOperation.NONE);
            }
        }

        /// <summary>
        /// Loads up the given preferences and displays the reports dialog.
        /// </summary>
        /// <param name="wbName">Name of the current workbook. Used for logging purposes currently</param>
        /// <param name="row">The row of the Cost Objects tab. Used for logging purposes currently</param>
        public void FavoritesReport(string wbName, int row)
        {
            LogWorkbookName(wbName, "Favorites Report");
            try
            {
                if (!myBrain.TestAndNotifyTPProjectOpen())
                {
                    return;
                }
                ReportsViewModel reportVm = new ReportsViewModel(myBrain,row);
                ReportsEvent.Invoke(this, new MainViewModel_ReportsEventArgs(reportVm));
            }
            catch (Exception ex)
            {
                myBrain.SendErrMsg(ex.Message, ex.ToString());
            }
            finally
            {
                myBrain.SetCurrentOperation(CurrentOperation.NONE);
            }
        }

        /// <summary>
        /// Builds a report using the currently selected favorite without displaying a reports dialog.
        /// </summary>
        /// <param name="wbName">Name of the current workbook. Used for logging purposes currently</param>
        /// <param name="row">The row of the Cost Objects tab. Used for logging purposes currently</param>
        /// <param name="favoriteName">The name of the favorite report.</param>
        public object[,] FavoritesReportWithoutDialog(string wbName, int row, string favoriteName)
        {
            LogWorkbookName(wbName, "Favorites Report");
            try
            {
                if (!myBrain.TestAndNotifyTPProjectOpen())
                {
                    // An empty 0 by 0 array, never null, is returned when no project is open and,
                    // through the final return, on any error.
                    return new object[0, 0];
                }
                ReportsViewModel reportVm = new ReportsViewModel(myBrain, row);
                return reportVm.CreateReportSheet(favoriteName, row);
            }
            catch (Exception ex)
            {
                myBrain.SendErrMsg(ex.Message, ex.ToString());
            }
            finally
            {
                myBrain.SetCurrentOperation(CurrentOperation.NONE);
            }
            return new object[0, 0];
        }

        /// <summary>
        ///     Determines whether excel should be calculated before saving (e.g., complete parameter set)
        /// </summary>
        /// <returns>A boolean denoting whether excel should be calculated before saving.</returns>
        public bool CalculateBeforeSave()
        {
            var calculateBeforeSave = false;
            //only handle dirty excel if we are on operating mode.
            if (myBrain.GetExcelDirty() && myBrain.IsProjectOpen())
            {
                // The answer is read from dh.Calculate after the event. With no handler attached
                // it keeps whatever value the view model starts with.
                var dh = new DirtyExcelHandlerViewModel("Calculate") { CalcStr = "Calculate", IgnoreStr = "Discard" };
                if(DirtyExcelHandlingEvent!=null)
                    DirtyExcelHandlingEvent.Invoke(this, new MainViewModel_DirtyExcelHandlingEventArgs(dh));
                calculateBeforeSave = dh.Calculate;
            }
            return calculateBeforeSave;

        }

        /// <summary>
        /// Sets the appropriate variables for closing the Excel workbook from an API close command.
        /// </summary>
        /// <param name="wbName">Name of the current workbook. Used for logging purposes currently.</param>
        /// <param name="calculate">Denotes whether the project should be calculated upon workbook close.</param>
        /// <param name="saveDialogOption">The option of the Dirty Project handling dialog box that should be selected upon workbook close. "Save", "SaveAs", or "Discard".</param>
        /// <param name="saveAsFileName">The full path of what the file should be named when exiting with the SaveAs option.</param>
        public void SetCloseApplicationVariables(string wbName, bool calculate, string saveDialogOption = null, string saveAsFileName = null)
        {
            LogWorkbookName(wbName, "SetCloseApplicationVariables");
            // Nothing in this class sets closeFromAPI back to false. After one call, every later
            // ExcelClosing on this instance takes the API path with the options stored here.
            closeFromAPI = true;
            calculateAPIClose = calculate;
            saveDialogOptionAPIClose = saveDialogOption;
            saveAsFileNameAPIClose = saveAsFileName;
        }

        /// <summary>
        /// Stops the project and cleans up project resources, handling a dirty project first.
        /// </summary>
        /// <param name="wbName">Name of the current workbook. Used for logging purposes currently</param>
        public void ExcelClosing(string wbName)
        {
          LogWorkbookName(wbName, "ExcelClosing");

          string originalExcel = myBrain.GetOriginalWorkBookName();
          // Closes of any workbook other than the one that opened or created the project are
          // ignored. While no original name is recorded (null), every close goes through.
          if (originalExcel != null && wbName != originalExcel)
              return;

          if (closeFromAPI)
          {
            // API close: the options stored by SetCloseApplicationVariables replace both the
            // calculate prompt and the dirty-project dialog.
            if (myBrain.GetExcelDirty() && myBrain.IsProjectOpen() && calculateAPIClose)
            {
              CalculateProject(wbName);
            }
            ContinueWithProjectDirty(wbName, excelClosing: true, calculate: calculateAPIClose,
              saveDialogOption: saveDialogOptionAPIClose, saveAsFileName: saveAsFileNameAPIClose);
          }
          else
          {
            // Interactive close: CalculateBeforeSave asks through DirtyExcelHandlingEvent, and it
            // returns false without asking when Excel is clean or no project is open.
            if (CalculateBeforeSave())
            {
              CalculateProject(wbName);
            }
            // CalculateBeforeSave is evaluated again for the calculate argument, so the Excel
            // dialog is raised a second time if Excel still reads as dirty at this point.
            ContinueWithProjectDirty(wbName, excelClosing: true, calculate: CalculateBeforeSave());
          }
          // Shutdown runs whatever ContinueWithProjectDirty returned. Choosing Cancel while
          // closing only skips the save; it does not keep the project open.
          myBrain.StopTruePlanning(wbName);
          myBrain.SetExcelDirty(false);
          SetProjectStatusMsg("ExcelProjectNone");
          SetProjectStatusMsg("ProjectFileNone");
          SetProjectStatusMsg("No Project Open");
        }

        /// <summary>
        ///     Find the full set of metrics within the project and load them to excel by appending them to the right side of the
        ///     iteration counts.
        /// </summary>
        /// <param name="wbName">Name of the current workbook. Used for logging purposes currently</param>
        public void FindingsFullLoad(string wbName)
        {
            LogWorkbookName(wbName, "FindingsFillLoad");
            try
            {
                if (!myBrain.TestAndNotifyTPProjectOpen())
                {
                    return;
                }
                myBrain.FindingsFullLoad();
            }
            catch (Exception ex)
            {
                myBrain.SendErrMsg(ex.Message, ex.ToString());
            }
        }
        /// <summary>
        ///     Run's a diff between inputs from the pbs sheet vs inputs from the cost objects sheets.
        /// </summary>
        /// <param name="wbName">Name of the current workbook. Used for logging purposes currently</param>
        public void InputDiff(string wbName)
        {
            LogWorkbookName(wbName, "InputDiff");
            try
            {
                if (!myBrain.TestAndNotifyTPProjectOpen())
                {
                    return;
                }
                myBrain.InputDiff();
            }
            catch (Exception ex)
            {
                myBrain.SendErrMsg(ex.Message, ex.ToString());
            }
        }
        /// <summary>
        /// Set up information for the Monte Carlo Optimizer from within Excel
        /// </summary>
        /// <param name="wbName">Name of the current workbook. Used for logging purposes currently</param>
        public void SetupMCOptimizer(string wbName)
        {
            LogWorkbookName(wbName, "SetupMCOptimizer");
            try
            {
                // There is no project-open check here. Existing optimizer columns are found before
                // the dialog, removed from its data, and the optimizer columns are then added back
                // before OKClicked applies the result.
                var colIndices = myBrain.FindMCOptimizerColumnsInInpMetData();
                SelInputMetricsViewModel vm = new SelInputMetricsViewModel(curTPVersion, false);
                vm.ConfigureVM(myBrain.GetPreferences().selectedImpMet, myBrain);
                if (LaunchMainViewInpMetDialogEvent != null) LaunchMainViewInpMetDialogEvent.Invoke(this, new MainViewModel_LaunchInpMetEventArgs(vm, false));
                vm.RemoveColumns(colIndices);
                var newInputMetricData = myBrain.AddMCOptimizerColumnstoInpMetData(vm.GetSetInpMetData());
                vm.SetupMCOptimizer(newInputMetricData);
                vm.OKClicked();
            }
            catch (Exception ex)
            {
                myBrain.SendErrMsg(ex.Message, ex.ToString());
            }
        }
        /// <summary>
        /// Gathers detailed Monte Carlo Optimizer data to display in Excel
        /// </summary>
        /// <param name="wbName">Name of the current workbook. Used for logging purposes currently</param>
        /// <param name="row">The row that the cursor is positioned in on the PBS sheet. Used to figure out the index of the selected costobject.</param>
        /// <param name="activeSheetName">The name of the active worksheet. Used to verify that the user is on the PBS sheet.</param>
        public void DetailedMCResults(string wbName, int row, string activeSheetName)
        {
            LogWorkbookName(wbName, "DetailedMCResults");
            try
            {
                if (!myBrain.TestAndNotifyTPProjectOpen())
                {
                    return;
                }
                // Compares the sheet name, not its ID, so only a sheet named exactly "PBS" passes.
                if (activeSheetName!= "PBS")
                {
                    myBrain.SendMsg("You have to be on the PBS sheet and select which cost object you want detailed results for.");
                    return;
                }
                myBrain.GetDetailedMCResults(row);
            }
            catch (Exception ex)
            {
                myBrain.SendErrMsg(ex.Message, ex.ToString());
            }
        }
        /// <summary>
        ///     Display's the TruePlanningXL About information.
        /// </summary>
        public void DisplayAbout()
        {
            // The version shown is the file version of this assembly.
            var fvi = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location);
            var version = fvi.FileVersion;
            // A null file name shows "No Project Open"; an empty name is shown as it is.
            var curProj = myBrain.GetTPFileName() == null ? "No Project Open" : myBrain.GetTPFileName();
            //send an information message of the TruePlanningXL About 
            myBrain.SendMsg("TruePlanningXL Version:  " + version + Environment.NewLine + Environment.NewLine +
                "Current Project: " + curProj);
        }

        /// <summary>
        ///     Launch's the tpxl help dialog
        /// </summary>
        public void DisplayHelp()
        {
            var vm = new HelpFormViewModel();
            if(HelpFormEvent!=null)
                HelpFormEvent.Invoke(this, new MainViewModel_HelpFormEventArgs(vm));
        }
       /// <summary>
       ///     Calibrate the project's selected inputs to have a value of the selected metric.
       ///     All input's equal to the pbs value will be set to be equal to the outer calibration value.
       /// </summary>
       /// <param name="wbName">Name of the current workbook. Used for logging purposes currently</param>
       /// <param name="worksheetSetsChanged">True to recreate all worksheet sets, false not to</param>
        public void RunCalibration(string wbName, bool worksheetSetsChanged=true)
        {
            LogWorkbookName(wbName, "RunCalibration");
            myBrain.LogMsg("MainViewModel.RunCalibration - Start");
            myBrain.SendStatus("Calculating before starting calibration");
            // Loaded outside the try, so a failure here propagates to the caller instead of being
            // reported.
            myBrain.LoadPreferences();
            try
            {
                if (!myBrain.TestAndNotifyTPProjectOpen())
                {
                    return;
                }
                // The four error codes each send a localized message and open the setup dialog
                // instead of calibrating, so calibration has to be started again afterwards.
                // "DoubleCalibSetupValid" runs the double calibration; any other status runs the
                // basic one.
                string updateCalibrationStat = myBrain.SheetSetUpForCalibration();
                if (updateCalibrationStat == "Err_NoCalibrationHeaders")
                {
                    myBrain.SendMsg(myBrain.LRS("Err_SetupCalibrationInPreferences"));
                    SetupCalibration(wbName);
                }
                else if (updateCalibrationStat == "Err_RequiredInputColumnsNotFound")
                {
                    myBrain.SendMsg(myBrain.LRS("Err_RequiredInputColumnsNotFound"));
                    SetupCalibration(wbName);
                }
                else if (updateCalibrationStat == "Err_Calibration_CalibrationInputNotSelected")
                {
                    myBrain.SendMsg(myBrain.LRS("Err_Calibration_CalibrationInputNotSelected"));
                    SetupCalibration(wbName);
                }
                else if (updateCalibrationStat == "Err_Calibration_CalibrationMetricNotSelected")
                {
                    myBrain.SendMsg(myBrain.LRS("Err_Calibration_CalibrationMetricNotSelected"));
                    SetupCalibration(wbName);
                }
                else if (updateCalibrationStat == "DoubleCalibSetupValid")
                    myBrain.CalibrateDouble(worksheetSetsChanged);
                else
                    myBrain.CalibrateBasic(worksheetSetsChanged);
            }
            catch (Exception ex)
            {
                myBrain.SendErrMsg(ex.Message, ex.ToString());
            }

        }
        /// <summary>
        ///     Raises SetupCalibrationEvent, sets vars to the dlgs data,
        ///     and updates preferences.
        /// </summary>
        public void SetupCalibration(string wbName)
        {
            LogWorkbookName(wbName, "SetupCalibration");
            var prefs = myBrain.GetPreferences();
            CalibSetupViewModel calibSetupVM = new CalibSetupViewModel(prefs, myBrain);
            if (LaunchSetupCalibrationEvent != null) LaunchSetupCalibrationEvent.Invoke(this, new MainViewModel_SetupCalibrationEventArgs(calibSetupVM, false));
            
            // Preferences are copied from the dialog only when it was not canceled.
            if (!calibSetupVM.Cancled)
            {
                var calibCO_A = calibSetupVM.CalibCO_A;
                var calibCO_B = calibSetupVM.CalibCO_B;
                var calibCO_Metric = calibSetupVM.CalibCO_Metric;
                var calibInputA = calibSetupVM.CalibInputA;
                var calibInputB = calibSetupVM.CalibInputB;
                var calibMetric = calibSetupVM.CalibMetric;
                var calibTolerance = calibSetupVM.CalibTolerance;
                var calibMaxTries = calibSetupVM.CalibMaxTries;
                var doubleCalib = calibSetupVM.DoubleCalibCLicked;
                var calibHighlightFailures = calibSetupVM.HighlightFailuresClicked;
                var calibApplyCalibrations = calibSetupVM.ApplyCalibrationsClicked;


                prefs.CalibrationCO_A = calibCO_A;
                prefs.CalibrationCO_B = calibCO_B;
                prefs.CalibrationCO_Metric = calibCO_Metric;
                prefs.CalibrationInput_A = calibInputA;
                prefs.CalibrationInput_B = calibInputB;
                prefs.CalibrationMetric = calibMetric;
                prefs.CalibrationTolerance = calibTolerance;
                prefs.CalibrationMaxTries = calibMaxTries;
                prefs.DoubleCalib = doubleCalib;
                prefs.CalibrationHighlightFailures = calibHighlightFailures;
                prefs.CalibrationApplyCalibrations = calibApplyCalibrations;

                myBrain.UpdatePreferences(prefs);

                // Columns are created only after the new settings have been stored with
                // UpdatePreferences.
                if (calibSetupVM.CreateColumnsClicked)
                {
                    calibSetupVM.CreateColumns();
                }
            }
            // Runs even when the dialog was canceled.
            myBrain.SavePreferenceData();
        }
        /// <summary>
        ///     Refresh's the excel data with the current project data.
        ///     This also updates the sheets to reflect any change in preferences.
        /// </summary>
        public void Refresh()
        {
            try
            {
                // Reloaded first so the refill reflects any preference changes made on file.
                myBrain.LoadPreferences();
                myBrain.FillExcelFromProject(true);
            }
            catch (Exception ex)
            {
                myBrain.SendErrMsg(ex.Message, ex.ToString());
            }
        }
        /// <summary>
        /// A wrapper on the brain's send message method. This is put here because the brain method cannot be accessed in python.
        /// </summary>
        /// <param name="msg">The message to be shown in the message box.</param>
        public void SendMsg(string msg)
        {
            myBrain.SendMsg(msg);
        }
        /// <summary>
        ///     Raise's a Create Project event for the catching window(s) to respond too.
        /// </summary>
        /// <param name="wbName">Name of the current workbook. Used for logging purposes currently</param>
        public void CreateProject(string wbName,  string countryName=null, string escName=null, string pppYear=null, bool isMetricDefault = false, String fileName = null, bool preExistingEscal = true)
        {
            // Kept for rollback. If creation fails, the catch reopens this project, or shuts down
            // when this value is null or empty.
            var currentFilename = myBrain.GetTPFileName();
            bool escalationAdded = false;
            try
            {
                myBrain.LogMsg("MainViewModel.CreateProject - start");
                myBrain.SendStatus("Getting default values");
                myBrain.LogMsg("MainViewModel.CreateProject - getting default values");
                myBrain.SetCurrentOperation(CurrentOperation.CREATE);
                var priorDefaultValues = myBrain.GetCreateProjectDefaultValues();
                if (CreateProjectInfoEvent != null)
                {
                    // The dialog is shown only when country, escalation or year is missing, so
                    // callers passing all three skip it. With no CreateProjectInfoEvent handler,
                    // both the dialog and the stored-defaults update are skipped and the arguments
                    // are used as given.
                    if (countryName == null || escName == null || pppYear == null)
                    {
                        var createProjVM = new CreateProjectInfoViewModel();
                        // Stored defaults have the form "country;escalation;year" as written
                        // below. Index 0 is the country and index 1 the escalation; the year is
                        // not prefilled.
                        createProjVM.CountryName = priorDefaultValues[0];
                        createProjVM.EscName = priorDefaultValues[1];
                        var dropDownLists = myBrain.GetCreateProjectInfoLists();
                        createProjVM.Countries = dropDownLists.Item1;
                        createProjVM.Escalations = dropDownLists.Item2;
                        createProjVM.PPPYears = dropDownLists.Item3;

                        List<string> importedEscalNames = new List<string>();
                        List<string> importedCountries = new List<string>();
                        List<string> importedYears = new List<string>();
                        if (sheetExistsByID("Escalations"))
                        {
                            // Row 1 holds the headers and data starts at row 2. The three lists
                            // are paired by row index in the loop below, so they must be the same
                            // length, or indexing throws ArgumentOutOfRangeException.
                            importedEscalNames = GetColumnValuesFromSheet(wbName, "Escalations", "Name", 1);
                            importedCountries = GetColumnValuesFromSheet(wbName, "Escalations", "Country", 1);
                            importedYears = GetColumnValuesFromSheet(wbName, "Escalations", "Year of Economics", 1);
                        }

                        //Need 1 escalation name per row; otherwise a key issue will arise in createProjectWindow.
                        createProjVM.ImportedEscalationNames = new List<string>();
                        createProjVM.ImportedCountryDictionary = new Dictionary<string, string>();
                        createProjVM.ImportedYearDictionary = new Dictionary<string, string>();
                        // Names already in the project's escalation list are left out. Each
                        // remaining name becomes a dictionary key, so a name repeated on the sheet
                        // makes Add throw ArgumentException, which is handled by the outer catch.
                        for (int i = 0; i < importedEscalNames.Count; i++)
                        {
                            if (!createProjVM.Escalations.Contains(importedEscalNames[i]))
                            {
                                createProjVM.ImportedEscalationNames.Add(importedEscalNames[i]);
                                createProjVM.ImportedCountryDictionary.Add(importedEscalNames[i], importedCountries[i]);
                                createProjVM.ImportedYearDictionary.Add(importedEscalNames[i], importedYears[i]);
                            }

                        }

                        CreateProjectInfoEvent.Invoke(this, new MainViewModel_CreateProjectInfoEventArgs(createProjVM));
                        // Canceling creates nothing. The finally still resets the current
                        // operation.
                        if (createProjVM.IsCanceled)
                        {
                            return;
                        }
                        countryName = createProjVM.SelectedCountryName;
                        escName = createProjVM.SelectedEscalName;
                        pppYear = createProjVM.SelectedPPPYear;
                        isMetricDefault = createProjVM.isMetricDefault;
                        preExistingEscal = createProjVM.ExistingGlobalEscal;

                        // When an existing global escalation is chosen, a sheet set with the same
                        // name would clash, so the user is told and creation stops before anything
                        // is made. & evaluates both sides, which is harmless here.
                        if (importedEscalNames.Contains(escName) & preExistingEscal)
                        {
                            SendMsg("The Escalations sheet contains an escalation set with the same name as the selected default escalation set." +
                                                " Please rename the escalation set within the sheet or select a different default escalation set." +
                                                " Alternatively, use the \"Custom Escalation\" tab to create a project which uses an escalation set" +
                                                " from the Escalations sheet as the project's default escalation set.");
                            return;
                        }
                    }
                
                    // don't save the name of the escalation file by default
                    var newDefaultValues = countryName + ";" + escName + ";" + pppYear;
                    // With countryName "CountryA", escName "EscB" and pppYear "YearC", the value
                    // stored is "CountryA;EscB;YearC". It is stored only when an existing global
                    // escalation was chosen.
                    if (preExistingEscal)
                        myBrain.SetCreateProjectDefaultValues(newDefaultValues);
                }
                myBrain.SendStatus("Loading Preferences");

                myBrain.LoadPreferences();
                // A valid PBS sheet is required. Without one the else branch throws, and the catch
                // rolls back to the previous state.
                if (myBrain.ValidPBSSheetExists())
                {
                    try
                    {
                        // A file-based escalation set is added as a global set first.
                        // escalationAdded makes every later exit remove it again.
                        if (!preExistingEscal)
                        {
                            myBrain.SendStatus("Adding Global Escalation Set");
                            myBrain.AddGlobalEscalationSet(escName, fileName);
                            escalationAdded = true;
                        }
                        myBrain.SendStatus("Creating project");
                        myBrain.CreateTruePlanningProject(countryName, escName, pppYear, isMetricDefault, fileName);
                    }
                    catch (InputValidationException)
                    {
                        //don't want to continue with project creation is validation fails.
                        if (escalationAdded)
                            myBrain.RemoveGlobalEscalation(escName);
                        // A validation failure removes the added set and stops quietly. The
                        // catch's rollback does not run on this path.
                        return;
                    }


                    //update title to reflect the project name.
                    SetProjectStatusMsg(myBrain.GetTPFileName());
                    //Calcualte the project for the first time
                    myBrain.SendStatus("Updating and calculating project");
                    myBrain.CalculateProject(false, true, updateClones:true);

                    //Run the calculators
                    if (myBrain.RunCalculators(true))
                    {
                        // A second calculation runs only when RunCalculators returns true.
                        myBrain.CalculateProject(false, false, updateClones: true);
                    }

                    //Save the project 
                    myBrain.SetExcelDirty(false);
                    // calculate is false, so SaveProject will not calculate again. SaveProject
                    // catches its own exceptions, so a failed save here does not reach the
                    // rollback in the catch.
                    SaveProject(wbName, false);
                    // Excel is marked clean on both sides of the save, so the new project starts
                    // with no pending Excel changes.
                    myBrain.SetExcelDirty(false);

                    //Update menu statuses
                    SetProjectStatusMsg("ExcelProjectSame");
                    SetProjectStatusMsg("ProjectFileSame");
                    myBrain.SendStatus("Create Project: Complete");
                    // Recorded so that ExcelClosing acts on this workbook and ignores others.
                    myBrain.SetOriginalWorkbookName(wbName);
                }
                else
                {
                    // Don't need to check for calculators sheets here because has to be a project sheet to be valid pbs sheet
                    throw new Exception(
                        "Cannot create project because a valid Excel sheet with the minimum required headers was not found. " +
                        "The required headers can be supplied by formatting a sheet from the 'Select Inputs/Metrics' menu option.");
                }
                // The success path removes the added global set as well. Together with the
                // validation return and the catch, every exit after AddGlobalEscalationSet removes
                // it.
                if (escalationAdded)
                    myBrain.RemoveGlobalEscalation(escName);
                if (SetMenuStatusEvent != null)
                    SetMenuStatusEvent.Invoke(this, new MainViewModel_SetMenuStatusEventArgs(string.Format("{0}", myBrain.GetTPFileName())));
            }
            catch (Exception ex)
            {
                if (escalationAdded)
                    myBrain.RemoveGlobalEscalation(escName);
                // Deletes whatever file the brain now reports as the project file, if that file
                // exists and is not the project that was open before.
                if (myBrain.GetTPFileName() != currentFilename && File.Exists(myBrain.GetTPFileName())) { File.Delete(myBrain.GetTPFileName()); }

                myBrain.LogMsg(string.Format("MainViewModel.OpenProject - Error: {0}", ex.ToString()));
                myBrain.SendErrMsg(ex.Message, ex.ToString());
                // No project was open before, so shut down and show the no-project state.
                // Otherwise the previous file is reopened and Excel is flagged as differing from
                // it.
                if (String.IsNullOrEmpty(currentFilename))
                {
                    myBrain.StopTruePlanning(wbName);
                    SetProjectStatusMsg("ExcelProjectNone");
                    SetProjectStatusMsg("ProjectFileNone");
                    SetProjectStatusMsg("No Project Open");
                }
                else
                {
                    myBrain.OpenTruePlanningProject(currentFilename);
                    SetProjectStatusMsg(myBrain.GetTPFileName());
                    SetProjectStatusMsg("ProjectFileSame");
                    SetProjectStatusMsg("ExcelProjectDiferent");
                    // Recorded again so ExcelClosing keeps matching this workbook.
                    myBrain.SetOriginalWorkbookName(wbName);

                }

            }
            finally
            {
                myBrain.SetCurrentOperation(CurrentOperation.NONE);

            }
        }
        /// <summary>
        /// Determines whether a sheet with a certain ID exists in the workbook associated with brain.
        /// </summary>
        /// <param name="sheetID">The ID of the sheet that is being searched for.</param>
        /// <returns>True if the sheet exists, false otherwise.</returns>
        private bool sheetExistsByID(string sheetID)
        {
            return (myBrain.SheetExistsByID(sheetID));
        }
        /// <summary>
        /// Finds the names of the escalations from the Escalations tab of the workbook.
        /// </summary>
        /// <param name="wbName">Name of the current workbook.</param>
        /// <returns>The escalation names found on the sheet.</returns>
        private List<string> GetEscalNamesFromSheet(string wbName)
        {
            object[,] values = GetSheetDataByName("Escalations");

            List<string> escalNames = new List<string>();
            int nameIndex = 0;
            // If no "Name" header is found in row 1, nameIndex stays 0 and the first column is
            // read.
            for (int i = 0; i < values.GetLength(1); i++)
            {
                if ((string)values[1, i] == "Name")
                {
                    nameIndex = i;
                    break;
                }
            }

            // Data rows start at 2. The (string) cast throws InvalidCastException for a non-string
            // cell, while an empty cell gives null.
            for (int j = 2; j < values.GetLength(0); j++)
            {
                escalNames.Add((string)values[j, nameIndex]);
            }

            return escalNames;
        }
        /// <summary>
        /// Gets all the values of a specified column from a specific sheet.
        /// </summary>
        /// <param name="wbName">Name of the current workbook.</param>
        /// <param name="sheetName">Name of the current worksheet.</param>
        /// <param name="columnHeader">The name of the header of the column that needs to be returned.</param>
        /// <param name="headerRow">The row that has the column headers in it.</param>
        /// <returns>The values of the column below the header row.</returns>
        private List<string> GetColumnValuesFromSheet(string wbName, string sheetName, string columnHeader, int headerRow)
        {
            object[,] values = GetSheetDataByName(sheetName);

            List<string> returnedColumn = new List<string>();
            int columnIndex = 0;
            // If the header is not found, columnIndex stays 0 and the first column is returned.
            // A null cell is read as an empty string.
            for (int i = 0; i < values.GetLength(1); i++)
            {
                if (CO2S(values[headerRow, i]) == columnHeader)
                {
                    columnIndex = i;
                    break;
                }
            }

            // Reads from the row after the header to the end; for example, header row 1 with a
            // first dimension of 5 returns rows 2, 3 and 4.
            for (int j = headerRow + 1; j < values.GetLength(0); j++)
            {
                returnedColumn.Add(CO2S(values[j, columnIndex]));
            }

            return returnedColumn;
        }
        /// <summary>
        /// A wrapper on the brain's method. Updates the dirty dictionaries for calculators and notes.
        /// </summary>
        /// <param name="sheetName">The name of the sheet associated with the changed cell.</param>
        /// <param name="row">The row associated with the changed cell.</param>
        /// <param name="column">The column associated with the changed cell.</param>
        /// <param name="value2">The value associated with the changed cell.</param>
        /// <param name="sheetId">The id of the sheet associated with the changed cell.</param>
        public void ExcelSheetChanged(string sheetName, int row, int column, object[,] value2, string sheetId)
        {
            // A change on any sheet marks Excel dirty and reports it as differing from the
            // project.
            myBrain.SetExcelDirty(true);
            SetProjectStatusMsg("ExcelProjectDiferent");
            if (sheetId == "Calculator" || sheetId == "TPXL - Notes")
            {
                // Only Calculator and notes sheets keep per-cell dirty records, and a change with
                // an empty sheet name is not recorded.
                if (sheetName.Length > 0)
                {
                    myBrain.SetDirtyDictionary(sheetName, row, column, value2);
                    if (sheetId == "Calculator")
                    {
                        // A Calculator change also flags that calculator to run, based on its row
                        // and column.
                        myBrain.SetCalculatorRunYes(row, column, sheetName, value2);
                    }
                }
            }
        }
        /// <summary>
        /// Checks to see whether auto calc is on.
        /// </summary>
        /// <returns>Boolean indicating whether auto calc is on or not.</returns>
        public bool AutoCalcOn()
        {
            return (myBrain.GetPreferences().AutoCalc);
        }
        /// <summary>
        /// Flips the value of the auto calc preference.
        /// </summary>
        public void FlipAutoCalc()
        {
            // The flip is made on the object GetPreferences returns and then saved to file.
            myBrain.GetPreferences().AutoCalc = !(myBrain.GetPreferences().AutoCalc);
            myBrain.SavePreferenceData();
        }
        /// <summary>
        ///     Calculates the current complete parameter set on the excel workbook.
        /// </summary>
        /// <param name="wbName">Name of the current workbook. Used for logging purposes currently</param>
        public void RunCalculators(string wbName)
        {
            try
            {
                LogWorkbookName(wbName, "Calculate Calculators");
                if (!myBrain.TestAndNotifyTPProjectOpen())
                {
                    return;
                }
                // SRS F.5.1.2.2 	The TruePlanningXL shall save the current cell (from which the 
                //  Calculate button is pressed) before clearing the back data entries on the 
                //  workbook.  The TruePlanningXL shall then return to the saved cell after the 
                //  workbooks has been completely loaded with the project contents.   
                // This save cell operation is handled deeeper in the xls brain actually.  However
                // when CalculateProject launches a dialog, the captured cell is lost, thus we do it here.
                string currSheetName = GetCurrentSheet();
                myBrain.SetCurrentOperation(CurrentOperation.CALC);
                myBrain.RunCalculators(false);
                SelectSheetByName(currSheetName);
                // After the calculators run, both the sheets and the file are reported as
                // differing from the project.
                SetProjectStatusMsg("ExcelProjectDiferent");
                SetProjectStatusMsg("ProjectFileDifferent");
            }
            catch (InputValidationException)
            {
                return;
            }
            catch (Exception ex)
            {
                myBrain.SendErrMsg(ex.Message, ex.ToString());
            }
            finally
            {
                // just in case we ever exit in a dirty state.. restore to not
                myBrain.SetCurrentOperation(CurrentOperation.NONE);
            }
        }
        /// <summary>
        /// Gets data to launch a dialog to populate a lookup calculator value and puts it in the cell
        /// </summary>
        /// <param name="wbName">Name of the current workbook. Used for logging purposes currently</param>
        /// <param name="sheetName">Name of the sheet where the lookup appears</param>
        /// <param name="row">The row where the lookup appears</param>
        /// <param name="col">The column where the lookup appears</param>
        /// <param name="value">Optional override of the retained value</param>
        public void LookupCalcValues(string wbName, string sheetName, int row, int col, string value = null)
        {
            try
            {
                LogWorkbookName(wbName, "Calculate Calculators");
                if (!myBrain.TestAndNotifyTPProjectOpen())
                {
                    return;
                }
                var vals = myBrain.GetCalculatorInputValues(sheetName, row, col);
                // No lookup list means there is nothing to pick, so the method returns without
                // touching the cell.
                if (vals.Item4.Count() == 0)//Empty lookups list
                    return;

                var cVm = new LookupCalcValViewModel();
                cVm.SetData(vals.Item1, vals.Item2, vals.Item3, vals.Item4, vals.Item5, vals.Item6);
                //If no value was supplied and a dialog can be shown, launch a dialog
                if (value == null && LookupCalcValuesEvent != null)
                {
                    //Open dialog
                    LookupCalcValuesEvent(this, new MainViewModel_LaunchLookupCalcValuesEventArgs(cVm));
                }
                else//otherwise use the supplied value
                {
                    // Reached when a value was supplied, or when none was supplied but no handler
                    // is attached; in that second case null is passed in.
                    cVm.InputSelected(value);
                    // Marks the supplied value as accepted so the cell update below runs.
                    cVm.IsCanceled(false);
                }

                //For converting the text value to something that can be properly concatenated in formulas.
                if (cVm.SelectedVal != null && cVm.SelectedVal.StartsWith("'"))
                    cVm.InputSelected("'" + cVm.SelectedVal);

                //Update the cell (if not canceled, and a value was selected
                if (!cVm.IsCancled && !String.IsNullOrEmpty(cVm.SelectedVal))
                {
                    //NoFileLibValue
                    if (vals.Item7.Count() == 0)//No file values for the input list
                    {
                        // Excel treats a leading apostrophe as a text marker and hides it. A
                        // selected value starting with ' was therefore given a second one above,
                        // so the first stays visible in the cell.
                        myBrain.UpdateCellOnSheet(sheetName, row, col, cVm.SelectedVal);
                        
                    }
                    else//Use file library value
                    {
                        // Item7 runs in parallel with Item6. The file library value at the index
                        // of the selected display value is written, and an index of -1 makes the
                        // indexer throw.
                        var i = vals.Item6.IndexOf(cVm.SelectedVal);
                        myBrain.UpdateCellOnSheet(sheetName, row, col, vals.Item7[i]);
                    }
                } 
            }
            catch (InputValidationException)
            {
                return;
            }
            catch (Exception ex)
            {
                myBrain.SendErrMsg(ex.Message, ex.ToString());
            }
            finally
            {
                // just in case we ever exit in a dirty state.. restore to not
                myBrain.SetCurrentOperation(CurrentOperation.NONE);
            }
        }

        /// <summary>
        /// Calculates the pivot table data for the active workbook
        /// </summary>
        /// <param name="wbName">Name of the current workbook. Used for logging purposes currently</param>
        public void GetPivotData(string wbName)
        {
            try
            {
                LogWorkbookName(wbName, "Get Pivot Data");
                if (!myBrain.TestAndNotifyTPProjectOpen())
                {
                    return;
                }
                // The operation is marked CALC while the pivot data is built and reset in the
                // finally.
                myBrain.SetCurrentOperation(CurrentOperation.CALC);
                myBrain.GetPivotData();
                return;
            }
            catch (InputValidationException)
            {
                return;
            }
            catch (Exception ex)
            {
                myBrain.SendErrMsg(ex.Message, ex.ToString());
                return;
            }
            finally
            {
                // just in case we ever exit in a dirty state.. restore to not
                myBrain.SetCurrentOperation(CurrentOperation.NONE);
            }
        }
        /// <summary>
        ///     Open's TruePlanning for ModelCenter and calculates the project, intended to be called by an API user.
        /// </summary>
        /// <param name="wbName">Name of the current workbook. Used for logging purposes currently</param>
        public void OpenProjectForModelCenter(string wbName)
        {
            myBrain.ApiOpenProjectForModelCenter();
            // CalculateProject's result is not checked here.
            CalculateProject(wbName);
        }
        /// <summary>
        ///     Setup the calibration's configuration to be saved, intended to be called by an API user.
        /// </summary>
        public void SetupCalibrationForApi(string co_A, string inputA, string coMetric, string metric, double tolerance, int maxTries, bool updateSheet, bool doubleCalib, bool highlightFailures, bool applyCalibrations)
        {
            try
            {
                var prefs = myBrain.GetPreferences();
                CalibSetupViewModel calibSetupVM = new CalibSetupViewModel(prefs, myBrain);

                //Set all the API Data
                LaunchSetupCalibrationEvent?.Invoke(this, new MainViewModel_SetupCalibrationEventArgs(calibSetupVM, true));
                // SetDataFromAPI runs after the event handler has returned, and the preferences
                // below are copied from the view model after both. The B-side fields are not
                // parameters, so they keep whatever the view model holds.
                calibSetupVM.SetDataFromAPI(co_A, inputA, coMetric, metric, tolerance, maxTries, updateSheet, doubleCalib, highlightFailures, applyCalibrations);

                //Set the data in preferences
                prefs.CalibrationCO_A = calibSetupVM.CalibCO_A;
                prefs.CalibrationCO_B = calibSetupVM.CalibCO_B;
                prefs.CalibrationCO_Metric = calibSetupVM.CalibCO_Metric;
                prefs.CalibrationInput_A = calibSetupVM.CalibInputA;
                prefs.CalibrationInput_B = calibSetupVM.CalibInputB;
                prefs.CalibrationMetric = calibSetupVM.CalibMetric;
                prefs.CalibrationTolerance = calibSetupVM.CalibTolerance;
                prefs.CalibrationMaxTries = calibSetupVM.CalibMaxTries;
                prefs.DoubleCalib = calibSetupVM.DoubleCalibCLicked;
                prefs.CalibrationHighlightFailures = calibSetupVM.HighlightFailuresClicked;
                prefs.CalibrationApplyCalibrations = calibSetupVM.ApplyCalibrationsClicked;

                myBrain.UpdatePreferences(prefs);

                //If requested, create columns
                if (updateSheet)
                    calibSetupVM.CreateColumns();

                //Save prefs
                myBrain.SavePreferenceData();
            }
            catch (Exception ex)
            {
                myBrain.SendErrMsg(ex.Message, ex.ToString());
            }
        }
        /// <summary>
        /// Returns the name and current value of the inputs for the given metric or the name of the metric.
        /// Index 0 is the name, index 1 is the value.
        /// </summary>
        /// <param name="wbName">Name of the current workbook. Used for logging purposes currently</param>
        /// <param name="sheetName">Name of the sheet where the lookup appears</param>
        /// <param name="row">The row where the lookup appears</param>
        /// <param name="col">The column where the lookup appears</param>
        /// <returns>The name and current value of the inputs for the given metric or the name of the metric.
        /// Index 0 is the name, index 1 is the value.</returns>
        public Tuple<string[], string[]> LookUpValueInputInfo(string wbName, string sheetName, int row, int col)
        {
            try
            {
                LogWorkbookName(wbName, "Calculate Calculators");
                if (!myBrain.TestAndNotifyTPProjectOpen())
                {
                    return new Tuple<string[], string[]>(null, null);
                }
                var vals = myBrain.GetCalculatorInputValues(sheetName, row, col);
                // Item1 holds the five name strings and Item2 the values from Item6. Every failure
                // returns a tuple of two nulls, never a null tuple.
                return new Tuple<string[], string[]>(new string[] {vals.Item1, vals.Item2, vals.Item3, vals.Item4, vals.Item5}, vals.Item6.ToArray());
            }
            catch (InputValidationException)
            {
                return new Tuple<string[],string[]>(null, null);
            }
            catch (Exception ex)
            {
                myBrain.SendErrMsg(ex.Message, ex.ToString());
                return new Tuple<string[], string[]>(null, null);
            }
            finally
            {
                // just in case we ever exit in a dirty state.. restore to not
                myBrain.SetCurrentOperation(CurrentOperation.NONE);
            }
        }

        /// <summary>
        /// Calls the brain's method for returning a sheet's data.
        /// </summary>
        /// <param name="sheetName">Name of the current worksheet in the current workbook</param>
        /// <returns>A Sheet object mapping to the collection of values on the sheet (2-D JA).</returns>
        public Object[,] GetSheetDataByName(string sheetName)
        {
            return myBrain.GetSheetDataByName(sheetName).Data;
        }

        /// <summary>
        /// Returns the values from one column from one sheet.
        /// </summary>
        /// <param name="column">The column to retrieve the values of</param>
        /// <param name="sheetName">Name of the current worksheet in the current workbook</param>
        /// <returns>A 2-D array with the column's values.</returns>
        public Object[,] GetColumn(int column, string sheetName)
        {
            return myBrain.GetSheetDataByName(sheetName).GetSingleColumnArray(column);
        }

        /// <summary>
        /// Returns the values from one row from one sheet.
        /// </summary>
        /// <param name="row">The row to retrieve the values of</param>
        /// <param name="sheetName">Name of the current worksheet in the current workbook</param>
        /// <returns>A 2-D array with the row's values.</returns>
        public Object[,] GetRow(int row, string sheetName)
        {
            return myBrain.GetSheetDataByName(sheetName).GetSingleRowArray(row);
        }

        /// <summary>
        /// Returns the name of the current TruePlanning project that is open
        /// </summary>
        /// <returns> A string of the current project name open</returns>
        public String GetCurrentProject()
        {
            return myBrain.GetTPFileName();
        }

        /// <summary>
        /// Returns the flag for the calculated sheets
        /// </summary>
        /// <returns> A boolean of the flag</returns>
        public bool GetCalculatedFlag()
        {
            // Returns the Excel dirty flag. ExcelSheetChanged sets it, and in this class it is
            // cleared on open, create and close.
            return myBrain.GetExcelDirty();
        }

        /// <summary>
        /// Returns the flag for saved/unsaved project
        /// </summary>
        /// <returns> A boolean of the flag</returns>
        public bool GetProjectSavedFlag()
        {
            // Returns the project dirty flag, where true means the project has changes not saved
            // to file.
            return myBrain.GetProjectDirty();
        }
        /// <summary>
        /// Used to set brain's isAPI flag to denote whether the Excel user is from the API's instance of TruePlanning.
        /// </summary>
        /// <param name="isAPI">True if the user is from the API's instance.</param>
        public void SetIsAPI(bool isAPI)
        {
            myBrain.SetIsAPI(isAPI);
        }
        /// <summary>
        /// Obtains the API Message from brain
        /// </summary>
        public string GetAPIMessage()
        {
            return myBrain.GetAPIMessage();
        }
        /// <summary>
        ///     Update's preferences on which portions of the project template should be exported to the
        ///     project template.tpxl file.
        /// </summary>
        public void SelectProjectData(bool projectProperties, bool worksheetSets, bool escalations, bool uncertainty, bool attributes, bool notes)
        {
            // The new choices are stored, the sheets are refilled from them, and only then are the
            // preferences saved.
            myBrain.SetProjectDataPreferences(projectProperties, worksheetSets, escalations, uncertainty, attributes, notes);
            myBrain.FillExcelFromPreferences();
            myBrain.SavePreferenceData();
        }
        /// <summary>
        ///     Raises LaunchPreferencesDialogEvent for catching forms to display a dialog box
        ///     asking users to choose which sheet to modify.
        /// </summary>
        public void LaunchPreferences()
        {
            var prefsVm = new SheetSelectorViewModel(myBrain);
            prefsVm.SetPrefs(myBrain.GetPreferences());
            if (LaunchPreferencesDialogEvent != null) LaunchPreferencesDialogEvent.Invoke(this, new MainViewModel_LaunchPrefsEventArgs(prefsVm));
            // Preferences are applied and saved only when the dialog was not canceled.
            if (!prefsVm.IsCancled)
            {
                myBrain.UpdatePreferences(prefsVm.GetPrefs());
                myBrain.SavePreferenceData();
            }
        }
        /// <summary>
        ///     Raises LaunchMainViewInpMetDialogEvent for catching forms to display a dialog box
        ///     asking users to choose which sheet to modify.
        /// </summary>
        public SelInputMetricsViewModel LaunchInputMetricSelect(bool displayEmptyImpMetMsg, bool showDialog)
        {
            // The active sheet is captured here and reselected after the dialog.
            String currentSheet = GetCurrentSheet();
            // Reloaded so the dialog starts from the preferences saved on file.
            myBrain.LoadPreferences();
            SelInputMetricsViewModel vm = new SelInputMetricsViewModel(curTPVersion, displayEmptyImpMetMsg);
            vm.ConfigureVM(myBrain.GetPreferences().selectedImpMet, myBrain);
            vm.SetDisplayEmptyInpMetMsg(displayEmptyImpMetMsg);
            if (LaunchMainViewInpMetDialogEvent != null) LaunchMainViewInpMetDialogEvent.Invoke(this, new MainViewModel_LaunchInpMetEventArgs(vm, showDialog));
            SelectSheetByName(currentSheet);
            return vm;
        }
        /// <summary>
        ///     Displays the temporal selector dialog for the user to choose which temporal inputs they
        ///     wish to show in the "Temporals" Excel tab
        /// </summary>
        public TemporalSelectedViewModel LaunchTemporalSelect(bool showDialog)
        {
            myBrain.LoadPreferences();

            TemporalSelectedViewModel vm = new TemporalSelectedViewModel(curTPVersion);
            var selectedTemporals = myBrain.GetPreferences().GetSelectedTemporalInputFullPaths();
            var availableInputs = myBrain.GetPreferences().selTemporalInputs.Values.ToList();

            
            vm.ConvfigureVM(selectedTemporals, myBrain);
            if (LaunchTemporalsEvent != null) LaunchTemporalsEvent.Invoke(this, new MainViewModel_SetupTemporalEventArgs(vm, showDialog));

            // A canceled dialog returns the view model without changing any preferences.
            if (vm.IsCancled)
                return vm;

            var selTemporals = vm.SelectedTemporals;
            Preferences prefs = myBrain.GetPreferences();
            prefs.UpdateSelectedTemporalInputs(selTemporals);

            myBrain.UpdatePreferences(prefs);
            myBrain.SavePreferenceData();
            
            return vm;
        }
        /// <summary>
        ///     Raises SelectCalculatorsEvent for catching forms to display a dialog box
        ///     asking users to choose which calculator they wish to use in their complete parameter set.
        /// </summary>
        public CalculatorSelectedViewModel LaunchCalculatorSelector(bool showDialog)
        {
            String currentSheet = GetCurrentSheet();
            myBrain.LoadPreferences();
            CalculatorSelectedViewModel vm = new CalculatorSelectedViewModel(curTPVersion);

            // Nothing is written back here; the caller gets the view model.
            vm.ConvfigureVM(myBrain.GetPreferences().selCalculators, myBrain);

            SelectCalculatorsEvent?.Invoke(this, new MainViewModel_SelectCalculatorsEventArgs(vm, showDialog));

            SelectSheetByName(currentSheet);
            return vm;
        }
        /// <summary>
        /// Determines whether to continue after the project dirty message box is shown.  Generally,
        /// this will be shown when the project is saved or after excel has been closed.
        /// </summary>
        /// <param name="wbName">Name of the current workbook. Used for logging purposes currently</param>
        /// <param name="excelClosing">True if the calling method is from when excel is closing.</param>
        /// <param name="calculate">True if parameter set should be calculated upon closing TruePlanning from excel.</param>
        /// <returns>True if the project isn't dirty or the user chose save, saveAs or discard; false if cancel is selected.</returns>
        [SuppressMessage("ReSharper", "InconsistentNaming")]
        [SuppressMessage("ReSharper", "UnusedParameter.Local")]
        private bool ContinueWithProjectDirty(string wbName, bool excelClosing, bool calculate, string saveDialogOption = null, string saveAsFileName = null)
        {
            // A project that isn't dirty continues at once: no dialog is raised and nothing is
            // saved.
            if (!myBrain.GetProjectDirty()) { return true; }
            var cancel = "Cancel";
            // Save As is offered only when Excel is not closing.
            var dh = new DirtyProjectHandlerViewModel(saveStr:"Save", saveAsStr:"SaveAs", ignoreStr:"Discard", cancelStr:"Cancel", displaySaveAs: !excelClosing);
            //If the user gave a close from API command, set the appropriate action. Otherwise, ask the user for the desired action.
            if (String.IsNullOrEmpty(saveDialogOption))
            {
                // Cancel is the default. If no handler is attached, or the handler leaves the
                // action unchanged, the method returns false.
                dh.userSelectedAction = cancel;
                if(DirtyProjectHandlingEvent!=null)
                    DirtyProjectHandlingEvent.Invoke(this, new MainViewModel_DirtyProjectHanlingEventArgs(dh));
            }
            else
            {
                // An API option is taken as given and compared with == against "Save", "SaveAs",
                // "Discard" and "Cancel", so case matters. Any other text matches no branch and
                // returns false, the same as Cancel.
                dh.userSelectedAction = saveDialogOption;
            }
            var continueWithProject = false;

            if (dh.userSelectedAction == dh.CancelStr)
            {
                continueWithProject = false;
            }
            else if (dh.userSelectedAction == dh.SaveStr)
            {
                continueWithProject = true;
                // Returns true even when the save fails, because SaveProject reports its own
                // errors and does not throw.
                SaveProject(wbName, calculate);
            }
            else if (dh.userSelectedAction == dh.SaveAsStr)
            {
                continueWithProject = true;
                // Also returns true when SaveAsProject stops early, for example on a failed
                // calculation, without writing a file.
                SaveAsProject(wbName, calculate, saveAsFileName);
            }
            else if (dh.userSelectedAction == dh.IgnoreStr)
            {
                // Discard continues without saving anything.
                continueWithProject = true;
            }
            return continueWithProject;
        }

        /// <summary>
        /// One channel carries both status keys such as "ExcelProjectSame" and project file names,
        /// which are used as the title. Messages are dropped when no handler is attached.
        /// </summary>
        private void SetProjectStatusMsg(string msg)
        {
            if (SetMenuStatusEvent != null) SetMenuStatusEvent.Invoke(this, new MainViewModel_SetMenuStatusEventArgs(msg));
        }

        /// <summary>
        /// Logs the currently active workbook along with the current method.
        /// </summary>
        /// <param name="wbName">Name of the current workbook.</param>
        /// <param name="methodName">Method that this method is called from.</param>
        private void LogWorkbookName(string wbName, string methodName)
        {
            myBrain.LogMsg(string.Format("Current workbook: {0} for method: {1}", wbName, methodName));
        }

        /// <summary>
        /// Calls brain's method for selecting the sheet with the given name.
        /// </summary>
        /// <param name="sheetName">Name of the current worksheet in the current workbook</param>
        private void SelectSheetByName(string sheetName)
        {
            myBrain.SelectSheetByName(sheetName);
        }

        /// <summary>
        /// Calls brain's method for selecting the sheet with the given id. Ids for worksheets can be found in the UIStrings class.
        /// </summary>
        /// <param name="sheetId">Id of the current worksheet in the current workbook</param>
        private void SelectSheetById(string sheetId)
        {
            myBrain.SelectSheetById(sheetId);
        }

        /// <summary>
        /// Calls brain's method for getting a list of the sheet names in the workbook.
        /// </summary>
        /// <returns>List of the sheet names in the workbook</returns>
        private List<string> GetListOfSheetNames()
        {
            return myBrain.GetListOfSheets();
        }

        /// <summary>
        /// Gets the name of the last sheet that was added
        /// </summary>
        /// <param name="origSheetNames">The sheet names before the last sheet was added</param>
        /// <returns>Name of the last added sheet.</returns>
        private string GetNewSheet(List<string> origSheetNames)
        {
            var newSheetNames = myBrain.GetListOfSheets();
            // Except yields distinct new names, and the first one is returned. For example, {A, B}
            // before and {A, B, C} after gives "C"; with no new sheet the result is an empty
            // string.
            IEnumerable<string> difference = newSheetNames.Except(origSheetNames);
            var sheetName = String.Empty;
            if(difference.Any())
               sheetName =  difference.First();
            return sheetName;
        }
        /// <summary>
        /// Finds the current sheet name within the workbook.
        /// </summary>
        /// <returns>The name of the current worksheet in the current workbook</returns>
        private string GetCurrentSheet()
        {
            return myBrain.GetCurrentSheet();
        }
        /// <summary>
        ///  Internal mechanism to open project and update excel
        /// </summary>
        private void OpenProjectInternal()
        {
            //Cache the autocalc setting
            bool autoCalcCached = myBrain.GetPreferences().AutoCalc;
            // AutoCalc was cached before LoadPreferences below reloads the preferences. The
            // finally therefore puts back the value held when this method was entered, not the
            // reloaded one, on every exit including exceptions and the early return.
            try
            {
                myBrain.SendStatus("Loading Preferences");
                myBrain.LogMsg("MainViewMode.OpenProjectInternal: Loading  Preferences");

                // Preferences are reloaded first so the AutoCalc = false override below lands on
                // the freshly loaded object. That keeps calculation off while the sheets are built
                // and filled.
                myBrain.LoadPreferences();
                // Set auto calc to False for the OpenProject process
                myBrain.GetPreferences().AutoCalc = false;
                //Create the COs
                if (myBrain.GetPreferences().IncludeAllInputs)
                {
                    myBrain.LogMsg("MainViewMode.OpenProjectInternal: Creating all inputs Excel sheet. ");
                    myBrain.CreateCOSheetAllInputs();
                }
                else
                {
                    //SRS F.5.2.4.1   If neither a valid PBS nor CO sheet exist, TruePlanningXL shall 
                    // prompt users to select desired Inputs & Metrics (SRS F.5.2.4 function) and 
                    // temporaly inputs, then follow the requirements in SRS F.5.2.4 to create 
                    //  a single CO tab containing all selected inputs and metrics.    
                    if (!myBrain.ValidPBSSheetExists())
                    {
                        if (!myBrain.AnyInputMetricSelected())
                        {
                            LaunchInputMetricSelect(true, true);
                            // The selection dialog writes the preferences to file, so they are
                            // reloaded before AnyInputMetricSelected is asked a second time.
                            myBrain.LoadPreferences(); //because Launch CO/Metric saves the prefs to file
                                                       //Bail if user didn't select any inptut metrics
                            if (!myBrain.AnyInputMetricSelected())
                            {
                                // With the addition of static sheets, and any project being inoperable without
                                // having an inputMetric sheet we force the Input/Metric dialog to open up if one was
                                // not selected and the user has decided to cancel selecting inputs and metrics
                                myBrain.SendMsg(myBrain.LRS("Err_NotEnoughDataToOpenSheet"));
                                // This return skips the temporal and calculator sheets, the fill
                                // and the status updates, and leaves the Excel dirty flag as it
                                // was. OpenProject sees no exception, so it still selects the Cost
                                // Objects sheet and records the workbook name.
                                return;
                            }
                        }//end if (!myBrain.AnyInputMetricSelected())
                        myBrain.LogMsg("MainViewMode.OpenProjectInternal: Creating CO sheet");

                        myBrain.CreateCOSheets();
                    }
                }

                myBrain.SendStatus("Creating Temporal Sheets");
                myBrain.CreateTemporalSheets();
                myBrain.SendStatus("Creating Calculator Sheets");
                myBrain.CreateCalculatorSheets();
                
                //Load the data into the COs
                myBrain.SendStatus("Filling Excel with project data");
                myBrain.LogMsg("MainViewMode.OpenProjectInternal: Filling Excel with project data");

                // OnlyUpdateOutputsOnOpen fills only the PBS sheet and leaves the Cost Objects
                // inputs as they are. That is why the status below reports Excel as different from
                // the project in that case.
                if (myBrain.GetPreferences().OnlyUpdateOutputsOnOpen)
                    myBrain.FillPBSSheet();
                else
                   myBrain.FillExcelFromProject(true);

                myBrain.SendStatus("Project Data Loaded");
                myBrain.LogMsg("MainViewMode.OpenProjectInternal: Project Data Loaded");

                // Cleared only after every sheet has been created and filled.
                myBrain.SetExcelDirty(false);

                //Update menu statuses
                SetProjectStatusMsg(myBrain.GetTPFileName());
                if (myBrain.GetPreferences().OnlyUpdateOutputsOnOpen)
                {
                    //not same because we haven't set the inputs on the Cost Objects yet
                    SetProjectStatusMsg("ExcelProjectDiferent");
                }
                else
                {
                    //we are in sync with the project
                    SetProjectStatusMsg("ExcelProjectSame");
                }
                SetProjectStatusMsg("ProjectFileSame");

            }
            finally
            {
                // ALWAYS make sure we set the auto Calc preferenes so we don't have some kind of random
                // error that causes the selection of a no autocalc setting causeing a corrupt project
                myBrain.GetPreferences().AutoCalc = autoCalcCached;
            }
        }




        /// <summary>
        /// Safely convert an object into a double
        /// </summary>
        /// <param name="obj">The object being converted</param>
        /// <returns>0 if the object cannot be converted 
        /// </returns>
        /// <remarks>
        /// TruePlanningXL assumes that the objects being coverted are double
        /// no property safety checks
        /// </remarks>
        private double CO2D(Object obj)
        {
            // Early exit if the object is null
            if (obj == null) { return 0.0; }

            // Convert the object to its string representation
            // And then TryParse it. If the TryParse is successful the 
            // value is returned.
            // If the string cannot be parsed 0 is returned
            double rtn = 0.0;
            // Parsing uses the current culture. "3.5" gives 3.5, while "abc" and null give 0, so a
            // true zero cannot be told from a failure; IOaD tells them apart.
            if (!Double.TryParse(obj.ToString(), out rtn)) { rtn = 0.0; }
            return rtn;
        }

        /// <summary>
        /// Safely convert an object into an interger
        /// </summary>
        /// <param name="obj">The object being converted</param>
        /// <returns>0 if the object cannot be converted
        /// </returns>
        /// <remarks>
        /// TruePlanningXL assumes that the objects being coverted are in
        /// no property safety checks
        /// </remarks>
        private int CO2I(Object obj)
        {
            // Early exit if the object is null
            if (obj == null) { return 0; }

            // Convert the object to its string representation
            // And then TryParse it. If the TryParse is successful the 
            // value is returned.
            // If the string cannot be parsed 0 is returned
            int rtn = 0;
            // Int32.TryParse rejects decimals and overflow. "12" gives 12, but "3.5" and
            // "2147483648" give 0.
            if (!Int32.TryParse(obj.ToString(), out rtn)) { rtn = 0; }
            return rtn;
        }

        /// <summary>
        /// Does the given object have a double representation
        /// </summary>
        /// <param name="obj">The object being tested</param>
        /// <returns>True/False as to whether the object can be caset as a double</returns>
        private bool IOaD(Object obj)
        {
            // Early exit for null objects
            if (obj == null) { return false; }

            // Establish a dummy for the value being tested. Not using this value. 
            // Just getting tested.
            double rtn = 0.0;
            // True for "3.5", false for "" and null.
            return Double.TryParse(obj.ToString(), out rtn);
        }

        /// <summary>
        /// Does the given object have a int representation
        /// </summary>
        /// <param name="obj">The object being tested</param>
        /// <returns>True/False as to whether the object can be casted as an int</returns>
        private bool IOaI(Object obj)
        {
            // Early exit for null objects
            if (obj == null) { return false; }

            // Establish a dummy for the value being tested. Not using this value. 
            // Just getting tested.
            int rtn = 0;
            // "3.0" gives false, because the string is not an integer.
            return Int32.TryParse(obj.ToString(), out rtn);
        }

        /// <summary>
        /// Null becomes an empty string; anything else uses its ToString.
        /// </summary>
        private String CO2S(Object obj)
        {
            if (obj == null) { return String.Empty; }
            return obj.ToString();
        }
    }

}
