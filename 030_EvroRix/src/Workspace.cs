/*
 * Holds the state of one open project and runs its life cycle: new, open, save, close, import,
 * export and the findings built from its data. Shared dialog and message-box objects report the
 * user's choice back through handlers subscribed in the constructor. Each handler branches on an
 * action enum set just before the dialog was shown, so any flow that shows a dialog must set that
 * enum first. Project files are built in, or unpacked into, a temp knowledge-base folder that is
 * zipped or unzipped and then deleted. Other methods rebuild the cost-object model from grid
 * columns whose headers carry type, unit and kind.
 */
using System;
using System.Data;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Windows.Forms;
using SpreadsheetGear;
using RecordReader = ValvoVex.Engine.Base.RecordReaderBase;

namespace EvroRix
{
    /// <summary>
    /// Many members reach this object through ApplicationSpace.Workspace instead of this, so the
    /// code assumes the instance registered there is this one. A second Workspace would read and
    /// write the registered instance's project, findings and options, not its own.
    /// </summary>
    public class Workspace
    {
        /// <summary>
        /// Full data set behind the project. Its setter keys the table by Id and points the query
        /// table at the same object.
        /// </summary>
        private DataTable m_evroRixDBDataTable;
        /// <summary>
        /// Table the LINQ search reads. It equals the full table after each EvroRixDBDataTable
        /// assignment, and PushFindingToControls may redirect it to the grid table.
        /// </summary>
        private DataTable m_evroRixQueryDataTable;
        /// <summary>
        /// Finding content being worked on. AddFindingContent and EditFinding store copies here,
        /// the delete methods reset it in place, and CloseProject sets it to null.
        /// </summary>
        private FindingContent m_findingContent;
        /// <summary>
        /// Copy taken by PushFindingToControls. IsCostObjectFinding uses it to learn which finding
        /// was last shown in the controls.
        /// </summary>
        private FindingContent m_lastPushedFindingContent;
        private GlobalDefinitions.FilterConditions m_treeViewFilterConditions;
        private DataTable m_treeViewPropertyDataTable;
        private DataTable m_treeViewCategoryDataTable;
        private DataTable m_distributionDataTable;
        /// <summary>
        /// Cost-object results shown with a finding. Its setter names the table "Cost Objects", and
        /// AddFindingContent stores a copy of it with each new content.
        /// </summary>
        private DataTable m_costObjectDataTable;
        /// <summary>
        /// Holds the rows that pass the filter; m_evroRixDBDataTable holds the full data.
        /// Filtered export reads this table.
        /// </summary>
        private DataTable m_dataGridDataTable;
        /// <summary>
        /// Grid rows in their original order. The setter keys the table by Id when that column
        /// exists.
        /// </summary>
        private DataTable m_unsortedDataGridTable;
        /// <summary>
        /// Per-column check flags for the curve finders, keyed by column name. The
        /// DataGridDataTable setter adds entries and SetDefaultValues replaces the whole
        /// dictionary.
        /// </summary>
        private Dictionary<string, GlobalDefinitions.ColumnCheckedStateInFinders> m_columnCheckedStateInFindersDict;
        private Dictionary<string, DataGridView> m_lastHighlightedDGVInControlsDict;
        /// <summary>
        /// Data set read from an import source. SetDefaultValues disposes it and clears the
        /// reference.
        /// </summary>
        private DataSet m_importSourceDataSet;
        private DataTable m_propertyTable;
        private FindingValidationEngine m_findingValidationEngine;
        private DistributionEngine m_distributionEngine;
        private MultiCurveFitEngine m_multiCurveFitEngine;
        private CreateFindingsEngine m_createFindingsEngine;

        /// <summary>
        /// Every event here is raised synchronously inside a setter or method, so handlers see the
        /// new value already stored but run before any later steps of that member. For example,
        /// TreeViewFilterConditions raises its event before it marks the project dirty.
        /// </summary>
        public event AddFindingEventHandler OnAddFinding;
        public event FindingAddedEventHandler OnFindingAdded;
        public event FindingDeletedEventHandler OnFindingDeleted;
        public event FindingEditedEventHandler OnFindingEdited;
        public event FindingUpdatedEventHandler OnFindingUpdated;
        public event PushFindingToControlsEventHandler OnPushFindingToControls;
        public event AddFindingEquationEventHandler OnAddFindingEquation;
        public event PostAddFindingEquationEventHandler OnPostAddFindingEquation;
        public event TreeViewFilterConditionsChangedEventHandler OnTreeViewFilterConditionsChanged;
        public event TreeViewPropertyDataTableChangedEventHandler OnTreeViewPropertyDataTableChanged;
        public event TreeViewCategoryDataTableChangedEventHandler OnTreeViewCategoryDataTableChanged;
        public event DataGridViewDataSourceChangedEventHandler OnDataGridViewDataSourceChanged;
        public event DistributionDataGridViewDataSourceChangedEventHandler OnDistributionDataGridViewDataSourceChanged;
        public event SaveClickedEventHandler OnSaveClicked;
        public event OpenClickedEventHandler OnOpenClicked;
        public event RibbonBarViewTabOptionsChangedEventHandler OnRibbonBarViewTabOptionsChanged;
        public event RibbonBarHomeTabOptionsChangedEventHandler OnRibbonBarHomeTabOptionsChanged;
        public event OnRibbonBarHomeTabFindingGroupOptionsChangedEventHandler OnRibbonBarHomeTabFindingGroupOptionsChanged;
        public event OnRibbonBarHomeTabCalibrationGroupOptionsChangedEventHandler OnRibbonBarHomeTabCalibrationGroupOptionsChanged;
        public event DitributionFinderOptionsChangedEventHandler OnDitributionFinderOptionsChanged;
        public event DependencyFinderOptionsChangedEventHandler OnDependencyFinderOptionsChanged;
        public event ProjectChangedEventHandler OnProjectChanged;
        public event ImportExcelFinishedEventHandler OnImportExcelFinished;
        public event UpdateMenuStatesEventHandler OnUpdateMenuStates;

        /// <summary>
        /// Current project. The Project setter replaces the object, while SetDefaultValues resets
        /// the same object in place, so references held elsewhere stay attached.
        /// </summary>
        private Project m_project = new Project();
        /// <summary>
        /// Path of the project file. When it is empty, SaveProjectLogic shows the save dialog
        /// instead of writing, and CloseProjectLogic skips the recent-document entry.
        /// </summary>
        private string m_evroRixDBFilePath = "";
        /// <summary>
        /// Works on the temp knowledge-base folder: files are written there and zipped, or unzipped
        /// there and read. SetDefaultValues points its KBFolderPath at a TempEvroRix folder under
        /// the temp path.
        /// </summary>
        private EvroRixFile m_tempEvroRixFile = new EvroRixFile();
        /// <summary>
        /// These lookup objects are built by field initializers from
        /// ApplicationOptions.Connections. They run before the constructor body, so the application
        /// options must exist before a Workspace is created.
        /// </summary>
        private DataTypes m_dataTypes = new DataTypes(ApplicationSpace.ApplicationOptions.Connections);
        private DataUnitConversions m_dataUnitConversions = new DataUnitConversions(ApplicationSpace.ApplicationOptions.Connections);
        private Countries m_countries = new Countries(ApplicationSpace.ApplicationOptions.Connections);
        private CVFactors m_cvFactors = new CVFactors(ApplicationSpace.ApplicationOptions.Connections);
        private Escalations m_escalations = new Escalations(ApplicationSpace.ApplicationOptions.Connections);
        private ExchangeRates m_exchangeRates = new ExchangeRates(ApplicationSpace.ApplicationOptions.Connections);
        /// <summary>
        /// Findings of the open project. SetDefaultValues clears this same object rather than
        /// replacing it.
        /// </summary>
        private Findings m_projectFindings = new Findings();
        private GlobalDefinitions.RibbonBarViewTabOptions m_ribbonBarViewTabOptions = new GlobalDefinitions.RibbonBarViewTabOptions();
        private GlobalDefinitions.RibbonBarHomeTabOptions m_ribbonBarHomeTabOptions = new GlobalDefinitions.RibbonBarHomeTabOptions();
        private GlobalDefinitions.RibbonBarHomeTabFindingGroupOptions m_ribbonBarHomeTabFindingGroupOptions = new GlobalDefinitions.RibbonBarHomeTabFindingGroupOptions();
        private GlobalDefinitions.RibbonBarHomeTabCalibrationGroupOptions m_ribbonBarHomeTabCalibrationGroupOptions = new GlobalDefinitions.RibbonBarHomeTabCalibrationGroupOptions();
        private Dictionary<string, bool> m_coDefinitionNames = new Dictionary<string, bool>();
        private GlobalDefinitions.DistributionFinderOptions m_distributionFinderOptions = new GlobalDefinitions.DistributionFinderOptions();
        private GlobalDefinitions.DependencyFinderOptions m_dependencyFinderOptions = new GlobalDefinitions.DependencyFinderOptions();
        private GlobalDefinitions.ImportOptions m_importOptions = new GlobalDefinitions.ImportOptions();
        private GlobalDefinitions.ExportOptions m_exportOptions = new GlobalDefinitions.ExportOptions();
        /// <summary>
        /// When not empty, OpenProject opens this file directly instead of showing the file dialog.
        /// It is cleared when the user cancels or when the file is missing.
        /// </summary>
        private string m_recentDocumentPath = "";
        /// <summary>
        /// Reset by SetDefaultValues. Its Build method runs on every assignment to
        /// RibbonBarHomeTabOptions.
        /// </summary>
        private GlobalDefinitions.TFCursorState m_tfCursorState = new GlobalDefinitions.TFCursorState();

        /// <summary>
        /// Points CV factors and escalations at the client defaults, then resets all state through
        /// SetDefaultValues, then subscribes to the shared message box, the open and save dialogs
        /// and the import-options validation event. Those four handlers run the second half of
        /// every dialog-driven flow in this class. ApplicationSpace must already hold those dialog
        /// objects, or the subscriptions fail.
        /// </summary>
        public Workspace()
        {
            // Guid.Empty loads the client defaults (GlobalCVFactors, GlobalEscalations).
            m_cvFactors.ProjectId = Guid.Empty;
            m_escalations.ProjectId = Guid.Empty;
            SetDefaultValues();
            ApplicationSpace.EvroRixMessageBox.OnMessageBoxButtonClicked +=
                new EvroRixMessageBox.MessageBoxButtonClickedEventHandler(EvroRixMessageBox_OnMessageBoxButtonClicked);
            ApplicationSpace.EvroRixOpenFileDialog.OnEvroRixOpenFileDialogOpenClicked +=
                new EvroRixOpenFileDialog.EvroRixOpenFileDialogOpenClickedEvenHandler(EvroRixOpenFileDialog_OnEvroRixOpenFileDialogOpenClicked);
            ApplicationSpace.EvroRixSaveFileDialog.OnEvroRixSaveFileDialogSaveClicked +=
                new EvroRixSaveFileDialog.EvroRixSaveFileDialogSaveClickedEvenHandler(EvroRixSaveFileDialog_OnEvroRixSaveFileDialogSaveClicked);
            // The subscription attaches to the ImportOptions object that exists now.
            // SetDefaultValues resets that object in place, which keeps the handler, but assigning
            // a new object through the ImportOptions property would leave the handler on the old
            // one.
            ImportOptions.OnImportOptionValidationSucceedChanged += new GlobalDefinitions.ImportOptions.ImportOptionValidationSucceedChangedEventHandler(ImportOptions_OnImportOptionValidationSucceedChanged);
        }

        /// <summary>
        /// Returns the workspace to its no-project state. It clears the file path and tables,
        /// deletes and reuses the temp folder, resets the option objects in place, empties the
        /// findings, and creates the engines on the first call or resets some of them on later
        /// calls. It runs from the constructor and from CloseProjectLogic. The table properties are
        /// set through their setters, so listeners receive a change event for each cleared table.
        /// </summary>
        public void SetDefaultValues()
        {
            m_evroRixDBFilePath = "";
            m_tfCursorState.SetDefaultValues();
            EvroRixDBDataTable = null;
            // The folder is the temp path plus TempEvroRix and a backslash. A recursive delete
            // removes any contents of that folder before KBFolderPath is pointed at it.
            string tempDir = GlobalDefinitions.GetTempPath() + "TempEvroRix" + @"\";
            if (Directory.Exists(tempDir))
            {
                Directory.Delete(tempDir, true);
            }
            m_tempEvroRixFile.KBFolderPath = tempDir;
            // Assigning through the property also marks the project dirty and raises
            // OnTreeViewFilterConditionsChanged and OnProjectChanged during the reset.
            TreeViewFilterConditions = new GlobalDefinitions.FilterConditions();
            TreeViewPropertyDataTable = null;
            TreeViewCategoryDataTable = null;
            // Each table is disposed before its reference is cleared. Setting DataGridDataTable to
            // null still runs its setter, which raises RebuildDVComboBox, rebuilds the
            // independent-variable list and fires the data-source event.
            if (DataGridDataTable != null)
                DataGridDataTable.Dispose();
            DataGridDataTable = null;
            if (UnsortedDataGridTable != null)
                UnsortedDataGridTable.Dispose();
            UnsortedDataGridTable = null;
            DistributionDataTable = null;
            CostObjectDataTable = null;
            if (ImportSourceDataSet != null)
                ImportSourceDataSet.Dispose();
            ImportSourceDataSet = null;
            if (PropertyTable != null)
                PropertyTable.Dispose();
            PropertyTable = null;

            if (EvroRixDBDataTable != null)
                EvroRixDBDataTable.Dispose();
            EvroRixDBDataTable = null;
            // The dictionaries are recreated only after the table setters have run. A null grid
            // table skips the dictionary block in its setter, so on the first call from the
            // constructor the still-unset dictionary is never read.
            m_columnCheckedStateInFindersDict = new Dictionary<string, GlobalDefinitions.ColumnCheckedStateInFinders>();
            m_lastHighlightedDGVInControlsDict = new Dictionary<string, DataGridView>();

            // The option objects are reset in place with SetDefault rather than replaced. No
            // option-changed events fire, and handlers subscribed on those objects, such as the
            // import-options validation handler, stay attached.
            m_ribbonBarViewTabOptions.SetDefault();
            m_ribbonBarHomeTabOptions.SetDefault();
            m_ribbonBarHomeTabFindingGroupOptions.SetDefault();
            m_distributionFinderOptions.SetDefault();
            m_dependencyFinderOptions.SetDefault();
            m_importOptions.SetDefault();
            m_exportOptions.SetDefault();
            m_project.SetDefaultValues();
            m_projectFindings.Clear();

            // The validation and create-findings engines are created once and reset on later
            // calls. The distribution and multi-curve engines are created once and then kept as
            // they are across projects.
            if (m_findingValidationEngine == null)
                m_findingValidationEngine = new FindingValidationEngine();
            else
                m_findingValidationEngine.SetDefaultValues();
            if (m_distributionEngine == null)
                m_distributionEngine = new DistributionEngine();
            if (m_multiCurveFitEngine == null)
                m_multiCurveFitEngine = new MultiCurveFitEngine();
            if (m_createFindingsEngine == null)
                m_createFindingsEngine = new CreateFindingsEngine();
            else
                m_createFindingsEngine.SetDefaultValues();
        }

        /// <summary>
        /// Completes every confirmation prompt. Before showing the box, the caller sets
        /// MessageBoxActionEnum, and this handler reads that enum with the button pressed. In the
        /// save-and-continue cases, Yes saves, closes and continues; No closes without saving and
        /// continues; other results end the flow. A cancelled close sets the main form's
        /// FormClosingEventArgs.Cancel and restores PreApplicationState, which stops the
        /// application from exiting.
        /// </summary>
        private void EvroRixMessageBox_OnMessageBoxButtonClicked(object sender, EventArgs e)
        {
            if (ApplicationSpace.EvroRixMessageBox == null)
                return;
            switch (ApplicationSpace.EvroRixMessageBox.MessageBoxActionEnum)
            {
                case GlobalDefinitions.MessageBoxActionEnum.SaveAndCloseProject:
                    // Yes only calls SaveProject. The close happens inside SaveProjectLogic or the
                    // save dialog handler, because both close when MessageBoxActionEnum is still
                    // SaveAndCloseProject.
                    if (ApplicationSpace.EvroRixMessageBox.DialogResult == DialogResult.Yes)
                        SaveProject();
                    else if (ApplicationSpace.EvroRixMessageBox.DialogResult == DialogResult.No)
                    {
                        // In the transactional-new-exit state with a non-empty TempFilePathFromTP,
                        // discarding the project leaves nothing to send back. So the form close is
                        // cancelled, the state is restored, and a second OK/Cancel prompt is shown
                        // under the CloseApp action. The CloseApp case below takes no action on
                        // that answer.
                        CloseProjectLogic();
                        if (ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalNewExit &&
                            ApplicationSpace.TempFilePathFromTP != "")
                        {
                            ApplicationSpace.MainForm.FormClosingEventArgs.Cancel = true;
                            ApplicationSpace.ApplicationState = ApplicationSpace.MainForm.PreApplicationState;
                            ApplicationSpace.EvroRixMessageBox.MessageBoxActionEnum = GlobalDefinitions.MessageBoxActionEnum.CloseApp;
                            ApplicationSpace.EvroRixMessageBox.Show("There is no open project with findings to send back to the TruePlanner. Click 'OK' to close EvroRix application. Click 'Cancel' to return to the EvroRix application.",
                                                                          "Close Application", MessageBoxButtons.OKCancel, MessageBoxIcon.Question);
                        }
                    }
                    else
                    {
                        // Cancel, or any result other than Yes or No, cancels the closing form and
                        // restores the state it had before the close began.
                        ApplicationSpace.MainForm.FormClosingEventArgs.Cancel = true;
                        ApplicationSpace.ApplicationState = ApplicationSpace.MainForm.PreApplicationState;
                    }
                    break;
                case GlobalDefinitions.MessageBoxActionEnum.SaveCloseAndOpenNewProject:
                    if (ApplicationSpace.EvroRixMessageBox.DialogResult == DialogResult.Yes)
                    {
                        SaveProject();
                        // SaveProject runs first. When that save finishes, the project is clean,
                        // so CloseProject takes its non-dirty path and closes without another
                        // prompt before the open dialog is shown.
                        CloseProject(GlobalDefinitions.MessageBoxActionEnum.SaveAndCloseProject);
                        OpenProject();
                    }
                    else if (ApplicationSpace.EvroRixMessageBox.DialogResult == DialogResult.No)
                    {
                        // No discards the unsaved changes: CloseProjectLogic closes the project
                        // without writing it, then the open dialog is shown.
                        CloseProjectLogic();
                        OpenProject();
                    }
                    break;
                case GlobalDefinitions.MessageBoxActionEnum.SaveCloseAndOpenRecentProject:
                    // This is set before any branch runs. The main-data import that
                    // OpenProjectFile starts is then finished by the validation handler as a
                    // project open.
                    ApplicationSpace.EvroRixOpenFileDialog.OpenFileDialogActionEnum = GlobalDefinitions.OpenFileDialogActionEnum.OpenProject;
                    if (ApplicationSpace.EvroRixMessageBox.DialogResult == DialogResult.Yes)
                    {
                        SaveProject();
                        CloseProject(GlobalDefinitions.MessageBoxActionEnum.SaveAndCloseProject);
                        // RecentDocumentPath still holds the path that recentDocumentDoc_Click
                        // stored before the prompt appeared.
                        OpenProjectFile(RecentDocumentPath);
                    }
                    else if (ApplicationSpace.EvroRixMessageBox.DialogResult == DialogResult.No)
                    {
                        CloseProjectLogic();
                        OpenProjectFile(RecentDocumentPath);
                    }
                    else if (ApplicationSpace.EvroRixMessageBox.DialogResult == DialogResult.Cancel)
                        m_recentDocumentPath = "";
                    break;
                case GlobalDefinitions.MessageBoxActionEnum.SaveCloseAndOpenFileDialogProject:
                    if (ApplicationSpace.EvroRixMessageBox.DialogResult == DialogResult.Yes)
                    {
                        SaveProject();
                        CloseProject(GlobalDefinitions.MessageBoxActionEnum.SaveAndCloseProject);
                        // The open dialog still holds the file the user picked before being asked
                        // about the unsaved project.
                        OpenProjectFile(ApplicationSpace.EvroRixOpenFileDialog.FileName);
                    }
                    else if (ApplicationSpace.EvroRixMessageBox.DialogResult == DialogResult.No)
                    {
                        CloseProjectLogic();
                        OpenProjectFile(ApplicationSpace.EvroRixOpenFileDialog.FileName);
                    }
                    break;
                case GlobalDefinitions.MessageBoxActionEnum.SaveCloseAndNewProject:
                    if (ApplicationSpace.EvroRixMessageBox.DialogResult == DialogResult.Yes)
                    {
                        SaveProject();
                        CloseProject(GlobalDefinitions.MessageBoxActionEnum.SaveAndCloseProject);
                        NewProject();
                    }
                    else if (ApplicationSpace.EvroRixMessageBox.DialogResult == DialogResult.No)
                    {
                        CloseProjectLogic();
                        NewProject();
                    }
                    break;
                case GlobalDefinitions.MessageBoxActionEnum.CloseProject:
                    // CloseProject shows the OK/Cancel form of the prompt only when some finding
                    // is invalid. OK closes without saving; Cancel aborts the form close.
                    if (ApplicationSpace.EvroRixMessageBox.DialogResult == DialogResult.OK)
                        CloseProjectLogic();
                    else if (ApplicationSpace.EvroRixMessageBox.DialogResult == DialogResult.Cancel)
                    {
                        ApplicationSpace.MainForm.FormClosingEventArgs.Cancel = true;
                        ApplicationSpace.ApplicationState = ApplicationSpace.MainForm.PreApplicationState;
                    }
                    break;
                case GlobalDefinitions.MessageBoxActionEnum.CreateFinding:
                    if (ApplicationSpace.EvroRixMessageBox.DialogResult == DialogResult.Yes)
                    {
                        // CreateFindings runs only after the user confirms with Yes.
                        m_createFindingsEngine.CreateFindings();
                    }
                    break;
                case GlobalDefinitions.MessageBoxActionEnum.CloseApp:
                    break;
                case GlobalDefinitions.MessageBoxActionEnum.DeleteFinding:
                    break;
            }
        }

