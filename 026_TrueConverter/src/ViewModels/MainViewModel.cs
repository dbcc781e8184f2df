/*
 * Connects the window to the back-end jobs through events. Each command raises events so the view
 * can fill in file paths, a project or a yes/no answer on this object; the command then checks
 * what was set and stops quietly when a choice is missing. The SRR, space mission and SE core EVM
 * commands run on the calling thread, while the four TruePlanning commands hand their work to one
 * shared BackgroundWorker. SetWork swaps the handler that worker runs, progress from TpToAceit
 * flows through ReportProgress to the engine's status line, and completion restores the cursor.
 * Messages from CalmeBexGenMsg are forwarded out through DisplayMessageEvent.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.IO;
using CalmeBexApiBL;
using LanviNia;

namespace TrueConverter.ViewModels
{
    /// <summary>
    /// Carries message text from CalmeBexGenMsg out to whoever subscribes to DisplayMessageEvent.
    /// </summary>
    public class MainViewModel_DisplayMsgEventArgs : EventArgs
    {
        public string Msg { get; private set; }

        public MainViewModel_DisplayMsgEventArgs(string inMsg)
        {
            Msg = inMsg;
        }
    }

    /// <summary>
    /// Names the cursor the view should show; this class only ever sends "Wait" or "Arrow".
    /// </summary>
    public class MainViewModel_SetCursorEventArgs : EventArgs
    {
        public string CursorType { get; private set; }

        public MainViewModel_SetCursorEventArgs(string cType)
        {
            CursorType = cType;
        }
    }
    
    /// <summary>
    /// Hands the view this view model so a project dialog can write SelectedProject back before the
    /// event returns.
    /// </summary>
    public class MainViewModel_SelectProjectEventArgs : EventArgs
    {
        public MainViewModel myMV { get; private set; }

        public MainViewModel_SelectProjectEventArgs(MainViewModel inMV)
        {
            myMV = inMV;
        }
    }
    
    /// <summary>
    /// Hands the view this view model so its handler can read CurrentMessage and set YesNo before
    /// the event returns.
    /// </summary>
    public class MainViewModel_AskYesNo : EventArgs
    {
        public MainViewModel myMV { get; private set; }

        public MainViewModel_AskYesNo(MainViewModel inMV)
        {
            myMV = inMV;
        }
    }

    public class MainViewModel
    {

        /// <summary>
        /// Set by the handlers of GetTargetExcelFileEvent and GetOutputExcelFileEvent. The commands
        /// read them right after raising those events, so the handlers must set them synchronously.
        /// </summary>
        public string TargetExcelFile { get; set; }
        public string OutputExcelFile { get; set; }
        public ProjectDetails SelectedProject { get; set; }
        /// <summary>
        /// Set by the AskYesNoEvent handler. ProcessSRRData resets it to false first, so with no
        /// handler attached the single-file path is taken.
        /// </summary>
        public bool YesNo { get; set; }
        public string CurrentMessage { get; set; }
        /// <summary>
        /// Project file path set by the GetTargetTPFileEvent handler and read later by the
        /// background jobs on the worker thread.
        /// </summary>
        public string TargetTPFile { get; set; }

        /// <summary>
        /// Attribute details that AddAttribute fixes before its background job passes them to
        /// RunAddAttribute.
        /// </summary>
        public string AttrName { get; set; }
        public string AttrType { get; set; }
        public string AttrUnit { get; set; }
        public string AttrValue { get; set; }

        public event EventHandler<MainViewModel_DisplayMsgEventArgs> DisplayMessageEvent;

        public event EventHandler<EventArgs> GetTargetExcelFileEvent;
        public event EventHandler<EventArgs> GetOutputExcelFileEvent;

        public event EventHandler<MainViewModel_SetCursorEventArgs> SetCursorEvent;
        public event EventHandler<MainViewModel_SelectProjectEventArgs> SelectProjectEvent;
        public event EventHandler<MainViewModel_AskYesNo> AskYesNoEvent;
        public event EventHandler<EventArgs> GetTargetTPFileEvent;


        /// <summary>
        /// One worker shared by the four TruePlanning commands, with its job swapped by SetWork.
        /// RunWorkerAsync throws if a command starts it while an earlier job is still busy; the
        /// surrounding catch then shows the error.
        /// </summary>
        private readonly BackgroundWorker aceitWorker = new BackgroundWorker();

        /// <summary>
        /// Message source handed to back-end calls; whatever it raises reaches the view through
        /// DisplayMessage.
        /// </summary>
        private CalmeBexGenMsg myMsgGen;
        private IGuiEngine myEng;
        public string SelectedWbsElement;
        /// <summary>
        /// True once the progress and completion handlers have been attached to aceitWorker.
        /// </summary>
        private bool aceitWorkeSet;

        /// <summary>
        /// The job now attached to aceitWorker's DoWork.
        /// </summary>
        private DoWorkEventHandler aceitWork;

        /// <summary>
        /// TpToAceit of the latest background job; each job replaces it with a new instance.
        /// </summary>
        private TpToAceit tta;


        /// <summary>
        /// Subscribes to the message generator at once, so messages from any later call reach
        /// DisplayMessageEvent.
        /// </summary>
        public MainViewModel(IGuiEngine inEng)
        {
            myMsgGen = new CalmeBexGenMsg();
            myMsgGen.DisplayMessageEvent += DisplayMessage;
            myEng = inEng;
            aceitWorkeSet = false;
            
        }

        ~MainViewModel()
        {
            myMsgGen.DisplayMessageEvent -= DisplayMessage;
        }

        /// <summary>
        /// Forwards only the message text; with no subscriber the message is dropped.
        /// </summary>
        private void DisplayMessage(object sender, CalmeBexGenMsgEventArgs e)
        {
               
            if (DisplayMessageEvent != null)
            {
                DisplayMessageEvent(this, new MainViewModel_DisplayMsgEventArgs(e.Msg));
            }
        }

        public void SetCursorArrow()
        {
            if (SetCursorEvent != null)
            {
                SetCursorEvent(this, new MainViewModel_SetCursorEventArgs("Arrow"));
            }
        }

        /// <summary>
        /// Asks for an input workbook, then an output workbook, then whether to process the whole
        /// folder, returning with the arrow cursor if either path is left empty. In folder mode,
        /// each .xlsx file next to the input is written as Output_ plus its name in the output's
        /// folder. For example, input a\x.xlsx and output b\r.xlsx, with x.xlsx and y.xlsx in
        /// folder a, produce b\Output_x.xlsx and b\Output_y.xlsx.
        /// </summary>
        public void ProcessSRRData(String TPVersion)
        {
            SetCursorWait();
            // Cleared before the event so a path left from an earlier command cannot pass the
            // empty check below.
            TargetExcelFile = string.Empty;
            if (GetTargetExcelFileEvent != null)
            {
                GetTargetExcelFileEvent(this, new EventArgs());
            }

            if (string.IsNullOrEmpty(TargetExcelFile))
            {
                SetCursorArrow();
                return;
            }

            if (GetOutputExcelFileEvent != null)
            {
                GetOutputExcelFileEvent(this, new EventArgs());
            }

            if (string.IsNullOrEmpty(OutputExcelFile))
            {
                SetCursorArrow();
                return;
            }

            YesNo = false;
            if (AskYesNoEvent != null)
            {
                // CurrentMessage carries the question for the handler to show.
                CurrentMessage = "Would you like to process all files in the selected directory?";
                AskYesNoEvent(this, new MainViewModel_AskYesNo(this));
            }
            try
            {
                ISrrData srrData = new SrrDataBridge();

                if (YesNo)
                {
                    // get all xlsx files in "TargetExcelFile
                    String[] fileNames = Directory.GetFiles(Path.GetDirectoryName(TargetExcelFile));
                    foreach (var file in fileNames)
                    {
                        // The comparison is exact and case-sensitive, so files ending in .XLSX or
                        // .xls are skipped.
                        if (Path.GetExtension(file) != ".xlsx") continue;

                        var outfile = Path.GetDirectoryName(OutputExcelFile) + "\\Output_" + Path.GetFileName(file);
                        //process each one - append "Output_" to front of file name
                        srrData.GetSrrData(myMsgGen, file, outfile, TPVersion);
                    }
                }
                else
                {
                    srrData.GetSrrData(myMsgGen, TargetExcelFile, OutputExcelFile, TPVersion);
                }
            }
            catch (Exception ex)
            {
                myMsgGen.DisplayMessage(ex.ToString());
            }
            SetCursorArrow();
        }

        /// <summary>
        /// Asks for the output file, then for a project through SelectProjectEvent, whose handler
        /// is expected to set SelectedProject. The report is built only when both are present, with
        /// the wait cursor shown while it runs.
        /// </summary>
        public void ProduceSpaceMissionReport()
        {
            String logFile = string.Empty;
            try
            {

                LogFileMsg(logFile, $"Starting ProduceSpaceMissionReport");

                if (GetOutputExcelFileEvent != null)
                {
                    GetOutputExcelFileEvent(this, new EventArgs());
                }

                if (string.IsNullOrEmpty(OutputExcelFile))
                {
                    LogFileMsg(logFile, "Output file not proviced");
                    return;
                }
                

                LogFileMsg(logFile, $"Output file: {OutputExcelFile}");

                if (SelectProjectEvent != null)
                {
                    SelectProjectEvent(this, new MainViewModel_SelectProjectEventArgs(this));
                }


                if (SelectedProject == null)
                {
                    LogFileMsg(logFile, $"TP project not selected");
                    return;
                }

                LogFileMsg(logFile, $"TP project: {SelectedProject}");

                if (SetCursorEvent != null)
                {
                    SetCursorEvent(this, new MainViewModel_SetCursorEventArgs("Wait"));
                }


                // Use CalmeBexApiBL - creates an EXCEL file that contains the Space Mission Report
                ISMReport sm = new SMReport(myMsgGen);
                LogFileMsg(logFile, $"CalmeBexApiBL factory provided Space Mission object - now calling ProduceSpaceMissionReport");
                // Only the project's name and owner are passed to identify it; Cost is not used.
                sm.ProduceSpaceMissionReport(OutputExcelFile,SelectedProject.Name,SelectedProject.Owner);
                LogFileMsg(logFile, $"SpaceMissionReport complete");
               
            }
            catch (Exception ex)
            {
                myMsgGen.DisplayMessage(ex.ToString());
            }
            finally
            {
                // The finally block also runs on the early returns, so the arrow cursor is set
                // even when the wait cursor was never shown.
                if (SetCursorEvent != null)
                {
                    SetCursorEvent(this, new MainViewModel_SetCursorEventArgs("Arrow"));
                }

                LogFileMsg(logFile, $"Ending ProdcueSpaceMissionReport");
            }
        }

        /// <summary>
        /// Returns the projects ordered by the key name + owner, or null if reading the list fails.
        /// Column 0 holds the name, column 1 the cost and column 2 the owner. Two rows with the
        /// same name and owner make Add throw; the catch shows the error and the method returns
        /// null, because retList is only created after the loop.
        /// </summary>
        public List<ProjectDetails> GetProjectList()
        {
            List<ProjectDetails> retList = null;

            try
            {

                ISMReport sm = new SMReport(myMsgGen);
                DataTable dt = sm.GetProjectList();
                SortedDictionary<String, ProjectDetails> sortedList = new SortedDictionary<string, ProjectDetails>();
                foreach (DataRow dr in dt.Rows)
                {
                    var pd = new ProjectDetails();
                    pd.Name = dr[0].ToString();
                    pd.Owner = dr[2].ToString();
                    pd.Cost = dr[1].ToString();
                    string key = pd.Name + pd.Owner;
                    sortedList.Add(key, pd);
                }

                retList = new List<ProjectDetails>();
                foreach (var item in sortedList)
                {
                    retList.Add(item.Value);
                }

            }
            catch (Exception ex)
            {
                myMsgGen.DisplayMessage(ex.ToString());
            }

            return retList;
        }

        /// <summary>
        /// Asks for the input and output workbooks and stops when either is empty. Otherwise it
        /// runs the EVM processing on the calling thread with the wait cursor shown.
        /// </summary>
        public void ProcessSECoreEvM()
        {
            String logFile = string.Empty;
            
            try
            {
               
                LogFileMsg(logFile, $"Staring ProcessSECoreEvM");

                if (GetTargetExcelFileEvent != null)
                {
                    GetTargetExcelFileEvent(this, new EventArgs());
                }

                if (string.IsNullOrEmpty(TargetExcelFile))
                {
                    LogFileMsg(logFile, $"Target file not proviced");
                    return;
                }

                if (GetOutputExcelFileEvent != null)
                {
                    GetOutputExcelFileEvent(this, new EventArgs());
                }

                if (string.IsNullOrEmpty(OutputExcelFile))
                {
                    LogFileMsg(logFile, $"Output file not proviced");
                    return;
                }

                LogFileMsg(logFile, $"Output file: {OutputExcelFile}");

                if (SetCursorEvent != null)
                {
                    SetCursorEvent(this, new MainViewModel_SetCursorEventArgs("Wait"));
                }
                
                ISECoreEVM sc = new SECoreEVM();
                LogFileMsg(logFile, $"SECoreEVM object obtained");

                sc.ProcessEVMFile(TargetExcelFile, OutputExcelFile, myMsgGen);
                LogFileMsg(logFile, $"SECoreEVM processing comlete");

            }
            catch (Exception ex)
            {
                myMsgGen.DisplayMessage(ex.ToString());
            }
            finally
            {
                if (SetCursorEvent != null)
                {
                    SetCursorEvent(this, new MainViewModel_SetCursorEventArgs("Arrow"));
                }

                LogFileMsg(logFile, $"Ending ProdcueSpaceMissionReport");
            }
        }

        /// <summary>
        /// Gets a project file and a new output workbook on the calling thread, then starts
        /// GenerateAcitImportFileWork on aceitWorker and returns at once. The arrow cursor comes
        /// back in Worker_AceitExportComplete, or in the catch below if starting fails.
        /// </summary>
        public void GenerateAcitImportFile()
        {
            String logFile = string.Empty;
            try
            {
                LogFileMsg(logFile, $"GenerateAcitImportFile - Start");
                SetStatus("Getting target TruePlanning Projct file");
                TargetTPFile = string.Empty;
                if (TargetTPFile == string.Empty)
                {
                    TargetTPFile = string.Empty;
                    LogFileMsg(logFile, $"GenerateAcitImportFile - Getting target tpprj file name");
                    if (GetTargetTPFileEvent != null)
                    {
                        GetTargetTPFileEvent(this, new EventArgs());
                    }

                    if (string.IsNullOrEmpty(TargetTPFile))
                    {
                        LogFileMsg(logFile, $"GenerateAcitImportFile - no TP file selected");
                        return;
                    }
                }

                OutputExcelFile = string.Empty;
                SetStatus("Getting Excel file for results");
                if (OutputExcelFile == string.Empty)
                {
                    bool stay = true;
                    // Keeps asking until the user picks a path that does not exist yet or cancels;
                    // an existing file brings a message and another prompt.
                    while (stay)
                    {
                        OutputExcelFile = string.Empty;
                        if (GetOutputExcelFileEvent != null)
                        {
                            GetOutputExcelFileEvent(this, new EventArgs());
                        }

                        if (string.IsNullOrEmpty(OutputExcelFile))
                        {
                            LogFileMsg(logFile, $"GenerateAcitImportFile - no Excel file selected");
                            return;
                        }
                        if (File.Exists(OutputExcelFile))
                        {
                            myMsgGen.DisplayMessage("Only new Excel files can be created for now. Please select a new Excel file.");
                        }
                        else
                        {
                            stay = false;
                        }
                    }
                }
                // use the BackgroundWoker to run the process

                SetCursorWait();

                // The progress and completion handlers are attached once for all commands;
                // attaching them again would make each handler run twice per event.
                if (!aceitWorkeSet)
                {
                    aceitWorkeSet = true;
                    aceitWorker.ProgressChanged += Worker_ReportProcess;
                    aceitWorker.RunWorkerCompleted += Worker_AceitExportComplete;
                }
                // Must come before RunWorkerAsync so the worker runs this command's job and not
                // the previous one.
                SetWork(GenerateAcitImportFileWork);

                // ReportProgress in TpToAceitSetStausHandler throws unless this is true.
                aceitWorker.WorkerReportsProgress = true;
                // myEng is passed as the argument and read back from e.Argument inside the job.
                aceitWorker.RunWorkerAsync(myEng);

            }
            catch (Exception ex)
            {
                myMsgGen.DisplayMessage("Error: " + ex.ToString());
                SetCursorArrow();
            }
        }

        /// <summary>
        /// Same steps as GenerateAcitImportFile, but the job it starts calls RunProPricer.
        /// </summary>
        public void GenerateProPricerImportFile()
        {
            String logFile = string.Empty;

            try
            {
            
                LogFileMsg(logFile, $"GenerateProPricerImportFile - Start");
                SetStatus("Getting target TruePlanning Projct file");
                TargetTPFile = string.Empty;
                if (TargetTPFile == string.Empty)
                {
                    TargetTPFile = string.Empty;
                    LogFileMsg(logFile, $"GenerateProPricerImportFile - Getting target tpprj file name");
                    if (GetTargetTPFileEvent != null)
                    {
                        GetTargetTPFileEvent(this, new EventArgs());
                    }

                    if (string.IsNullOrEmpty(TargetTPFile))
                    {
                        LogFileMsg(logFile, $"GenerateProPricerImportFile - no TP file selected");
                        return;
                    }
                }

                OutputExcelFile = string.Empty;
                SetStatus("Getting Excel file for results");
                if (OutputExcelFile == string.Empty)
                {
                    bool stay = true;
                    while (stay)
                    {
                        OutputExcelFile = string.Empty;
                        if (GetOutputExcelFileEvent != null)
                        {
                            GetOutputExcelFileEvent(this, new EventArgs());
                        }

                        if (string.IsNullOrEmpty(OutputExcelFile))
                        {
                            LogFileMsg(logFile, $"GenerateProPricerImportFile - no Excel file selected");
                            return;
                        }
                        if (File.Exists(OutputExcelFile))
                        {
                            myMsgGen.DisplayMessage("Only new Excel files can be created for now. Please select a new Excel file.");
                        }
                        else
                        {
                            stay = false;
                        }
                    }
                }
                // use the BackgroundWoker to run the process

                SetCursorWait();
                
                if (!aceitWorkeSet)
                {
                    aceitWorkeSet = true;
                    aceitWorker.ProgressChanged += Worker_ReportProcess;
                    aceitWorker.RunWorkerCompleted += Worker_AceitExportComplete;
                }
                SetWork(GenerateProPricerImportFileWork);

                aceitWorker.WorkerReportsProgress = true;
                aceitWorker.RunWorkerAsync(myEng);

            }
            catch (Exception ex)
            {
                myMsgGen.DisplayMessage("Error: " + ex.ToString());
                SetCursorArrow();
            }

        }

        /// <summary>
        /// Needs only the project file. The attribute's name, type, unit and value are set here and
        /// read by AddAttributeWork on the worker thread.
        /// </summary>
        public void AddAttribute()
        {
            String logFile = string.Empty;

            try
            {

                LogFileMsg(logFile, $"AddAttribute- Start");
                SetStatus("Getting target TruePlanning Projct file");
                TargetTPFile = string.Empty;
                if (TargetTPFile == string.Empty)
                {
                    TargetTPFile = string.Empty;
                    LogFileMsg(logFile, $"AddAttribute- Getting target tpprj file name");
                    if (GetTargetTPFileEvent != null)
                    {
                        GetTargetTPFileEvent(this, new EventArgs());
                    }

                    if (string.IsNullOrEmpty(TargetTPFile))
                    {
                        LogFileMsg(logFile, $"AddAttribute- no TP file selected");
                        return;
                    }
                }

                AttrName = "CLIN";
                AttrType = "text";
                AttrUnit = "";
                AttrValue = "";
                // use the BackgroundWoker to run the process

                SetCursorWait();
                
                if (!aceitWorkeSet)
                {
                    aceitWorkeSet = true;
                    aceitWorker.ProgressChanged += Worker_ReportProcess;
                    aceitWorker.RunWorkerCompleted += Worker_AceitExportComplete;
                }
                SetWork(AddAttributeWork);

                aceitWorker.WorkerReportsProgress = true;
                aceitWorker.RunWorkerAsync(myEng);

            }
            catch (Exception ex)
            {
                myMsgGen.DisplayMessage("Error: " + ex.ToString());
                SetCursorArrow();
            }

        }

        /// <summary>
        /// Same steps as GenerateAcitImportFile. The job method has this method's name and is
        /// picked for SetWork by its DoWorkEventHandler signature.
        /// </summary>
        public void GenerateResourceLoadedReport()
        {
            String logFile = string.Empty;

            try
            {
                LogFileMsg(logFile, $"GenerateResourceLoadedReport - Start");
                SetStatus("Getting target TruePlanning Projct file");
                TargetTPFile = string.Empty;
                if (TargetTPFile == string.Empty)
                {
                    TargetTPFile = string.Empty;
                    LogFileMsg(logFile, $"GenerateResourceLoadedReport - Getting target tpprj file name");
                    if (GetTargetTPFileEvent != null)
                    {
                        GetTargetTPFileEvent(this, new EventArgs());
                    }

                    if (string.IsNullOrEmpty(TargetTPFile))
                    {
                        LogFileMsg(logFile, $"GenerateResourceLoadedReport - no TP file selected");
                        return;
                    }
                }

                OutputExcelFile = string.Empty;
                SetStatus("Getting Excel file for results");
                if (OutputExcelFile == string.Empty)
                {
                    bool stay = true;
                    while (stay)
                    {
                        OutputExcelFile = string.Empty;
                        if (GetOutputExcelFileEvent != null)
                        {
                            GetOutputExcelFileEvent(this, new EventArgs());
                        }

                        if (string.IsNullOrEmpty(OutputExcelFile))
                        {
                            LogFileMsg(logFile, $"GenerateProPricerImportFile - no Excel file selected");
                            return;
                        }
                        if (File.Exists(OutputExcelFile))
                        {
                            myMsgGen.DisplayMessage("Only new Excel files can be created for now. Please select a new Excel file.");
                        }
                        else
                        {
                            stay = false;
                        }
                    }
                }
                // use the BackgroundWoker to run the process

                SetCursorWait();
                if (!aceitWorkeSet)
                {
                    aceitWorkeSet = true;
                    aceitWorker.ProgressChanged += Worker_ReportProcess;
                    aceitWorker.RunWorkerCompleted += Worker_AceitExportComplete;
                }
                SetWork(GenerateResourceLoadedReport);

                aceitWorker.WorkerReportsProgress = true;
                aceitWorker.RunWorkerAsync(myEng);

            }
            catch (Exception ex)
            {
                myMsgGen.DisplayMessage("Error: " + ex.ToString());
                SetCursorArrow();
            }

        }

        /// <summary>
        /// Puts this command's job on aceitWorker in place of the last command's, so each button
        /// runs its own job.
        /// </summary>
        void SetWork(DoWorkEventHandler work)
        {
            // Removing a null handler, or one that is not attached, leaves the event unchanged, so
            // the first call works with aceitWork still null.
            aceitWorker.DoWork -= aceitWork;
            aceitWork = work;
            aceitWorker.DoWork += aceitWork;
        }

        void SetCursorWait()
        {
            if (SetCursorEvent != null)
            {
                SetCursorEvent(this, new MainViewModel_SetCursorEventArgs("Wait"));
            }
        }



        #region Common Methods
        /// <summary>
        /// Appends one line to logFile, creating the file if it does not exist; a null or empty
        /// path means nothing is written.
        /// </summary>
        private void LogFileMsg(String logFile, String msg)
        {
            if (string.IsNullOrEmpty(logFile)) return;
            
            using (StreamWriter w = new StreamWriter(logFile, true))
            {
                w.WriteLine(msg);
                w.Flush();
                w.Close();
            }

        }

        #endregion

        #region WBS Selection Methods
        /// <summary>
        /// Runs on the worker thread. It builds a new SensitvityData and TpToAceit for this run,
        /// routes their status messages to progress reports and runs the conversion. Errors are
        /// caught and shown here, so the worker completes without an error set.
        /// </summary>
        void GenerateAcitImportFileWork(object sender, DoWorkEventArgs e)
        {
            try
            {
                IGuiEngine inEng = e.Argument as IGuiEngine;
                ISensitivityData senData = new Engines.SensitvityData();
                tta = new TpToAceit(myMsgGen, inEng, senData);
                // Attached to a fresh TpToAceit on each run, so status messages are not repeated
                // across runs.
                tta.SetStatusEvent += TpToAceitSetStausHandler;
                tta.Run(TargetTPFile, OutputExcelFile);
            }
            catch (Exception ex)
            {
                myMsgGen.DisplayMessage("Error: " + ex.ToString());
            }
        }

        /// <summary>
        /// BackgroundWorker raises this on the thread that started the worker when that thread has
        /// a synchronization context, such as the UI thread, so the engine can update the status
        /// there.
        /// </summary>
        void Worker_ReportProcess(object sender, ProgressChangedEventArgs e)
        {
            myEng.SetStatus(e.UserState.ToString());
        }

        /// <summary>
        /// Also runs after a job caught its own error, so "Processing Complete" is shown in that
        /// case as well.
        /// </summary>
        void Worker_AceitExportComplete(object sender, RunWorkerCompletedEventArgs e)
        {
            SetCursorArrow();
            myEng.SetStatus("Processing Complete");
        }

        void SetStatus(string inMsg)
        {
            myEng.SetStatus(inMsg);
        }

        /// <summary>
        /// The percentage passed is not read; Worker_ReportProcess uses only UserState.
        /// </summary>
        void TpToAceitSetStausHandler(object sender, TpToAceit_SetStatusMsgEventArgs e)
        {
            aceitWorker.ReportProgress(1, e.Msg);
        }

        /// <summary>
        /// Worker-thread job for GenerateProPricerImportFile; it follows the same setup as
        /// GenerateAcitImportFileWork.
        /// </summary>
        void GenerateProPricerImportFileWork(object sender, DoWorkEventArgs e)
        {
            try
            {
                IGuiEngine inEng = e.Argument as IGuiEngine;
                ISensitivityData senData = new Engines.SensitvityData();
                tta = new TpToAceit(myMsgGen, inEng, senData);
                tta.SetStatusEvent += TpToAceitSetStausHandler;
                // just for ProPricer
                tta.RunProPricer(TargetTPFile, OutputExcelFile);
            }
            catch (Exception ex)
            {
                myMsgGen.DisplayMessage("Error: " + ex.ToString());
            }
        }

        /// <summary>
        /// Worker-thread job for AddAttribute, using the attribute values fixed before the worker
        /// started.
        /// </summary>
        void AddAttributeWork(object sender, DoWorkEventArgs e)
        {
            try
            {
                IGuiEngine inEng = e.Argument as IGuiEngine;
                ISensitivityData senData = new Engines.SensitvityData();
                tta = new TpToAceit(myMsgGen, inEng, senData);
                tta.SetStatusEvent += TpToAceitSetStausHandler;
                tta.RunAddAttribute(TargetTPFile, AttrName, AttrType, AttrUnit, AttrValue);
            }
            catch (Exception ex)
            {
                myMsgGen.DisplayMessage("Error: " + ex.ToString());
            }
        }

        /// <summary>
        /// Worker-thread job for GenerateResourceLoadedReport, with the same setup as the other
        /// jobs.
        /// </summary>
        void GenerateResourceLoadedReport(object sender, DoWorkEventArgs e)
        {
            try
            {
                IGuiEngine inEng = e.Argument as IGuiEngine;
                ISensitivityData senData = new Engines.SensitvityData();
                tta = new TpToAceit(myMsgGen, inEng, senData);
                tta.SetStatusEvent += TpToAceitSetStausHandler;
                tta.GenResoureLoadedReportFancy(TargetTPFile, OutputExcelFile);
            }
            catch (Exception ex)
            {
                myMsgGen.DisplayMessage("Error: " + ex.ToString());
            }
        }
        #endregion
    }

    /// <summary>
    /// One row of the project list; Cost is kept as text.
    /// </summary>
    public class ProjectDetails
    {
        public String Name { get; set; }
        public String Owner { get; set; }
        public String Cost { get; set; }
    }
}
