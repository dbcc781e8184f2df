/*
 * Manages a project search-and-report workflow between a GUI engine and a SQLite-backed store of
 * parsed project files. It searches the store, imports files (one file or a folder tree), shows
 * file statistics, and writes findings workbooks and phase charts for the projects the user has
 * checked. The search keeps its raw results in mySrList and its list items in findingsProjects,
 * and later calls read both, so SearchForFiles must run before any findings, chart or open step.
 * Long imports and findings builds run on one shared BackgroundWorker, and the fields set just
 * before starting it are how each job learns its inputs.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

using TrueViewerDomain;
using TrueViewerViewModels.Interfaces;

using TrueViewerLib;

using System.Data;
using System.Diagnostics;

namespace TrueViewerViewModels
{
    public class MainViewModel
    {
        /// <summary>
        /// Single worker shared by every background job; each start method attaches its own DoWork
        /// and RunWorkerCompleted handlers, and the matching completion handler detaches them, so
        /// only one job can be set up and run at a time.
        /// </summary>
        readonly BackgroundWorker worker = new BackgroundWorker();

        /// <summary>
        /// Raw hits from the last full-text search (or an empty list after SetupMainVM); their
        /// ProjectPath and Order values drive row highlighting when files are opened or findings
        /// are built.
        /// </summary>
        List<SearchResults> mySrList; //from a search

        /// <summary>
        /// The only route to the GUI for messages, status and launching windows; the private
        /// message helpers skip a null engine, but most public methods and the completion handlers
        /// call it directly.
        /// </summary>
        IGuiEngine myEng = null; // interface Pattern
        /// <summary>
        /// The deduplicated project list from the last search, null if the search failed; its
        /// IsChecked flags pick which projects the findings and chart steps use.
        /// </summary>
        List<ProjectSelectionListItemViewModel> findingsProjects;
        /// <summary>
        /// Inputs for the background jobs, written by the start methods just before RunWorkerAsync
        /// and read by the DoWork handlers on the worker thread.
        /// </summary>
        string curFolderPathForBulkImport;
        string curFilePath;
        string templateFindingsFilePath;
        bool usePBSSearchCritera;
        /// <summary>
        /// Full path to the Excel executable, filled by SetExcelPath through SetupMainVM and used
        /// to open the chart file after it is written.
        /// </summary>
        string ExcelPath;

        /// <summary>
        /// raised to invoke enable/diaable buttons
        /// </summary>
        public EventHandler<MainViewModelEnableButtonsEventArgs> EnableFileGenButtonsEvent;

        /// <summary>
        /// constructor
        /// </summary>
        public MainViewModel(IGuiEngine inEng)
        {
            this.myEng = inEng;
        }



        // prefer not to throw exceptions out of this because the gui will not know what they mean
        // program flow will be explicit if all functions return int/bool codes that gui can use

        /// <summary>
        /// search for files based on search criteria
        /// </summary>
        /// <param name="sVal">a search string</param>
        /// <returns>the list of projects found, for display in the gui</returns>
        public List<ProjectSelectionListItemViewModel> SearchForFiles(string sVal)
        {
           
            // A new search discards the previous selection, so the file-generation buttons are
            // turned off until an item is checked again.
            if (this.EnableFileGenButtonsEvent != null)
            {
                this.EnableFileGenButtonsEvent(this, new MainViewModelEnableButtonsEventArgs(false));
            }

            // Cleared first so a failed search returns null and leaves nothing from the previous
            // search selectable.
            this.findingsProjects = null;
            try
            {
                IDatabase db = new SLDatabase();
                // The single search string is passed as a one-element list; the store splits it on
                // white space itself.
                this.mySrList = db.FTSearchDB(new List<string>() { sVal });// FTSearchDB uses white space as a delimiter


                // create list view items for display in gui window
                SortedDictionary<string, ProjectSelectionListItemViewModel> myProjSelDict = new SortedDictionary<string, ProjectSelectionListItemViewModel>();
                for (int i = 0; i < this.mySrList.Count(); i ++)
                {
                    // Name and version are joined into one key, so several hits in the same
                    // project version collapse into one list item, e.g. "Plant" + "2016" gives key
                    // "Plant2016".
                    string key = this.mySrList[i].ProjectName + this.mySrList[i].ProjectVersion;

                    if (!myProjSelDict.ContainsKey(key))
                    {
                        ProjectSelectionListItemViewModel crProjSelItm = new ProjectSelectionListItemViewModel();
                        crProjSelItm.SetProjectName(this.mySrList[i].ProjectName);
                        string tmpVersion = this.mySrList[i].ProjectVersion;
                        tmpVersion += " ";
                        // The shown version gets a type label: a ".tpprt" hit with version "2016"
                        // reads "2016 Template", and any other extension reads "2016 Project ".
                        if (this.mySrList[i].ProjectExtension == ".tpprt")
                        {
                            tmpVersion += "Template";
                        }
                        else
                        {
                            tmpVersion += "Project ";
                        }
                        crProjSelItm.SetVersion(tmpVersion);
                        crProjSelItm.SetExtensiono(this.mySrList[i].ProjectExtension);
                        // Each item reports check changes back here, so the button state can be
                        // recomputed from the whole list.
                        crProjSelItm.ProjectSelectionListItemCheckedEvent += HandleProjectSelectionListItmeCheckedEvent;
                        myProjSelDict.Add(key, crProjSelItm);
                    }
                }
                // SortedDictionary yields its values ordered by the joined name+version key, which
                // gives the list its display order.
                this.findingsProjects = myProjSelDict.Values.ToList();
            }
            catch (Exception e)
            {
                // Errors go to the user as a message box rather than an exception, and the method
                // then returns null.
                SendMsg(e.ToString());
            }

            // Returns the same list object stored in findingsProjects, so checks made on these
            // items in the GUI are what the findings and chart steps later read.
            return this.findingsProjects;
        }



        public void FileDataDisplay()
        {
            // Unlike the other methods, this one throws, because the only output is the window the
            // engine opens.
            if (this.myEng == null)
            {
                throw new Exception("Cannot Display file data, GuiEngine not set");
            }

            IDatabase db = new SLDatabase();
            // Each stats entry is expected as a ';'-separated "version;extension;count" string.
            List<string> myDBStats = db.GetDBStats();

         
            //create a datatable based on file data stats

            DataTable dt = new DataTable();
            dt.Columns.Add(new DataColumn("Version", typeof(string)));
            dt.Columns.Add(new DataColumn("Extension", typeof(string)));
            dt.Columns.Add(new DataColumn("Count", typeof(string)));

            double TotCount = 0.0;
            foreach (string st in myDBStats)
            {
                // An entry with fewer than three parts throws IndexOutOfRangeException here, since
                // no length check is done.
                string[] splt = st.Split(';');
                DataRow dr2 = dt.NewRow();
                dr2["Version"] = splt[0];
                dr2["Extension"] = splt[1];
                dr2["Count"] = splt[2];
                dt.Rows.Add(dr2);

                double tmpCount = 0;
                // A count that does not parse as a number adds 0 to the total, while its raw text
                // is still shown in its own row.
                if (!Double.TryParse(splt[2], out tmpCount))
                {
                    tmpCount = 0;                    
                }
                TotCount += tmpCount;
            }

            // Appends a summary row; for stats "2016;.tpprj;5" and "2016;.tpprt;3" it reads All /
            // All / 8.
            DataRow dr = dt.NewRow();
            dr["Version"] = "All";
            dr["Extension"] = "All";
            dr["Count"] = TotCount.ToString();
            dt.Rows.Add(dr);




            // All columns are strings, so the total is shown in its ToString form, e.g. "8".
            this.myEng.LaunchFileStats(dt);
        }



        /// <summary>
        /// this is a response to the a file being selected in the find files listbox
        /// it will tell the database that we are interested so it can prepare the files for presenation
        /// </summary>
        public void FileSelectedInListBox(string fileName)
        {
            //this process should take the full list and narrow it down to a list that is the files (including Path)
            // that was clicked on

            IDatabase db = new SLDatabase();
            // Every stored location of the clicked file name is returned, so one click can open
            // several copies from different folders.
            List<DirFileElement> fileListForFileName = db.GetPaths(fileName);

            // create a list of files to send
            List<string> stringListForFileOpen = new List<string>();
            List<List<int>> highlightListPerFile = new List<List<int>>();
            foreach(DirFileElement e in fileListForFileName)
            {
                // Search results store ProjectPath without the extension, so matching uses
                // path+name only, while the open list gets the full name; e.g. Path "D", FileName
                // "a", Extension ".tpprj" opens "D\a.tpprj" and matches hits whose ProjectPath is
                // "D\a".
                string tmpFileAndPath = e.Path + "\\" + e.FileName;
                string tmpStr = e.Path + "\\" + e.FileName + e.Extension;
                stringListForFileOpen.Add(tmpStr);
               

                // now add a list of integers telling what row to highlight for this file
                List<int> tmpRowForFileList = new List<int>();
                foreach (SearchResults sr in this.mySrList)
                {
                    if (tmpFileAndPath == sr.ProjectPath)
                    {
                        tmpRowForFileList.Add(sr.Order);
                    }
                }
                highlightListPerFile.Add(tmpRowForFileList);
            }
            // The two lists are parallel: entry i of highlightListPerFile holds the search-result
            // Order values to highlight in file i, and it is empty when no hit matched.
            this.myEng.OpenProject(stringListForFileOpen, highlightListPerFile);

        }




        /// <summary>
        /// clear the database
        /// </summary>
        public void ClearDatabase()
        {
           
            try
            {
                // Clearing is bracketed by log lines, so the log shows whether the clear finished.
                LogMsg("About to clear database");
                IDatabase db = new SLDatabase();
                db.ClearDatabase();
                LogMsg("Database cleared");
            }
            catch (Exception e)
            {
                LogMsg(string.Format("ClearDatabase Error: {0}", e.ToString()));
                // Failures are both logged and shown to the user; the method itself never throws.
                SendMsg(e.ToString());
            }
        }


        /// <summary>
        /// dump the database to a file
        /// </summary>
        public void DumpDatabase(string fileName)
        {

            try
            {
                IDatabase db = new SLDatabase();
                // Any failure writing the dump is only shown as a message, so callers cannot tell
                // from a return value whether the file was written.
                db.DumpDatabase(fileName);
            }
            catch (Exception e)
            {
                this.SendMsg(e.ToString());
            }
        }


        public void ConfigureEnvironment()
        {
            TP2016_2 tp = new TP2016_2();
            // Setup is done entirely by the bridge object; exceptions from it are not caught here.
            tp.ConfigureEnvironment();
        }


        public bool IsLicensed()
        {
            TP2016_2 tp = new TP2016_2();
            bool retVal = tp.IsLicensed();
            // Besides returning false, the user is told why, so callers only need to stop.
            if (!retVal)
            {
                SendMsg("License not found.\nPlease ensure TrueExplorer is licensed.");
            }
            return retVal;
        }

        /// <summary>
        /// gets files from directory
        /// </summary>
        public void GetFilesFromDirectoriesRecursive(string path, ref List<string> filesFound)
        {
           
            string[] fileList = null;
            try
            {
                // An unreadable folder is logged and skipped, so one inaccessible subfolder does
                // not abort a bulk scan.
                fileList = Directory.GetFiles(path);
            }
            catch (Exception e)
            {
                // don't error out, just don't enter that directory
                this.LogMsg(string.Format("Cannot access path: {0} -- {1}", path, e.Message));
                return;
            }


            // Kept as a guard even though Directory.GetFiles returns an array on success; reaching
            // here with null just ends this folder.
            if (fileList == null)
            {
                return;
            }

            for (int i = 0; i < fileList.Length; i ++)
            {
                string fileName = fileList[i];
                // Directory.GetFiles already returns names prefixed with the searched folder, and
                // Path.Combine returns its second argument unchanged when that argument is rooted.
                string myPath = Path.Combine(path, fileName);

                string myExt = Path.GetExtension(myPath);
                // Matches any extension containing "tpprj" or "tpprt", i.e. project and template
                // files.
                if (myExt.Contains("tpprj") || myExt.Contains("tpprt"))
                {
                    filesFound.Add(myPath);
                }
            }

            // Listing subfolders is outside the try, so a failure here propagates to the caller;
            // in a bulk import it reaches the completion handler as e.Error.
            string[] dirArray = Directory.GetDirectories(path);
            for (int i = 0; i < dirArray.Length; i ++)
            {
                this.GetFilesFromDirectoriesRecursive(dirArray[i], ref filesFound);
            }            
        }





        public void BulkImport(string folderPath)
        {
            // The folder is passed through a field because the DoWork handler reads it on the
            // worker thread.
            this.curFolderPathForBulkImport = folderPath;

            // ProgressChanged is attached on each start, just like the job handlers, but no
            // completion handler removes it.
            this.worker.ProgressChanged += new ProgressChangedEventHandler(this.worker_ReportProcess);
            this.worker.DoWork += new DoWorkEventHandler(this.worker_BulkImport);
            this.worker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(this.worker_BulkImportComplete);
            this.worker.WorkerReportsProgress = true;
            // The engine is passed as the worker argument; RunWorkerAsync throws
            // InvalidOperationException if another job is still running.
            this.worker.RunWorkerAsync(this.myEng);            
        }

        public void SingleImport(string filePath)
        {
            // Shares curFilePath with the findings builds, which is safe only because one job runs
            // at a time.
            this.curFilePath = filePath;

            this.worker.ProgressChanged += new ProgressChangedEventHandler(this.worker_ReportProcess);
            this.worker.DoWork += new DoWorkEventHandler(this.worker_SingleFileImport);
            this.worker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(this.worker_SingleFileImportComplete);
            this.worker.WorkerReportsProgress = true;
            this.worker.RunWorkerAsync(this.myEng);
        }



        public void BuildFindingsFile(string fileName, bool inUsePBSSearchCritera)
        {
            this.curFilePath = fileName;
            // The PBS flag decides whether search-hit rows are marked for highlighting in the
            // generated findings.
            this.usePBSSearchCritera = inUsePBSSearchCritera;

            this.worker.ProgressChanged += new ProgressChangedEventHandler(this.worker_ReportProcess);
            this.worker.DoWork += new DoWorkEventHandler(this.worker_BuildFindingsFile);
            this.worker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(this.worker_BuildFindingsFileComplete);
            this.worker.WorkerReportsProgress = true;
            this.worker.RunWorkerAsync(this.myEng);
        }


        public void BuildFindingsFileFromTemplate(string templateFileName, string fileName, bool inUsePBSSearchCritera)
        {
            this.curFilePath = fileName;
            // The template path is stored separately because curFilePath holds the output file
            // name.
            this.templateFindingsFilePath = templateFileName;
            this.usePBSSearchCritera = inUsePBSSearchCritera;

            this.worker.ProgressChanged += new ProgressChangedEventHandler(this.worker_ReportProcess);
            this.worker.DoWork += new DoWorkEventHandler(this.worker_BuildFindingsFileFromTemplate);
            this.worker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(this.worker_BuildFindingsFileCompleteFromTemplate);
            this.worker.WorkerReportsProgress = true;
            this.worker.RunWorkerAsync(this.myEng);
        }



        public void CreatePhaseChart(string fileName)
        {           
            try
            {
                // this function will pull data from the selected items in the findings list
                // create two graphs one is a cost graph and one is the labor requirements

                IDatabase db = new SLDatabase();
                List<DirFileElement> fileListFromDetectedProjects = new List<DirFileElement>();


                // Runs synchronously on the caller's thread and needs a prior successful search,
                // since findingsProjects is read directly here.
                foreach (ProjectSelectionListItemViewModel itm in this.findingsProjects)
                {
                   if (itm.IsChecked)
                   {
                       // Except drops locations already collected, judged by DirFileElement's
                       // equality, so a project path found through two checked items is charted
                       // once; the query is deferred and evaluated again by Count and by AddRange.
                       IEnumerable<DirFileElement> tmpList = db.GetPaths(itm.ProjectName).Except(fileListFromDetectedProjects);                       
                       if (tmpList.Count() > 0)
                       {
                           fileListFromDetectedProjects.AddRange(tmpList);
                       }
                   }
                }

                // now we have our list of projects
                ITPBridge myTPBridge;
                myTPBridge = new TP2016_2();
                myTPBridge.LogMsgEvent += TP2016LogMsgHandler;

                // gets excelObj based on current wbp
                ExcelData tmpEDCompleteSet = myTPBridge.GetProjectECandLR(fileListFromDetectedProjects);
                ExcelData tmpEDCost = new ExcelData();
                tmpEDCost.FillFromExcelData(tmpEDCompleteSet);
                // Each chart gets its own ExcelData filled from the same complete set, and a
                // different pair of column indexes (name and value) is kept in each.
                tmpEDCost.RemoveUnusedColumns(new List<int>() { 0, 1 });

                ExcelData tmpEDLaborRequirements = new ExcelData();
                tmpEDLaborRequirements.FillFromExcelData(tmpEDCompleteSet);
                tmpEDLaborRequirements.RemoveUnusedColumns(new List<int>() { 0, 2 });


                ExcelAccess ea = new ExcelAccess();
                ea.CreateGraph(fileName, tmpEDCost, tmpEDLaborRequirements, "Cost by Project", "Labor Requirement by Project");
                this.myEng.LogMsg(string.Format("File: {0} has been created.", fileName));
                // ExcelPath is only set by SetupMainVM, so that must have run before a chart can
                // be opened in Excel.
                Process.Start(ExcelPath, fileName);
            }
            catch (Exception e)
            {
                this.myEng.LogMsg(string.Format("Error occured creating file: {0}: Error: {1}", fileName, e.ToString()));
                // The error is logged through the engine and then rethrown, so the caller must
                // handle it.
                throw;
            }
        }


        // this is a busywork function to setup an initial MainViewModel
        public void SetupMainVM()
        {
            // An empty result list lets file-open and highlight loops run before any search has
            // been made.
            this.mySrList = new List<SearchResults>();
            // Starts and quits a hidden Excel instance; it throws if Excel is not registered, so
            // SetupMainVM fails without Excel.
            this.SetExcelPath();


        }
        private void SingleFileImport(string tpprjFileName)
        {
            try
            {
                TPProject myProj = new TPProject();
                myProj.TPLogMsgEvent += TPLogMsgHandler;

                // Returns null when nothing was parsed, in which case nothing is stored for this
                // file.
                PbsElementList myList = myProj.GetPbsFromTpprj(tpprjFileName);

                // Each element's tags are filled from its note before cleanup, so cleanup sees the
                // tags already extracted.
                if (myList != null)
                {                    
                    // clean up all PbsElements aka Notes
                    foreach (PbsElement pbs in myList.eleList)
                    {
                        pbs.FillTagsFromNotes();
                        pbs.CleanUpForDB();
                    }


                    // fix the first note in the project... its like attribute data and should be added to the project and not the full note
                    // if the current note is empty, we can assume that this is proper attribute data
                    if (myList.eleList.Count() > 0)
                    {
                        // The first element carries project-level data, so the file path is
                        // appended to its note (or becomes the note when empty), which makes the
                        // file path searchable.
                        PbsElement pbs = myList.eleList.First();
                        if (pbs != null)
                        {
                            if (pbs.Note != null && pbs.Note.Count() > 0)
                            {
                                // add this to the current note and see how it goes
                                myList.eleList.First().Note = myList.eleList.First().Note + " " + tpprjFileName;
                            }
                            else
                            {
                                // if the note is empty, simply set it as only the filename
                                myList.eleList.First().Note = tpprjFileName;
                            }
                        }
                    }


                    // add the project to the database
                    myProj.Path = Path.GetDirectoryName(tpprjFileName);
                    // Name, folder and extension come from the path, e.g. "D\a.tpprj" gives Path
                    // "D", Name "a" and Extension ".tpprj"; the extension keeps its leading dot,
                    // which the ".tpprt" test in SearchForFiles relies on.
                    myProj.Name = Path.GetFileNameWithoutExtension(tpprjFileName);
                    myProj.Extension = Path.GetExtension(tpprjFileName);
                    // An empty element list throws here; the catch below logs that as a failed
                    // parse.
                    myProj.Version = myList.eleList[0].Version;
                    myProj.lastMod = 1;

                    IDatabase db = new SLDatabase();
                    // Each imported file is written with its own database object, so files already
                    // imported stay stored if a later one fails.
                    db.AddProject(myProj, myList);
                }
            }
            catch (Exception e)
            {               
                string msg = string.Format("Failed to parse: {0} - {1}", tpprjFileName, e.ToString());
                // Failures are only logged, so a bulk import goes on with the next file and the
                // job still ends without e.Error.
                LogMsg(msg);
            }
        }




        // log msgs
        private void SendMsg(string msg)
        {
            // SendMsg and DisplayMsg both show a message to the user; LogMsg writes only to the
            // engine's log, and all three drop the text when no engine is set.
            if (this.myEng != null)
            {
                this.myEng.DisplayMsg(msg);
            }
        }

        private void LogMsg(string msg)
        {
            if (this.myEng != null)
            {
                this.myEng.LogMsg(msg);
            }
        }

        private void DisplayMsg(string msg)
        {
            if (this.myEng != null)
            {
                this.myEng.DisplayMsg(msg);
            }
        }



        // EVENTS
        void worker_SingleFileImport(object sender, DoWorkEventArgs e)
        {
            // Runs on the worker thread; an empty path ends the job at once, and the completion
            // handler still reports success.
            if (string.IsNullOrEmpty(this.curFilePath))
            {
                return;
            }
            IGuiEngine gui = e.Argument as IGuiEngine;

            string tmpMsg = string.Format("Processing : {0}", this.curFilePath);
            // Progress 0 with the file name as UserState; worker_ReportProcess shows only the
            // text.
            this.worker.ReportProgress(0, tmpMsg);
            this.SingleFileImport(this.curFilePath);
        }


        void worker_SingleFileImportComplete(object sender, RunWorkerCompletedEventArgs e)
        {
            // Reports completion without checking e.Error; SingleFileImport catches its own
            // errors, so per-file failures show only in the log.
            this.myEng.SetTaskComplete(true, "File Import complete");
            this.myEng.SetStatusMsg("File Import complete");
            
            // deregister these so that we don't get duplications of call
            this.worker.DoWork -= new DoWorkEventHandler(this.worker_SingleFileImport);
            // Removing a new delegate for the same method detaches the one added at start, so the
            // next job does not run this import again.
            this.worker.RunWorkerCompleted -= new RunWorkerCompletedEventHandler(this.worker_SingleFileImportComplete);
        }

        void worker_BulkImport(object sender, DoWorkEventArgs e)
        {
            if (string.IsNullOrEmpty(this.curFolderPathForBulkImport))
            {
                return;
            }
            IGuiEngine gui = e.Argument as IGuiEngine;
                   
            
            // verify directory
            if (!Directory.Exists(this.curFolderPathForBulkImport))
            {
                // Thrown on the worker thread, the exception ends the job and reaches
                // worker_BulkImportComplete as e.Error.
                throw new Exception(string.Format("{0} was not found. Cannot import file from this directory.", this.curFolderPathForBulkImport));
            }


            // get files from the directories
            List<string> fileList = new List<string>();
            // The whole tree is scanned before importing, so the total for progress is known in
            // advance.
            this.GetFilesFromDirectoriesRecursive(this.curFolderPathForBulkImport, ref fileList);

            int total = fileList.Count();
            int counter = 1;

            foreach (string fileName in fileList)
            {

                string tmpMsg = string.Format("{0}/{1} : {2}", counter, total, fileName);
                // Percent done, rounded to two decimals before scaling: file 1 of 3 gives 0.33 →
                // 33, file 3 of 3 gives 100; an empty list never enters the loop, so no division
                // by zero occurs.
                int tmpCalc = Convert.ToInt32(Math.Round((double)counter / total, 2) * 100);
                worker.ReportProgress(tmpCalc, tmpMsg);
                
                this.SingleFileImport(fileName);

                counter++;               
            }
        }
        void worker_BulkImportComplete(object sender, RunWorkerCompletedEventArgs e)
        {            
            // Errors thrown from worker_BulkImport arrive here rather than in the GUI, and are
            // both logged and shown as the task result.
            if (e.Error != null)
            {
                this.myEng.LogMsg(string.Format("Error in Bulk Import: {0}", e.Error.ToString()));
                this.myEng.SetTaskComplete(true, string.Format("Error in Bulk Import: {0}", e.Error.ToString()));
            }
            else
            {
                this.myEng.SetTaskComplete(true, "Bulk Import Complete");
                this.myEng.SetStatusMsg("Bulk File Import complete");
            }

            // deregister these so that we don't get duplications of call
            this.worker.DoWork -= new DoWorkEventHandler(this.worker_BulkImport);
            this.worker.RunWorkerCompleted -= new RunWorkerCompletedEventHandler(this.worker_BulkImportComplete);
        }



        private void worker_ReportProcess(object sender, ProgressChangedEventArgs e)
        {
            string myStr = e.UserState as string;
            // BackgroundWorker raises this through the context captured at RunWorkerAsync, so the
            // engine is called on the GUI thread when the job was started from it; non-string
            // UserState becomes a null status.
            this.myEng.SetStatusMsg(myStr);

        }



        void worker_BuildFindingsFile(object sender, DoWorkEventArgs e)
        {
            if (string.IsNullOrEmpty(this.curFilePath))
            {
                return;
            }
            IGuiEngine gui = e.Argument as IGuiEngine;

                            
            this.worker.ReportProgress(0, "Processing files");

            // BuildFindingsFileInternal rethrows after logging, so failures end up in e.Error for
            // the completion handler.
            this.BuildFindingsFileInternal(this.curFilePath, gui);                     
        }
        void worker_BuildFindingsFileComplete(object sender, RunWorkerCompletedEventArgs e)
        {
            // The success message names curFilePath, which still holds this job's output path
            // since no other job can start until this one ends.
            if (e.Error != null)
            {
                this.myEng.LogMsg(string.Format("Error creating Findings file: {0}", e.Error.ToString()));
                this.myEng.SetTaskComplete(true, string.Format("Error creating Findings file: {0}", e.Error.ToString()));
            }
            else
            {
                this.myEng.LogMsg(string.Format("Result from background worker for Building Findings: {0}", e.Result));
                this.myEng.SetTaskComplete(true, string.Format("File: {0} created", this.curFilePath));
            }

            // deregister these so that we don't get duplications of call
            this.worker.DoWork -= new DoWorkEventHandler(this.worker_BuildFindingsFile);
            this.worker.RunWorkerCompleted -= new RunWorkerCompletedEventHandler(this.worker_BuildFindingsFileComplete);

        }



        void worker_BuildFindingsFileFromTemplate(object sender, DoWorkEventArgs e)
        {
            if (string.IsNullOrEmpty(this.curFilePath))
            {
                return;
            }
            IGuiEngine gui = e.Argument as IGuiEngine;


            this.worker.ReportProgress(0, "Processing files");

            // Runs the template build on the worker thread, using the template and output paths
            // stored by BuildFindingsFileFromTemplate.
            this.BuildFindingsFileInternalFromTemplate(this.templateFindingsFilePath, this.curFilePath, this.myEng);
        }
        void worker_BuildFindingsFileCompleteFromTemplate(object sender, RunWorkerCompletedEventArgs e)
        {
            if (e.Error != null)
            {
                this.myEng.LogMsg(string.Format("Error creating Findings file: {0}", e.Error.ToString()));
                this.myEng.SetTaskComplete(true, string.Format("Error creating Findings file: {0}", e.Error.ToString()));
            }
            else
            {
                this.myEng.LogMsg(string.Format("Result from background worker for Building Findings: {0}", e.Result));
                this.myEng.SetTaskComplete(true, string.Format("File: {0} created", this.curFilePath));
            }

            // deregister these so that we don't get duplications of call
            this.worker.DoWork -= new DoWorkEventHandler(this.worker_BuildFindingsFileFromTemplate);
            this.worker.RunWorkerCompleted -= new RunWorkerCompletedEventHandler(this.worker_BuildFindingsFileCompleteFromTemplate);

        }




        /// <summary>
        /// Public so it can also be called synchronously; it reads findingsProjects, mySrList and
        /// usePBSSearchCritera, so a search must already have been run.
        /// </summary>
        public void BuildFindingsFileInternal(string fileName, IGuiEngine inEng)
        {
            try
            {
                // this function will pull data from the selected items in the findings list

                IDatabase db = new SLDatabase();
                List<DirFileElement> fileListFromDetectedProjects = new List<DirFileElement>();


                foreach (ProjectSelectionListItemViewModel itm in this.findingsProjects)
                {
                    if (itm.IsChecked)
                    {
                        // Same deferred Except as in CreatePhaseChart: each checked project adds
                        // only locations not yet collected.
                        IEnumerable<DirFileElement> tmpList = db.GetPaths(itm.ProjectName).Except(fileListFromDetectedProjects);
                        if (tmpList.Count() > 0)
                        {
                            fileListFromDetectedProjects.AddRange(tmpList);
                        }
                    }
                }

                // now we have our list of projects
                ITPBridge myTPBridge;
                myTPBridge = new TP2016_2();
                myTPBridge.LogMsgEvent += TP2016LogMsgHandler;

                // Search-hit rows are attached to each file's DirFileElement before the bridge
                // reads them; ProjectPath is compared with path+name without the extension.
                if (this.usePBSSearchCritera)
                {
                    foreach (DirFileElement date in fileListFromDetectedProjects)
                    {
                        string tmpFileAndPath = date.Path + "\\" + date.FileName;
                        foreach (SearchResults sr in this.mySrList)
                        {
                            if (sr.ProjectPath == tmpFileAndPath)
                            {
                                date.AddRowToHighlight(sr.Order);
                            }
                        }                        
                    }
                }

                // gets excelObj based on current wbp
                ExcelData tmpEDOfFindings = myTPBridge.GenerateFindingsFile(fileListFromDetectedProjects);



                // The bridge builds the workbook data and ExcelAccess writes it to fileName.
                ExcelAccess ea = new ExcelAccess();
                ea.SaveFile(fileName, tmpEDOfFindings);
                inEng.LogMsg(string.Format("File: {0} has been created.", fileName));
            }
            catch (Exception e)
            {
                inEng.LogMsg(string.Format("Error occured creating file: {0}: Error: {1}", fileName, e.ToString()));
                // Rethrown so the worker records it as e.Error after logging.
                throw;
            }
        }


        public void BuildFindingsFileInternalFromTemplate(string templateFileName, string fileName, IGuiEngine inEng)
        {
            try
            {
                // don't even open file if there are no projects to use
                if (this.findingsProjects == null || this.findingsProjects.Count() <= 0)
                {
                    // With no search results nothing is opened or written, and the worker job ends
                    // without an error.
                    return;
                }


                // this function will pull data from the selected items in the findings list
                IDatabase db = new SLDatabase();
                List<DirFileElement> fileListFromDetectedProjects = new List<DirFileElement>();



                foreach (ProjectSelectionListItemViewModel itm in this.findingsProjects)
                {
                    if (itm.IsChecked)
                    {
                        IEnumerable<DirFileElement> tmpList = db.GetPaths(itm.ProjectName).Except(fileListFromDetectedProjects);
                        if (tmpList.Count() > 0)
                        {
                            fileListFromDetectedProjects.AddRange(tmpList);
                        }
                    }
                }

                
                // now we have our list of projects
                if (fileListFromDetectedProjects.Count() <= 0)
                {
                    // No checked project also ends the build quietly, before the bridge or
                    // template is touched.
                    return;
                }
                
                
                
                ITPBridge myTPBridge;
                myTPBridge = new TP2016_2();
                myTPBridge.LogMsgEvent += TP2016LogMsgHandler;


                // turn on highlighting if the project selected PBS search critera as the method for files to open from
                if (this.usePBSSearchCritera)
                {
                    foreach (DirFileElement date in fileListFromDetectedProjects)
                    {
                        string tmpFileAndPath = date.Path + "\\" + date.FileName;
                        foreach (SearchResults sr in this.mySrList)
                        {
                            if (sr.ProjectPath == tmpFileAndPath)
                            {
                                date.AddRowToHighlight(sr.Order);
                            }
                        }
                    }
                }


                    

                ExcelAccess ea = new ExcelAccess();
                // Column headers are read from the template file, and the findings data is built
                // for exactly those headers.
                List<string> findingHeaders = ea.GetFindingsHeaders(templateFileName);               


                // create ED of all the projects in the findings file
                ExcelData tmpEDOfFindings = myTPBridge.GenerateFindingsFileFromTemplate(findingHeaders, fileListFromDetectedProjects);
                // The output is a new file at fileName; the template is only read.
                ea.SaveFile(fileName, tmpEDOfFindings);



                inEng.LogMsg(string.Format("File: {0} has been created.", fileName));
            }
            catch (Exception e)
            {
                inEng.LogMsg(string.Format("Error occured creating file: {0}: Error: {1}", fileName, e.ToString()));
                throw;
            }
        }




        private void SetExcelPath()
        {

            Type oType;
            // Late-bound lookup of Excel's COM class; null means it is not registered on this
            // machine.
            oType = Type.GetTypeFromProgID("Excel.Application");
            if (null == oType)
            {
                throw new Exception("Excel not installed, TrueExplorer requires Excel to run. Please install Excel before using TrueExplorer.");

            }

            dynamic xlApp;
            // The COM instance is driven through dynamic, so member errors show up only at run
            // time.
            xlApp = Activator.CreateInstance(oType);
            xlApp.Visible = false;
            // Application.Path is Excel's install folder, so the executable name is appended to
            // it.
            this.ExcelPath = xlApp.Path + @"\Excel.exe";
            // The hidden instance is closed as soon as the path is read.
            xlApp.Quit();
        }


        private void TPLogMsgHandler(object Sender, TPProjectLogMsgEventArgs e)
        {
            // Relays project-parser log events into the engine's log.
            this.LogMsg(e.msg);
        }






        public void HandleProjectClicked(object sender, DirectoryTreeViewModel_ProjectClickedEVentArgs e)
        {
            // user clicked on one of the found projects
            // an event is sent with the name of the file that was clicked

            IDatabase myDB = new SLDatabase();

            // Looks up the clicked file's stored locations; the result is not passed on from here.
            List<DirFileElement> thePath = myDB.GetPaths(e.fileName);

        }




        public void TP2016LogMsgHandler(object sender, TP2016Msg_EventArgs e)
        {
            // Relays bridge log events into the engine's log, used by the chart and findings
            // builders.
            LogMsg(e.Msg);
        }





        /// <summary>
        /// Handler for when the reconstruct checkbox is clicked
        /// </summary>
        public void HandleProjectSelectionListItmeCheckedEvent(object sender, ProjectSelectionListItemViewModelChecked e)
        {


            // check if anything is checked and enable/disable the buttons            
            if (this.EnableFileGenButtonsEvent != null)
            {
                bool enabled = false;
                // Buttons are enabled when at least one item in the current list is checked,
                // recomputed from the whole list on every change.
                foreach (ProjectSelectionListItemViewModel itm in this.findingsProjects)
                {
                    if (itm.IsChecked)
                    {
                        enabled = true;
                    }
                }

                // Raised only when a listener is attached, with the result of the scan above.
                this.EnableFileGenButtonsEvent(this, new MainViewModelEnableButtonsEventArgs(enabled));
            }
            
        }



    }
}