        /// <summary>
        /// Handles only the ImportExcel and ReplaceDataSource actions; an empty FileName ends it at
        /// once. ReplaceDataSource first empties the project's main containers, the filter
        /// conditions and the full data table, so the new file replaces the data instead of merging
        /// with it. ImportOptions_OnImportOptionValidationSucceedChanged reports when the import
        /// has finished. If no project is open after Import returns, an untitled project is
        /// started.
        /// </summary>
        private void EvroRixOpenFileDialog_OnEvroRixOpenFileDialogOpenClicked(object sender, EventArgs e)
        {
            if (String.IsNullOrEmpty(ApplicationSpace.EvroRixOpenFileDialog.FileName))
                return;
            if (ApplicationSpace.EvroRixOpenFileDialog.OpenFileDialogActionEnum == GlobalDefinitions.OpenFileDialogActionEnum.ImportExcel ||
                ApplicationSpace.EvroRixOpenFileDialog.OpenFileDialogActionEnum == GlobalDefinitions.OpenFileDialogActionEnum.ReplaceDataSource)
            {
                if (ApplicationSpace.EvroRixOpenFileDialog.OpenFileDialogActionEnum == GlobalDefinitions.OpenFileDialogActionEnum.ReplaceDataSource)
                {
                    //clear
                    this.Project.ClearMainContainers();
                    ApplicationSpace.Workspace.TreeViewFilterConditions.SetDefault();
                    ApplicationSpace.Workspace.EvroRixDBDataTable = null;
                }
                ApplicationSpace.Workspace.ImportOptions.ExcelFileName = ApplicationSpace.EvroRixOpenFileDialog.FileName;
                ApplicationSpace.ImportEngine.Import();
                if (!ApplicationSpace.Workspace.Project.IsOpen)
                    ApplicationSpace.Workspace.NewProject();
            }
        }

       
        /// <summary>
        /// Runs the action chosen when the save dialog was set up. An empty FileName returns at
        /// once, skipping the dialog reset at the end; every other path resets the dialog to
        /// defaults.
        /// </summary>
        private void EvroRixSaveFileDialog_OnEvroRixSaveFileDialogSaveClicked(object sender, EventArgs e)
        {
            if (String.IsNullOrEmpty(ApplicationSpace.EvroRixSaveFileDialog.FileName))
                return;

            if (ApplicationSpace.EvroRixSaveFileDialog.SaveFileDialogActionEnum == GlobalDefinitions.SaveFileDialogActionEnum.SaveProject)
            {
                // The path must be stored before PostSaveFileOperation, which writes to
                // m_evroRixDBFilePath. The project is then closed in any ApplicationState if the
                // save came from a save-and-close prompt.
                m_evroRixDBFilePath = ApplicationSpace.EvroRixSaveFileDialog.FileName;
                PostSaveFileOperation();
                if (ApplicationSpace.EvroRixMessageBox.MessageBoxActionEnum == GlobalDefinitions.MessageBoxActionEnum.SaveAndCloseProject)
                    CloseProjectLogic();
            }
            else if (ApplicationSpace.EvroRixSaveFileDialog.SaveFileDialogActionEnum == GlobalDefinitions.SaveFileDialogActionEnum.SaveAsProject)
            {
                m_evroRixDBFilePath = ApplicationSpace.EvroRixSaveFileDialog.FileName;
                // SaveAsProject sets the SaveAs action, which makes PostSaveFileOperation write
                // the file even when the project is clean.
                SaveAsProject();
            }
            else if (ApplicationSpace.EvroRixSaveFileDialog.SaveFileDialogActionEnum == GlobalDefinitions.SaveFileDialogActionEnum.ExportAllData)
            {
                SaveDataToExcelFile(ApplicationSpace.EvroRixSaveFileDialog.FileName, false);
                // After an export, the project action returns to Search, the same idle value
                // SaveProjectToFile and PostOpenFileOperation set.
                m_project.ProjectActionEnum = GlobalDefinitions.ProjectActionEnum.Search;
            }
            else if (ApplicationSpace.EvroRixSaveFileDialog.SaveFileDialogActionEnum == GlobalDefinitions.SaveFileDialogActionEnum.ExportFilteredData)
            {
                SaveDataToExcelFile(ApplicationSpace.EvroRixSaveFileDialog.FileName, true);
                m_project.ProjectActionEnum = GlobalDefinitions.ProjectActionEnum.Search;
            }
            else if (ApplicationSpace.EvroRixSaveFileDialog.SaveFileDialogActionEnum == GlobalDefinitions.SaveFileDialogActionEnum.ExportFindings)
            {
                // With ExportEnum Project, the project findings are written directly; with Both, a
                // new Findings filled from the project findings is written. Other ExportEnum
                // values write nothing.
                if (ApplicationSpace.Workspace.ExportOptions.ExportEnum == GlobalDefinitions.ExportFindingsEnum.Project)
                    ApplicationSpace.Workspace.ExportFindings(ApplicationSpace.Workspace.ProjectFindings,
                                                              ApplicationSpace.EvroRixSaveFileDialog.FileName, false);
                else if (ApplicationSpace.Workspace.ExportOptions.ExportEnum == GlobalDefinitions.ExportFindingsEnum.Both)
                {
                    Findings findings = new Findings();
                    findings.AddFindings(ApplicationSpace.Workspace.ProjectFindings);
                    ApplicationSpace.Workspace.ExportFindings(findings, ApplicationSpace.EvroRixSaveFileDialog.FileName, false);
                }
            }
            else if (ApplicationSpace.EvroRixSaveFileDialog.SaveFileDialogActionEnum == GlobalDefinitions.SaveFileDialogActionEnum.SaveToDatabase)
            {
                // The filtered grid table is the data passed with the project findings to the
                // database file.
                ApplicationSpace.Workspace.SaveFindingsToDatabase(ApplicationSpace.EvroRixSaveFileDialog.FileName,
                                                                  ApplicationSpace.Workspace.DataGridDataTable, ApplicationSpace.Workspace.ProjectFindings);
            }
            ApplicationSpace.EvroRixSaveFileDialog.SetDefaultValues();
        }
        
        /// <summary>
        /// Finishes imports started by ImportEngine.Import once validation succeeds. It runs on
        /// every change of ValidationSucceed; when the value is false it only resets the open
        /// dialog. The open dialog's action picks the finish: OpenProject restores a saved project
        /// from the temp folder, ImportExcel marks the new data as an unsaved change, and
        /// ReplaceDataSource checks existing findings against the new data.
        /// </summary>
        private void ImportOptions_OnImportOptionValidationSucceedChanged(object sender, EventArgs e)
        {
            if (ApplicationSpace.Workspace.ImportOptions.ValidationSucceed)
            {
                if (ApplicationSpace.EvroRixOpenFileDialog.OpenFileDialogActionEnum == GlobalDefinitions.OpenFileDialogActionEnum.OpenProject)
                {
                    //Do not remove
                    string calibrationsFileName =
                        m_tempEvroRixFile.KBFolderPath + GlobalDefinitions.GetKBControlFileName(GlobalDefinitions.KBFileTagEnum.CalibrationsEXCEL);
                    // Calibrations are read before anything else. ImportingCalibrationsHandled
                    // stays raised while the open completes and is lowered right after.
                    if (File.Exists(calibrationsFileName))
                    {
                        ApplicationSpace.CalibrateFindingsForm.FillFromExcelFile(calibrationsFileName);
                        ApplicationSpace.CalibrateFindingsForm.ImportingCalibrationsHandled = true;
                    }
                    string filterConditionFileName =
                        m_tempEvroRixFile.KBFolderPath + GlobalDefinitions.GetKBControlFileName(GlobalDefinitions.KBFileTagEnum.FilterConditions);
                    // An XML filter-conditions file is preferred. If there is none, the Excel
                    // sheet that SaveToFileNew writes is read instead; if neither exists, the
                    // current conditions are kept.
                    if (File.Exists(filterConditionFileName))
                    {
                        m_treeViewFilterConditions.FromXMLFile(filterConditionFileName);
                    }
                    else
                    {
                        filterConditionFileName =
                            m_tempEvroRixFile.KBFolderPath + GlobalDefinitions.GetKBControlFileName(GlobalDefinitions.KBFileTagEnum.FilterConditionsEXCEL);
                        if (File.Exists(filterConditionFileName))
                        {
                            m_treeViewFilterConditions.FromExcelFile(filterConditionFileName);
                        }
                    }
                    // PropertiesFromDataGrid is true exactly when the restored conditions are not
                    // empty.
                    if (m_treeViewFilterConditions.IsEmptyCondition())
                        m_treeViewFilterConditions.PropertiesFromDataGrid = false;
                    else
                        m_treeViewFilterConditions.PropertiesFromDataGrid = true;
                    // OnOpenClicked fires before the open is finished.
                    // OpenProjectPostImportValiationLogic then imports the findings, opens the
                    // project and deletes the temp folder, so any file from the knowledge base
                    // must be read above this call.
                    if (OnOpenClicked != null)
                        OnOpenClicked(this, EventArgs.Empty);
                    OpenProjectPostImportValiationLogic();
                    ApplicationSpace.CalibrateFindingsForm.ImportingCalibrationsHandled = false;
                }
                else if (ApplicationSpace.EvroRixOpenFileDialog.OpenFileDialogActionEnum == GlobalDefinitions.OpenFileDialogActionEnum.ImportExcel)
                {
                    m_project.IsDirty = true;
                    if (OnProjectChanged != null)
                        OnProjectChanged(this, EventArgs.Empty);
                    if (OnImportExcelFinished != null)
                        OnImportExcelFinished(this, EventArgs.Empty);
                }
                else if (ApplicationSpace.EvroRixOpenFileDialog.OpenFileDialogActionEnum == GlobalDefinitions.OpenFileDialogActionEnum.ReplaceDataSource)
                {
                    // The project is marked dirty but no OnProjectChanged is raised in this
                    // branch. UpdateExistingFindings then checks the project findings against the
                    // replaced data, and the Findings page is shown.
                    m_project.IsDirty = true;
                    if (OnImportExcelFinished != null)
                        OnImportExcelFinished(this, EventArgs.Empty);
                    //update findings against new data
                    m_findingValidationEngine.UpdateExistingFindings(ApplicationSpace.Workspace.ProjectFindings);
                    if (OnFindingUpdated != null)
                        OnFindingUpdated(this, EventArgs.Empty);
                    ApplicationSpace.MainForm.SelectPage("Findings");
                    ApplicationSpace.MainForm.SetMenuControlState();
                }
            }
            // The reset runs whether validation succeeded or not, so a stale action cannot steer a
            // later validation event.
            ApplicationSpace.EvroRixOpenFileDialog.SetDefaultValues();
        }

        /// <summary>
        /// The setter raises OnProjectChanged before it clears the four name dictionaries of a
        /// closed project, so those handlers still see the old dictionary contents.
        /// </summary>
        public Project Project
        {
            set
            {
                m_project = value;
                if (OnProjectChanged != null)
                    OnProjectChanged(this, EventArgs.Empty);
                if (!m_project.IsOpen)
                {
                    m_project.InputLongNameLowerCaseToUNCDict.Clear();
                    m_project.OutputLongNameLowerCaseToUNCDict.Clear();
                    m_project.AttributeLongNameLowerCaseToUNCDict.Clear();
                    m_project.MangledColumnNameUNCDict.Clear();
                }
            }
            get { return m_project; }
        }

        public string EvroRixDBFilePath
        {
            set { m_evroRixDBFilePath = value; }
            get { return m_evroRixDBFilePath; }
        }

        public GlobalDefinitions.TFCursorState TFCursorState
        {
            set { m_tfCursorState = value; }
            get { return m_tfCursorState; }
        }

        /// <summary>
        /// Keying the table by Id lets Rows.Find(id) work. UpdateValueInModel relies on this, and
        /// so does AddLevelColumn on the clone that export makes, because Clone keeps the key. A
        /// table without Id gets no key. Each assignment also resets the query table to this same
        /// table, replacing any query source PushFindingToControls chose.
        /// </summary>
        public DataTable EvroRixDBDataTable
        {
            set 
            { 
                m_evroRixDBDataTable = value;
                if (m_evroRixDBDataTable != null && m_evroRixDBDataTable.Columns.IndexOf("Id") >= 0)
                    m_evroRixDBDataTable.PrimaryKey = new DataColumn[] { m_evroRixDBDataTable.Columns["Id"] };
                EvroRixQueryDataTable = m_evroRixDBDataTable;
            }
            get { return m_evroRixDBDataTable; }
        }

        public DataTable EvroRixQueryDataTable
        {
            set 
            {
                m_evroRixQueryDataTable = value;
            }
            get { return m_evroRixQueryDataTable; }
        }

        public DataTypes DataTypes
        {
            get { return m_dataTypes; }
        }

       public DataUnitConversions DataUnitConversions
        {
            get { return m_dataUnitConversions; }
        }

        public Countries Countries
        {
            get { return m_countries; }
        }

        public CVFactors CVFactors
        {
            get { return m_cvFactors; }
            set { m_cvFactors = value; }
        }

        public Escalations Escalations
        {
            get { return m_escalations; }
            set { m_escalations = value; }
        }

        public ExchangeRates ExchangeRates
        {
            get { return m_exchangeRates; }
            set { m_exchangeRates = value; }
        }
              
        public FindingContent FindingContent
        {
            set { m_findingContent = value; }
            get { return m_findingContent; }
        }

        public FindingContent LastPushedFindingContent
        {
            set { m_lastPushedFindingContent = value; }
            get { return m_lastPushedFindingContent; }
        }

        public Findings ProjectFindings
        {
            set { m_projectFindings = value; }
            get { return m_projectFindings; }
        }

        /// <summary>
        /// Every assignment, including the resets in SetDefaultValues and
        /// AddEquationForPreviousFindings, marks the project dirty. The filter event fires before
        /// that, and OnProjectChanged fires after it.
        /// </summary>
        public GlobalDefinitions.FilterConditions TreeViewFilterConditions
        {
            set
            {
                m_treeViewFilterConditions = value;
                if (OnTreeViewFilterConditionsChanged != null)
                    OnTreeViewFilterConditionsChanged(this, EventArgs.Empty);
                m_project.IsDirty = true;
                if (OnProjectChanged != null)
                    OnProjectChanged(this, EventArgs.Empty);
            }
            get { return m_treeViewFilterConditions; }
        }

        public DataTable TreeViewPropertyDataTable
        {
            set
            {
                m_treeViewPropertyDataTable = value;
                if (OnTreeViewPropertyDataTableChanged != null)
                    OnTreeViewPropertyDataTableChanged(this, EventArgs.Empty);
            }
            get { return m_treeViewPropertyDataTable; }
        }

        public DataTable DistributionDataTable
        {
            set
            {
                m_distributionDataTable = value;
                if (OnDistributionDataGridViewDataSourceChanged != null)
                    OnDistributionDataGridViewDataSourceChanged(this, EventArgs.Empty);

            }
            get { return m_distributionDataTable; }
        }

        /// <summary>
        /// Setting a table renames it to "Cost Objects", matching the name the export methods give
        /// their output tables. A null value is stored without change.
        /// </summary>
        public DataTable CostObjectDataTable
        {
            set 
            { 
                m_costObjectDataTable = value;
                if (m_costObjectDataTable != null)
                    m_costObjectDataTable.TableName = "Cost Objects";
            }
            get 
            { 
                return m_costObjectDataTable; 
            }
        }

        /// <summary>
        /// Assigning a table rebuilds the numeric-column lists, keys the table by Id, and adds
        /// check flags for numeric columns not seen before: curve finder checked, multi-curve
        /// finder unchecked. Entries for existing or removed columns are left unchanged. A non-null
        /// table must have an Id column. With null, only the combo-box flag, the
        /// independent-variable list and the event run.
        /// </summary>
        public DataTable DataGridDataTable
        {
            set
            {
                m_dataGridDataTable = value;
                if (m_dataGridDataTable != null)
                {
                    // This list must be rebuilt before the loop below, which reads it back through
                    // this.Project.
                    ApplicationSpace.Workspace.Project.CompletedNotAllSameNumericColumnList = GlobalDefinitions.RebuildCompletedNotAllSameNumericColumnList(m_dataGridDataTable);
                    GlobalDefinitions.RebuildNumericColumnList(m_dataGridDataTable);
                    m_dataGridDataTable.PrimaryKey = new DataColumn[] { m_dataGridDataTable.Columns["Id"] }; 
                    foreach (string columnName in this.Project.CompletedNotAllSameNumericColumnList)
                    {
                        if (!m_columnCheckedStateInFindersDict.ContainsKey(columnName))
                        {
                            GlobalDefinitions.ColumnCheckedStateInFinders columnCheckedStateInFinders =
                                new GlobalDefinitions.ColumnCheckedStateInFinders();
                            columnCheckedStateInFinders.CheckedInCurveFinder = true;
                            columnCheckedStateInFinders.CheckedInMultiCurveFinder = false;
                            m_columnCheckedStateInFindersDict.Add(columnName, columnCheckedStateInFinders);
                        }
                    }
                }
                // This flag asks listeners to rebuild the dependent-variable combo box. The
                // RibbonBarHomeTabOptions setter lowers it after its own handlers have run.
                ApplicationSpace.RebuildDVComboBox = true;
                GlobalDefinitions.RebuildIndependentVariableList();
                if (OnDataGridViewDataSourceChanged != null)
                    OnDataGridViewDataSourceChanged(this, EventArgs.Empty);
            }
            get 
            { 
                return m_dataGridDataTable; 
            }
        }

        public DataTable UnsortedDataGridTable
        {
            set
            {
                m_unsortedDataGridTable = value;
                if (m_unsortedDataGridTable != null && m_unsortedDataGridTable.Columns.IndexOf("Id") >= 0)
                    m_unsortedDataGridTable.PrimaryKey = new DataColumn[] { m_unsortedDataGridTable.Columns["Id"] };
            }
            get { return m_unsortedDataGridTable; }
        }
       
        public Dictionary<string, GlobalDefinitions.ColumnCheckedStateInFinders> ColumnCheckedStateInFindersDict
        {
            set 
            { 
                m_columnCheckedStateInFindersDict = value; 
            }
            get 
            { 
                return m_columnCheckedStateInFindersDict; 
            }
        }

        public Dictionary<string, DataGridView> LastHighlightedDGVInControlsDict
        {
            set
            {
                m_lastHighlightedDGVInControlsDict = value;
            }
            get
            {
                return m_lastHighlightedDGVInControlsDict;
            }
        }

        public DataTable TreeViewCategoryDataTable
        {
            set
            {
                m_treeViewCategoryDataTable = value;
                if (OnTreeViewCategoryDataTableChanged != null)
                    OnTreeViewCategoryDataTableChanged(this, EventArgs.Empty);
            }
            get { return m_treeViewCategoryDataTable; }
        }

        public GlobalDefinitions.RibbonBarViewTabOptions RibbonBarViewTabOptions
        {
            set
            {
                m_ribbonBarViewTabOptions = value;
                if (OnRibbonBarViewTabOptionsChanged != null)
                    OnRibbonBarViewTabOptionsChanged(this, EventArgs.Empty);
            }
            get { return m_ribbonBarViewTabOptions; }
        }

        /// <summary>
        /// Other code assigns this property to itself to broadcast changes. A selected column that
        /// is also hidden is cleared; for example, with hidden ["Cost"] and selected "Cost", the
        /// selection becomes "". An empty selection raises RebuildDVComboBox. The flag is lowered
        /// again only when OnRibbonBarHomeTabOptionsChanged has a handler, so with no subscriber it
        /// stays raised.
        /// </summary>
        public GlobalDefinitions.RibbonBarHomeTabOptions RibbonBarHomeTabOptions
        {
            set
            {
                m_tfCursorState.Build();
                m_ribbonBarHomeTabOptions = value;
                if (m_ribbonBarHomeTabOptions.HiddenColumnList.Contains(m_ribbonBarHomeTabOptions.SelectedColumnName))
                    m_ribbonBarHomeTabOptions.SelectedColumnName = "";
                if (m_ribbonBarHomeTabOptions.SelectedColumnName == "")
                    ApplicationSpace.RebuildDVComboBox = true;
                if (OnRibbonBarHomeTabOptionsChanged != null)
                {
                    OnRibbonBarHomeTabOptionsChanged(this, EventArgs.Empty);
                    ApplicationSpace.RebuildDVComboBox = false;
                }
            }
            get { return m_ribbonBarHomeTabOptions; }
        }

        /// <summary>
        /// CreateFindingButtonClicked is cleared after the handlers run. A click is acted on once,
        /// and a later reassignment does not replay it.
        /// </summary>
        public GlobalDefinitions.RibbonBarHomeTabFindingGroupOptions RibbonBarHomeTabFindingGroupOptions
        {
            set
            {
                m_ribbonBarHomeTabFindingGroupOptions = value;
                if (OnRibbonBarHomeTabFindingGroupOptionsChanged != null)
                    OnRibbonBarHomeTabFindingGroupOptionsChanged(this, EventArgs.Empty);
                if (m_ribbonBarHomeTabFindingGroupOptions.CreateFindingButtonClicked)
                    m_ribbonBarHomeTabFindingGroupOptions.CreateFindingButtonClicked = false;
            }
            get { return m_ribbonBarHomeTabFindingGroupOptions; }
        }

        /// <summary>
        /// CalibrateFindingsButtonClicked is cleared after the handlers run, so each click is
        /// handled by one broadcast only.
        /// </summary>
        public GlobalDefinitions.RibbonBarHomeTabCalibrationGroupOptions RibbonBarHomeTabCalibrationGroupOptions
        {
            set
            {
                m_ribbonBarHomeTabCalibrationGroupOptions = value;
                if (OnRibbonBarHomeTabCalibrationGroupOptionsChanged != null)
                    OnRibbonBarHomeTabCalibrationGroupOptionsChanged(this, EventArgs.Empty);
                if (m_ribbonBarHomeTabCalibrationGroupOptions.CalibrateFindingsButtonClicked)
                    m_ribbonBarHomeTabCalibrationGroupOptions.CalibrateFindingsButtonClicked = false;
            }
            get { return m_ribbonBarHomeTabCalibrationGroupOptions; }
        }

        public EvroRixFile TempEvroRixFile
        {
            set { m_tempEvroRixFile = value; }
            get { return m_tempEvroRixFile; }
        }

        /// <summary>
        /// The new options are broadcast first. The selected column is then copied into the home
        /// tab options after their column and row selection is cleared, and those options are
        /// reassigned to broadcast them. Finally the stored options are reset to defaults, so the
        /// value set here lasts only while the handlers run.
        /// </summary>
        public GlobalDefinitions.DistributionFinderOptions DistributionFinderOptions
        {
            set
            {
                m_distributionFinderOptions = value;
                if (OnDitributionFinderOptionsChanged != null)
                    OnDitributionFinderOptionsChanged(this, EventArgs.Empty);
                m_ribbonBarHomeTabOptions.ClearColumnRowSelection();
                m_ribbonBarHomeTabOptions.SelectedColumnName = m_distributionFinderOptions.SelectedColumnName;
                RibbonBarHomeTabOptions = m_ribbonBarHomeTabOptions;
                m_distributionFinderOptions.SetDefault();
            }
            get { return m_distributionFinderOptions; }
        }

