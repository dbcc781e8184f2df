/*
 * Main window that opens a data source, loads its data into the embedded workbook view on one
 * background worker, and then builds the report files on a second worker. Both engines share this
 * window's ReportDataSource and ReportConfiguration, so whatever a dialog or engine changes there
 * is seen by the rest. Report creation is a chain: Create may first start a data run, and that
 * run's completion handler calls CreateReportFiles, which starts the report worker only when
 * _createButtonClicked is set. The Rerun and CalculateCER flags on the configuration decide
 * whether Create re-fetches data first or builds the report straight away.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Microsoft.WindowsAPICodePack.Dialogs;
using TrueBOE.Model;
using TrueBOE.Views;
using Microsoft.Win32;
using CommonUtilities;

using Path = System.IO.Path;

namespace TrueBOE
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window
    {
        /// <summary>
        /// Set once the data worker's handlers are attached, so that repeated calls to GetData do
        /// not subscribe them again and fire every handler more than once per run.
        /// </summary>
        bool _getDataBackgroundWorkerSet = false;
        /// <summary>
        /// Same role as the flag above, but for the report worker's handlers, attached in
        /// CreateReportFiles.
        /// </summary>
        bool _generateReportBackgroundWorkerSet = false;
        /// <summary>
        /// Marks a data run that was started by Create. CreateReportFiles reads it to decide
        /// whether a finished data run goes on to report generation, and both failure and report
        /// completion reset it.
        /// </summary>
        bool _createButtonClicked = false;
        /// <summary>
        /// Both workers are created once and reused for every run, which is why their handlers are
        /// attached only once behind the flags above.
        /// </summary>
        readonly BackgroundWorker _getDataBackGroundWorker = new BackgroundWorker();
        readonly BackgroundWorker _generateReportBackGroundWorker = new BackgroundWorker();

        /// <summary>
        /// The engines get the same data source and configuration instances in the constructor, so
        /// all three objects work on shared state.
        /// </summary>
        private DataEngine _dataEngine = null;
        private ReportEngine _reportEngine = null;
        private ReportDataSource _reportDataSource = null;
        private ReportConfiguration _reportConfiguration = null;

        #region Constructors.
        public MainWindow()
        {
            this.InitializeComponent();

            // The configuration and data source must exist before the engines are built, because
            // each engine takes both of them in its constructor.
            this._reportConfiguration = new ReportConfiguration();
            this._reportDataSource = new ReportDataSource();

            this._dataEngine = new DataEngine(this._reportDataSource, this._reportConfiguration);
            this._reportEngine = new ReportEngine(this._reportDataSource, this._reportConfiguration);
        }
        #endregion

        #region Event handlers.
        private void MWindow_Loaded(object sender, RoutedEventArgs e)
        {
            // An empty or null license error message counts as a valid license; otherwise the
            // error has already been shown and the application shuts down.
            if (this.CheckLicense())
            {
                // Passing false enables controls to match the current data. Right after loading no
                // data exists yet, so only Open, the formula bar and the workbook view become
                // active.
                this.EnableDisableControls(false);
            }
            else
            {
                Application.Current.Shutdown();
            }
        }

        private void Open_Click(object sender, RoutedEventArgs e)
        {
            this.OpenButtonClicked();
        }

        private void Options_Click(object sender, RoutedEventArgs e)
        {
            this.OptionsButtonClicked();
        }

        private void WBS_Click(object sender, RoutedEventArgs e)
        {
            this.WBSButtonClicked();
        }

        private void CER_Click(object sender, RoutedEventArgs e)
        {
            this.CERButtonClicked();
        }

        private void Save_Click(object sender, RoutedEventArgs e)
        {
            this.SaveButtonClicked();
        }

        private void Create_Click(object sender, RoutedEventArgs e)
        {
            this.CreateButtonClicked();
        }

        private void ProPricer_Click(object sender, RoutedEventArgs e)
        {
            this.ProPricerButtonClicked();
        }



        private void About_Click(object sender, RoutedEventArgs e)
        {
            this.AboutButtonClicked();
        }

        private void Help_Click(object sender, RoutedEventArgs e)
        {
            this.HelpButtonClicked();
        }
        #endregion

        #region Private functinos.
        private bool CheckLicense()
        {
            if (String.IsNullOrEmpty(Model.Global.LicenseInfo.ErrorMessage))
            {
                return true;
            }
            else
            {
                MessageBox.Show(Model.Global.LicenseInfo.ErrorMessage, "Invalid License", MessageBoxButton.OK, MessageBoxImage.Error);

                return false;
            }
        }

        /// <summary>
        /// With true, every ribbon button handled here, the formula bar and the workbook view are
        /// disabled. With false, they are enabled to match the data state. Example: data is loaded,
        /// ProPricerEnableExport is false and HasMapping is true, so Create, Options, CER, Save and
        /// WBS are enabled and rbProPricer stays off.
        /// </summary>
        private void EnableDisableControls(bool disableButtons)
        {
            if (disableButtons)
            {
                this.rbOpen.IsEnabled = false;
                this.rbCreate.IsEnabled = false;
                this.rbProPricer.IsEnabled = false;
                this.rbOptions.IsEnabled = false;
                this.rbCER.IsEnabled = false;
                this.rbWBS.IsEnabled = false;
                this.rbSave.IsEnabled = false;
                this.myFormulaBar.IsEnabled = false;
                this.wbViewMain.IsEnabled = false;
            }
            else
            {
                this.rbOpen.IsEnabled = true;
                this.myFormulaBar.IsEnabled = true;
                this.wbViewMain.IsEnabled = true;
                this.wbViewMain.ContextMenu = null;

                // The null check comes first so that IsDataSourceNull is never called on a missing
                // data source.
                if ((this._reportDataSource == null) || (_reportDataSource.IsDataSourceNull()))
                {
                    this.rbCreate.IsEnabled = false;
                    this.rbOptions.IsEnabled = false;
                    this.rbProPricer.IsEnabled = false;
                    this.rbCER.IsEnabled = false;
                    this.rbWBS.IsEnabled = false;
                    this.rbSave.IsEnabled = false;
                }
                else
                {
                    this.rbCreate.IsEnabled = true;
                    this.rbOptions.IsEnabled = true;
                    if (this._reportConfiguration.UserConfiguration.Options.ProPricerEnableExport)
                    {
                        this.rbProPricer.IsEnabled = true;
                    }
                    else
                    {
                        this.rbProPricer.IsEnabled = false;
                    }
                    this.rbCER.IsEnabled = true;
                    this.rbSave.IsEnabled = true;
                    if (this._reportConfiguration.UserConfiguration.HasMapping())
                    {
                        this.rbWBS.IsEnabled = true;
                    }
                    else
                    {
                        this.rbWBS.IsEnabled = false;
                    }
                }
            }
        }

        /// <summary>
        /// Shows the data source dialog modally, and starts a data run only when it returns true.
        /// The wait cursor set here is restored later by the data worker's completion path.
        /// </summary>
        private void OpenButtonClicked()
        {
            try
            {
                DataSourceView dataSourceView = new DataSourceView(this._dataEngine, this._reportConfiguration);
                dataSourceView.Owner = this;
                dataSourceView.WindowStartupLocation = WindowStartupLocation.CenterOwner;

                bool? result = dataSourceView.ShowDialog();
                if ((result != null) && ((bool)result == true))
                {
                    this.Cursor = Cursors.Wait;

                    this.SetStatus(string.Empty);

                    // The current project file name is captured before GetData, because GetData
                    // clears the data source.
                    string previousProjectFileName = this._reportDataSource.ProjectFileName;

                    // GetData only starts the worker and returns, so the file name below is
                    // assigned while the data run is still going on in the background.
                    this.GetData();

                    // An empty name from the dialog keeps the previous project's file name.
                    if (dataSourceView.ProjectFileName != String.Empty)
                    {
                        this._reportDataSource.ProjectFileName = dataSourceView.ProjectFileName;
                    }
                    else
                    {
                        this._reportDataSource.ProjectFileName = previousProjectFileName;
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error: " + ex.ToString());
            }
        }

        private void OptionsButtonClicked()
        {
            try
            {
                OptionsView optionsView = new OptionsView(this._dataEngine);

                optionsView.Owner = this;
                optionsView.WindowStartupLocation = WindowStartupLocation.CenterOwner;

                bool? result = optionsView.ShowDialog();
                // The resource column dictionary is rebuilt only when labor or total cost is
                // shown; if both are off, the existing dictionary is left as it is.
                if ((result != null) && ((bool)result == true))
                {
                    if (this._reportConfiguration.UserConfiguration.Options.ShowLaborCost ||
                        this._reportConfiguration.UserConfiguration.Options.ShowTotalCost)
                    {
                        this._reportConfiguration.CreateReportTableResourcesColumnDict();
                    }
                }

                // Controls are refreshed whatever the dialog returned, because the options decide
                // whether rbProPricer is enabled.
                this.EnableDisableControls(false);
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error: " + ex.ToString());
            }
        }

        private void WBSButtonClicked()
        {
            try
            {
                WBSItemCERSelectionsView wbsItemCERSelectionsView = new WBSItemCERSelectionsView(this._reportEngine);

                bool? result = wbsItemCERSelectionsView.ShowDialog();
                // Setting Rerun makes the next Create fetch the data again before it builds the
                // report, and the column-to-type dictionary is rebuilt to match the new WBS
                // selections.
                if ((result != null) && ((bool)result == true))
                {
                    this._reportConfiguration.Rerun = true;
                    this._reportConfiguration.CreateMainDataColumnToDataTypeDict();
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error: " + ex.ToString());
            }
        }

        private void CERButtonClicked()
        {
            try
            {
                CERSelectionView cerSelectionView = new CERSelectionView(this._reportEngine);

                bool? result = cerSelectionView.ShowDialog();
                // After a confirmed CER selection, the next Create has to re-fetch the data, so
                // Rerun is set.
                if ((result != null) && ((bool)result == true))
                {
                    this._reportConfiguration.Rerun = true;
                    this.EnableDisableControls(false);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error: " + ex.ToString());
            }
        }

        private void SaveButtonClicked()
        {
            try
            {
                // The confirmation defaults to No, so pressing Enter does not save.
                if (MessageBox.Show(NameDefinition.PromptConfirmSaveConfiguration, NameDefinition.MessageBoxTitleSaveConfiguration, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) == MessageBoxResult.Yes)
                {
                    this.Cursor = Cursors.Wait;
                    this.EnableDisableControls(true);

                    string configurationFileName = string.Empty;

                    bool saveOk = true;

                    // When the project is not at the current version, the user must choose a
                    // save-as file. Cancelling skips the save. Otherwise an empty name is passed
                    // to SaveUserConfiguration.
                    if (!this._dataEngine.IsProjectCurrentVersion())
                    {
                        SaveFileDialog saveFileDialog = new SaveFileDialog();
                        saveFileDialog.Filter = "TruePlanning Project Files (*.tpprj)|*.tpprj";
                        saveFileDialog.Title = "Save as";

                        bool? result = saveFileDialog.ShowDialog();
                        if ((result != null) && ((bool)result == true))
                        {
                            configurationFileName = saveFileDialog.FileName;
                        }
                        else
                        {
                            saveOk = false;
                        }
                    }

                    if (saveOk)
                    {
                        this._dataEngine.SaveUserConfiguration(configurationFileName);

                        MessageBox.Show(NameDefinition.PromptSaveConfigurationFinished, NameDefinition.MessageBoxTitleSaveConfiguration, MessageBoxButton.OK, MessageBoxImage.Information);
                    }

                    // Controls and cursor are restored both here and in the catch block, so a
                    // failed save does not leave the window disabled.
                    this.EnableDisableControls(false);
                    this.Cursor = Cursors.Arrow;
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error: " + ex.ToString());
                this.EnableDisableControls(false);
                this.Cursor = Cursors.Arrow;
            }
        }

        /// <summary>
        /// Closes the displayed workbook and clears the data source, then starts the data worker
        /// and returns at once. Everything that follows a finished run happens in
        /// _getDataBackGroundWorker_RunWorkerCompleted.
        /// </summary>
        private void GetData()
        {
            this.CloseExcelWorkbook();
            this._reportDataSource.Clear();

            if (!_getDataBackgroundWorkerSet)
            {
                this._getDataBackgroundWorkerSet = true;

                this._getDataBackGroundWorker.ProgressChanged += new ProgressChangedEventHandler(this._getDataBackGroundWorker_ProgressChanged);
                this._getDataBackGroundWorker.DoWork += new DoWorkEventHandler(this._getDataBackGroundWorker_DoWork);
                this._getDataBackGroundWorker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(this._getDataBackGroundWorker_RunWorkerCompleted);
            }

            this._getDataBackGroundWorker.WorkerReportsProgress = true;
            this._getDataBackGroundWorker.RunWorkerAsync();
        }

        private void CreateButtonClicked()
        {
            try
            {
                // An empty ReportPath means no report target is chosen yet. The report completion
                // handler resets it after every report, so each Create asks again.
                if (this._reportConfiguration.ReportPath == string.Empty)
                {
                    CommonSaveFileDialog saveFileDialog = new CommonSaveFileDialog();
                    saveFileDialog.DefaultFileName = NameDefinition.BOEReportDefaultName + NameDefinition.ExtensionDOCX;
                    saveFileDialog.Title = NameDefinition.PromptSelectReportName;
                    saveFileDialog.Filters.Add(new CommonFileDialogFilter(NameDefinition.MicrosoftWordDocuments, "*" + NameDefinition.ExtensionDOCX));
                    saveFileDialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal);

                    if ((saveFileDialog.ShowDialog() == CommonFileDialogResult.Ok) && (saveFileDialog.FileName != string.Empty))
                    {
                        // The folder is split off at the last backslash. Example: for
                        // "C:\Docs\BOE.docx" the index is 7, so ReportPath becomes "C:\Docs\" and
                        // ReportName becomes "BOE". A name with no backslash, or one that ends in
                        // a backslash, is ignored.
                        int index = saveFileDialog.FileName.LastIndexOf('\\');
                        if ((index < 0) || (index == (saveFileDialog.FileName.Length - 1)))
                        {
                            return;
                        }

                        string reportName = Path.GetFileNameWithoutExtension(saveFileDialog.FileName);
                        if (string.IsNullOrWhiteSpace(reportName))
                        {
                            return;
                        }

                        this._reportConfiguration.ReportName = reportName;
                        this._reportConfiguration.ReportPath = saveFileDialog.FileName.Substring(0, index + 1);
                    }
                }

                // If the dialog was cancelled, ReportPath is still empty and nothing further
                // happens.
                if (this._reportConfiguration.ReportPath != string.Empty)
                {
                    this.Cursor = Cursors.Wait;
                    this._createButtonClicked = true;
                    this._reportConfiguration.CalculateCER = true;

                    this._reportConfiguration.CreateMainDataColumnToDataTypeDict();

                    // When Rerun is set, the data is fetched again first. The data worker's
                    // completion then calls CreateReportFiles, and because _createButtonClicked is
                    // now true, the report gets built after the refresh. The project file name is
                    // restored just as in Open.
                    if (this._reportConfiguration.Rerun)
                    {
                        string previousProjectFileName = this._reportDataSource.ProjectFileName;
                        this.GetData();
                        this._reportDataSource.ProjectFileName = previousProjectFileName;
                    }
                    else
                    {
                        this.CreateReportFiles();
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error: " + ex.ToString());
            }
        }

        /// <summary>
        /// Errors thrown by the export are caught and shown by their message only. Controls and
        /// cursor are restored whether the dialog was confirmed, cancelled or the export failed.
        /// </summary>
        private void ProPricerButtonClicked()
        {
            this.Cursor = Cursors.Wait;
            this.EnableDisableControls(true);

            CommonSaveFileDialog saveFileDialog = new CommonSaveFileDialog();
            saveFileDialog.DefaultFileName = NameDefinition.ProPricerDefaultName + NameDefinition.ExtensionTSK;
            saveFileDialog.Title = NameDefinition.PromptSelectProPricerFileName;
            saveFileDialog.Filters.Add(new CommonFileDialogFilter(NameDefinition.ProPricerImportFiles, "*" + NameDefinition.ExtensionTSK));
            saveFileDialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal);

            if ((saveFileDialog.ShowDialog() == CommonFileDialogResult.Ok) && (saveFileDialog.FileName != string.Empty))
            {
                try
                {
                    this._dataEngine.ExportProPricerFiles(saveFileDialog.FileName);

                    MessageBox.Show(NameDefinition.ProPricerImportFilesCreated, NameDefinition.ProPricerImportFilesGeneration, MessageBoxButton.OK, MessageBoxImage.Information);
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message);
                }
            }

            this.EnableDisableControls(false);
            this.Cursor = Cursors.Arrow;
        }

        private void AboutButtonClicked()
        {
            try
            {
                // About and Help open without blocking, through Show, with the main window passed
                // in.
                AboutView aboutView = new AboutView(Application.Current.MainWindow);
                aboutView.Show();
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error: " + ex.ToString());
            }
        }

        private void HelpButtonClicked()
        {
            try
            {
                HelpView helpView = new HelpView(Global.ApplicationInfo.GetHelpUrl("TrueBOE"), Application.Current.MainWindow);
                helpView.Show();
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error: " + ex.ToString());
            }
        }

        /// <summary>
        /// Called from Create and from every successful data run. Outside a Create it only restores
        /// the cursor, which ends the wait cursor that Open set.
        /// </summary>
        private void CreateReportFiles()
        {
            if (this._createButtonClicked)
            {
                if (!this._generateReportBackgroundWorkerSet)
                {
                    this._generateReportBackgroundWorkerSet = true;

                    this._generateReportBackGroundWorker.ProgressChanged += new ProgressChangedEventHandler(this._generateReportBackGroundWorker_ProgressChanged);
                    this._generateReportBackGroundWorker.DoWork += new DoWorkEventHandler(this._generateReportBackGroundWorker_DoWork);
                    this._generateReportBackGroundWorker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(this._generateReportBackGroundWorker_RunWorkerCompleted);
                }

                this._generateReportBackGroundWorker.WorkerReportsProgress = true;
                this._generateReportBackGroundWorker.RunWorkerAsync();
            }
            else
            {
                this.Cursor = Cursors.Arrow;
            }
        }

        /// <summary>
        /// The worker raises this on the UI thread, so controls can be updated directly. Clearing
        /// ReportPath and the Create flag makes the next Create prompt for a file again.
        /// </summary>
        private void _generateReportBackGroundWorker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            if (e.Error != null)
            {
                this.ReportError(e.Error.Message);
            }
            else
            {
                this.SetStatus("The report is created.");
                MessageBox.Show("The BOE report files have been created.", "Report Status", MessageBoxButton.OK, MessageBoxImage.Information);
            }

            this.EnableDisableControls(false);
            _reportConfiguration.ReportPath = string.Empty;
            _createButtonClicked = false;
            this.Cursor = Cursors.Arrow;
        }

        /// <summary>
        /// Runs on a worker thread, so control changes are marshalled with Dispatcher.Invoke, which
        /// blocks until they are done. The progress value 0 is not used; the status text travels in
        /// UserState. An exception from CreateReport arrives as e.Error in the completion handler.
        /// </summary>
        private void _generateReportBackGroundWorker_DoWork(object sender, DoWorkEventArgs e)
        {
            Application.Current.Dispatcher.Invoke((Action)(() =>
            {
                this.EnableDisableControls(true);
            }));

            this._generateReportBackGroundWorker.ReportProgress(0, "Creating report, please wait...");
            this._reportEngine.CreateReport();
        }

        private void _generateReportBackGroundWorker_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            this.SetStatus(e.UserState.ToString());
        }

        /// <summary>
        /// GetLock and ReleaseLock wrap every access to the view's workbook, and finally releases
        /// the lock even when Close throws. A new empty workbook replaces the closed one, because
        /// DisplayReportData writes into its first sheet. The view stays hidden until a data run
        /// succeeds.
        /// </summary>
        private void CloseExcelWorkbook()
        {
            this.wbViewMain.GetLock();

            try
            {
                this.wbViewMain.ActiveWorkbook.Close();
                this.wbViewMain.ActiveWorkbookSet.Workbooks.Add();

                this.wbViewMain.Visibility = Visibility.Hidden;
                this.myFormulaBar.Visibility = Visibility.Hidden;
            }
            finally
            {
                this.wbViewMain.ReleaseLock();
            }
        }

        /// <summary>
        /// The three engine steps run in this fixed order on the worker thread. DisplayReportData
        /// then moves the copying onto the UI thread. An exception from any step skips the
        /// remaining steps.
        /// </summary>
        private void _getDataBackGroundWorker_DoWork(object sender, DoWorkEventArgs e)
        {
            Application.Current.Dispatcher.Invoke((Action)(() =>
            {
                this.EnableDisableControls(true);
            }));

            this._getDataBackGroundWorker.ReportProgress(0, "Creating report data...");
            this._dataEngine.CreateReportData();

            this._getDataBackGroundWorker.ReportProgress(0, "Filling report data...");
            this._dataEngine.FillReportData();

            this._getDataBackGroundWorker.ReportProgress(0, "Displaying report data ...");
            this.DisplayReportData(this._reportDataSource.Workbook);
        }

        private void _getDataBackGroundWorker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // A failed run resets the Create flag and the cursor here, because CreateReportFiles
            // is not reached on this path.
            if (e.Error != null)
            {
                this.ReportError(e.Error.Message);
                this.EnableDisableControls(false);
                _createButtonClicked = false;
                this.Cursor = Cursors.Arrow;
            }
            else
            {
                this.wbViewMain.Visibility = Visibility.Visible;
                this.myFormulaBar.Visibility = Visibility.Visible;

                this.SetStatus("The data retrieving is completed.");
                this.EnableDisableControls(false);

                // Rerun becomes the opposite of CalculateCER. Create sets CalculateCER, so after a
                // data run started by Create, the next Create reuses the loaded data instead of
                // fetching it again.
                if (_reportConfiguration.CalculateCER)
                {
                    _reportConfiguration.Rerun = false;
                }
                else
                {
                    _reportConfiguration.Rerun = true;
                }

                this.CreateReportFiles();
            }
        }

        private void _getDataBackGroundWorker_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            this.SetStatus(e.UserState.ToString());
        }

        private void SetStatus(string inMsg)
        {
            this.statTB.Text = inMsg;
        }

        private void ReportError(string inMsg)
        {
            this.SetStatus("The program is stopped due to the error.");
            MessageBox.Show(inMsg, "TrueBOE encounted an error", MessageBoxButton.OK, MessageBoxImage.Error);
        }

        /// <summary>
        /// Copies each in-memory worksheet into the view's workbook. The first reuses the existing
        /// sheet 0, and each one after it is added. Each sheet takes the in-memory name, and the
        /// whole rows of its used range are pasted from A1. Example: if the main data sheet is the
        /// second in memory, mainDataWorksheetIndex is 1 and that sheet is selected. If no sheet
        /// has that name, the index stays -1 and no sheet is selected.
        /// </summary>
        private void DisplayReportData(SpreadsheetGear.IWorkbook workbook)
        {
            Application.Current.Dispatcher.Invoke((Action)(() =>
            {
                this.wbViewMain.GetLock();

                try
                {
                    int worksheetIndex = 0;
                    int mainDataWorksheetIndex = -1;

                    foreach (SpreadsheetGear.IWorksheet oneWorksheetInMemory in workbook.Worksheets)
                    {
                        SpreadsheetGear.IWorksheet oneWorksheetInDisplay = null;

                        if (worksheetIndex == 0)
                        {
                            oneWorksheetInDisplay = this.wbViewMain.ActiveWorkbook.Worksheets[0];
                        }
                        else
                        {
                            oneWorksheetInDisplay = this.wbViewMain.ActiveWorkbook.Worksheets.Add();
                        }

                        oneWorksheetInDisplay.Name = oneWorksheetInMemory.Name;

                        //Copy and paste the used range
                        oneWorksheetInMemory.UsedRange.EntireRow.Copy(oneWorksheetInDisplay.Cells["A1"]);

                        if (oneWorksheetInDisplay.Name == NameDefinition.WorksheetMainData)
                        {
                            mainDataWorksheetIndex = worksheetIndex;
                        }

                        worksheetIndex++;
                    }

                    if (mainDataWorksheetIndex != -1)
                    {
                        this.wbViewMain.ActiveWorkbook.Worksheets[mainDataWorksheetIndex].Select();
                    }

                    // The resource mapping sheet is shown or hidden according to whether the user
                    // configuration has a mapping.
                    Worksheets.ShowHideWorksheet(this.wbViewMain.ActiveWorkbook.Worksheets, this._reportDataSource.ResourceMappingWorksheetName, this._reportConfiguration.UserConfiguration.HasMapping());
                }
                finally
                {
                    this.wbViewMain.ReleaseLock();
                }
            }));
        }
        #endregion
    }
}
