/*
 * Hosts the ribbon main window and connects it to the view model and to the GuiEngine. The
 * constructor creates the engine, points it back at this window, then builds MainViewModel with
 * that engine. It subscribes to the view model's events, so requests for file names, yes/no
 * answers, cursors and messages come back here as dialogs. Ribbon click handlers call into the
 * view model, and the IMainWindow methods open modal dialogs and return what the user chose. Event
 * handlers hand their results back by setting view model properties such as TargetExcelFile and
 * YesNo.
 */
namespace TrueConverter
{
    using System;
    using Microsoft.Win32;
    using TrueConverter.ViewModels;
    using System.Collections.Generic;
    using System.Data;
    using System.Diagnostics;
    using System.Windows;
    using System.Windows.Controls;
    using SpreadsheetGear;
    using Microsoft.Windows.Controls.Ribbon;
    using System.Windows.Input;
    using CalmeBexApiBL;
    using LanviNia;

    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Microsoft.Windows.Controls.Ribbon.RibbonWindow, IMainWindow
    {
        private MainViewModel myMV;

        GuiEngine myEng;
        public MainWindow()
        {
            this.InitializeComponent();

            this.myEng = new GuiEngine(this);
            this.myEng.SetStatusEvent += this.SetStatusHandler;
            // Runs before the view model is built, because every dispatch method of the engine
            // uses this window.
            this.myEng.SetMainWindow(this);
            
            // The view model is given the engine already wired to this window and to the status
            // handler.
            myMV = new MainViewModel(myEng);

            // Hook up these events.
            // Most all forms are modal and should have event handlers to get file names and to display msgs
            myMV.DisplayMessageEvent += this.DisplayMessageHandler;
            this.myMV.GetTargetExcelFileEvent += this.GetTargetExcelFileHandler;
            myMV.GetOutputExcelFileEvent += this.GetOutputExcelFileHandler;
            
            this.myMV.SelectProjectEvent += this.SelectProjectHandler;
            this.myMV.SetCursorEvent += this.SetCursorHandler;
            this.myMV.AskYesNoEvent += this.AskYesNoHandler;
            myMV.GetTargetTPFileEvent += this.GetTargetTPFileHandler;

            this.StartWbsGui();
        }

        /// <summary>
        /// Called on the UI thread through GuiEngine.GetSelectedWbsName. The window and view model
        /// are linked both ways before the names are passed, and ShowDialog blocks until the dialog
        /// closes. The result is the selected name, or an empty string when the dialog was
        /// cancelled.
        /// </summary>
        public string GetWbsNames(List<string> names)
        {
            string wbsName = string.Empty;
            
            var vm = new SelectWbsViewModel();
            var win = new SelectWbs();
            win.SetVM(vm);
            vm.SetForm(win);
            vm.SetWbsNames(names);

            win.ShowDialog();

            if(!vm.IsCancled)
            {
                wbsName = vm.curSelected;
            }

            return wbsName;
        }

        #region EventHandlers

        private void Import_TPProj_Click(object sender, RoutedEventArgs e)
        {
            MessageBox.Show("Open Project Clicked");
        }

        private void View_ShowHideZeroCostActivities_Click(object sender, RoutedEventArgs e)
        {
        }

        private void DisplayProjectWindow(object sender, RoutedEventArgs e)
        {
            if (this.myMV == null) return;
        }
        private void DisplayResultsWindow(object sender, RoutedEventArgs e)
        {
            if (this.myMV == null) return;
        }
        private void DisplayMappingWindow(object sender, RoutedEventArgs e)
        {
            if (this.myMV == null) return;
        }

        private void AboutClicked(object sender, RoutedEventArgs e)
        {
        }
        private void HelpClicked(object sender, RoutedEventArgs e)
        {
        }

        private void DisplayMessage(string msg)
        {
            MessageBox.Show(msg);
        }

        /// <summary>
        /// The wait cursor is restored in finally even when processing throws. The exception is not
        /// caught here, so "Action complete" appears only on success.
        /// </summary>
        private void Export_Excel_TP2014_Click(object sender, RoutedEventArgs e)
        {
            if (this.myMV == null) return;
            
            this.Cursor = Cursors.Wait;
            try
            {
                this.myMV.ProcessSRRData("TP2014");
                MessageBox.Show("Action complete");
            }
            finally
            {
                this.Cursor = Cursors.Arrow;
            }
        }

        private void Export_Excel_TP2014SR2_Click(object sender, RoutedEventArgs e)
        {
            if (this.myMV == null) return;
            
            this.Cursor = Cursors.Wait;
            try
            {
                this.myMV.ProcessSRRData(TPBridgeIds.TP2014SR2Name);
                MessageBox.Show("Action complete");
            }
            finally
            {
                this.Cursor = Cursors.Arrow;
            }
        }

        private void Export_Excel_TP2016_Click(object sender, RoutedEventArgs e)
        {
            if (this.myMV == null) return;
            
            this.Cursor = Cursors.Wait;
            try
            {
                this.myMV.ProcessSRRData(TPBridgeIds.TP2016SR2Name);
                MessageBox.Show("Action complete");
            }
            finally
            {
                this.Cursor = Cursors.Arrow;
            }
        }

        /// <summary>
        /// Unlike the export handlers, exceptions are caught here and their full text, stack trace
        /// included, is shown; the cursor is not changed.
        /// </summary>
        private void Produce_SpaceMission_Report(object sender, RoutedEventArgs e)
        {
            if (this.myMV == null) return;

            try
            {
                myMV.ProduceSpaceMissionReport();
            }
            catch(Exception err)
            {
                MessageBox.Show(err.ToString());
            }
        }
        private void Process_SECoreEVM_Click(object sender, RoutedEventArgs e)
        {
            if (this.myMV == null) return;

            try
            {
                myMV.ProcessSECoreEvM();
            }
            catch (Exception err)
            {
                MessageBox.Show(err.ToString());
            }

        }

        private void GenAceitImportFile_Click(object sender, RoutedEventArgs e)
        {
            this.myMV.GenerateAcitImportFile();
        }
        private void GenProPricerImportFile_Click(object sender, RoutedEventArgs e)
        {
            this.myMV.GenerateProPricerImportFile();
        }
        private void AddAttribute_Click(object sender, RoutedEventArgs e)
        {
            this.myMV.AddAttribute();
        }

        private void GenerateResourceLoadedReport_Click(object sender, RoutedEventArgs e)
        {
            this.myMV.GenerateResourceLoadedReport();
        }


        #endregion

        #region Handle main VM Events

        private void DisplayMessageHandler(object sender, MainViewModel_DisplayMsgEventArgs e)
        {
            this.DisplayMessage(e.Msg);
        }

        /// <summary>
        /// Asks for an existing .xlsx file. On OK it sets the wait cursor and assigns
        /// TargetExcelFile; on cancel, TargetExcelFile is not assigned.
        /// </summary>
        private void GetTargetExcelFileHandler(object sender, EventArgs e)
        {
            // https://msdn.microsoft.com/en-us/library/microsoft.win32.openfiledialog.aspx
            OpenFileDialog dlg = new OpenFileDialog();
            dlg.FileName = string.Format("{0}.{1}", "SRRReport", "xlsx"); // just some default
            dlg.DefaultExt = string.Format(".{0}", "xlsx"); // Default file extension
            dlg.Filter = string.Format("{0} |*.{1}|All Files (*.*)|*.*", "Excel", "xlsx"); // Filter files by extension
            // Makes the dialog refuse names of files that do not exist.
            dlg.CheckFileExists = true;

            // Processing open file dialog box
            // Set filter for file extension and default file extension 
            // Show open file dialog box
            Nullable<bool> result = dlg.ShowDialog();

            if (result == true)
            {
                // Open document
                this.Cursor = Cursors.Wait;

                // this will cause file to be opened
                this.myMV.TargetExcelFile = dlg.FileName;
            }
        }

        /// <summary>
        /// Asks where to write the output. OverwritePrompt and CreatePrompt are off, so an existing
        /// file can be chosen without a warning.
        /// </summary>
        private void GetOutputExcelFileHandler(object sender, EventArgs e)
        {
            SaveFileDialog dlg = new SaveFileDialog();
            string sOutputFile = string.Empty;
            dlg.FileName = string.Format("{0}.{1}", "Output", "xlsx"); // just some default
            dlg.DefaultExt = string.Format(".{0}", "xlsx"); // Default file extension
            dlg.Filter = string.Format("{0} |*.{1}|All Files (*.*)|*.*", "Excel", "xlsx"); // Filter files by extension
            dlg.CreatePrompt = false;
            dlg.OverwritePrompt = false;

            // Processing open file dialog box
            // Set filter for file extension and default file extension 
            // Show open file dialog box
            Nullable<bool> result = dlg.ShowDialog();

            // Process open file dialog box results 
            if (result == true)
            {
                // Errors raised while the view model takes the file name are shown as text rather
                // than passed on.
                try
                {
                    // Open document
                    this.Cursor = Cursors.Wait;

                    sOutputFile = dlg.FileName;

                    // this will cause file to be opened
                    this.myMV.OutputExcelFile = sOutputFile;

                    this.Cursor = Cursors.Arrow;
                }
                catch (Exception err)
                {
                    this.DisplayMessage(err.ToString());
                }
            }
        }

        /// <summary>
        /// Only the exact strings Wait and Arrow change the cursor; any other value is ignored.
        /// </summary>
        private void SetCursorHandler(object sender, MainViewModel_SetCursorEventArgs e)
        {
            if(e.CursorType == "Wait")
            {
                this.Cursor = Cursors.Wait;
            }
            else
            {
                if(e.CursorType == "Arrow")
                {
                    this.Cursor = Cursors.Arrow;
                }
            }
        }

        /// <summary>
        /// The dialog's DataContext is a SelectProjectViewModel built around this window's view
        /// model, which SelectProject's handlers cast back to read and clear the selection.
        /// ShowDialog blocks until the dialog closes.
        /// </summary>
        private void SelectProjectHandler(object sender, MainViewModel_SelectProjectEventArgs e)
        {
            var vm = new SelectProjectViewModel(this.myMV);
            var win = new SelectProject(e.myMV);
            win.DataContext = vm;
            win.ShowDialog();
        }

        /// <summary>
        /// The prompt text comes from the view model's CurrentMessage, and the answer goes back
        /// into its YesNo property; any result other than Yes stores false.
        /// </summary>
        private void AskYesNoHandler(object sender, MainViewModel_AskYesNo e)
        {
            if(MessageBox.Show(this.myMV.CurrentMessage, "Question", MessageBoxButton.YesNo) == MessageBoxResult.Yes)
            {
                this.myMV.YesNo = true;
            }
            else
            {
                this.myMV.YesNo = false;
            }
        }

        private void GetTargetTPFileHandler(object sender, EventArgs e)
        {
            // https://msdn.microsoft.com/en-us/library/microsoft.win32.openfiledialog.aspx
            OpenFileDialog dlg = new OpenFileDialog();
            dlg.FileName = string.Format("{0}.{1}", "Untitled", "tpprj"); // just some default
            dlg.DefaultExt = string.Format(".{0}", "tpprj"); // Default file extension
            dlg.Filter = string.Format("{0} |*.{1}|All Files (*.*)|*.*", "TruePlanning", "tpprj"); // Filter files by extension
            dlg.CheckFileExists = true;

            // Processing open file dialog box
            // Set filter for file extension and default file extension 
            // Show open file dialog box
            Nullable<bool> result = dlg.ShowDialog();

            if (result == true)
            {
                // Open document
                this.Cursor = Cursors.Wait;

                // this will cause file to be opened
                this.myMV.TargetTPFile = dlg.FileName;
            }
        }

        #endregion

        #region Handle GuiEngin Events
        /// <summary>
        /// Runs on the UI thread, because GuiEngine.SetStatus raises the event through the
        /// Dispatcher.
        /// </summary>
        private void SetStatusHandler( object sender, IGuiEngine_SetStatus e)
        {
            this.statTB.Text = e.Msg;
        }
        #endregion

        #region IMainWindow methods
        /// <summary>
        /// Writes statTB directly, so it has to run on the UI thread, unlike GuiEngine.SetStatus,
        /// which marshals.
        /// </summary>
        public void SetStatus(string inMsg)
        {
            this.statTB.Text = inMsg;
        }

        /// <summary>
        /// Same steps and result as GetWbsNames: an empty string when cancelled, otherwise the
        /// selected name.
        /// </summary>
        public string GetWbsName(List<string> names)
        {
            string wbsName = string.Empty;

            var vm = new SelectWbsViewModel();
            var win = new SelectWbs();
            win.SetVM(vm);
            vm.SetForm(win);
            vm.SetWbsNames(names);

            win.ShowDialog();

            if (!vm.IsCancled)
            {
                wbsName = vm.curSelected;
            }

            return wbsName;
        }

        /// <summary>
        /// Loads the rows into an AceitIdGen window before showing it modally. If the user closes
        /// without OK, it returns null. Otherwise it returns the grid read back by GetData, which
        /// may differ from inT after Update was pressed and whose cells are formatted text.
        /// </summary>
        public Tuple<object[,], int, int> GetUpdatedUniqueIds(Tuple<object[,], int, int> inT)
        {
            AceitIdGen win = new AceitIdGen();

            win.SetDataInGrid(inT.Item1, inT.Item2, inT.Item3);

            win.ShowDialog();

            Tuple<object[,], int, int> tout = null;
            if(!win.IsCancled)
            {
                tout = win.GetData();
            }
            return tout;
        }
        public void DisplayMsg(string msg)
        {
            this.DisplayMessage(msg);
        }
        #endregion

            #region Gui internal methods
        private void StartWbsGui()
        {
        }
        #endregion
   }
}