        /// <summary>
        /// The dependent variable becomes the selected column. The selected row comes from the main
        /// grid's Id cell when exactly one cell is selected, and is Guid.Empty otherwise; the cell
        /// must hold a Guid. Home-tab handlers run before OnDependencyFinderOptionsChanged.
        /// </summary>
        public GlobalDefinitions.DependencyFinderOptions DependencyFinderOptions
        {
            set
            {
                m_dependencyFinderOptions = value;
                m_ribbonBarHomeTabOptions.SelectedColumnName = m_dependencyFinderOptions.DependentVariable;
                if (ApplicationSpace.MainDataGridUserControl.GetDataGridView().SelectedCells.Count != 1)
                    m_ribbonBarHomeTabOptions.SelectedRowId = Guid.Empty;
                else
                {
                    int selectedCellRowNum = ApplicationSpace.MainDataGridUserControl.GetDataGridView().SelectedCells[0].RowIndex;
                    m_ribbonBarHomeTabOptions.SelectedRowId =
                        (Guid)(ApplicationSpace.MainDataGridUserControl.GetDataGridView().Rows[selectedCellRowNum].Cells["Id"].Value);
                }
                RibbonBarHomeTabOptions = m_ribbonBarHomeTabOptions;
                if (OnDependencyFinderOptionsChanged != null)
                    OnDependencyFinderOptionsChanged(this, EventArgs.Empty);

            }
            get { return m_dependencyFinderOptions; }
        }

        public GlobalDefinitions.ImportOptions ImportOptions
        {
            set { m_importOptions = value; }
            get { return m_importOptions; }
        }

        public DataSet ImportSourceDataSet
        {
            set { m_importSourceDataSet = value; }
            get { return m_importSourceDataSet; }
        }

        public GlobalDefinitions.ExportOptions ExportOptions
        {
            set { m_exportOptions = value; }
            get { return m_exportOptions; }
        }

        public DataTable PropertyTable
        {
            set { m_propertyTable = value; }
            get { return m_propertyTable; }
        }

        public string RecentDocumentPath
        {
            set { m_recentDocumentPath = value; }
            get { return m_recentDocumentPath; }
        }

        public Dictionary<string, bool> CostObjectDefinitionNames
        {
            set { m_coDefinitionNames = value; }
            get { return m_coDefinitionNames; }
        }

        public FindingValidationEngine ValidationEngine
        {
            set { m_findingValidationEngine = value; }
            get { return m_findingValidationEngine; }
        }

        public DistributionEngine DistributionEngine
        {
            set { m_distributionEngine = value; }
            get { return m_distributionEngine; }
        }

        public MultiCurveFitEngine MultiCurveFitEngine
        {
            set { m_multiCurveFitEngine = value; }
            get { return m_multiCurveFitEngine; }
        }

        public CreateFindingsEngine CreateFindingsEngine
        {
            set { m_createFindingsEngine = value; }
            get { return m_createFindingsEngine; }
        }

        public FindingContent GetFindingContent(Guid findingId, string findingContentName)
        {
            return m_projectFindings.GetFindingContent(findingId, findingContentName);
        }

        /// <summary>
        /// Searches every content of every finding in order and returns the first whose Id matches,
        /// or null when none does.
        /// </summary>
        public FindingContent GetFindingContent(Guid findingContentId)
        {
            foreach (Finding finding in m_projectFindings)
            {
                foreach (DictionaryEntry findingContentEntry in finding.FindingContents)
                {
                    FindingContent findingContent = (FindingContent)findingContentEntry.Value;
                    if (findingContent.Id == findingContentId)
                        return findingContent;
                }
            }
            return null;
        }

        public Finding GetFinding(Guid findingId)
        {
            return m_projectFindings.GetFinding(findingId);
        }

        /// <summary>
        /// Turns the current workspace state into an open untitled project without clearing data.
        /// When the owner is the application itself, setting the border style to None and back
        /// makes the form apply its frame again, and the original style is kept.
        /// </summary>
        public void NewProject()
        {
            ApplicationSpace.Workspace.Project.Name = "Untitled";
            ApplicationSpace.Workspace.Project.IsOpen = true;
            ApplicationSpace.Workspace.Project.IsDirty = true;//for xmlfile with only findings
            if (OnProjectChanged != null)
                OnProjectChanged(this, EventArgs.Empty);
            if (ApplicationSpace.Owner == GlobalDefinitions.ApplicationOwner.EvroRix)
            {
                FormBorderStyle borderStyle = ApplicationSpace.MainForm.FormBorderStyle;
                ApplicationSpace.MainForm.FormBorderStyle = FormBorderStyle.None;
                ApplicationSpace.MainForm.FormBorderStyle = borderStyle;
            }
        }

        /// <summary>
        /// Does nothing when no project is open. A dirty project gets a prompt whose answer is
        /// handled by EvroRixMessageBox_OnMessageBoxButtonClicked under messageEnum, so the
        /// continuation runs there. A clean project is closed here at once, and the action in
        /// messageEnum follows: open a chosen file, the recent file, the open dialog, or a new
        /// project.
        /// </summary>
        public void CloseProject(GlobalDefinitions.MessageBoxActionEnum messageEnum)
        {
            if (!ApplicationSpace.Workspace.Project.IsOpen)
                return;
            if (ApplicationSpace.Workspace.Project.IsDirty)
            {
                bool allFindingsAreValid = true;
                // For a project named Plant outside the transactional states, the message becomes
                // "[Plant] is not saved, do you want to save it?".
                string closeProjectString = "[" + ApplicationSpace.Workspace.Project.Name + "] is not saved, ";
                if (ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalNewExit ||
                    ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalEditExit)
                    closeProjectString += "do you want to save it and send the findings to TruePlanner?";
                else
                {
                    // Validity is checked only outside the transactional exit states. If any
                    // finding is invalid, the message is replaced and only OK/Cancel is offered,
                    // so saving is not offered.
                    allFindingsAreValid = ApplicationSpace.Workspace.AreAllFindingsAndFindingContentsValid();
                    if (allFindingsAreValid)
                        closeProjectString += "do you want to save it?";
                    else
                        closeProjectString = "Do you want to close the project?";

                }
                ApplicationSpace.EvroRixMessageBox.MessageBoxActionEnum = messageEnum;
                if (allFindingsAreValid)
                    ApplicationSpace.EvroRixMessageBox.Show(closeProjectString, "Save", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Exclamation);
                else
                    ApplicationSpace.EvroRixMessageBox.Show(closeProjectString, "Quit", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation);
            }
            else
            {
                // Even a clean project goes through PostSaveFileOperation, which writes only for
                // SaveAs but still sends files back in the transactional exit states before the
                // close.
                PostSaveFileOperation();
                CloseProjectLogic();
                if (messageEnum == GlobalDefinitions.MessageBoxActionEnum.SaveCloseAndOpenFileDialogProject)
                    OpenProjectFile(ApplicationSpace.EvroRixOpenFileDialog.FileName);
                else if (messageEnum == GlobalDefinitions.MessageBoxActionEnum.SaveCloseAndOpenRecentProject)
                    OpenProjectFile(m_recentDocumentPath);
                else if (messageEnum == GlobalDefinitions.MessageBoxActionEnum.SaveCloseAndOpenNewProject)
                    OpenProject();
                else if (messageEnum == GlobalDefinitions.MessageBoxActionEnum.SaveCloseAndNewProject)
                    NewProject();
            }
            // The current content is cleared in both branches; in the dirty branch this happens as
            // soon as Show returns.
            m_findingContent = null;
        }

        /// <summary>
        /// Performs the close. It returns at once if the project is already closed. The project is
        /// marked closed before anything else, so a repeated call does nothing. The file is added
        /// to the recent list before SetDefaultValues empties EvroRixDBFilePath; reversing that
        /// order would lose the entry. The message box and save dialog are reset only in the Full
        /// or Exit states; in other states they keep their settings.
        /// </summary>
        private void CloseProjectLogic()
        {
            if (!m_project.IsOpen)
                return;
            m_project.IsOpen = false;
            m_project.MainDataSourceEnum = GlobalDefinitions.MainDataSourceEnum.MainData;
            m_lastPushedFindingContent = null;
            AddRecentDocument(ApplicationSpace.Workspace.EvroRixDBFilePath, true);
            SetDefaultValues();
            ApplicationSpace.CalibrateFindingsForm.ClearOnCloseProject();
            if(ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.Full ||
               ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.Exit)
            {
                ApplicationSpace.EvroRixMessageBox.SetDefaultValues();
                ApplicationSpace.EvroRixSaveFileDialog.SetDefaultValues();
            }
            if (OnProjectChanged != null)
                OnProjectChanged(this, EventArgs.Empty);
        }

        /// <summary>
        /// Removes only the first ribbon entry whose Tag equals the path, and the same path from
        /// the stored options. The loop breaks right after the removal, so it never goes on over
        /// the changed collection.
        /// </summary>
        public void RemoveRecentDocument(string recentDocmentPath)
        {
            foreach (ComponentFactory.Krypton.Ribbon.KryptonRibbonRecentDoc rdoc in ApplicationSpace.MainForm.GetRibbon().RibbonAppButton.AppButtonRecentDocs)
            {
                if (rdoc.Tag.ToString() == recentDocmentPath)
                {
                    ApplicationSpace.MainForm.GetRibbon().RibbonAppButton.AppButtonRecentDocs.Remove(rdoc);

                    ApplicationSpace.ApplicationOptions.RemoveRecentDocument(recentDocmentPath);
                    break;
                }
            }
        }

        /// <summary>
        /// Moves or adds a path in the ribbon's recent list. It does nothing for an empty path or
        /// in the transactional edit states. An existing entry is removed and re-added. For
        /// example, [A,B,C] with B added to the top becomes [B,A,C], and both the ribbon and the
        /// stored options are updated.
        /// </summary>
        public void AddRecentDocument(string recentDocmentPath, bool addToTop)
        {
            if (String.IsNullOrEmpty(recentDocmentPath))
                return;
            if (ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalEdit ||
                ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalFullEdit ||
                ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalEditExit)
                return;
            ComponentFactory.Krypton.Ribbon.KryptonRibbonRecentDoc removedRibbonMenuItem = null;
            foreach (ComponentFactory.Krypton.Ribbon.KryptonRibbonRecentDoc rdoc in ApplicationSpace.MainForm.GetRibbon().RibbonAppButton.AppButtonRecentDocs)
            {
                if (rdoc.Tag.ToString() == recentDocmentPath)
                {
                    // If the path is already the only entry, the method returns without touching
                    // the ribbon or the stored options.
                    if (ApplicationSpace.MainForm.GetRibbon().RibbonAppButton.AppButtonRecentDocs.Count == 1)
                        return;
                    removedRibbonMenuItem = rdoc;
                    break;
                }
            }
            if (removedRibbonMenuItem != null)
            {
                ApplicationSpace.MainForm.GetRibbon().RibbonAppButton.AppButtonRecentDocs.Remove(removedRibbonMenuItem);
                ApplicationSpace.ApplicationOptions.RecentDocumentList.Remove(recentDocmentPath);
            }
            //remove the last item if the collection has reached the maximum number
            if (ApplicationSpace.MainForm.GetRibbon().RibbonAppButton.AppButtonRecentDocs.Count == GlobalDefinitions.RecentDocNum)
                ApplicationSpace.MainForm.GetRibbon().RibbonAppButton.AppButtonRecentDocs.RemoveAt(GlobalDefinitions.RecentDocNum - 1);
            //create a new ribbon recent menu item
            ComponentFactory.Krypton.Ribbon.KryptonRibbonRecentDoc addedRibbonMenuItem = new ComponentFactory.Krypton.Ribbon.KryptonRibbonRecentDoc();
            addedRibbonMenuItem.Text = Path.GetFileName(recentDocmentPath);
            // Tag keeps the full path, which matching and reopening use; Text shows only the file
            // name.
            addedRibbonMenuItem.Tag = String.Copy(recentDocmentPath);
            addedRibbonMenuItem.Click += new EventHandler(recentDocumentDoc_Click);
            //check if to add it to top
            if (addToTop)
            {
                //insert the new recent ribbon menu item at the top
                ApplicationSpace.MainForm.GetRibbon().RibbonAppButton.AppButtonRecentDocs.Insert(0, addedRibbonMenuItem);
                // Only top insertions are saved to ApplicationOptions. Appended entries change the
                // ribbon alone.
                ApplicationSpace.ApplicationOptions.AddRecentDocument(addedRibbonMenuItem.Tag.ToString());
            }
            else
                //insert the new recent ribbon menu item at the end
                ApplicationSpace.MainForm.GetRibbon().RibbonAppButton.AppButtonRecentDocs.Add(addedRibbonMenuItem);
        }

        /// <summary>
        /// Clicking the recent file that is already open does nothing. Otherwise the path is
        /// stored, and OpenProject opens it directly, or first asks about the open project through
        /// CloseProject.
        /// </summary>
        public void recentDocumentDoc_Click(object sender, EventArgs e)
        {
            ComponentFactory.Krypton.Ribbon.KryptonRibbonRecentDoc recentDocument = (ComponentFactory.Krypton.Ribbon.KryptonRibbonRecentDoc)sender;
            //we do not have to open this recent project if it is already open
            if (m_project.IsOpen && m_recentDocumentPath == recentDocument.Tag.ToString())
                return;
            m_recentDocumentPath = recentDocument.Tag.ToString();
            OpenProject();
        }

        public void SaveProject()
        {
            ApplicationSpace.Workspace.Project.ProjectActionEnum = GlobalDefinitions.ProjectActionEnum.Save;
            SaveProjectLogic();
        }

        public void SaveAsProject()
        {
            ApplicationSpace.Workspace.Project.ProjectActionEnum = GlobalDefinitions.ProjectActionEnum.SaveAs;
            SaveProjectLogic();
        }

        /// <summary>
        /// With the Save action, a clean project is not written. Without a file path, the save
        /// dialog is shown and its handler finishes the save. With a path, the file is written, and
        /// the project is closed only after a save-and-close prompt in one of the three exit
        /// states. Errors clean up the temp folder and are shown, not rethrown.
        /// </summary>
        private void SaveProjectLogic()
        {
            try
            {
                if (ApplicationSpace.Workspace.Project.ProjectActionEnum == GlobalDefinitions.ProjectActionEnum.Save)
                {
                    if (!ApplicationSpace.Workspace.Project.IsDirty)
                        return;
                }
                if (ApplicationSpace.Workspace.EvroRixDBFilePath.Length == 0)
                {
                    ApplicationSpace.EvroRixSaveFileDialog.Filter = "EvroRix Knowledgebase File|*.tpfkb";
                    ApplicationSpace.EvroRixSaveFileDialog.Title = "Save";
                    ApplicationSpace.EvroRixSaveFileDialog.FileName = ApplicationSpace.Workspace.Project.Name;
                    ApplicationSpace.EvroRixSaveFileDialog.RestoreDirectory = true;
                    ApplicationSpace.EvroRixSaveFileDialog.SaveFileDialogActionEnum =
                        GlobalDefinitions.SaveFileDialogActionEnum.SaveProject;
                    ApplicationSpace.EvroRixSaveFileDialog.ShowDialog();
                }
                else
                {
                    PostSaveFileOperation();
                    if (ApplicationSpace.EvroRixMessageBox.MessageBoxActionEnum == GlobalDefinitions.MessageBoxActionEnum.SaveAndCloseProject)
                        if (ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalEditExit ||
                            ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalNewExit ||
                            ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.Exit)
                            CloseProjectLogic();
                }
            }
            catch (Exception exception)
            {
                //clean up 
                m_tempEvroRixFile.DeleteTempFolder();
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
            }
        }

        /// <summary>
        /// Writes the project file when it is dirty or the action is SaveAs. In the transactional
        /// exit states it also writes a copy for the host. For a new project, the copy goes beside
        /// TempFilePathFromTP under the project's file name: with the project at dir1\P.tpfkb and
        /// the temp path at dir2\t.tmp, the copy is dir2\P.tpfkb. For an edit, the copy overwrites
        /// TempFilePathFromTP. Both cases then clear that path.
        /// </summary>
        private void PostSaveFileOperation()
        {
            if (m_project.IsDirty || ApplicationSpace.Workspace.Project.ProjectActionEnum == GlobalDefinitions.ProjectActionEnum.SaveAs)
            {
                SaveProjectToFile(m_evroRixDBFilePath);
            }
            if (ApplicationSpace.Workspace.Project.IsOpen)
            {
                if (ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalNewExit)
                {
                    //for new addings in TP, sends back the a tpfkb file
                    string originalFileName = Path.GetFileName(m_evroRixDBFilePath);
                    string transactionalNewKBFilePath = Path.Combine(Path.GetDirectoryName(ApplicationSpace.TempFilePathFromTP), originalFileName);
                    // SaveProjectToFile does not check IsDirty, so this copy is written even after
                    // the first save has marked the project clean.
                    SaveProjectToFile(transactionalNewKBFilePath);
                    ApplicationSpace.TempFilePathFromTP = "";
                }
                else if (ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalEditExit)
                {
                    //for transactional edit, sends back the original tpfkt file
                    SaveProjectToFile(ApplicationSpace.TempFilePathFromTP);
                    ApplicationSpace.TempFilePathFromTP = "";
                }
            }
        }

        /// <summary>
        /// Builds the knowledge-base folder, writes the component files into it, and zips it to
        /// filePath. It then marks the project clean, sets the action back to Search, and renames
        /// the project after the file; for example, Plant.tpfkb names it Plant.
        /// </summary>
        private void SaveProjectToFile(string filePath)
        {
            try
            {
                if (String.IsNullOrEmpty(filePath) || String.IsNullOrWhiteSpace(filePath))
                    return;
                m_tempEvroRixFile.CreateKBFolder();
                SaveToFileNew(filePath);
                m_tempEvroRixFile.ZipKBFile(filePath);
                ApplicationSpace.Workspace.Project.IsDirty = false;
                ApplicationSpace.Workspace.Project.ProjectActionEnum = GlobalDefinitions.ProjectActionEnum.Search;
                m_project.Name = Path.GetFileNameWithoutExtension(filePath);
                if (OnProjectChanged != null)
                    OnProjectChanged(this, EventArgs.Empty);
            }
            catch (Exception exception)
            {
                // The error is shown and not rethrown, so callers such as PostSaveFileOperation
                // carry on as if the write had ended.
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
            }
            finally
            {
                // The temp folder is deleted on success and on failure, so the next save or open
                // starts from an empty folder.
                m_tempEvroRixFile.DeleteTempFolder();
            }

        }

        
        /// <summary>
        /// For a .tpfkb path, it writes three workbooks: the main data, the filter conditions and,
        /// when a calibration exists, the calibrations with their status sheet. Findings are
        /// written for every path, so any other extension gets the findings files only.
        /// </summary>
        private void SaveToFileNew(string filePath)
        {
            if (Path.GetExtension(filePath) == ".tpfkb")
            {
                IWorkbook workbook = SpreadsheetGear.Factory.GetWorkbook();
                IWorksheet sheet = workbook.Worksheets["Sheet1"];
                sheet.Name = "Cost Objects";
                IRange range = sheet.Cells["A1"];
                // The main data is saved unfiltered, with a Level column, and with a RowTempId
                // column when a calibration exists.
                SaveDataToExcelWorksheet(range, false, ApplicationSpace.CalibrateFindingsForm.CalibrationExists());
                string mainDataFileName = Path.Combine(m_tempEvroRixFile.KBFolderPath, GlobalDefinitions.GetKBControlFileName(GlobalDefinitions.KBFileTagEnum.MainData));
                // Excel8 is SpreadsheetGear's Excel 97-2003 workbook format, which is why the main
                // data file is an .xls workbook.
                workbook.SaveAs(mainDataFileName, SpreadsheetGear.FileFormat.Excel8);
                workbook.Close();

                IWorkbook workbook2 = SpreadsheetGear.Factory.GetWorkbook();
                IWorksheet sheet2 = workbook2.Worksheets["Sheet1"];
                sheet2.Name = "FilterConditions";
                range = sheet2.Cells["A1"];
                ApplicationSpace.Workspace.TreeViewFilterConditions.ToExcelWorksheet(range);
                string filterConditionsFileName = Path.Combine(m_tempEvroRixFile.KBFolderPath, GlobalDefinitions.GetKBControlFileName(GlobalDefinitions.KBFileTagEnum.FilterConditionsEXCEL));
                workbook2.SaveAs(filterConditionsFileName, SpreadsheetGear.FileFormat.Excel8);
                workbook2.Close();

                if (ApplicationSpace.CalibrateFindingsForm != null && ApplicationSpace.CalibrateFindingsForm.CalibrationExists())
                {
                    IWorkbook workbook3 = SpreadsheetGear.Factory.GetWorkbook();
                    IWorksheet sheet3 = workbook3.Worksheets["Sheet1"];
                    sheet3.Name = "Calibrations";
                    range = sheet3.Cells["A1"];
                    ApplicationSpace.CalibrateFindingsForm.ToExcelWorksheet(range);

                    // The status sheet is added to the same workbook as the calibrations, so one
                    // file holds both sheets.
                    IWorksheet sheet4 = workbook3.Worksheets.Add();
                    sheet4.Name = "Status";
                    range = sheet4.Cells["A1"];
                    ApplicationSpace.CalibrateFindingsForm.CalibStatusToExcelWorksheet(range);
                    string calibrationsFileName = Path.Combine(m_tempEvroRixFile.KBFolderPath,
                                                               GlobalDefinitions.GetKBControlFileName(GlobalDefinitions.KBFileTagEnum.CalibrationsEXCEL));
                    workbook3.SaveAs(calibrationsFileName, SpreadsheetGear.FileFormat.Excel8);
                    workbook3.Close();
                }
            }
            ApplicationSpace.Workspace.ProjectFindings.ToExcelFiles(m_tempEvroRixFile.KBFolderPath, false);
        }

      

        /// <summary>
        /// Without a recent path, it shows the open dialog for knowledge-base and findings files,
        /// or findings files only when unlicensed. With a recent path and an open project,
        /// CloseProject runs with the recent-project action, which reopens the file after the old
        /// project is handled. Otherwise the file is opened directly.
        /// </summary>
        public void OpenProject()
        {
            try
            {
                if (m_recentDocumentPath == "")
                {
                    string fileTypes = "";
                    if (ApplicationSpace.IsLicensed)
                        fileTypes = "EvroRix Knowledgebase File (*.tpfkb)|*.tpfkb|EvroRix Findings File (*.tpfnd)|*.tpfnd";
                    else
                        fileTypes = "EvroRix Findings File (*.tpfnd)|*.tpfnd";
                    ApplicationSpace.EvroRixOpenFileDialog.Filter = fileTypes;
                    ApplicationSpace.EvroRixOpenFileDialog.FilterIndex = 1;
                    ApplicationSpace.EvroRixOpenFileDialog.RestoreDirectory = true;
                    ApplicationSpace.EvroRixOpenFileDialog.OpenFileDialogActionEnum =
                        GlobalDefinitions.OpenFileDialogActionEnum.OpenProject;
                    ApplicationSpace.EvroRixOpenFileDialog.ShowDialog();
                }
                else if (ApplicationSpace.Workspace.Project.IsOpen)
                    ApplicationSpace.Workspace.CloseProject(GlobalDefinitions.MessageBoxActionEnum.SaveCloseAndOpenRecentProject);
                else
                    OpenProjectFile(m_recentDocumentPath);
            }
            catch (Exception exception)
            {
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
            }
        }

        /// <summary>
        /// Unzips the file into the temp folder and restores the project. A knowledge base with
        /// main data is opened through the import engine, and the validation handler finishes the
        /// open. A file with only findings is finished here. A missing file is reported and dropped
        /// from the recent list. Any error marks the project closed, clears the path and deletes
        /// the temp folder.
        /// </summary>
        public void OpenProjectFile(string projectFileName)
        {
            if (String.IsNullOrEmpty(projectFileName))
                return;
            if (!File.Exists(projectFileName))
            {
                string message = "[" + projectFileName + "] doesn't exist!!!";
                string title = "Document Not Found";
                ApplicationSpace.EvroRixMessageBox.Show(message, title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                RemoveRecentDocument(projectFileName);
                m_recentDocumentPath = "";
                return;
            }
            try
            {
                // The path is stored first, so OpenProjectPostImportValiationLogic can name the
                // project after the file.
                EvroRixDBFilePath = projectFileName;
                m_project.ProjectActionEnum = GlobalDefinitions.ProjectActionEnum.Open;
                m_tempEvroRixFile.UnZipKBFile(projectFileName);
                // The main data file is looked up by its tag name; if it is absent, a file named
                // data.xls in the same folder is used.
                string xls_sourceDataFileName = m_tempEvroRixFile.KBFolderPath + GlobalDefinitions.GetKBControlFileName(GlobalDefinitions.KBFileTagEnum.MainData);
                if (!File.Exists(xls_sourceDataFileName))
                    xls_sourceDataFileName = m_tempEvroRixFile.KBFolderPath + @"data.xls";
                if (File.Exists(xls_sourceDataFileName))
                {
                    // Opening main data requires a license. The throw lands in the catch below,
                    // which closes and cleans up.
                    if (!ApplicationSpace.IsLicensed)
                        throw new Exception("Unlicensed EvroRix can not open knowledgebase file!");
                    m_project.MainDataSourceEnum = GlobalDefinitions.MainDataSourceEnum.MainData;
                    ApplicationSpace.Workspace.ImportOptions.ExcelFileName = xls_sourceDataFileName;
                    // Set here so the validation handler finishes the import as a project open,
                    // whatever an earlier dialog left in the action.
                    ApplicationSpace.EvroRixOpenFileDialog.OpenFileDialogActionEnum = GlobalDefinitions.OpenFileDialogActionEnum.OpenProject;
                    // The open is not finished when Import returns. It finishes in
                    // ImportOptions_OnImportOptionValidationSucceedChanged, which reads the temp
                    // folder before deleting it.
                    ApplicationSpace.ImportEngine.Import();
                }
                else
                {
                    // With no main data the project holds findings only. It is finished at once
                    // and the Findings page is shown.
                    m_project.MainDataSourceEnum = GlobalDefinitions.MainDataSourceEnum.FindingData;
                    OpenProjectPostImportValiationLogic();
                    ApplicationSpace.MainForm.SelectPage("Findings");
                }
                //load calibration excel file
                string calibrationExcelFileName = m_tempEvroRixFile.KBFolderPath + GlobalDefinitions.GetKBControlFileName(GlobalDefinitions.KBFileTagEnum.CalibrationsEXCEL);
                if (File.Exists(calibrationExcelFileName))
                    ApplicationSpace.CalibrateFindingsForm.FillFromExcelFile(calibrationExcelFileName);
            }
            catch (Exception exception)
            {
                m_project.IsOpen = false;
                EvroRixDBFilePath = "";
                PostOpenFileOperation();
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
            }
        }

        /// <summary>
        /// Deletes the temp folder and clears the dialog's FileName. Nothing may read the
        /// knowledge-base folder after this runs.
        /// </summary>
        public void PostOpenFileOperation()
        {
            m_project.ProjectActionEnum = GlobalDefinitions.ProjectActionEnum.Search;
            m_tempEvroRixFile.DeleteTempFolder();
            ApplicationSpace.EvroRixOpenFileDialog.FileName = "";
        }

        /// <summary>
        /// Ends an open: imports findings from the temp folder, names and opens the project, adds
        /// equations to older curve-fit findings, then cleans up. The folder is recreated if
        /// missing, so the findings import always has a folder to read.
        /// </summary>
        private void OpenProjectPostImportValiationLogic()
        {
            if (!Directory.Exists(m_tempEvroRixFile.KBFolderPath))
                m_tempEvroRixFile.CreateKBFolder();
            ExcuteImportFindings(m_tempEvroRixFile.KBFolderPath);
            // The project is named after the file only when a path is set; otherwise it keeps its
            // current name.
            if (!String.IsNullOrEmpty(EvroRixDBFilePath))//with valid tpfkb file
                this.Project.Name = Path.GetFileNameWithoutExtension(EvroRixDBFilePath);
            this.Project.IsOpen = true;
            if (OnProjectChanged != null)
                OnProjectChanged(this, EventArgs.Empty);
            AddEquationForPreviousFindings();
            PostOpenFileOperation();
        }

        /// <summary>
        /// Only sets up and shows the dialog. The chosen file is handled by
        /// EvroRixOpenFileDialog_OnEvroRixOpenFileDialogOpenClicked under actionEnum.
        /// </summary>
        public void ImportExcel(GlobalDefinitions.OpenFileDialogActionEnum actionEnum)
        {
            ApplicationSpace.EvroRixOpenFileDialog.Filter = "Microsoft Excel files (*.xls, *.xlsx)|*.xls*|All files (*.*)|*.*";
            ApplicationSpace.EvroRixOpenFileDialog.FilterIndex = 1;
            ApplicationSpace.EvroRixOpenFileDialog.RestoreDirectory = true;
            ApplicationSpace.EvroRixOpenFileDialog.OpenFileDialogActionEnum = actionEnum;
            ApplicationSpace.EvroRixOpenFileDialog.ShowDialog();
        }

        /// <summary>
        /// Sets the Export action and shows the save dialog. The save dialog handler writes the
        /// filtered grid table or the full table according to the action chosen here.
        /// </summary>
        public void ExportExcel(bool exportFilteredData)
        {
            try
            {
                m_project.ProjectActionEnum = GlobalDefinitions.ProjectActionEnum.Export;
                ApplicationSpace.EvroRixSaveFileDialog.Filter = "Microsoft Excel File|*.xlsx";
                ApplicationSpace.EvroRixSaveFileDialog.Title = "Export To Excel File";
                ApplicationSpace.EvroRixSaveFileDialog.RestoreDirectory = true;
                ApplicationSpace.EvroRixSaveFileDialog.FileName = "Untitled";
                if (exportFilteredData)
                    ApplicationSpace.EvroRixSaveFileDialog.SaveFileDialogActionEnum =
                        GlobalDefinitions.SaveFileDialogActionEnum.ExportFilteredData;
                else
                    ApplicationSpace.EvroRixSaveFileDialog.SaveFileDialogActionEnum =
                        GlobalDefinitions.SaveFileDialogActionEnum.ExportAllData;
                ApplicationSpace.EvroRixSaveFileDialog.ShowDialog();
            }
            catch (Exception exception)
            {
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
            }
        }

        /// <summary>
        /// Stores the scope in ExportOptions before the dialog is shown, because the save handler
        /// reads it to pick which findings to write.
        /// </summary>
        public void ExportFindings(GlobalDefinitions.ExportFindingsEnum FindingScope)
        {
            try
            {
                ApplicationSpace.Workspace.ExportOptions.ExportEnum = FindingScope;
                ApplicationSpace.EvroRixSaveFileDialog.Filter = "EvroRix Findings File|*.tpfnd";
                ApplicationSpace.EvroRixSaveFileDialog.Title = "Export EvroRix";
                ApplicationSpace.EvroRixSaveFileDialog.FileName = "Untitled";
                ApplicationSpace.EvroRixSaveFileDialog.SaveFileDialogActionEnum =
                    GlobalDefinitions.SaveFileDialogActionEnum.ExportFindings;
                ApplicationSpace.EvroRixSaveFileDialog.RestoreDirectory = true;
                ApplicationSpace.EvroRixSaveFileDialog.ShowDialog();
            }
            catch (Exception exception)
            {
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message, "Export Findings Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }
        
        /// <summary>
        /// Writes the full or filtered table to a worksheet range. Temporal cells are turned into
        /// strings, Level is added for the full table or removed for the filtered one, the Id
        /// column is dropped, and headers get type, unit and kind text. If there is no table, an
        /// empty one is written.
        /// </summary>
        private void SaveDataToExcelWorksheet(IRange range, bool exportFilteredData, bool forCalibration)
        {
            DataTable dt = new DataTable();
            if (exportFilteredData)
                dt = m_dataGridDataTable;
            else
                dt = m_evroRixDBDataTable;
            DataTable changedTable = new DataTable();
            if (dt != null)
            {
                changedTable = ChangeTemporalData(dt);
                if (exportFilteredData)
                {
                    if (changedTable.Columns.Contains("Level"))
                        changedTable.Columns.Remove("Level");
                }
                else
                {
                    if (!changedTable.Columns.Contains("Level"))
                    {
                        // Levels come from the cost-object tree, whose root must exist. The root's
                        // children get level 1, and the column is moved to the first position.
                        ApplicationSpace.Workspace.AddLevelColumn(changedTable, m_project.CostObjectIdTree.Nodes[0], 0);
                        changedTable.Columns["Level"].SetOrdinal(0);
                    }
                }
                if(forCalibration)
                {
                    // RowTempId keeps a copy of each row's Id, because the Id column itself is
                    // removed below.
                    changedTable.Columns.Add("RowTempId", typeof(string));
                    foreach (DataRow row in changedTable.Rows)
                        row["RowTempId"] = row["Id"];
                }
                // The key is cleared first because a column in the primary key cannot be removed.
                changedTable.PrimaryKey = null;
                changedTable.Columns.Remove("Id");
            }

            //need this to correctly import from excel files, (at least for now), even though we don't save to TruePlanner proj files and kbs
            
            foreach (DataColumn column in changedTable.Columns)
                column.ColumnName = GetAdjustedColumnNameWithUNCInfo(column.ColumnName, false);
            
            changedTable.TableName = "Cost Objects";
            GlobalDefinitions.DataTableToExcelWorksheet(changedTable, range); 
        }
        
        /// <summary>
        /// Works like SaveDataToExcelWorksheet but writes a whole file, never adds RowTempId, and
        /// turns calibrated inputs into attributes in the headers. For example,
        /// Weight(Mass;kg;CalibratedInput) becomes Weight(Mass;kg;Attribute).
        /// </summary>
        private void SaveDataToExcelFile(string excelFilePath, bool exportFilteredData)
        {
            DataTable dt = new DataTable();
            if (exportFilteredData)
                dt = m_dataGridDataTable;
            else
                dt = m_evroRixDBDataTable;
            DataTable changedTable = new DataTable();
            if (dt != null)
            {
                changedTable = ChangeTemporalData(dt);
                if (exportFilteredData)
                {
                    if (changedTable.Columns.Contains("Level"))
                        changedTable.Columns.Remove("Level");
                }
                else
                {
                    if (!changedTable.Columns.Contains("Level"))
                    {
                        ApplicationSpace.Workspace.AddLevelColumn(changedTable, m_project.CostObjectIdTree.Nodes[0], 0);
                        changedTable.Columns["Level"].SetOrdinal(0);
                    }
                }
                changedTable.PrimaryKey = null;
                changedTable.Columns.Remove("Id");
            }

            //need this to correctly import from excel files, (at least for now), even though we don't save to TruePlanner proj files and kbs
            
            foreach (DataColumn column in changedTable.Columns)
            {
                column.ColumnName = GetAdjustedColumnNameWithUNCInfo(column.ColumnName, false);
                if (column.ColumnName.EndsWith(";CalibratedInput)"))
                    column.ColumnName = column.ColumnName.Replace(";CalibratedInput)", ";Attribute)");
            }

            changedTable.TableName = "Cost Objects";
            GlobalDefinitions.DataTableToExcelFile(changedTable, excelFilePath);
        }
        
        /// <summary>
        /// Returns a copy of the table where each non-empty temporal column cell holds the matching
        /// input's total written with its temporal data. It returns null for a null table and
        /// throws when the Id column is missing. Each row's Id must be a key in the project's
        /// CostObjects.
        /// </summary>
        public DataTable ChangeTemporalData(DataTable dt)
        {
            if (dt == null)
                return null;
            if (!dt.Columns.Contains("Id"))
                throw new Exception("Missing Id Column!");

            // Clone copies the schema and constraints but no rows. The column types are switched
            // to string while the clone is still empty, because a column's type cannot change once
            // it holds data.
            DataTable clonedDataTable = dt.Clone();
            foreach (string mangledName in m_project.MangledTemporalColumnNameList)
            {
                if(dt.Columns.Contains(mangledName))
                    clonedDataTable.Columns[mangledName].DataType = typeof(string);
            }

            foreach (DataRow row in dt.Rows)
                clonedDataTable.ImportRow(row);

            foreach(string mangledName in m_project.MangledTemporalColumnNameList)
            {
                if (dt.Columns.Contains(mangledName))
                {
                    foreach (DataRow row in clonedDataTable.Rows)
                    {
                        // The input is matched by unmangled name. When several inputs match, the
                        // last one's string is kept.
                        if (row[mangledName] != null && row[mangledName].ToString() != "")
                        {
                            Guid id = (Guid)row["Id"];
                            CostObject costObject = (CostObject)m_project.CostObjects[id];
                            string nonMangledName = ApplicationSpace.Workspace.Project.GetUnMangledColumnName(mangledName, false);
                            foreach (DictionaryEntry entry in costObject.Inputs)
                            {
                                CostObjectInput costObjectInput = (CostObjectInput)entry.Value;
                                if (costObjectInput.Name == nonMangledName)
                                {
                                    row[mangledName] = costObjectInput.UserValue.GenerateTotalWithTemporalDataString(costObjectInput.DataType);
                                }
                            }
                        }
                    }
                }
            }
            return clonedDataTable;
        }
        
        /// <summary>
        /// Appends type, unit and kind text to a column name that has a unit conversion; other
        /// names, such as Name or Level, are returned unchanged. needMangledName keeps the name as
        /// given, otherwise the unmangled name is used. A calibrated column gets the kind
        /// CalibratedInput whatever its stored kind. For example, Weight with Mass, kg and Metric
        /// becomes Weight(Mass;kg;Metric).
        /// </summary>
        public string GetAdjustedColumnNameWithUNCInfo(string adjustedColumnName, bool needMangledName)
        {
            UnitConversion unitConversion = ApplicationSpace.Workspace.Project.GetUnitConversionByColumnName(adjustedColumnName);
            if (unitConversion != null)
            {
                string countryId = "";
                // For a currency type, the country id is found from the conversion's country code,
                // and AddUNCInfoToAdjustedColumnName turns it back into a code.
                if (ApplicationSpace.Workspace.DataTypes.IsCurrency(unitConversion.ValueTypeShortName))
                    countryId = ApplicationSpace.Workspace.Countries.GetCountry(unitConversion.CountryCode).CountryId.ToString();
                string adjustedColumnNameWithUNCInfo = "";
                if (needMangledName)
                    adjustedColumnNameWithUNCInfo = String.Copy(adjustedColumnName);
                else
                    adjustedColumnNameWithUNCInfo = String.Copy(ApplicationSpace.Workspace.Project.GetUnMangledColumnName(adjustedColumnName, false));
                if (unitConversion.CalibColumnInfo.Calibrated)
                    ApplicationSpace.Workspace.AddUNCInfoToAdjustedColumnName(ref adjustedColumnNameWithUNCInfo, unitConversion.ValueTypeShortName, unitConversion.Unit, countryId,
                                                                              unitConversion.EconomicBaseYear, GlobalDefinitions.Kind.CalibratedInput);  
                else
                    ApplicationSpace.Workspace.AddUNCInfoToAdjustedColumnName(ref adjustedColumnNameWithUNCInfo, unitConversion.ValueTypeShortName, unitConversion.Unit, countryId,
                                                                              unitConversion.EconomicBaseYear, unitConversion.Kind);
                return adjustedColumnNameWithUNCInfo;
            }
            return adjustedColumnName;
        }
        
        /// <summary>
        /// Builds the name(type;unit;kind) form that ParseHeader reads back. Number types and empty
        /// units leave the unit part empty: Count with Number and Attribute becomes
        /// Count(Number;;Attribute). A currency unit gets the country code and, unless eby is
        /// DateTime.MinValue, the year: Cost(T;$/lb,C,2010;Undefined) for currency type T and
        /// country code C. An empty name is left as it is.
        /// </summary>
        public void AddUNCInfoToAdjustedColumnName(ref string adjustedColumnName, string dataType, string units, string countryId, DateTime eby, GlobalDefinitions.Kind kind)
        {
            if (String.IsNullOrEmpty(adjustedColumnName))
                return;
            adjustedColumnName = adjustedColumnName + '(' + dataType;
            if (units.Length > 0 && dataType != "Number")
            {
                adjustedColumnName = adjustedColumnName + ';' + units;
                if (ApplicationSpace.Workspace.DataTypes.IsCurrency(dataType))
                {
                    string countryCode = ApplicationSpace.Workspace.Countries.GetCountry(Convert.ToInt32(countryId)).CountryCode;
                    adjustedColumnName = adjustedColumnName + ',' + countryCode;
                    if (eby != DateTime.MinValue)
                        adjustedColumnName = adjustedColumnName + ',' + eby.Year.ToString();
                }
            }
            else
                adjustedColumnName = adjustedColumnName + ';';
            adjustedColumnName = adjustedColumnName + ';' + kind.ToString();
            adjustedColumnName = adjustedColumnName + ')';
        }
        
        /// <summary>
        /// Splits a header into name, type, unit and kind. Without a closing parenthesis the whole
        /// text is the name. Weight(Mass;kg;Metric) gives Weight, Mass, kg and Metric. Mass;kg
        /// gives those two parts and the kind stays Attribute. An empty third part means Attribute,
        /// an unknown kind text means Undefined, and four or more parts throw.
        /// </summary>
        public void ParseHeader(string headerString, ref string propertyName, ref string valueTypeShortName, ref string unit, ref GlobalDefinitions.Kind kind)
        {
            propertyName = "";
            valueTypeShortName = "";
            unit = "";
            kind = GlobalDefinitions.Kind.Attribute;
            headerString = headerString.Trim('"');
            string columnName = headerString.Trim();
            int firstClosePos = columnName.LastIndexOf(')');
            if (firstClosePos < 0)// no unc info 
            {
                propertyName = columnName;
                return;
            }
            int firstOpenPos = GlobalDefinitions.FindMatchingOpenParenPos(columnName);
            // When the open position is 0 or less, the method returns with every output still at
            // its default value.
            if (firstOpenPos <= 0) // no name
                return;
            propertyName = columnName.Substring(0, firstOpenPos).Trim();
            string uncString = columnName.Substring(firstOpenPos + 1, (firstClosePos - firstOpenPos) - 1).Trim();
            string[] delimiter = new string[] { ";" };//delimiter symbol
            // StringSplitOptions.None keeps empty parts. So Number;;Attribute splits into three
            // parts with an empty unit, rather than into two.
            string[] words = uncString.Split(delimiter, StringSplitOptions.None);
            if (words.Length == 1)
                valueTypeShortName = words[0].Trim();
            else if (words.Length == 2)
            {//allow previous version of findings
                valueTypeShortName = words[0].Trim();
                unit = words[1].Trim();
            }
            else if (words.Length == 3)
            {
                valueTypeShortName = words[0].Trim();
                unit = words[1].Trim();
                string attributeString = words[2].Trim();
                if (attributeString == "")
                    kind = GlobalDefinitions.Kind.Attribute;
                else
                {
                    if (!Enum.TryParse(attributeString, out kind))
                        kind = GlobalDefinitions.Kind.Undefined;
                }
            }
            else
                throw new Exception("Invalid column name!!!");
            return;
        }

        
        /// <summary>
        /// Stores a copy of the new content as the current content and attaches copies of the
        /// current distribution and cost-object tables, so later changes to the live tables do not
        /// alter the saved finding. OnAddFinding fires before the content is added and
        /// OnFindingAdded after. Errors are shown, and the temp folder is always removed.
        /// </summary>
        public void AddFindingContent(Finding newFinding, FindingContent newFindingContent)
        {
            string zipFileName = "";
            try
            {
                m_findingContent = newFindingContent.Copy();
                m_findingContent.DistributionDataTable = (m_distributionDataTable == null) ? null : m_distributionDataTable.Copy();
                m_findingContent.CostObjectDataTable = (m_costObjectDataTable == null) ? null : m_costObjectDataTable.Copy();
                if (OnAddFinding != null)
                    OnAddFinding(this, EventArgs.Empty);
                AddProjectFindingContent(newFinding, m_findingContent);
                if (OnFindingAdded != null)
                    OnFindingAdded(this, EventArgs.Empty);
            }
            catch (System.Exception exception)
            {
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
            }
            finally
            {
                if (File.Exists(zipFileName))
                    File.Delete(zipFileName);
                m_tempEvroRixFile.DeleteTempFolder();
            }
        }

        /// <summary>
        /// Null arguments are ignored. The current filter conditions and grid table go with the
        /// content into the findings collection, and the project is marked dirty.
        /// </summary>
        public void AddProjectFindingContent(Finding finding, FindingContent projectFindingContent)
        {
            if (finding == null || projectFindingContent == null)
                return;
            m_projectFindings.AddFindingContent(finding, projectFindingContent, m_treeViewFilterConditions, m_dataGridDataTable);
            m_project.IsDirty = true;
            if (OnProjectChanged != null)
                OnProjectChanged(this, EventArgs.Empty);
        }

        /// <summary>
        /// Returns null when the name is empty or the file does not exist; otherwise returns an
        /// array the size of the file, filled with one Read call.
        /// </summary>
        private byte[] GetBinaryData(string fileName)
        {
            byte[] data = null;
            if (String.IsNullOrEmpty(fileName) || !File.Exists(fileName))
                return data;
            data = new byte[0];
            FileStream fileStream = new FileStream(fileName, FileMode.Open, FileAccess.Read);
            data = new byte[fileStream.Length];
            fileStream.Read(data, 0, data.Length);
            fileStream.Close();
            return data;
        }

        /// <summary>
        /// Writes the findings as Excel files into the temp folder and zips the folder to the given
        /// file. For a calibration run, the folder is left in place after zipping; otherwise it is
        /// deleted.
        /// </summary>
        public void ExportFindings(Findings findings, string tempFindingFileName, bool forCalibrationRun)
        {
            try
            {
                m_tempEvroRixFile.CreateKBFolder();
                findings.ToExcelFiles(m_tempEvroRixFile.KBFolderPath, forCalibrationRun);
                m_tempEvroRixFile.ZipKBFile(tempFindingFileName);
    
            }
            catch (System.Exception exception)
            {
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
            }
            finally
            {
                if(!forCalibrationRun)
                    m_tempEvroRixFile.DeleteTempFolder();
            }
        }

        /// <summary>
        /// tempFindingFileName comes in as a bare file name and goes out as a path in the temp
        /// folder, beside the knowledge-base folder that is zipped into it and then deleted.
        /// </summary>
        public void ExportTempFindings(Findings findings, ref string tempFindingFileName)
        {
            try
            {
                m_tempEvroRixFile.CreateKBFolder();
                findings.ToExcelFiles(m_tempEvroRixFile.KBFolderPath, false);
                // The temp path and the bare name are joined without adding a separator, the same
                // way SetDefaultValues builds its folder path.
                tempFindingFileName = GlobalDefinitions.GetTempPath() + tempFindingFileName;
                m_tempEvroRixFile.ZipKBFile(tempFindingFileName);

            }
            catch (System.Exception exception)
            {
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
            }
            finally
            {
                m_tempEvroRixFile.DeleteTempFolder();
            }
        }

        /// <summary>
        /// Writes one byte-array column of the current record to a file, first deleting any old
        /// file with that name. A null reader or empty name does nothing, and a null column leaves
        /// no file. On error the message is shown and any partly written file is removed.
        /// </summary>
        private void BinaryColumnToFile(RecordReader reader, string columnName, string fileName)
        {
            try
            {
                if (reader == null || String.IsNullOrEmpty(fileName))
                    return;
                if (File.Exists(fileName))
                    File.Delete(fileName);
                byte[] binaryData = reader.ReadByteArray(columnName);
                if (binaryData == null)
                    return;
                FileStream fileStream = new FileStream(fileName, FileMode.Create, FileAccess.Write);
                fileStream.Write(binaryData, 0, binaryData.Length);
                fileStream.Close();
            }
            catch(Exception exception)
            {
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
                if (File.Exists(fileName))
                    File.Delete(fileName);
            }
        }
       
        /// <summary>
        /// Removes the finding and marks the project dirty. If the current content belongs to it,
        /// found by content name in its contents, the content is reset to defaults and the search
        /// runs again, so the controls stop showing the deleted content.
        /// </summary>
        public void DeleteFinding(Finding findingToDelete)
        {
            try
            {
                m_projectFindings.RemoveFinding(findingToDelete);
                m_project.IsDirty = true;
                if (OnProjectChanged != null)
                    OnProjectChanged(this, EventArgs.Empty);
                if (m_findingContent != null && findingToDelete.FindingContents.Contains(m_findingContent.Name))
                {
                    m_findingContent.SetDefault();
                    ApplicationSpace.SearchUserControl.DoSearch();
                }
                if (OnFindingDeleted != null)
                    OnFindingDeleted(this, EventArgs.Empty);
            }
            catch (System.Exception exception)
            {
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
            }
        }

        /// <summary>
        /// Removes one content and marks the project dirty. If it is the current content, matched
        /// by Id, the content is reset and the search runs again. Listeners get the same
        /// OnFindingDeleted event used for whole findings.
        /// </summary>
        public void DeleteFindingContent(FindingContent findingContentToDelete)
        {
            try
            {
                m_projectFindings.RemoveFindingContent(findingContentToDelete);
                m_project.IsDirty = true;
                if (OnProjectChanged != null)
                    OnProjectChanged(this, EventArgs.Empty);
                if (m_findingContent != null && m_findingContent.Id == findingContentToDelete.Id)
                {
                    m_findingContent.SetDefault();
                    ApplicationSpace.SearchUserControl.DoSearch();
                }
                if (OnFindingDeleted != null)
                    OnFindingDeleted(this, EventArgs.Empty);
            }
            catch (System.Exception exception)
            {
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
            }
        }

        public void UpdateCalibratedFindings()
        {
        }
        /// <summary>
        /// The stored finding gets the passed content object itself, while the current content
        /// becomes a separate copy. Later edits to one do not change the other.
        /// </summary>
        public void EditFinding(Finding finding, FindingContent editFindingContent)
        {
            try
            {
                m_findingContent = editFindingContent.Copy();
                ApplicationSpace.Workspace.ProjectFindings.SetFindingContent(finding, editFindingContent);
                m_project.IsDirty = true;
                if (OnProjectChanged != null)
                    OnProjectChanged(this, EventArgs.Empty);
                if (OnFindingEdited != null)
                    OnFindingEdited(this, EventArgs.Empty);
            }
            catch (System.Exception exception)
            {
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
            }
            finally
            {
                m_tempEvroRixFile.DeleteTempFolder();
            }
        }

        public void UpdateMenuStates()
        {
            if (OnUpdateMenuStates != null)
                OnUpdateMenuStates(this, EventArgs.Empty);
        }

        /// <summary>
        /// Restores the UI to the current content's finding: its filter, its grid data with the
        /// unit text removed from the headers, the property tree built from those two, and copies
        /// of its distribution and cost-object tables. MessageEnum is PushFinding while the setters
        /// fire and BroadCastMessage afterwards. The current content must be set, and its finding
        /// must exist.
        /// </summary>
        public void PushFindingToControls()
        {
            m_lastPushedFindingContent = m_findingContent.Copy();
            ApplicationSpace.Workspace.Project.MessageEnum = GlobalDefinitions.MessageEnum.PushFinding;
            Finding finding = GetFinding(m_findingContent.FindingId);
            TreeViewFilterConditions = finding.FilterConditions.Copy();
            TreeViewCategoryDataTable = new DataTable();
            // The grid table must be set before the property table below, because
            // GeneratePropertyDataTable reads the DataGridDataTable property.
            DataGridDataTable = ApplicationSpace.Workspace.CopyDataTableAndRemoveUNCInfoFromColumnName(finding.DataGridDataTable);
            //This table is the data source of the treeview
            TreeViewPropertyDataTable = LinqQuery.GeneratePropertyDataTable(DataGridDataTable, TreeViewFilterConditions);
            if (m_project.MainDataSourceEnum == GlobalDefinitions.MainDataSourceEnum.MainData)
            {
                //The source of the generated table of linq search
                EvroRixQueryDataTable = DataGridDataTable;
            }
            else
            {
                EvroRixQueryDataTable = EvroRixDBDataTable;
            }
            DistributionDataTable = (m_findingContent.DistributionDataTable == null) ? null : m_findingContent.DistributionDataTable.Copy();
            CostObjectDataTable = (m_findingContent.CostObjectDataTable == null) ? null : m_findingContent.CostObjectDataTable.Copy();
            if (OnPushFindingToControls != null)
            {
                MyEventArgs myEventArgs = new MyEventArgs(new MyDataStruct
                {
                    FindingContent = m_findingContent
                });
                OnPushFindingToControls(this, myEventArgs);
            }
            ApplicationSpace.Workspace.Project.MessageEnum = GlobalDefinitions.MessageEnum.BroadCastMessage;
        }

        /// <summary>
        /// Loads findings from the folder and adds them to the existing project findings without
        /// clearing them first. With a version file, the Excel files are read, and the XML form is
        /// used if that read returns false; without one, only the XML form is read.
        /// </summary>
        private void ExcuteImportFindings(string folderPath)
        {
            Findings data = new Findings();
            //Do not remove
            if (GlobalDefinitions.HasVersionFile(folderPath))
            {
                //NEW WAY OF GENERATING FROM TAS
                if(!data.FromExcelFiles(folderPath))
                    //OLD WAY OF GENERATING FROM TAS
                    data.FromXMLFile(folderPath);
            }
            else
            {
                data.FromXMLFile(folderPath);

            }
            m_projectFindings.AddFindings(data);
            if (OnFindingAdded != null)
                OnFindingAdded(this, EventArgs.Empty);
        }

        /// <summary>
        /// Gives equations to cost-object findings whose selected content uses CurveFit or
        /// MultiCurveFit but has no dependent variable. For each, OnAddFindingEquation must leave a
        /// new finding's content in FindingContent. Its equation is copied to the old finding and
        /// the new finding is removed. The filter conditions and trendline options saved at the
        /// start are restored afterwards. Without a handler, no equations are added.
        /// </summary>
        private void AddEquationForPreviousFindings()
        {
            GlobalDefinitions.FilterConditions tempFilterConditions = TreeViewFilterConditions.Copy();
            Dictionary<Trendline.TrendLineType, bool> tempTrendlineShowDict =
                new Dictionary<Trendline.TrendLineType, bool>(ApplicationSpace.ApplicationOptions.TrendlineShowDict);
            List<Finding> findingsOfForPreviousJan2016 = new List<Finding>();
            Dictionary<Guid, Guid> updatedFindingGuidDict = new Dictionary<Guid, Guid>();
            foreach (Finding finding in m_projectFindings)
            {
                if (finding.Type != GlobalDefinitions.FindingType.CostObjectFinding)
                    continue;
                if (finding.SelectedFindingContent.Equation.Dependent != "")//already has an equation
                    continue;
                if (finding.SelectedFindingContent.Method == GlobalDefinitions.FindingMethodDict["CurveFit"] ||
                    finding.SelectedFindingContent.Method == GlobalDefinitions.FindingMethodDict["MultiCurveFit"])
                    findingsOfForPreviousJan2016.Add(finding);
            }
            foreach (Finding finding in findingsOfForPreviousJan2016)
            {
                if (OnAddFindingEquation != null)
                {
                    Guid findingGuid = finding.Id;
                    MyEventArgs myEventArgs = new MyEventArgs(new MyDataStruct
                    {
                        FindingContent = finding.SelectedFindingContent
                    });
                    OnAddFindingEquation(this, myEventArgs);
                    // The old finding's Id is mapped to the Id of the finding the handler just
                    // created, so the copying and removal happen after the loop over the list.
                    updatedFindingGuidDict.Add(findingGuid, ApplicationSpace.Workspace.FindingContent.FindingId);
                }
            }
            foreach (KeyValuePair<Guid, Guid> keyValuePair in updatedFindingGuidDict)
            {
                Finding updatedFinding = m_projectFindings.GetFinding(keyValuePair.Value);
                m_projectFindings.GetFinding(keyValuePair.Key).SelectedFindingContent.Equation =
                    updatedFinding.SelectedFindingContent.Equation;
                m_projectFindings.Remove(updatedFinding);
            }
            if (OnFindingAdded != null)
                OnFindingAdded(this, EventArgs.Empty);
            // Restoring the filter through the property marks the project dirty again, so an
            // opened project is left dirty here.
            TreeViewFilterConditions = tempFilterConditions.Copy();
            if (OnOpenClicked != null)
                OnOpenClicked(this, EventArgs.Empty);
            //finding contents can only generate equations after tables tasks all done
            if (OnPostAddFindingEquation != null)
            {
                MyEventArgs myEventArgs = new MyEventArgs(new MyDataStruct
                {
                    TrendlineShowDict = tempTrendlineShowDict
                });
                OnPostAddFindingEquation(this, myEventArgs);
            }
            //Fix the no stats problem after import
            ApplicationSpace.MainDataGridUserControl.GetDataGridView().ClearSelection();
            // In the Full state, the selected and previous columns are cleared, and the options
            // are reassigned to themselves to broadcast the change.
            if (ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.Full)
            {
                ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName = "";
                ApplicationSpace.Workspace.RibbonBarHomeTabOptions.PreviousSelectedColumnName = "";
                ApplicationSpace.Workspace.RibbonBarHomeTabOptions = ApplicationSpace.Workspace.RibbonBarHomeTabOptions;
            }
            ApplicationSpace.MainForm.SelectPage("Findings");
        }

        /// <summary>
        /// The button's Checked state is toggled here by hand. Unchecked hides the column and
        /// checked shows it. Reassigning the options broadcasts the change and clears the selected
        /// column when that column is now hidden.
        /// </summary>
        private void columnVisibiltyCheckBox_Click(object sender, EventArgs e)
        {
            ToolStripButton toolStripButton = (ToolStripButton)sender;
            if (toolStripButton.Checked)
            {
                toolStripButton.Checked = false;
                //hide it
                ApplicationSpace.Workspace.RibbonBarHomeTabOptions.HiddenColumnList.Add(toolStripButton.Text);
            }
            else
            {
                toolStripButton.Checked = true;
                //show it
                ApplicationSpace.Workspace.RibbonBarHomeTabOptions.HiddenColumnList.Remove(toolStripButton.Text);
            }
            ApplicationSpace.Workspace.RibbonBarHomeTabOptions = ApplicationSpace.Workspace.RibbonBarHomeTabOptions;
        }

        /// <summary>
        /// Rebuilds the column menu from the grid columns allowed by the current view option. A
        /// column is checked when it is not in the hidden list, and each button toggles visibility
        /// through columnVisibiltyCheckBox_Click.
        /// </summary>
        public void RefillColumnVisibilityMenuContextCollection(System.Windows.Forms.ContextMenuStrip contextMenuStripColumnShow)
        {
            if (contextMenuStripColumnShow == null)
                return;
            contextMenuStripColumnShow.Items.Clear();
            List<string> columnList = GlobalDefinitions.GetColumnListBasedOnViewOption(ApplicationSpace.Workspace.DataGridDataTable,
                                                                                       ApplicationSpace.Workspace.RibbonBarHomeTabOptions.DataGridViewOption);
            ToolStripButton[] items = new ToolStripButton[columnList.Count];
            int i = 0;
            foreach (string columnName in columnList)
            {
                ToolStripButton toolStripButton = new ToolStripButton(columnName);
                if (!ApplicationSpace.Workspace.RibbonBarHomeTabOptions.HiddenColumnList.Contains(toolStripButton.Text))
                    toolStripButton.Checked = true;
                toolStripButton.Click += new EventHandler(columnVisibiltyCheckBox_Click);
                items[i] = toolStripButton;
                i++;
            }
            //refill items
            contextMenuStripColumnShow.Items.AddRange(items);
            SetColumnShowMaxSize(contextMenuStripColumnShow);
        }

        /// <summary>
        /// The menu is first resized to its previous maximum, then given a new maximum of 20% of
        /// the main form's width and 80% of its height. A 1200x900 form gives a 240x720 limit.
        /// </summary>
        public void SetColumnShowMaxSize(System.Windows.Forms.ContextMenuStrip contextMenuStripColumnShow)
        {
            //reset the max size
            contextMenuStripColumnShow.Width = contextMenuStripColumnShow.MaximumSize.Width;
            contextMenuStripColumnShow.Height = contextMenuStripColumnShow.MaximumSize.Height;
            int maxWidth = (int)(ApplicationSpace.MainForm.Width * 0.2);
            int maxHeigh = (int)(ApplicationSpace.MainForm.Height * 0.8);
            System.Drawing.Size size = new System.Drawing.Size(maxWidth, maxHeigh);
            contextMenuStripColumnShow.MaximumSize = size;
        }
        
        /// <summary>
        /// Pasting with no open project starts an untitled one first, so the pasted data always
        /// lands in an open project.
        /// </summary>
        public void PasteFromClipboard()
        {
            if (!m_project.IsOpen)
                NewProject();
            ClipboardEngine clipboardEngine = new ClipboardEngine();
            clipboardEngine.Paste();
        }

        public void CopyToClipboard()
        {
            ClipboardEngine.Copy();
        }
        
        /// <summary>
        /// Returns the mangled column name for a name and kind. Both the temp and the main
        /// long-name dictionaries are passed, so conflicts are checked against names being imported
        /// and names already in the project.
        /// </summary>
        public string AdjustColumnNameForConfliction(string name, GlobalDefinitions.Kind kind)
        {
            return ApplicationSpace.Workspace.Project.GetMangledColumnName(name, kind, ApplicationSpace.Workspace.Project.TempInputLongNameLowerCaseToUNCDict,
                                                                            ApplicationSpace.Workspace.Project.TempOutputLongNameLowerCaseToUNCDict,
                                                                            ApplicationSpace.Workspace.Project.TempAttributeLongNameLowerCaseToUNCDict,
                                                                           ApplicationSpace.Workspace.Project.InputLongNameLowerCaseToUNCDict,
                                                                           ApplicationSpace.Workspace.Project.OutputLongNameLowerCaseToUNCDict,
                                                                           ApplicationSpace.Workspace.Project.AttributeLongNameLowerCaseToUNCDict);
        }

        /// <summary>
        /// Moves a named property between the input, output and attribute groups of every cost
        /// object, by source and target kind. Undefined and CalibratedInput mean input, Metric
        /// means output, and anything else means attribute. The old name-to-conversion entry is
        /// removed and the new group's entry is added if absent. The attribute definition is
        /// created if missing. The last removal uses the internal name of the last attribute
        /// converted away from.
        /// </summary>
        public void UpdateKindInCostObjects(OrderedDictionary costObjects, string nonManagledName, UnitConversion srcUNC, UnitConversion dstnUNC)
        {
            IDictionaryEnumerator idic = costObjects.GetEnumerator();
            string attributeDefInternalName = "";
            while (idic.MoveNext())
            {
                CostObject costObject = (CostObject)idic.Value;
                // Each branch stops at the first matching item in a cost object, right after
                // changing its collections, so enumeration never goes on over an altered
                // collection.
                if (srcUNC.Kind == GlobalDefinitions.Kind.Undefined || srcUNC.Kind == GlobalDefinitions.Kind.CalibratedInput)
                {
                    IDictionaryEnumerator idic2 = costObject.Inputs.GetEnumerator();
                    while (idic2.MoveNext())
                    {
                        CostObjectInput costObjectInput = (CostObjectInput)idic2.Value;
                        if (costObjectInput.Name == nonManagledName)
                        {
                            m_project.InputLongNameLowerCaseToUNCDict.Remove(costObjectInput.Name.ToLower());
                            // From an input, Metric makes an output and any kind other than Metric
                            // makes an attribute. Output conversion keeps the temporal values only
                            // in the output-to-input direction; the other converters clear them or
                            // do not copy them.
                            if (dstnUNC.Kind == GlobalDefinitions.Kind.Metric)
                            {
                                //Convert Input to Output
                                CostObjectOutput costObjectOutput = CreateOutputFromInput(costObjectInput);
                                costObject.Inputs.Delete(costObjectInput);
                                costObject.Outputs.Add(costObjectOutput.ShortName, costObjectOutput);
                                if (!m_project.OutputLongNameLowerCaseToUNCDict.ContainsKey(costObjectOutput.Name.ToLower()))
                                    m_project.OutputLongNameLowerCaseToUNCDict.Add(costObjectOutput.Name.ToLower(), dstnUNC);
                            }
                            else
                            {
                                //Convert input to attribute input
                                CostObjectAttribute costObjectAttribute = new CostObjectAttribute();
                                AttributeDefinition attributeDef = new AttributeDefinition();
                                CreateAttributeAndDefFromInput(costObjectInput, costObjectAttribute, attributeDef);
                                costObject.Inputs.Delete(costObjectInput);
                                if (!m_project.AttributeDefinitions.Contains(attributeDef.InternalName))
                                    m_project.AttributeDefinitions.Add(attributeDef.InternalName, attributeDef); 
                                costObject.Attributes.Add(costObjectAttribute.InternalName, costObjectAttribute);
                                if (!m_project.AttributeLongNameLowerCaseToUNCDict.ContainsKey(attributeDef.Name.ToLower()))
                                    m_project.AttributeLongNameLowerCaseToUNCDict.Add(attributeDef.Name.ToLower(), dstnUNC);
                            }
                            break;
                        }
                    }
                }
                else if (srcUNC.Kind == GlobalDefinitions.Kind.Metric)
                {
                    IDictionaryEnumerator idic2 = costObject.Outputs.GetEnumerator();
                    while (idic2.MoveNext())
                    {
                        CostObjectOutput costObjectOutput = (CostObjectOutput)idic2.Value;
                        if (costObjectOutput.Name == nonManagledName)
                        {
                            m_project.OutputLongNameLowerCaseToUNCDict.Remove(costObjectOutput.Name.ToLower());
                            if (dstnUNC.Kind == GlobalDefinitions.Kind.Undefined || dstnUNC.Kind == GlobalDefinitions.Kind.CalibratedInput)
                            {
                                //Convert Output to Input
                                CostObjectInput costObjectInput = CreateInputFromOutput(costObjectOutput);
                                costObject.Outputs.Delete(costObjectOutput);
                                costObject.Inputs.Add(costObjectInput.ShortName, costObjectInput);
                                if (!m_project.InputLongNameLowerCaseToUNCDict.ContainsKey(costObjectInput.Name.ToLower()))
                                    m_project.InputLongNameLowerCaseToUNCDict.Add(costObjectInput.Name.ToLower(), dstnUNC);
                            }
                            else
                            {
                                //Convert output to attribute input
                                CostObjectAttribute costObjectAttribute = new CostObjectAttribute();
                                AttributeDefinition attributeDef = new AttributeDefinition();
                                CreateAttributeAndDefFromOutput(costObjectOutput, costObjectAttribute, attributeDef);
                                costObject.Outputs.Delete(costObjectOutput);
                                if (!m_project.AttributeDefinitions.Contains(attributeDef.InternalName))
                                    m_project.AttributeDefinitions.Add(attributeDef.InternalName, attributeDef);
                                costObject.Attributes.Add(costObjectAttribute.InternalName, costObjectAttribute);
                                if (!m_project.AttributeLongNameLowerCaseToUNCDict.ContainsKey(attributeDef.Name.ToLower()))
                                    m_project.AttributeLongNameLowerCaseToUNCDict.Add(attributeDef.Name.ToLower(), dstnUNC);
                            }
                            break;
                        }
                    }
                }
                else
                {
                    IDictionaryEnumerator idic2 = costObject.Attributes.GetEnumerator();
                    while (idic2.MoveNext())
                    {
                        CostObjectAttribute costObjectAttribute = (CostObjectAttribute)idic2.Value;
                        AttributeDefinition attributeDef = (AttributeDefinition)ApplicationSpace.Workspace.Project.AttributeDefinitions[costObjectAttribute.InternalName];
                        if (attributeDef.Name == nonManagledName)
                        {
                            m_project.AttributeLongNameLowerCaseToUNCDict.Remove(attributeDef.Name.ToLower());
                            if (dstnUNC.Kind == GlobalDefinitions.Kind.Undefined || dstnUNC.Kind == GlobalDefinitions.Kind.CalibratedInput)
                            {
                                //Convert attribute input to input
                                CostObjectInput costObjectInput = CreateInputFromAttributeAndDef(costObjectAttribute, attributeDef);
                                attributeDefInternalName = costObjectAttribute.InternalName;
                                costObject.Attributes.Delete(costObjectAttribute);
                                costObject.Inputs.Add(costObjectInput.ShortName, costObjectInput);
                                if (!m_project.InputLongNameLowerCaseToUNCDict.ContainsKey(costObjectInput.Name.ToLower()))
                                    m_project.InputLongNameLowerCaseToUNCDict.Add(costObjectInput.Name.ToLower(), dstnUNC);
                            }
                            else
                            {
                                //Convert attribute output to output
                                CostObjectOutput costObjectOutput = CreateOutputFromAttributeAndDef(costObjectAttribute, attributeDef);
                                attributeDefInternalName = costObjectAttribute.InternalName;
                                costObject.Attributes.Delete(costObjectAttribute);
                                costObject.Outputs.Add(costObjectOutput.ShortName, costObjectOutput);
                                if (!m_project.OutputLongNameLowerCaseToUNCDict.ContainsKey(costObjectOutput.Name.ToLower()))
                                    m_project.OutputLongNameLowerCaseToUNCDict.Add(costObjectOutput.Name.ToLower(), dstnUNC);
                            }
                            break;
                        }
                    }
                }
            }
            m_project.AttributeDefinitions.Remove(attributeDefInternalName);
        }

        /// <summary>
        /// Replaces the unit conversion for a column in the mangled-name dictionary and in the
        /// long-name dictionary for its kind, storing copies. It throws when an expected key is
        /// missing. Keys are lowercase, so Weight and WEIGHT share one entry. An empty name or null
        /// conversion does nothing.
        /// </summary>
        public void UpdateNameToUNCDictInProject(string mangledName, string nonMangledName, UnitConversion unc)
        {
            if (String.IsNullOrEmpty(nonMangledName) || unc == null)
                return;
            string mangledNameLower = mangledName.ToLower();
            string nonMangledNameLower = nonMangledName.ToLower();
            //Even unitConversion does not change because of new Kind, we still update the corresponding dictionary because unc is dereferenced
            if (m_project.MangledColumnNameUNCDict.ContainsKey(mangledNameLower))
                m_project.MangledColumnNameUNCDict[mangledNameLower] = unc.Copy();
            else
                throw new Exception("Can not find unit conversion!!!");
            
            if (unc.Kind == GlobalDefinitions.Kind.Undefined || unc.Kind == GlobalDefinitions.Kind.CalibratedInput)
            {
                if (m_project.InputLongNameLowerCaseToUNCDict.ContainsKey(nonMangledNameLower))
                    m_project.InputLongNameLowerCaseToUNCDict[nonMangledNameLower] = unc.Copy();
                else
                    throw new Exception("Can not find unit conversion!!!");
            }

            if (unc.Kind == GlobalDefinitions.Kind.Metric)
            {
                if (m_project.OutputLongNameLowerCaseToUNCDict.ContainsKey(nonMangledNameLower))
                    m_project.OutputLongNameLowerCaseToUNCDict[nonMangledNameLower] = unc.Copy();
                else
                    throw new Exception("Can not find unit conversion!!!");
            }

            if (unc.Kind == GlobalDefinitions.Kind.Attribute)
            {
                if (m_project.AttributeLongNameLowerCaseToUNCDict.ContainsKey(nonMangledNameLower))
                    m_project.AttributeLongNameLowerCaseToUNCDict[nonMangledNameLower] = unc.Copy();
                else
                    throw new Exception("Can not find unit conversion!!!");
            }
        }
        
        /// <summary>
        /// Writes the conversion's type and unit into the matching input, output or attribute
        /// definition of every cost object, chosen by kind. For currency types, the country id and
        /// base year are written as well; an output stores the year as OutputYear. Only the first
        /// match per cost object is changed.
        /// </summary>
        public void UpdateDataTypeInCostObjects(OrderedDictionary costObjects, string nonManagledName, UnitConversion unc)
        {
            IDictionaryEnumerator idic = costObjects.GetEnumerator();
            bool isCurreny = ApplicationSpace.Workspace.DataTypes.IsCurrency(unc.ValueTypeShortName);
            while (idic.MoveNext())
            {
                CostObject costObject = (CostObject)idic.Value;
                if (unc.Kind == GlobalDefinitions.Kind.Undefined || unc.Kind == GlobalDefinitions.Kind.CalibratedInput)
                {
                    IDictionaryEnumerator idic2 = costObject.Inputs.GetEnumerator();
                    while (idic2.MoveNext())
                    {
                        CostObjectInput costObjectInput = (CostObjectInput)idic2.Value;
                        if (costObjectInput.Name == nonManagledName)
                        {
                            costObjectInput.DataType = unc.ValueTypeShortName;
                            costObjectInput.Units = unc.Unit;
                            if (isCurreny)
                            {
                                costObjectInput.EconomicBaseYear = unc.EconomicBaseYear;
                                costObjectInput.Country = m_countries.GetCountry(unc.CountryCode).CountryId.ToString();
                            }
                            break;
                        }
                    }
                }
                else if (unc.Kind == GlobalDefinitions.Kind.Metric)
                {
                    IDictionaryEnumerator idic2 = costObject.Outputs.GetEnumerator();
                    while (idic2.MoveNext())
                    {
                        CostObjectOutput costObjectOutput = (CostObjectOutput)idic2.Value;
                        if (costObjectOutput.Name == nonManagledName)
                        {
                            costObjectOutput.DataType = unc.ValueTypeShortName;
                            costObjectOutput.Units = unc.Unit;
                            if (isCurreny)
                            {
                                costObjectOutput.Country = m_countries.GetCountry(unc.CountryCode).CountryId.ToString();
                                costObjectOutput.OutputYear = unc.EconomicBaseYear;
                            }
                            break;
                        }
                    }
                }
                else
                {
                    IDictionaryEnumerator idic2 = costObject.Attributes.GetEnumerator();
                    while (idic2.MoveNext())
                    {
                        CostObjectAttribute costObjectAttribute = (CostObjectAttribute)idic2.Value;
                        AttributeDefinition attributeDef = (AttributeDefinition)ApplicationSpace.Workspace.Project.AttributeDefinitions[costObjectAttribute.InternalName];
                        if (attributeDef.Name == nonManagledName)
                        {
                            attributeDef.DataType = unc.ValueTypeShortName;
                            attributeDef.Units = unc.Unit;
                            if (isCurreny)
                            {
                                costObjectAttribute.Country = m_countries.GetCountry(unc.CountryCode).CountryId.ToString();
                                costObjectAttribute.EconomicBaseYear = unc.EconomicBaseYear;
                                costObjectAttribute.Units = unc.Unit;
                            }
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Copies converted values into the model for one column. For each cost object, the first
        /// matching input, output and attribute get the target unit, currency settings when they
        /// apply, and the total read from the full table row with the same Id. Temporal values are
        /// converted one by one. Inputs match by plain name, outputs and attributes by mangled
        /// name, always ignoring case. The full table must be keyed by Id.
        /// </summary>
        public void UpdateValueInModel(string columnName, string nonMangledName, UnitConversion srcUNC, UnitConversion dstnUNC)
        {
            if (string.IsNullOrEmpty(columnName) || string.IsNullOrEmpty(nonMangledName) || m_evroRixDBDataTable == null)
                return;
            IDictionaryEnumerator idic = ApplicationSpace.Workspace.Project.CostObjects.GetEnumerator();
            while (idic.MoveNext())
            {
                CostObject costObject = (CostObject)idic.Value;
                IDictionaryEnumerator idic2 = costObject.Inputs.GetEnumerator();
                while (idic2.MoveNext())
                {
                    CostObjectInput costObjectInput = (CostObjectInput)idic2.Value;
                    if (string.Compare(costObjectInput.Name, nonMangledName, true) == 0)
                    {
                        costObjectInput.Units = dstnUNC.Unit;
                        if (ApplicationSpace.Workspace.DataTypes.IsCurrency(costObjectInput.DataType))
                        {
                            costObjectInput.Country =
                                ApplicationSpace.Workspace.Countries.GetCountry(dstnUNC.CountryCode).CountryId.ToString();
                            costObjectInput.EconomicBaseYear = dstnUNC.EconomicBaseYear;
                        }
                        costObjectInput.UserValue.Total = m_evroRixDBDataTable.Rows.Find(costObject.Id)[columnName].ToString();//the same as costObjectInput.Name
                        if (costObjectInput.UserValue.TemporalDataValues.Count > 0)
                        {
                            for (int i = 0; i < costObjectInput.UserValue.TemporalDataValues.Count; i++)
                            {
                                // ConvertUnits reads srcUNC.Value and writes the result into
                                // dstnUNC.Value, so the source value must be set before each call
                                // and the result read after it.
                                srcUNC.Value = costObjectInput.UserValue.TemporalDataValues[i];
                                ApplicationSpace.DataUnitConversionEngine.ConvertUnits(srcUNC, dstnUNC);
                                costObjectInput.UserValue.TemporalDataValues[i] = (double)dstnUNC.Value;
                            }
                        }
                        break;
                    }
                }
                IDictionaryEnumerator idic3 = costObject.Outputs.GetEnumerator();
                while (idic3.MoveNext())
                {
                    CostObjectOutput costObjectOutput = (CostObjectOutput)idic3.Value;
                    if (string.Compare(AdjustColumnNameForConfliction(costObjectOutput.Name, GlobalDefinitions.Kind.Metric), nonMangledName, true) == 0)
                    {
                        costObjectOutput.Units = dstnUNC.Unit;
                        if (ApplicationSpace.Workspace.DataTypes.IsCurrency(costObjectOutput.DataType))
                        {
                            costObjectOutput.Country =
                                ApplicationSpace.Workspace.Countries.GetCountry(dstnUNC.CountryCode).CountryId.ToString();
                            costObjectOutput.OutputYear = dstnUNC.EconomicBaseYear;
                        }
                        costObjectOutput.CalculatedValue.Total = m_evroRixDBDataTable.Rows.Find(costObject.Id)[columnName].ToString();//the same as costObjectOutput.Name
                        if (costObjectOutput.CalculatedValue.TemporalDataValues.Count > 0)
                        {
                            for (int i = 0; i < costObjectOutput.CalculatedValue.TemporalDataValues.Count; i++)
                            {
                                srcUNC.Value = costObjectOutput.CalculatedValue.TemporalDataValues[i];
                                ApplicationSpace.DataUnitConversionEngine.ConvertUnits(srcUNC, dstnUNC);
                                costObjectOutput.CalculatedValue.TemporalDataValues[i] = (double)dstnUNC.Value;
                            }
                        }
                        break;
                    }
                }
                IDictionaryEnumerator idic4 = costObject.Attributes.GetEnumerator();
                while (idic4.MoveNext())
                {
                    CostObjectAttribute costObjectAttribute = (CostObjectAttribute)idic4.Value;
                    AttributeDefinition attributeDefinition = (AttributeDefinition)ApplicationSpace.Workspace.Project.AttributeDefinitions[costObjectAttribute.InternalName];
                    if (string.Compare(AdjustColumnNameForConfliction(attributeDefinition.Name, GlobalDefinitions.Kind.Attribute), nonMangledName, true) == 0)
                    {
                        attributeDefinition.Units = dstnUNC.Unit;
                        if (ApplicationSpace.Workspace.DataTypes.IsCurrency(attributeDefinition.DataType))
                        {
                            costObjectAttribute.Country =
                                ApplicationSpace.Workspace.Countries.GetCountry(dstnUNC.CountryCode).CountryId.ToString();
                            costObjectAttribute.EconomicBaseYear = dstnUNC.EconomicBaseYear;
                        }
                        costObjectAttribute.UserValue.Total = m_evroRixDBDataTable.Rows.Find(costObject.Id)[columnName].ToString();//the same as attributeDefinition.Name
                        costObjectAttribute.Units = dstnUNC.Unit;
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Converts the minimum and maximum of the first filter condition on the column from the
        /// source unit to the target unit. A null bound is left null.
        /// </summary>
        public void UpdateFilterCondition(string columnName, UnitConversion srcUNC, UnitConversion dstnUNC)
        {
            //Update filter condition
            foreach (KeyValuePair<GlobalDefinitions.ParentItem, GlobalDefinitions.ChildItem> conditionPair in m_treeViewFilterConditions.Conditions)
            {
                if (conditionPair.Key.Name == columnName)
                {
                    if (conditionPair.Value.Min != null)
                    {
                        srcUNC.Value = Convert.ToDouble(conditionPair.Value.Min);
                        ApplicationSpace.DataUnitConversionEngine.ConvertUnits(srcUNC, dstnUNC);
                        conditionPair.Value.Min = (double)dstnUNC.Value;
                    }
                    if (conditionPair.Value.Max != null)
                    {
                        srcUNC.Value = Convert.ToDouble(conditionPair.Value.Max);
                        ApplicationSpace.DataUnitConversionEngine.ConvertUnits(srcUNC, dstnUNC);
                        conditionPair.Value.Max = (double)dstnUNC.Value;
                    }
                    break;
                }
            }
        }

        /// <summary>
        /// Replaces the currency part of a unit with the country's symbol and keeps the
        /// denominator. $/lb becomes the country's symbol plus /lb, and a unit with no slash
        /// becomes the symbol alone. More than one slash throws.
        /// </summary>
        public string GetAdjustCurrencyUnit(string currencyUnitString, string countryCode)
        {
            //Unit has country code $/lb by default, remember to update db using adjusted unit
            string adjustedUnitString = currencyUnitString;
            string[] delimiter = new string[] { @"/" };
            string[] words = currencyUnitString.Split(delimiter, StringSplitOptions.RemoveEmptyEntries);
            if (words.Length == 1)
                adjustedUnitString = ApplicationSpace.Workspace.Countries.GetCountry(countryCode).CurrencySymbol;
            else if (words.Length == 2)
                adjustedUnitString = ApplicationSpace.Workspace.Countries.GetCountry(countryCode).CurrencySymbol + @"/" + words[1];
            else
                throw new Exception("Invalid Currency Units!");
            return adjustedUnitString;
        }

        /// <summary>
        /// Rebuilds the project model from the current finding's grid table. Headers are first
        /// given their type, unit and kind text, keeping the mangled names. Temp and main
        /// containers are then cleared, UpdateProject fills the temp containers, and those are
        /// moved into the main containers and cleared. Nothing happens without a current content.
        /// </summary>
        public void ReConstructProjectModel()//For Findings
        {
            if (m_findingContent == null)
                return;
            DataTable contentDataGridTable = GetFinding(m_findingContent.FindingId).DataGridDataTable.Copy();
            foreach (DataColumn column in contentDataGridTable.Columns)//with new unc info
                column.ColumnName = GetAdjustedColumnNameWithUNCInfo(column.ColumnName, true);
            //Clear temperary contents
            m_project.ClearTempContainers();
            //Clear main contents
            m_project.ClearMainContainers();
            //precondition: the below routine use the original unc info that de-refenences m_project.UnitConvert, so clear temperary contents first
            //Update the project again(Rebuilding the content by the datagridview.datasource
            UpdateProject(contentDataGridTable, true);
            //add to main contents
            m_project.AddTempConatainersToMainContainers();
            m_project.ClearTempContainers();
        }

        /// <summary>
        /// Builds or updates temp cost objects from a table, one row per object. Each header is
        /// parsed once and cached by column position. The Id column must come before the value
        /// columns, because the new or existing object is found only when Id is reached. Name,
        /// Definition Name and Worksheet Set go only to new objects. Other columns become inputs,
        /// outputs or attributes by kind. New objects are added to TempCostObjects at the end of
        /// their row.
        /// </summary>
        public void UpdateProject(DataTable costObjectsTable, bool updateLowerCaseLongNameToUNCInTempContainers)
        {
            Dictionary<int, GlobalDefinitions.ColumnHeaderParse> columnHeaderParseTempDictionary = new Dictionary<int, GlobalDefinitions.ColumnHeaderParse>();
            foreach (DataRow dr in costObjectsTable.Rows)
            {
                CostObject originalCO = null;
                CostObject newCO = null;
                Guid costObjectId = Guid.Empty;
                foreach (DataColumn dc in costObjectsTable.Columns)
                {
                    if (!columnHeaderParseTempDictionary.ContainsKey(dc.Ordinal))
                    {
                        GlobalDefinitions.ColumnHeaderParse columnHeaderParse = GlobalDefinitions.ParseColumnName(dc.ColumnName);
                        columnHeaderParse.NonMangledName = ApplicationSpace.Workspace.Project.GetUnMangledColumnName(columnHeaderParse.PropertyName, true);
                        columnHeaderParseTempDictionary.Add(dc.Ordinal, columnHeaderParse);
                    }
                    GlobalDefinitions.ColumnHeaderParse columnHeader = columnHeaderParseTempDictionary[dc.Ordinal];
                    if (columnHeader.NonMangledName == "Id")
                    {
                        // An Id already in TempCostObjects updates that object; a new Id creates
                        // an object that is added once the row is done.
                        costObjectId = new Guid(dr[dc].ToString());
                        if (ApplicationSpace.Workspace.Project.TempCostObjects.Contains(costObjectId))//will add it in temp container
                            originalCO = (CostObject)ApplicationSpace.Workspace.Project.TempCostObjects[costObjectId];
                        else
                        {
                            newCO = new CostObject();
                            newCO.Id = costObjectId;
                        }
                    }
                    else if (columnHeader.NonMangledName == "Name")
                    {
                        if (newCO != null)
                            newCO.Name = dr[dc].ToString();
                    }
                    else if (columnHeader.NonMangledName == "Definition Name")
                    {
                        if (newCO != null)
                            newCO.DefinitionName = dr[dc].ToString();
                    }
                    else if (columnHeader.NonMangledName == "Level")
                    {
                        //Update coIdTreeView when import
                    }
                    else if (columnHeader.NonMangledName == "Worksheet Set")
                    {
                        if (newCO != null)
                            newCO.WorksheetSet = dr[dc].ToString();
                    }
                    else
                    {
                        bool isCurrency = ApplicationSpace.Workspace.DataTypes.IsCurrency(columnHeader.UNC.ValueTypeShortName);
                        string valueString = "";
                        List<double> temporalDataValues = new List<double>();
                        bool isTemporalDataString = false;
                        string algoritmOrSacle = "";
                        // Date columns accept any parsable date text, or otherwise a number read
                        // as an OLE Automation date; the result is stored as a short date string.
                        // Text that is neither stays empty, so it adds no property to a new
                        // object.
                        if (columnHeader.UNC.ValueTypeShortName == "Date")
                        {
                            string dateString = dr[dc].ToString();
                            DateTime dateValue;
                            dateValue = new DateTime();
                            if (DateTime.TryParse(dateString, out dateValue))
                                valueString = dateValue.ToShortDateString();
                            else
                            {
                                double oaDateValue;
                                if (Double.TryParse(dr[dc].ToString(), out oaDateValue))
                                {
                                    DateTime dtDateValue = DateTime.FromOADate(oaDateValue);
                                    valueString = dtDateValue.ToShortDateString();
                                }
                            }
                        }
                        else
                        {
                            valueString = dr[dc].ToString();
                            isTemporalDataString = GlobalDefinitions.IsTemporalDataString(valueString);
                            // A temporal string is split into an algorithm or scale, a total and
                            // its values. The cell itself is overwritten with the total, and the
                            // column is recorded as temporal so ChangeTemporalData can write the
                            // string back on export.
                            if (isTemporalDataString)
                            {
                                //Split string into algorithm(or temporalRangeScale) and value
                                string originalValueString = String.Copy(valueString);
                                double inputTotal = 0;
                                GlobalDefinitions.ParseTemporalDataString(originalValueString, ref algoritmOrSacle, ref inputTotal, ref temporalDataValues);
                                valueString = inputTotal.ToString();
                                //replace parenthesized temporals with a total
                                dr[dc] = inputTotal.ToString();
                                if (!m_project.TempMangledTemporalColumnNameList.Contains(columnHeader.PropertyName))
                                    m_project.TempMangledTemporalColumnNameList.Add(columnHeader.PropertyName);
                            }
                        }
                        // A new object gets each non-empty value once. A repeated input or
                        // attribute name keeps the first value, and a repeated output name is
                        // added again.
                        if (originalCO == null)
                        {
                            if (valueString != "")
                            {
                                if (columnHeader.UNC.Kind == GlobalDefinitions.Kind.Undefined || columnHeader.UNC.Kind == GlobalDefinitions.Kind.CalibratedInput)
                                {
                                    if (!newCO.Inputs.Contains(columnHeader.NonMangledName))
                                    {
                                        CostObjectInput newCOInput = new CostObjectInput();
                                        newCOInput.Name = columnHeader.NonMangledName;
                                        newCOInput.DataType = columnHeader.UNC.ValueTypeShortName;
                                        newCOInput.UserValue.Total = valueString;
                                        if (isTemporalDataString)
                                        {
                                            newCOInput.UserValue.TemporalDataValues.AddRange(temporalDataValues);
                                            GlobalDefinitions.SetAlgorithmOrTemporalScale(newCOInput, algoritmOrSacle);
                                        }
                                        if (isCurrency)
                                        {
                                            newCOInput.Country = columnHeader.UNC.CountryId;
                                            newCOInput.EconomicBaseYear = columnHeader.UNC.EconomicBaseYear;
                                        }
                                        newCOInput.Units = columnHeader.UNC.Unit;
                                        newCOInput.Calibrated = columnHeader.UNC.Kind == GlobalDefinitions.Kind.CalibratedInput;
                                        newCO.Inputs.Add(newCOInput.Name, newCOInput);
                                    }
                                }
                                else if (columnHeader.UNC.Kind == GlobalDefinitions.Kind.Metric)
                                {
                                    CostObjectOutput newCOOutput = new CostObjectOutput();
                                    newCOOutput.Name = columnHeader.NonMangledName;
                                    newCOOutput.DataType = columnHeader.UNC.ValueTypeShortName;
                                    newCOOutput.CalculatedValue.Total = valueString;
                                    if (isCurrency)
                                    {
                                        newCOOutput.Country = columnHeader.UNC.CountryId;
                                        newCOOutput.OutputYear = columnHeader.UNC.EconomicBaseYear;
                                    }
                                    newCOOutput.Units = columnHeader.UNC.Unit;
                                    newCO.Outputs.Add(newCOOutput.Name, newCOOutput);
                                }
                                else
                                {
                                    if (!ApplicationSpace.Workspace.Project.TempAttributeDefinitions.Contains(columnHeader.NonMangledName))
                                    {
                                        AttributeDefinition attributeDef = new AttributeDefinition();
                                        attributeDef.Name = columnHeader.NonMangledName;
                                        attributeDef.InternalName = columnHeader.NonMangledName;
                                        attributeDef.DataType = columnHeader.UNC.ValueTypeShortName;
                                        attributeDef.Units = columnHeader.UNC.Unit;
                                        ApplicationSpace.Workspace.Project.TempAttributeDefinitions.Add(attributeDef.InternalName, attributeDef);
                                    }
                                    if (!newCO.Attributes.Contains(columnHeader.NonMangledName))
                                    {
                                        CostObjectAttribute newCOAttribute = new CostObjectAttribute();
                                        newCOAttribute.InternalName = columnHeader.NonMangledName;
                                        if (ApplicationSpace.Workspace.DataTypes.IsNumericType(columnHeader.UNC.ValueTypeShortName) && valueString == "")
                                            newCOAttribute.UserValue.Total = "0.0";
                                        else
                                            newCOAttribute.UserValue.Total = valueString;
                                        if (isCurrency)
                                        {
                                            newCOAttribute.Country = columnHeader.UNC.CountryId;
                                            newCOAttribute.EconomicBaseYear = columnHeader.UNC.EconomicBaseYear;
                                        }
                                        newCOAttribute.Units = columnHeader.UNC.Unit;
                                        newCO.Attributes.Add(newCOAttribute.InternalName, newCOAttribute);
                                    }
                                }
                            }
                        }
                        else
                        {
                            bool hasDataInNewCO = false;
                            if (columnHeader.UNC.Kind == GlobalDefinitions.Kind.Undefined || columnHeader.UNC.Kind == GlobalDefinitions.Kind.CalibratedInput)
                            {
                                
                                IDictionaryEnumerator idic3 = originalCO.Inputs.GetEnumerator();
                                while (idic3.MoveNext())
                                {
                                    CostObjectInput originalCOInput = (CostObjectInput)idic3.Value;
                                    if (string.Compare(originalCOInput.Name, columnHeader.NonMangledName, true) == 0)
                                    {
                                        hasDataInNewCO = true;
                                        if (isCurrency)
                                        {
                                            // A matching input with the same currency settings, or
                                            // the same unit, is left unchanged. Otherwise its
                                            // temporal values are scaled by new total over old
                                            // total before the fields are replaced. An old total
                                            // of 100 and a new one of 200 give a factor of 2, so
                                            // temporal values [40, 60] become [80, 120].
                                            if (originalCOInput.Country == columnHeader.UNC.CountryId && originalCOInput.EconomicBaseYear == columnHeader.UNC.EconomicBaseYear)
                                                break;
                                            else
                                            {
                                                //Need to update algorithm between 2 series
                                                if (originalCOInput.UserValue.TemporalDataValues.Count > 0)
                                                {
                                                    double newValue = Convert.ToDouble(dr[dc].ToString());
                                                    double oldValue = Convert.ToDouble(originalCOInput.UserValue.Total);
                                                    double multiplyFactor = newValue / oldValue;
                                                    for (int i = 0; i < originalCOInput.UserValue.TemporalDataValues.Count; i++)
                                                        originalCOInput.UserValue.TemporalDataValues[i] =
                                                         originalCOInput.UserValue.TemporalDataValues[i] * multiplyFactor;
                                                }
                                                originalCOInput.DataType = columnHeader.UNC.ValueTypeShortName;
                                                originalCOInput.UserValue.Total = valueString;
                                                originalCOInput.Country = columnHeader.UNC.CountryId;
                                                originalCOInput.EconomicBaseYear = columnHeader.UNC.EconomicBaseYear;
                                                originalCOInput.Units = columnHeader.UNC.Unit;
                                                break;
                                            }
                                        }
                                        else
                                        {
                                            if (originalCOInput.Units == columnHeader.UNC.Unit)
                                                break;
                                            else
                                            {
                                                //Need to update algorithm between 2 series
                                                if (originalCOInput.UserValue.TemporalDataValues.Count > 0)
                                                {
                                                    double newValue = Convert.ToDouble(dr[dc].ToString());
                                                    double oldValue = Convert.ToDouble(originalCOInput.UserValue.Total);
                                                    double multiplyFactor = newValue / oldValue;
                                                    for (int i = 0; i < originalCOInput.UserValue.TemporalDataValues.Count; i++)
                                                        originalCOInput.UserValue.TemporalDataValues[i] =
                                                         originalCOInput.UserValue.TemporalDataValues[i] * multiplyFactor;
                                                }
                                                originalCOInput.DataType = columnHeader.UNC.ValueTypeShortName;
                                                originalCOInput.UserValue.Total = valueString;
                                                originalCOInput.Units = columnHeader.UNC.Unit;
                                                break;
                                            }
                                        }
                                    }
                                }
                                // An existing object gets a missing input only when the long-name
                                // dictionaries are being updated too.
                                if (!hasDataInNewCO & updateLowerCaseLongNameToUNCInTempContainers)
                                {
                                    CostObjectInput newCOInput = new CostObjectInput();
                                    newCOInput.Name = columnHeader.NonMangledName;
                                    newCOInput.DataType = columnHeader.UNC.ValueTypeShortName;
                                    newCOInput.UserValue.Total = valueString;
                                    if (isTemporalDataString)
                                    {
                                        newCOInput.UserValue.TemporalDataValues.AddRange(temporalDataValues);
                                        GlobalDefinitions.SetAlgorithmOrTemporalScale(newCOInput, algoritmOrSacle);
                                    }
                                    if (isCurrency)
                                    {
                                        newCOInput.Country = columnHeader.UNC.CountryId;
                                        newCOInput.EconomicBaseYear = columnHeader.UNC.EconomicBaseYear;
                                    }
                                    newCOInput.Units = columnHeader.UNC.Unit;
                                    originalCO.Inputs.Add(newCOInput.Name, newCOInput);
                                }
                            }
                            else if (columnHeader.UNC.Kind == GlobalDefinitions.Kind.Metric)
                            {
                                IDictionaryEnumerator idic3 = originalCO.Outputs.GetEnumerator();
                                while (idic3.MoveNext())
                                {
                                    CostObjectOutput originalCOOutput = (CostObjectOutput)idic3.Value;
                                    if (string.Compare(originalCOOutput.Name, columnHeader.NonMangledName, true) == 0)
                                    {
                                        hasDataInNewCO = true;
                                        if (isCurrency)
                                        {
                                            // Only the country is compared for currency outputs,
                                            // so a changed output year alone does not update an
                                            // existing output.
                                            if (originalCOOutput.Country == columnHeader.UNC.CountryId)
                                                break;
                                            else
                                            {
                                                //Need to update algorithm between 2 series
                                                if (originalCOOutput.CalculatedValue.TemporalDataValues.Count > 0)
                                                {
                                                    double newValue = Convert.ToDouble(dr[dc].ToString());
                                                    double oldValue = Convert.ToDouble(originalCOOutput.CalculatedValue.Total);
                                                    double multiplyFactor = newValue / oldValue;
                                                    for (int i = 0; i < originalCOOutput.CalculatedValue.TemporalDataValues.Count; i++)
                                                        originalCOOutput.CalculatedValue.TemporalDataValues[i] =
                                                         originalCOOutput.CalculatedValue.TemporalDataValues[i] * multiplyFactor;
                                                }
                                                originalCOOutput.DataType = columnHeader.UNC.ValueTypeShortName;
                                                originalCOOutput.CalculatedValue.Total = valueString; 
                                                originalCOOutput.Country = columnHeader.UNC.CountryId;
                                                originalCOOutput.OutputYear = columnHeader.UNC.EconomicBaseYear;
                                                originalCOOutput.Units = columnHeader.UNC.Unit;
                                                break;
                                            }
                                        }
                                        else
                                        {
                                            if (originalCOOutput.Units == columnHeader.UNC.Unit)
                                                break;
                                            else
                                            {
                                                //Need to update algorithm between 2 series
                                                if (originalCOOutput.CalculatedValue.TemporalDataValues.Count > 0)
                                                {
                                                    double newValue = Convert.ToDouble(dr[dc].ToString());
                                                    double oldValue = Convert.ToDouble(originalCOOutput.CalculatedValue.Total);
                                                    double multiplyFactor = newValue / oldValue;
                                                    for (int i = 0; i < originalCOOutput.CalculatedValue.TemporalDataValues.Count; i++)
                                                        originalCOOutput.CalculatedValue.TemporalDataValues[i] =
                                                         originalCOOutput.CalculatedValue.TemporalDataValues[i] * multiplyFactor;
                                                }
                                                originalCOOutput.DataType = columnHeader.UNC.ValueTypeShortName;
                                                originalCOOutput.CalculatedValue.Total = valueString;
                                                originalCOOutput.Units = columnHeader.UNC.Unit;
                                                break;
                                            }
                                        }
                                    }
                                }

                                if (!hasDataInNewCO & updateLowerCaseLongNameToUNCInTempContainers)
                                {
                                    CostObjectOutput newCOOutput = new CostObjectOutput();
                                    newCOOutput.Name = columnHeader.NonMangledName;
                                    newCOOutput.DataType = columnHeader.UNC.ValueTypeShortName;
                                    newCOOutput.CalculatedValue.Total = valueString;
                                    if (isCurrency)
                                    {
                                        newCOOutput.Country = columnHeader.UNC.CountryId;
                                        newCOOutput.OutputYear = columnHeader.UNC.EconomicBaseYear;
                                    }
                                    newCOOutput.Units = columnHeader.UNC.Unit;
                                    originalCO.Outputs.Add(newCOOutput.Name, newCOOutput);
                                }
                            }
                            else
                            {
                                IDictionaryEnumerator idic3 = originalCO.Attributes.GetEnumerator();
                                while (idic3.MoveNext())
                                {
                                    CostObjectAttribute originalCOAttribute = (CostObjectAttribute)idic3.Value;
                                    // The attribute's definition is read from the temp
                                    // definitions, so every attribute of an existing temp object
                                    // needs a temp definition.
                                    AttributeDefinition attributeDefinition = (AttributeDefinition)ApplicationSpace.Workspace.Project.TempAttributeDefinitions[originalCOAttribute.InternalName];
                                    if (string.Compare(attributeDefinition.Name, columnHeader.NonMangledName, true) == 0)
                                    {
                                        hasDataInNewCO = true;
                                        if (isCurrency)
                                        {
                                            if (originalCOAttribute.Country == columnHeader.UNC.CountryId &&
                                                originalCOAttribute.EconomicBaseYear == columnHeader.UNC.EconomicBaseYear)
                                                break;
                                            else
                                            {
                                                attributeDefinition.DataType = columnHeader.UNC.ValueTypeShortName;
                                                originalCOAttribute.UserValue.Total = valueString;
                                                originalCOAttribute.Country = columnHeader.UNC.CountryId;
                                                originalCOAttribute.EconomicBaseYear = columnHeader.UNC.EconomicBaseYear;
                                                originalCOAttribute.Units = columnHeader.UNC.Unit;
                                                attributeDefinition.Units = columnHeader.UNC.Unit;
                                                break;
                                            }
                                        }
                                        else
                                        {
                                            if (originalCOAttribute.Units == columnHeader.UNC.Unit)
                                                break;
                                            else
                                            {
                                                originalCOAttribute.UserValue.Total = valueString;
                                                originalCOAttribute.Units = columnHeader.UNC.Unit;
                                                attributeDefinition.DataType = columnHeader.UNC.ValueTypeShortName;
                                                attributeDefinition.Units = columnHeader.UNC.Unit;
                                                break;
                                            }
                                        }
                                    }
                                }

                                if (!hasDataInNewCO & updateLowerCaseLongNameToUNCInTempContainers)
                                {
                                    if (!ApplicationSpace.Workspace.Project.TempAttributeDefinitions.Contains(columnHeader.NonMangledName))
                                    {
                                        AttributeDefinition attributeDef = new AttributeDefinition();
                                        attributeDef.Name = columnHeader.NonMangledName;
                                        attributeDef.InternalName = columnHeader.NonMangledName;
                                        attributeDef.DataType = columnHeader.UNC.ValueTypeShortName;
                                        attributeDef.Units = columnHeader.UNC.Unit;
                                        ApplicationSpace.Workspace.Project.TempAttributeDefinitions.Add(attributeDef.InternalName, attributeDef);
                                    }
                                    CostObjectAttribute originalCOAttribute = new CostObjectAttribute();
                                    originalCOAttribute.InternalName = columnHeader.NonMangledName;
                                    //this in string to avoid null value
                                    if (ApplicationSpace.Workspace.DataTypes.IsNumericType(columnHeader.UNC.ValueTypeShortName) && valueString == "")
                                        originalCOAttribute.UserValue.Total = "0.0";
                                    else
                                        originalCOAttribute.UserValue.Total = valueString; 

                                    if (isCurrency)
                                    {
                                        originalCOAttribute.Country = columnHeader.UNC.CountryId;
                                        originalCOAttribute.EconomicBaseYear = columnHeader.UNC.EconomicBaseYear;
                                    }
                                    originalCOAttribute.Units = columnHeader.UNC.Unit;
                                    originalCO.Attributes.Add(originalCOAttribute.InternalName, originalCOAttribute);
                                }
                            }
                        }
                    }
                }
                if(newCO!=null)
                    ApplicationSpace.Workspace.Project.TempCostObjects.Add(newCO.Id, newCO);
            }
            //if there is a Level column, the tree has already be generated
            if (m_importOptions.DataTable == null)
                UpdateTempCostObjectIdTree(costObjectsTable);
            //Update the second dictionary precondition, m_project.UnitConvert is up-to-date!
            if (updateLowerCaseLongNameToUNCInTempContainers)
                m_project.UpdateLowerCaseLongNameToUNCInTempContainers();
        }

        /// <summary>
        /// Rebuilds the temp cost-object tree under a root whose text is a new Guid. Without a
        /// Level column, every row becomes a child of the root. With one, each row is placed under
        /// the most recent earlier row of the level above, or under the root if there is none.
        /// Levels 1, 2, 2, 1, 2 for A to E put B and C under A, and E under D.
        /// </summary>
        private void UpdateTempCostObjectIdTree(DataTable costObjectsTable)
        {
            ApplicationSpace.Workspace.Project.TempCostObjectIdTree.Nodes.Clear();
            TreeNode originalCOIdTreeNode = new TreeNode();
            ApplicationSpace.Workspace.Project.TempCostObjectIdTree.Nodes.Add(originalCOIdTreeNode);
            originalCOIdTreeNode.Text = Guid.NewGuid().ToString();
            if (costObjectsTable.Columns.Contains("Level"))
            {
                List<int> levelList = new List<int>();
                List<Guid> idList = new List<Guid>();
                foreach (DataRow dr in costObjectsTable.Rows)
                {
                    Guid idValue = new Guid(dr["Id"].ToString());
                    // An empty Level becomes 1 in the table itself, which makes the row a child of
                    // the root.
                    if (dr["Level"] == DBNull.Value)
                        dr["Level"] = 1;
                    int levelValue = Convert.ToInt32(dr["Level"]);
                    levelList.Add(levelValue);
                    idList.Add(idValue);
                    int lastIndex = levelList.LastIndexOf(levelValue - 1);
                    if (lastIndex < 0)
                    {
                        TreeNode coIdTreeNode = new TreeNode();
                        coIdTreeNode.Text = idValue.ToString();
                        originalCOIdTreeNode.Nodes.Add(coIdTreeNode);
                    }
                    else
                    {
                        Guid lastId = idList[lastIndex];
                        TreeNode lastCOIdTreeNode =
                            ApplicationSpace.Workspace.Project.GetTreeNode(ApplicationSpace.Workspace.Project.TempCostObjectIdTree.Nodes[0],
                                                                            lastId.ToString());
                        TreeNode coIdTreeNode = new TreeNode();
                        coIdTreeNode.Text = idValue.ToString();
                        lastCOIdTreeNode.Nodes.Add(coIdTreeNode);
                    }
                }
            }
            else
            {
                foreach (DataRow dr in costObjectsTable.Rows)
                {
                    Guid idValue = new Guid(dr["Id"].ToString());
                    TreeNode coIdTreeNode = new TreeNode();
                    coIdTreeNode.Text = idValue.ToString();
                    ApplicationSpace.Workspace.Project.TempCostObjectIdTree.Nodes[0].Nodes.Add(coIdTreeNode);
                }
            }
        }

        /// <summary>
        /// Splits a currency unit of the form unit, country code, year on commas. For usd/lb,C,2010
        /// it gives usd/lb, code C and 1 January 2010. The year and code are optional, and four or
        /// more parts throw. The country id is set only when a country with that code exists. An
        /// empty unit leaves every output as it was.
        /// </summary>
        public void ParseCurrencyUnits(string unit, ref string unitWithoutCurrencyInfo, ref string countryIdStr, ref string countryCodeStr, ref DateTime economicBaseYear)
        {
            if (string.IsNullOrEmpty(unit))
                return;
            unit = unit.Trim();
            string[] delimiter = new string[] { "," };//delimiter symbol
            string[] words = unit.Split(delimiter, StringSplitOptions.RemoveEmptyEntries);
            countryCodeStr = "";
            string economicBaseYearString = "";
            if (words.Length == 1)
                unitWithoutCurrencyInfo = words[0].Trim();
            else if (words.Length == 2)
            {
                unitWithoutCurrencyInfo = words[0].Trim();
                countryCodeStr = words[1].Trim();
            }
            else if (words.Length == 3)
            {//usd/lb,$,2010/Date(2010,1,1)
                unitWithoutCurrencyInfo = words[0].Trim();
                countryCodeStr = words[1].Trim();
                economicBaseYearString = words[2].Trim();
                DateTime eby = DateTime.MinValue;
                if (economicBaseYearString != "" && DateTime.TryParse("1/1/" + economicBaseYearString, out eby))
                    economicBaseYear = eby;
            }
            else
                throw new Exception("Invalid Curreny Units");
            if (ApplicationSpace.Workspace.Countries.GetCountry(countryCodeStr) != null)
            {
                Country country = ApplicationSpace.Workspace.Countries.GetCountry(countryCodeStr);
                countryIdStr = country.CountryId.ToString();
            }
        }
        
        /// <summary>
        /// Returns a copy of the table whose headers lose their type, unit and kind text, so
        /// Weight(Mass;kg;Metric) becomes Weight. Id, Name, Definition Name, Level and Worksheet
        /// Set are skipped. A header keeps its text when another column already has the plain name.
        /// A null table gives null.
        /// </summary>
        public DataTable CopyDataTableAndRemoveUNCInfoFromColumnName(DataTable dt)
        {
            if (dt == null)
                return null;
            DataTable selectedDataGridDataTable = dt.Copy();
            string outputProperty = "";
            string dataTypeString = "";
            string unit = "";
            GlobalDefinitions.Kind kind = GlobalDefinitions.Kind.Attribute;
            foreach (DataColumn column in selectedDataGridDataTable.Columns)
            {
                if (column.ColumnName == "Id" ||
                    column.ColumnName == "Name" ||
                    column.ColumnName == "Definition Name" ||
                    column.ColumnName == "Level" ||
                    column.ColumnName == "Worksheet Set")
                    continue;
                ApplicationSpace.Workspace.ParseHeader(column.ColumnName.Trim(), ref outputProperty, ref dataTypeString, ref unit, ref kind);
                if (!selectedDataGridDataTable.Columns.Contains(outputProperty))
                    column.ColumnName = outputProperty;
            }
            return selectedDataGridDataTable;
        }

        /// <summary>
        /// Fills a string Level column from the cost-object tree, adding the column if needed. Each
        /// node's row is found by its Guid text in the table's primary key, and children get one
        /// level more than their parent. Rows with no tree node keep an empty Level. Node texts
        /// must parse as Guids.
        /// </summary>
        public void AddLevelColumn(DataTable dt, TreeNode treeNode, int level)
        {
            if (dt == null || treeNode == null)
                return;
            if (!dt.Columns.Contains("Level"))
                dt.Columns.Add("Level", typeof(string));
            string text = treeNode.Text;
            Guid id = new Guid(text);
            DataRow dr = dt.Rows.Find(id);
            if (dr != null)
                dr["Level"] = level.ToString();
            if (treeNode.Nodes.Count > 0)
            {
                level++;
                foreach (TreeNode childNode in treeNode.Nodes)
                    AddLevelColumn(dt, childNode, level);
            }
        }

        /// <summary>
        /// Returns true when the data would need converting to match the conversion. A different
        /// type always does. For currency, a different country code or base year does; for a
        /// currency rate with the same country code and year, so does a different unit denominator.
        /// For other types, units are compared ignoring case, so kg and KG need no update.
        /// </summary>
        public bool NeedUpdateValueWithUnits(string valueTypeShortName, string unit,  UnitConversion unc)
        {
            bool needUpdate = false;
            if (valueTypeShortName != unc.ValueTypeShortName)
            {
                needUpdate = true;
            }
            else if (ApplicationSpace.Workspace.DataTypes.IsCurrency(valueTypeShortName))
            {
                //need to update if country code and value have changed
                string countryIdStr = "";
                string countryCodeStr = "";
                DateTime economicBaseYear = DateTime.MinValue;
                string unitWithoutCurrencyInfo = "";//usd
                ApplicationSpace.Workspace.ParseCurrencyUnits(unit, ref unitWithoutCurrencyInfo, ref countryIdStr, ref countryCodeStr, ref economicBaseYear);
                if (countryCodeStr != unc.CountryCode || economicBaseYear.Year != unc.EconomicBaseYear.Year)
                    needUpdate = true;
                else if (ApplicationSpace.Workspace.DataTypes.IsRate(valueTypeShortName))
                {
                    string currencyDenominator = GlobalDefinitions.GetDenominator(unc.Unit);
                    string currentDenominator = GlobalDefinitions.GetDenominator(unitWithoutCurrencyInfo);
                    if (string.Compare(currencyDenominator, currentDenominator) != 0)
                        needUpdate = true;
                }
            }
            else if (string.Compare(unit, unc.Unit, true) != 0)
                needUpdate = true;
            return needUpdate;
        }

        /// <summary>
        /// Looks up the column's normalization entries by lowercase name and returns true if any of
        /// them needs an update under NeedUpdateValueWithUnits. A column with no entry returns
        /// false.
        /// </summary>
        public bool NeedConversion(string adjustedColumnName, string valueTypeShortName, string unit)
        {
            bool needConversion = false;
            if (!ApplicationSpace.Workspace.Project.TempNormalizeDict.ContainsKey(adjustedColumnName.ToLower()))
                return needConversion;
            foreach (KeyValuePair<Guid, UnitConversion> keyValuePair in ApplicationSpace.Workspace.Project.TempNormalizeDict[adjustedColumnName.ToLower()])
            {
                UnitConversion unardinaryConversion = keyValuePair.Value;
                if (NeedUpdateValueWithUnits(valueTypeShortName, unit, unardinaryConversion))
                {
                    needConversion = true;
                    break;
                }
            }
            return needConversion;
        }

        /// <summary>
        /// The button is enabled only in the Full or TransactionalNew state and when the caller
        /// allows it. Reassigning the options object to itself broadcasts the new state.
        /// </summary>
        public void EnableDisableCreateFindingButton(bool canCreateFinding)
        {
            bool restrictedState = false;
            if (ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.Full ||
                ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalNew)
                restrictedState = true;
            bool enable = restrictedState && canCreateFinding;
            ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions.CreateFindingButtonEnabled = enable;
            ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions =
                ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions;
        }
        
        /// <summary>
        /// Builds an input from an output. The short name falls back to the name when empty, and
        /// the output year becomes the economic base year. This is the only converter here that
        /// copies temporal values. A null source gives null.
        /// </summary>
        private CostObjectInput CreateInputFromOutput(CostObjectOutput srcItem)
        {
            if (srcItem == null)
                return null;
            CostObjectInput newRefItem = new CostObjectInput();
            newRefItem.Name = srcItem.Name;
            if(srcItem.ShortName == "")
                newRefItem.ShortName = srcItem.Name;
            else
                newRefItem.ShortName = srcItem.ShortName;
            newRefItem.DataType = srcItem.DataType;
            newRefItem.Units = srcItem.Units;
            newRefItem.Country = srcItem.Country;
            newRefItem.EconomicBaseYear = srcItem.OutputYear;
            newRefItem.UserValue.Algorithm = srcItem.CalculatedValue.Algorithm;
            newRefItem.UserValue.Total = srcItem.CalculatedValue.Total;
            newRefItem.UserValue.TemporalDataValues.Clear();
            newRefItem.UserValue.TemporalDataValues.AddRange(srcItem.CalculatedValue.TemporalDataValues);
            return newRefItem;
        }
        
        /// <summary>
        /// Builds an input from an attribute and its definition. Name, type and short name come
        /// from the definition; unit, country, year and value come from the attribute. No temporal
        /// values are copied.
        /// </summary>
        private CostObjectInput CreateInputFromAttributeAndDef(CostObjectAttribute srcItem, AttributeDefinition srcDef)
        {
            if (srcItem == null || srcDef == null)
                return null;
            CostObjectInput newRefItem = new CostObjectInput
            {
                Name = srcDef.Name,
                ShortName = srcDef.InternalName,
                DataType = srcDef.DataType,
                Units = srcItem.Units,
                Country = srcItem.Country,
                EconomicBaseYear = srcItem.EconomicBaseYear,
                UserValue = { Algorithm= srcItem.UserValue.Algorithm, 
                              Total = srcItem.UserValue.Total}
            };
            newRefItem.UserValue.TemporalDataValues.Clear();
            return newRefItem;
        }
        
        /// <summary>
        /// Builds an output from an input, turning the economic base year into the output year. The
        /// temporal values are not copied, so the new output has only the total.
        /// </summary>
        private CostObjectOutput CreateOutputFromInput(CostObjectInput srcItem)
        {
            if (srcItem == null)
                return null;
            CostObjectOutput newRefItem = new CostObjectOutput();
            newRefItem.Name = srcItem.Name;
            if (srcItem.ShortName == "")
                newRefItem.ShortName = srcItem.Name;
            else
                newRefItem.ShortName = srcItem.ShortName;
            newRefItem.DataType = srcItem.DataType;
            newRefItem.Units = srcItem.Units;
            newRefItem.Country = srcItem.Country;
            newRefItem.OutputYear = srcItem.EconomicBaseYear;
            newRefItem.CalculatedValue.Algorithm = srcItem.UserValue.Algorithm;
            newRefItem.CalculatedValue.Total = srcItem.UserValue.Total;
            newRefItem.CalculatedValue.TemporalDataValues.Clear();
            return newRefItem;
        }

        /// <summary>
        /// Builds an output from an attribute and its definition, with the attribute's base year as
        /// the output year and no temporal values.
        /// </summary>
        private CostObjectOutput CreateOutputFromAttributeAndDef(CostObjectAttribute srcItem, AttributeDefinition srcDef)
        {
            if (srcItem == null || srcDef == null)
                return null;
            CostObjectOutput newRefItem = new CostObjectOutput
            {
                Name = srcDef.Name,
                ShortName = srcDef.InternalName,
                DataType = srcDef.DataType,
                Units = srcItem.Units,
                Country = srcItem.Country,
                OutputYear = srcItem.EconomicBaseYear,
                CalculatedValue = { Algorithm = srcItem.UserValue.Algorithm, 
                                    Total = srcItem.UserValue.Total }
            };
            newRefItem.CalculatedValue.TemporalDataValues.Clear();
            return newRefItem;
        }

        /// <summary>
        /// Fills the given attribute and definition from an input, using the input's name as both
        /// the name and the internal name. Notes are copied; temporal values are not. Any null
        /// argument leaves both untouched.
        /// </summary>
        private void CreateAttributeAndDefFromInput(CostObjectInput srcItem, CostObjectAttribute newItem, AttributeDefinition newDef)
        {
            if (srcItem == null || newItem == null || newDef == null)
                return;
            newDef.Name = srcItem.Name;
            newDef.InternalName = srcItem.Name;
            newDef.DataType = srcItem.DataType;
            newDef.Units = srcItem.Units;

            newItem.Country = srcItem.Country;
            newItem.EconomicBaseYear = srcItem.EconomicBaseYear;
            newItem.InternalName = srcItem.Name;
            newItem.Notes = srcItem.Notes;
            newItem.Units = srcItem.Units;
            newItem.UserValue.Algorithm = srcItem.UserValue.Algorithm;
            newItem.UserValue.Total = srcItem.UserValue.Total;
        }

        /// <summary>
        /// Fills the given attribute and definition from an output, turning the output year into
        /// the base year. The output's total becomes the attribute's value; its temporal values are
        /// not copied.
        /// </summary>
        private void CreateAttributeAndDefFromOutput(CostObjectOutput srcItem, CostObjectAttribute newItem, AttributeDefinition newDef)
        {
            if (srcItem == null || newItem == null || newDef == null)
                return;
            
            newDef.Name = srcItem.Name;
            newDef.InternalName = srcItem.Name;
            newDef.DataType = srcItem.DataType;
            newDef.Units = srcItem.Units;

            newItem.Country = srcItem.Country;
            newItem.EconomicBaseYear = srcItem.OutputYear;
            newItem.InternalName = srcItem.Name;
            newItem.Units = srcItem.Units;
            newItem.UserValue.Algorithm = srcItem.CalculatedValue.Algorithm;
            newItem.UserValue.Total = srcItem.CalculatedValue.Total;
        }

        /// <summary>
        /// Returns the names of incoming findings that match an existing project finding by name. A
        /// name appears once for each incoming finding that carries it, so duplicates are possible.
        /// </summary>
        public List<string> GetExistingFindingNamesHavingSameName(Dictionary<string, List<Finding>> findingsDict)
        {
            List<string> result = new List<string>();
            if (findingsDict == null)
                return result;
            foreach (KeyValuePair<string, List<Finding>> findings in findingsDict)
            {                
                foreach (Finding f in findings.Value)
                {
                    Finding existingFinding = ApplicationSpace.Workspace.ProjectFindings.GetFinding(f.Name);
                    if (existingFinding != null)
                        result.Add(existingFinding.Name);
                }
            }
            return result;
        }

        /// <summary>
        /// Adds incoming findings to the project, first removing any existing finding with the same
        /// name, so an incoming finding replaces an older one of that name. Listeners are told once
        /// at the end, then the Findings page is shown.
        /// </summary>
        public void AddFindingsToCache(Dictionary<string, List<Finding>> findingsDict)
        {
            if (findingsDict == null)
                return;
            foreach (KeyValuePair<string, List<Finding>> findings in findingsDict)
            {
                foreach (Finding f in findings.Value)
                {
                    Finding existingFinding = ApplicationSpace.Workspace.ProjectFindings.GetFinding(f.Name);
                    if (existingFinding != null)
                        ApplicationSpace.Workspace.ProjectFindings.RemoveFinding(existingFinding);
                    ApplicationSpace.Workspace.ProjectFindings.Add(f);
                }
            }
            if (OnFindingAdded != null)
                OnFindingAdded(this, EventArgs.Empty);
            ApplicationSpace.MainForm.SelectPage("Findings");
            ApplicationSpace.MainForm.SetMenuControlState();
        }

        /// <summary>
        /// Copies the table and filter into a new cost-object finding, counts its rows as
        /// observations, and builds one distribution content per numeric column. A null table or
        /// filter gives null.
        /// </summary>
        public Finding CreateFindingForAllNumericColumns(DataTable dt, GlobalDefinitions.FilterConditions filterConditions, string findingName)
        {
            if (dt == null || filterConditions == null)
                return null;
            Finding finding = new Finding();
            finding.Name = findingName;
            finding.Type = GlobalDefinitions.FindingType.CostObjectFinding;
            finding.FilterConditions = filterConditions.Copy();
            finding.DataGridDataTable = dt.Copy();
            finding.Observations = dt.Rows.Count;
            CreateFindingContents(finding);
            return finding;
        }

        /// <summary>
        /// Builds one finding per distinct non-null value of the column, in sorted order, narrowing
        /// the copied filter to that value. For a Region column with values East and West and
        /// prefix Set, the findings are named Set - East and Set - West. A finding is kept only
        /// with at least sampleSize matching rows and at least one content. Bad arguments return
        /// null rather than an empty list.
        /// </summary>
        public List<Finding> CreateFindingsBySingleColumn(DataTable dt, GlobalDefinitions.FilterConditions filterConditions, string findingNamePrefix, string columnName, int sampleSize)
        {
            if (dt == null || filterConditions == null || !dt.Columns.Contains(columnName) || sampleSize <= 0)
                return null;
            List<Finding> results = new List<Finding>();
            DataView dataView = dt.AsDataView();
            dataView.Sort = columnName;
            DataTable distinctValueTable = dataView.ToTable(true, columnName);
            foreach (DataRow dr in distinctValueTable.Rows)
            {
                if (dr[0] == System.DBNull.Value)
                    continue;
                string itemName = dr[0].ToString();
                Finding finding = new Finding();
                if (findingNamePrefix == string.Empty)
                    finding.Name = itemName;
                else
                    finding.Name = findingNamePrefix + " - " + itemName;
                finding.Type = GlobalDefinitions.FindingType.CostObjectFinding;
                finding.FilterConditions = filterConditions.Copy();
                Type columnDataType = dt.Columns[columnName].DataType;
                //Because user is makeing findings that excludes some items or using compound filter conditions, need to update filter condition
                bool updated = false;
                foreach (KeyValuePair<GlobalDefinitions.ParentItem, GlobalDefinitions.ChildItem> conditionPair in finding.FilterConditions.Conditions)
                {
                    if (conditionPair.Key.Name == columnName)
                    {
                        // An existing condition on the column is narrowed to the value for numeric
                        // and date columns. For any other type it is left unchanged but still
                        // counts as matched, so no condition is added.
                        if (GlobalDefinitions.IsNumericType(columnDataType))
                        {
                            conditionPair.Value.Min = Convert.ToDouble(dr[0]);
                            conditionPair.Value.Max = Convert.ToDouble(dr[0]);
                        }
                        else if (columnDataType == typeof(DateTime))
                        {
                            conditionPair.Value.StartDate = Convert.ToDateTime(dr[0]);
                            conditionPair.Value.EndDate = Convert.ToDateTime(dr[0]);
                        }
                        updated = true;
                        break;
                    }
                }
                //if non of them matches the filter condition, add a new filter condition
                if (!updated)
                {
                    GlobalDefinitions.ParentItem parentItem = new GlobalDefinitions.ParentItem();
                    parentItem.Name = columnName;
                    GlobalDefinitions.ChildItem childItem = new GlobalDefinitions.ChildItem();

                    // A new condition is built by column type: numeric as min and max, date as
                    // start and end, text as a one-item name list. Any other type throws.
                    if (GlobalDefinitions.IsNumericType(columnDataType))
                    {
                        parentItem.ValueType = ApplicationSpace.Workspace.DataTypes.ShortNameToValueTypeDict["Number"];
                        childItem.Min = Convert.ToDouble(dr[0]);
                        childItem.Max = Convert.ToDouble(dr[0]);
                    }  
                    else if (columnDataType == typeof(DateTime))
                    {
                        parentItem.ValueType = ApplicationSpace.Workspace.DataTypes.ShortNameToValueTypeDict["Date"];
                        childItem.StartDate = Convert.ToDateTime(dr[0]);
                        childItem.EndDate = Convert.ToDateTime(dr[0]);
                    }
                    else if (columnDataType == typeof(String))
                    {
                        parentItem.ValueType = ApplicationSpace.Workspace.DataTypes.ShortNameToValueTypeDict["Text"];
                        childItem.NameList.Add(itemName);
                    }
                    else
                        throw new Exception("Invalid data type: " + columnDataType.ToString());
                    finding.FilterConditions.Conditions.Add(parentItem, childItem);
                }
                LinqQuery linqQuery = new LinqQuery(finding.FilterConditions, dt);
                //match data to the filter conditions
                finding.DataGridDataTable = linqQuery.GenerateDataGridDataTable();

                //effective finding needs to have min amount of data 10, the best judgement through a certain past period may even be higher as 20
                if (finding.DataGridDataTable != null && finding.DataGridDataTable.Rows.Count >= sampleSize)
                {
                    finding.Observations = finding.DataGridDataTable.Rows.Count;
                    CreateFindingContents(finding);
                    if (finding.FindingContents.Count > 0)
                        results.Add(finding);
                }
            }
            return results;
        }

        /// <summary>
        /// Adds a Distribution content of type Mean for each complete numeric column. Each content
        /// gets the statistics table, mean, standard deviation and the optimistic and pessimistic
        /// values. Its saved selection marks row 0 of its column in the main grid, and the Mean row
        /// of the Data column in the statistics grid. A column without a known unit conversion gets
        /// one parsed from its header.
        /// </summary>
        public void CreateFindingContents(Finding finding)
        {
            if (finding == null || finding.DataGridDataTable == null)
                return;
            List<string> numericColumnList = GlobalDefinitions.GetCompletedNumericColumnList(finding.DataGridDataTable);
            foreach (DataColumn column in finding.DataGridDataTable.Columns)
            {
                if (numericColumnList.Contains(column.ColumnName))
                {
                    UnitConversion unc = ApplicationSpace.Workspace.Project.GetUnitConversionByColumnName(column.ColumnName);
                    //Get a defult UnitConversion by the parser
                    if (unc == null)
                        unc = GlobalDefinitions.ParseColumnName(column.ColumnName).UNC;
                    DataType dataType = ApplicationSpace.Workspace.DataTypes.GetDataType(unc.ValueTypeShortName);
                    if (this.DataTypes.IsNumericType(dataType.ValueType))
                    {
                        FindingContent findingContent = new FindingContent(finding.Id);
                        findingContent.Name = column.ColumnName;
                        findingContent.ColumnName = column.ColumnName;
                        findingContent.Kind = unc.Kind;
                        findingContent.Method = "Distribution";
                        findingContent.Type = "Mean";
                        findingContent.DistributionDataTable =
                            ApplicationSpace.Workspace.DistributionEngine.GenerateDistributionStatisticsTable(finding.DataGridDataTable, findingContent.ColumnName);
                        findingContent.Value = FindingValidationEngine.GetStatisticValue(findingContent.DistributionDataTable, findingContent.Type);
                        findingContent.StdEOrStdD = FindingValidationEngine.GetStatisticValue(findingContent.DistributionDataTable, "Standard Deviation");
                        double? mean = FindingValidationEngine.GetStatisticValue(findingContent.DistributionDataTable, "Mean");
                        double? min = FindingValidationEngine.GetStatisticValue(findingContent.DistributionDataTable, "Min");
                        double? max = FindingValidationEngine.GetStatisticValue(findingContent.DistributionDataTable, "Max");
                        findingContent.Optimistic = findingContent.CalculateOptimistic(mean, findingContent.StdEOrStdD, min);
                        findingContent.Pessimistic = findingContent.CalculatePessimistic(mean, findingContent.StdEOrStdD, max);
                        string name;
                        name = (ApplicationSpace.MainDataGridUserControl.GetDataGridView()).Name;
                        DataGridViewControl dataGridViewControl = new DataGridViewControl();
                        dataGridViewControl.SelectedCells.SelectedCellList.Clear();
                        dataGridViewControl.Name = name;
                        DataGridViewControl.SelectedCellClass selectedCell = new DataGridViewControl.SelectedCellClass();
                        selectedCell.RowIndex = 0;
                        selectedCell.ColumnIndex = finding.DataGridDataTable.Columns.IndexOf(findingContent.ColumnName);
                        dataGridViewControl.SelectedCells.SelectedCellList.Add(selectedCell);
                        findingContent.DataGridViewControlDict.Add(name, dataGridViewControl);
                        name = ApplicationSpace.DistributionFinderUserControl.GetStatisticsDataGridView().Name;
                        DataGridViewControl dataGridStatsViewControl = new DataGridViewControl();
                        dataGridStatsViewControl.Name = name;
                        DataTable statisticsTable =
                            ApplicationSpace.Workspace.DistributionEngine.GenerateDistributionStatisticsTable(finding.DataGridDataTable, findingContent.ColumnName);
                        // The statistics table is generated a second time to find the Mean row.
                        // The statistics selection is saved only when exactly one such row exists.
                        DataRow[] filterRows = statisticsTable.Select(@"[Statistics] = '" + findingContent.Type + "'");
                        if (filterRows.Length == 1)
                        {
                            DataGridViewControl.SelectedCellClass selectedStatsCell = new DataGridViewControl.SelectedCellClass();
                            selectedStatsCell.RowIndex = statisticsTable.Rows.IndexOf(filterRows[0]);
                            selectedStatsCell.ColumnIndex = statisticsTable.Columns.IndexOf("Data");
                            dataGridStatsViewControl.SelectedCells.SelectedCellList.Add(selectedStatsCell);
                            findingContent.DataGridViewControlDict.Add(name, dataGridStatsViewControl);
                        }
                        finding.FindingContents.Add(findingContent.Name, findingContent);
                    }
                }
            }
        }

        /// <summary>
        /// Returns true when the last pushed content belongs to a cost-object finding. A null
        /// content, or no finding with that Id, gives false.
        /// </summary>
        public bool IsCostObjectFinding()
        {
            if (LastPushedFindingContent == null || ProjectFindings == null)
                return false;
            foreach (Finding finding in ProjectFindings)
            {
                if (LastPushedFindingContent.FindingId == finding.Id && finding.Type == GlobalDefinitions.FindingType.CostObjectFinding)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// With a current content, the TransactionalEdit state always replaces it.
        /// TransactionalFullEdit replaces it only when it is not at its defaults, and every other
        /// state returns false.
        /// </summary>
        public bool IsReplacingFinding()
        {
            if (m_findingContent == null)
                return false;
            if (ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalEdit)
                return true;
            if (ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalFullEdit && !m_findingContent.IsDefault())
                return true;
            return false;
        }

        /// <summary>
        /// Stops at the first invalid finding or content. An empty findings collection counts as
        /// valid.
        /// </summary>
        public bool AreAllFindingsAndFindingContentsValid()
        {
            foreach (Finding finding in m_projectFindings)
            {
                if (!finding.UpdateValidation.IsValid())
                    return false;
                foreach (DictionaryEntry findingContentEntry in finding.FindingContents)
                {
                    FindingContent findingContent = (FindingContent)findingContentEntry.Value;
                    if (!findingContent.UpdateValidation.IsValid())
                        return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Counts each finding at most once, whether the finding itself or any of its contents is
        /// invalid. Two findings each with two invalid contents give 2.
        /// </summary>
        public int GetNumberOfInvalidFindingsCount()
        {
            int result = 0;
            foreach (Finding finding in m_projectFindings)
            {
                if (!finding.UpdateValidation.IsValid())
                    result++;
                else
                {
                    foreach (DictionaryEntry findingContentEntry in finding.FindingContents)
                    {
                        FindingContent findingContent = (FindingContent)findingContentEntry.Value;
                        if (!findingContent.UpdateValidation.IsValid())
                        {
                            result++;
                            break;
                        }
                    }
                }
            }
            return result;
        }
        /// <summary>
        /// Nothing is written when there are no findings or no file name. The wait cursor is shown
        /// while DatabaseCreationEngine writes the findings with the given table.
        /// </summary>
        public void SaveFindingsToDatabase(string fullDatabaseFileName, DataTable dt, Findings findings)
        {
            if (findings == null || findings.Count == 0 || String.IsNullOrEmpty(fullDatabaseFileName))
                return;
            Cursor.Current = Cursors.WaitCursor;
            DatabaseCreationEngine dbEngine = new DatabaseCreationEngine(findings, fullDatabaseFileName);
            dbEngine.SaveFindingsToDatabase(dt);
            Cursor.Current = Cursors.Default;
        }

        /// <summary>
        /// Delegates for the events declared at the top of the class. The two equation events
        /// receive MyEventArgs, carrying a finding content or a trendline dictionary; the rest
        /// receive EventArgs.
        /// </summary>
        public delegate void AddFindingEquationEventHandler(object sender, MyEventArgs e);
        public delegate void AddFindingEventHandler(object sender, EventArgs e);
        public delegate void DataGridViewDataSourceChangedEventHandler(object sender, EventArgs e);
        public delegate void DependencyFinderOptionsChangedEventHandler(object sender, EventArgs e);
        public delegate void DistributionDataGridViewDataSourceChangedEventHandler(object sender, EventArgs e);
        public delegate void DitributionFinderOptionsChangedEventHandler(object sender, EventArgs e);
        public delegate void FindingAddedEventHandler(object sender, EventArgs e);
        public delegate void FindingDeletedEventHandler(object sender, EventArgs e);
        public delegate void FindingEditedEventHandler(object sender, EventArgs e);
        public delegate void FindingUpdatedEventHandler(object sender, EventArgs e);
        public delegate void ImportExcelFinishedEventHandler(object sender, EventArgs e);
        public delegate void OnRibbonBarHomeTabCalibrationGroupOptionsChangedEventHandler(object sender, EventArgs e);
        public delegate void OnRibbonBarHomeTabFindingGroupOptionsChangedEventHandler(object sender, EventArgs e);
        public delegate void OpenClickedEventHandler(object sender, EventArgs e);
        public delegate void PostAddFindingEquationEventHandler(object sender, MyEventArgs e);
        public delegate void ProjectChangedEventHandler(object sender, EventArgs e);
        public delegate void PushFindingToControlsEventHandler(object sender, EventArgs e);
        public delegate void RibbonBarHomeTabOptionsChangedEventHandler(object sender, EventArgs e);
        public delegate void RibbonBarViewTabOptionsChangedEventHandler(object sender, EventArgs e);
        public delegate void SaveClickedEventHandler(object sender, EventArgs e);
        public delegate void TreeViewCategoryDataTableChangedEventHandler(object sender, EventArgs e);
        public delegate void TreeViewFilterConditionsChangedEventHandler(object sender, EventArgs e);
        public delegate void TreeViewPropertyDataTableChangedEventHandler(object sender, EventArgs e);
        public delegate void UpdateMenuStatesEventHandler(object sender, EventArgs e);
    }
}
