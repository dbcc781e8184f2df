/*
 * Drives the main window: each menu command either acts at once on the shared TPProject singleton
 * or raises an event asking the window for a file name or choice. The window then calls the
 * matching public method, such as NewTPMap, OpenTPMap, ImportWbs or ExportToProduct, with the
 * answer. After each completed step, Done tells CommandControl which command ran, sends the new
 * menu list to the window and refreshes the title. Every step that changes project data is
 * followed by RefreshTrees, which rebuilds the PBS, global cost-object and WBS tree view models
 * from the project. The map file name is held here and copied into the project whenever it
 * changes.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data;
using System.IO;
using System.Linq;
using EMViewerLib.Domain;
using LaunchPadUtility;
using MvvmFoundation.Wpf;
using static EMViewerViewModel.ViewModel.CommandControl;

namespace EMViewerViewModel.ViewModel
{
    /// <summary>
    /// The main window's state: runs the menu commands on TPProject.Instance, keeps the PBS,
    /// global cost-object and WBS trees, enables the menu through CommandControl and asks the
    /// window, through its events, for the file names and messages it needs.
    /// </summary>
    public class MainWindowViewModel : ObservableObject, IEMVLog
    {
        /// <summary>
        /// The answer to the save prompt, passed to CloseTPMap. Cancel stops the close; Save stores
        /// the map first, but only if it has unsaved changes and a file name.
        /// </summary>
        public enum UserWantsToSaveState
        {
            Save,
            DontSave,
            Cancel
        }

        /// <summary>
        /// Every view model uses the same singleton. This class only calls into it and reads its
        /// trees; it never creates or ends it.
        /// </summary>
        private readonly TPProject project = TPProject.Instance;
        private readonly IStringMapper myStringMapper;
        private readonly IImageHandler imageHandler;
        private readonly LaunchInfo launchInfo;
        /// <summary>
        /// Empty means no map file has been named yet. In that case SaveTPMap turns into Save As,
        /// and Title shows no file name.
        /// </summary>
        private string mapFileName = string.Empty;
        /// <summary>
        /// Starts true, so zero-value activities are shown. The ShowHideZeroValueActivities command
        /// flips it, and RefreshTrees and ExportResults both read it.
        /// </summary>
        private bool showZeroActs = true;

        /// <summary>
        /// Empty trees are created first, so bindings have objects before any project opens. The
        /// singleton is then configured, with this instance as its log, and SetLifeCycle is called
        /// last, after the path, mapper and launch info are set.
        /// </summary>
        public MainWindowViewModel(string appPath, LaunchInfo li, List<ExternalProduct> products, bool tpInstalled)
        {
            myStringMapper = StringMapperFactory.GetCurrentMapper();
            // Images are read from the Images subfolder of appPath.
            imageHandler = new FolderImageHandler(Path.Combine(appPath, "Images"));
            Msg = new Messenger();
            CmdControl = new CommandControl(tpInstalled);
            ExtProducts = new ExternalProductViewModel();
            // RequestExternalProductFile later looks up this list by product name.
            ExtProducts.ExternalProducts = products;
            PbsTree = new TPSystemFolderViewModel();
            GcoTree = new GcoTopTreeItem();
            WbsTree = new WbsTopTreeItem();

            project.SetAppPath(appPath);
            project.SetLog(this);
            project.SetStringMapper(myStringMapper);
            launchInfo = li;
            project.SetLaunchInfo(launchInfo);
            project.SetLifeCycle();
        }

        #region Events
        /// <summary>
        /// Every event is raised only when a handler is attached. With none attached, a command
        /// that needs the window simply does nothing further.
        /// </summary>
        public event EventHandler<MainWindowViewModel_DisplayMsgEventArgs> DisplayMsgEvent;
        public event EventHandler<MainWindowViewModel_GetUserToSelectProject> GetUserToSelectProjectEvent;
        public event EventHandler<MainWindowViewModel_GetNewTPMapFileNameEventArgs> GetNewTPMapFileNameEvent;
        public event EventHandler<MainWindowViewModel_SaveAsTPMapFileNameEventArgs> SaveAsTPMapFileNameEvent;
        public event EventHandler<MainwindowViewModel_GetNewWbsFileNameEventArgs> GetNewWbsFileNameEvent;
        public event EventHandler<MainWindowViewModel_GetExternalProductFileNameEventArgs> GetExternalProductFileNameEvent;
        public event EventHandler<MainWindowViewModel_SaveExternalProductFileNameEventArgs> SaveExternalProductFileNameEvent;
        public event EventHandler<MainWindowViewModel_ManageMenusEventArgs> ManageMenusEvent;
        public event EventHandler<MainwindowViewModel_ExportResultDataToExcel> ExportResultDataToExcelEvent;
        public event EventHandler<MainwindowViewModel_ExportMappingDataToExcel> ExportMappingDataToExcelEvent;
        public event EventHandler<MainwindowViewModel_ExportWBSDataToExcel> ExportWBSDataToExcelEvent;
        public event EventHandler<MainWindowViewModel_ToggleShowHideZeroActs> ToggleShowHideZeroActsEvent;
        public event EventHandler<MainWindowViewModel_HideGenericCOsTabEventArgs> HideGenericCOsTabEvent;
        public event EventHandler<EventArgs> LaunchAboutEvent;
        public event EventHandler<EventArgs> ExitEvent;
        #endregion

        #region Properties
        public Messenger Msg { get; private set; }
        public CommandControl CmdControl { get; private set; }
        public ExternalProductViewModel ExtProducts { get; private set; }
        public TPSystemFolderViewModel PbsTree { get; private set; }
        public GcoTopTreeItem GcoTree { get; private set; }
        public WbsTopTreeItem WbsTree { get; private set; }
        /// <summary>
        /// OpenTruePlanningProject sets this. OpenTPMap checks it to decide whether to put the map
        /// onto the open project or load the map's own PBS.
        /// </summary>
        public TPProjectDetails CurProjectDetails { get; set; }
        public string MapFileName { get { return mapFileName; } }
        public bool ShowZeroActs { get { return showZeroActs; } }

        /// <summary>
        /// Example: a map whose file name part is plan.tpmap, with unsaved changes, gives "EMViewer
        /// - plan.tpmap *"; no map and no changes gives just "EMViewer". The value is computed on
        /// each read, so views only see a change when Done or RefreshTrees raises PropertyChanged
        /// for Title.
        /// </summary>
        public string Title
        {
            get { return "EMViewer" + (mapFileName.Length > 0 ? " - " + Path.GetFileName(mapFileName) : string.Empty) + (project.IsProjectDirty() ? " *" : string.Empty); }
        }
        #endregion

        #region Log and messages
        /// <summary>
        /// Every message goes to System.Diagnostics.Trace under the category "EMViewer", written as
        /// "detail: msg". The one-argument overload uses UtilityCollection.DEBUG_NORMAL as the
        /// detail.
        /// </summary>
        public void AddMessage(string msg) { AddMessage(msg, UtilityCollection.DEBUG_NORMAL); }
        public void AddMessage(string msg, string detail) { System.Diagnostics.Trace.WriteLine(detail + ": " + msg, "EMViewer"); }
        public void LogMessage(string msg) { AddMessage(msg); }

        /// <summary>
        /// The message is always written to the trace first. It reaches the user only if the window
        /// handles DisplayMsgEvent.
        /// </summary>
        public void DisplayMessage(string msg)
        {
            LogMessage(msg);
            if (DisplayMsgEvent != null) DisplayMsgEvent(this, new MainWindowViewModel_DisplayMsgEventArgs(msg));
        }
        #endregion

        #region Menu commands
        public List<Commands> GetMenu() { return CmdControl.GetAvailableMenuList(); }

        /// <summary>
        /// The order matters: the state is updated first, so the menu list sent to the window
        /// already reflects the command that just ran. OpenTPMap calls this with Commands.Undefined
        /// only to send the menu again after a separate state update.
        /// </summary>
        private void Done(Commands cmd)
        {
            CmdControl.UpdateCommandState(cmd);
            if (ManageMenusEvent != null) ManageMenusEvent(this, new MainWindowViewModel_ManageMenusEventArgs(CmdControl.GetAvailableMenuList()));
            RaisePropertyChanged("Title");
        }

        /// <summary>
        /// A menu command: those that need a file or a choice ask the window for it through their
        /// event; the window then calls the method of the same job with the answer. A command that
        /// CommandControl does not allow now does nothing and returns false.
        /// </summary>
        public bool RunCommand(Commands cmd)
        {
            // A command that is not allowed stops here with false. An allowed command returns true
            // even when no handler answered its event.
            if (!CmdControl.CanRunCommand(cmd)) return false;
            switch (cmd)
            {
                case Commands.NewTPMap:
                    // New and Open share one event. The string argument tells the handler which of
                    // the two was asked for.
                    if (GetNewTPMapFileNameEvent != null) GetNewTPMapFileNameEvent(this, new MainWindowViewModel_GetNewTPMapFileNameEventArgs("New"));
                    break;
                case Commands.OpenTPMap:
                    if (GetNewTPMapFileNameEvent != null) GetNewTPMapFileNameEvent(this, new MainWindowViewModel_GetNewTPMapFileNameEventArgs("Open"));
                    break;
                case Commands.SaveTPMap:
                    SaveTPMap();
                    break;
                case Commands.SaveAsTPMap:
                    // The current map file name is passed along and is empty when no map has been
                    // named.
                    if (SaveAsTPMapFileNameEvent != null) SaveAsTPMapFileNameEvent(this, new MainWindowViewModel_SaveAsTPMapFileNameEventArgs(mapFileName));
                    break;
                case Commands.CloseTPMap:
                    CloseTPMap();
                    break;
                case Commands.OpenTPProject:
                    if (GetUserToSelectProjectEvent != null) GetUserToSelectProjectEvent(this, new MainWindowViewModel_GetUserToSelectProject(string.Empty));
                    break;
                case Commands.ImportWbsFromExcel:
                    if (GetNewWbsFileNameEvent != null) GetNewWbsFileNameEvent(this, new MainwindowViewModel_GetNewWbsFileNameEventArgs("WBS"));
                    break;
                case Commands.ImportWbsWithMappingsFromExcel:
                    // TPProject.MappingText, rather than "WBS", marks an import that also reads
                    // mappings. ImportWbs is later called with withMappings to match.
                    if (GetNewWbsFileNameEvent != null) GetNewWbsFileNameEvent(this, new MainwindowViewModel_GetNewWbsFileNameEventArgs(TPProject.MappingText));
                    break;
                case Commands.ExportToExcel:
                    if (ExportResultDataToExcelEvent != null) ExportResultDataToExcelEvent(this, new MainwindowViewModel_ExportResultDataToExcel(string.Empty));
                    break;
                case Commands.ExportWBSToExcel:
                    if (ExportWBSDataToExcelEvent != null) ExportWBSDataToExcelEvent(this, new MainwindowViewModel_ExportWBSDataToExcel(string.Empty));
                    break;
                case Commands.ExportMappingToExcel:
                    if (ExportMappingDataToExcelEvent != null) ExportMappingDataToExcelEvent(this, new MainwindowViewModel_ExportMappingDataToExcel(string.Empty));
                    break;
                case Commands.ExportToProPricer:
                case Commands.ExportToBOEMax:
                case Commands.ExportToQDV:
                case Commands.ExportToAceit:
                case Commands.ExportTPGen:
                    // Exports ask the window for a file name to save to, and imports ask for a
                    // file to open. Both go through the same product lookup.
                    RequestExternalProductFile(cmd, true);
                    break;
                case Commands.ImportWbsFromProPricer:
                case Commands.ImportWbsFromBOEMax:
                case Commands.ImportWbsFromQDV:
                case Commands.ImportWbsFromAceit:
                case Commands.ImportTPGen:
                    RequestExternalProductFile(cmd, false);
                    break;
                case Commands.ShowHideZeroValueActivities:
                    // The flag is flipped before the event, so the handler receives the new state
                    // as "True" or "False". The trees are not rebuilt here; the next RefreshTrees
                    // picks up the new value.
                    showZeroActs = !showZeroActs;
                    if (ToggleShowHideZeroActsEvent != null) ToggleShowHideZeroActsEvent(this, new MainWindowViewModel_ToggleShowHideZeroActs(showZeroActs.ToString()));
                    break;
                case Commands.LaunchAbout:
                    if (LaunchAboutEvent != null) LaunchAboutEvent(this, EventArgs.Empty);
                    break;
                case Commands.ExitApp:
                    if (ExitEvent != null) ExitEvent(this, EventArgs.Empty);
                    break;
            }
            return true;
        }

        /// <summary>The external product a command works with, named as in the product list.</summary>
        public static string ProductName(Commands cmd)
        {
            // The QDV commands map to "TPQDV". The default branch covers ExportTPGen, ImportTPGen
            // and any other command, all of which give "TPGen".
            switch (cmd)
            {
                case Commands.ExportToProPricer: case Commands.ImportWbsFromProPricer: return "ProPricer";
                case Commands.ExportToBOEMax: case Commands.ImportWbsFromBOEMax: return "BOEMax";
                case Commands.ExportToQDV: case Commands.ImportWbsFromQDV: return "TPQDV";
                case Commands.ExportToAceit: case Commands.ImportWbsFromAceit: return "ACEIT";
                default: return "TPGen";
            }
        }

        /// <summary>
        /// If the named product is not in the configured list, a message is shown and no event is
        /// raised. Otherwise save chooses which of the two file-name events is raised.
        /// </summary>
        private void RequestExternalProductFile(Commands cmd, bool save)
        {
            ExtProducts.SetCurrentProdctByName(ProductName(cmd));
            ExternalProduct ep = ExtProducts.GetCurrentExternalProduct();
            if (ep == null) { DisplayMessage("Product not configured: " + ProductName(cmd)); return; }
            if (save && SaveExternalProductFileNameEvent != null) SaveExternalProductFileNameEvent(this, new MainWindowViewModel_SaveExternalProductFileNameEventArgs(ep));
            if (!save && GetExternalProductFileNameEvent != null) GetExternalProductFileNameEvent(this, new MainWindowViewModel_GetExternalProductFileNameEventArgs(ep));
        }
        #endregion

        #region Map files
        /// <summary>A new map for the project about to be opened.</summary>
        public void NewTPMap(string fileName)
        {
            // An open project is closed first with the default DontSave answer, so its unsaved
            // changes are not stored. The new name is set both here and in the project.
            if (project.IsProjectOpen()) CloseTPMap();
            mapFileName = fileName;
            project.SetNewTPMapName(fileName);
            Done(Commands.NewTPMap);
        }

        /// <summary>
        /// Opens a map: with a TruePlanning project open its assignments and WBS go onto that
        /// project's PBS; otherwise the map's own PBS is shown.
        /// </summary>
        public void OpenTPMap(string fileName)
        {
            try
            {
                // The map is put onto the open project only when a project picked through
                // OpenTruePlanningProject is open and was not opened from a file. Otherwise any
                // open project is closed and the map supplies its own PBS and WBS.
                if (CurProjectDetails != null && project.IsProjectOpen() && !project.IsOpenProjectFromFile())
                {
                    project.FillPBSAssignmentsAndWbsFromFile(fileName);
                }
                else
                {
                    if (project.IsProjectOpen()) CloseTPMap();
                    project.FillPbsAndWbsFromFile(fileName);
                    project.SetProjectOpen(true);
                }
                mapFileName = fileName;
                project.SetTPMapName(fileName);
                // A freshly loaded map counts as having no unsaved changes.
                project.ProjectDirtyStatusChanged(false);
                Done(Commands.OpenTPMap);
                // When the loaded project has a WBS with at least one child, the state is also
                // updated as if an Excel WBS import had run, and the menu is sent again.
                if (project.WbsTree != null && project.WbsTree.GetChildren().Count > 0)
                {
                    // a map that carries a WBS is ready for mapping at once
                    CmdControl.UpdateCommandState(Commands.ImportWbsFromExcel);
                    Done(Commands.Undefined);
                }
                // Any exception in these steps is shown through DisplayMessage instead of being
                // rethrown. Steps that already ran before it, such as closing the previous
                // project, are not undone.
                RefreshTrees();
            }
            catch (Exception e)
            {
                DisplayMessage("Cannot open " + fileName + ": " + e.Message);
            }
        }

        public void SaveTPMap()
        {
            // With no name yet, this goes through RunCommand, which checks CanRunCommand again and
            // raises the Save As event. The window then answers through SaveAsTPMap.
            if (mapFileName.Length == 0) { RunCommand(Commands.SaveAsTPMap); return; }
            project.StoreMappingXml(mapFileName);
            Done(Commands.SaveTPMap);
        }

        public void SaveAsTPMap(string fileName)
        {
            // The name is stored both here and in the project before writing, so Title and later
            // saves use it.
            mapFileName = fileName;
            project.SetTPMapName(fileName);
            project.StoreMappingXml(fileName);
            Done(Commands.SaveAsTPMap);
        }

        /// <summary>
        /// Asks first (through the answer given) when the map has unsaved changes; Cancel keeps it
        /// open.
        /// </summary>
        public bool CloseTPMap(UserWantsToSaveState answer = UserWantsToSaveState.DontSave)
        {
            // Cancel returns false before anything is changed. Save writes only a map that is
            // dirty and already named; an unnamed map is closed without being stored.
            if (answer == UserWantsToSaveState.Cancel) return false;
            if (answer == UserWantsToSaveState.Save && project.IsProjectDirty() && mapFileName.Length > 0) project.StoreMappingXml(mapFileName);
            project.CloseProject();
            project.ClearData();
            project.SetProjectOpen(false);
            project.ProjectDirtyStatusChanged(false);
            mapFileName = string.Empty;
            // The tree view models are replaced with empty ones, and change notifications are
            // raised so bound views drop the old items.
            PbsTree = new TPSystemFolderViewModel();
            GcoTree = new GcoTopTreeItem();
            WbsTree = new WbsTopTreeItem();
            RaisePropertyChanged("PbsTree");
            RaisePropertyChanged("GcoTree");
            RaisePropertyChanged("WbsTree");
            Done(Commands.CloseTPMap);
            return true;
        }

        public bool IsDirty() { return project.IsProjectDirty(); }
        #endregion

        #region TruePlanning projects
        public List<string> GetAvailableTPVersions() { return project.GetAvailableTPVersions(); }
        public string GetLastUsedVersion() { return project.GetLastVersionUsed(); }
        /// <summary>
        /// Both this and GetLastUsedVersion return the project's last used version.
        /// </summary>
        public string GetDefaultTPVersion() { return project.GetLastVersionUsed(); }
        public void SetLastUsedVersion(string version) { project.SetLastVersionUsed(version); }
        public List<TPProjectDetails> GetProjectDetails(string tpVersion) { return project.GetProjectList(tpVersion); }

        /// <summary>
        /// Opens the chosen TruePlanning project (from its file or the database) once the licence
        /// check passes, and shows its PBS.
        /// </summary>
        public void OpenTruePlanningProject(TPProjectDetails details)
        {
            // A null choice returns silently. A failed licence check is reported, and nothing is
            // opened.
            if (details == null) return;
            if (!project.IsTPLicensed())
            {
                DisplayMessage("No licensed TruePlanning version was found.");
                return;
            }
            project.OpenProject(details);
            project.FillTrees();
            CurProjectDetails = details;
            Done(Commands.OpenTPProject);
            // A named map that exists on disk is applied onto the newly opened PBS. This happens
            // only after the trees are filled and the open is recorded.
            if (mapFileName.Length > 0 && File.Exists(mapFileName)) project.FillPBSAssignmentsAndWbsFromFile(mapFileName);
            RefreshTrees();
        }
        #endregion

        #region WBS import and exports
        /// <summary>
        /// A WBS from a two-column CSV file or a workbook, with the workbook's Mapping sheet when
        /// asked; a mapping sheet that does not fit is reported and nothing is imported.
        /// </summary>
        public void ImportWbs(string fileName, bool withMappings)
        {
            try
            {
                // The mapping sheet is validated only when mappings are requested. A non-empty
                // error string aborts the import before anything is read.
                if (withMappings)
                {
                    string err = project.ValidateMappingFile(fileName);
                    if (err.Length > 0) { DisplayMessage(err); return; }
                }
                project.NewWBSFileOpened(fileName, withMappings);
                Done(withMappings ? Commands.ImportWbsWithMappingsFromExcel : Commands.ImportWbsFromExcel);
                RefreshTrees();
            }
            catch (Exception e)
            {
                DisplayMessage("Cannot import " + fileName + ": " + e.Message);
            }
        }

        /// <summary>
        /// These exports have no try/catch, so a failure reaches the caller. ExportWbs passes false
        /// and ExportMapping passes true to the same project method.
        /// </summary>
        public void ExportResults(string fileName) { project.ExportAllData(fileName, showZeroActs); }
        public void ExportWbs(string fileName) { project.ExportMappingToFile(fileName, false); }
        public void ExportMapping(string fileName) { project.ExportMappingToFile(fileName, true); }

        /// <summary>
        /// Writes the map for the product: ProPricer and BOEMax through their own exports; for the
        /// others the map goes to a temporary .tpmap that the product's program packages into the
        /// target file.
        /// </summary>
        public void ExportToProduct(ExternalProduct ep, string fileName)
        {
            try
            {
                // ProPricer and BOEMax return early, and BOEMax does not use fileName. The finally
                // block still runs on these returns.
                if (ep.Name == "ProPricer") { project.ExportProPricer(fileName); return; }
                if (ep.Name == "BOEMax") { project.ExportBOEMax(); return; }
                // A LaunchInfo built from the stored one is set to launch mode with the temporary
                // map, the target file and the product, and is given to the project. The finally
                // block always puts the stored launchInfo back, so later calls see the original
                // settings.
                LaunchInfo li = new LaunchInfo(launchInfo);
                li.curLaunchMode = LaunchInfo.LaunchMode.LaunchTE;
                li.LaunchFileName = project.CreateTempTPMapFile();
                li.TargetFile = fileName;
                li.CurExternalProduct = ep;
                project.SetLaunchInfo(li);
                project.SaveToExternalProduct();
            }
            catch (Exception e)
            {
                DisplayMessage("Cannot export to " + ep.Name + " (" + fileName + "): " + e.Message);
            }
            finally
            {
                project.SetLaunchInfo(launchInfo);
            }
        }

        /// <summary>
        /// Hands the product's file to its program, which returns the WBS (and mapping) in a
        /// temporary .tpmap that is then read onto the open PBS.
        /// </summary>
        public void ImportFromProduct(ExternalProduct ep, string fileName)
        {
            try
            {
                // ProPricer and BOEMax fetch the WBS by their own calls and ignore fileName. For
                // any other product, ProcessExternalFile returns the name of the temporary map
                // that is then loaded.
                if (ep.Name == "ProPricer") project.GetWBSfromProPricer();
                else if (ep.Name == "BOEMax") project.GetWBSfromBOEMax();
                else project.FillPBSAssignmentsAndWbsFromFile(project.ProcessExternalFile(ep, fileName));
                // TPQDV is recorded as ImportWbsFromQDV, and every other product as
                // ImportWbsFromExcel.
                Done(ep.Name == "TPQDV" ? Commands.ImportWbsFromQDV : Commands.ImportWbsFromExcel);
                RefreshTrees();
            }
            catch (Exception e)
            {
                DisplayMessage("Cannot import from " + ep.Name + " (" + fileName + "): " + e.Message);
            }
        }
        #endregion

        #region Mapping grid (EditMappingUC)
        public DataTable ToMappingTable() { return project.ToMappingTable(); }
        public OrderedDictionary GetMappingColumnAndTypes() { return project.GetMappingColumnAndTypes(); }
        public string GetWBSItemFullName(string entry) { return project.GetWBSItemFullName(entry); }
        public bool IsValidWBSFullName(string fullName) { return project.IsValidWBSFullName(fullName); }

        /// <summary>
        /// The grid's table is written back to the project, and the trees are rebuilt so the edited
        /// assignments appear.
        /// </summary>
        public void FromMappingTable(DataTable dt)
        {
            project.FromMappingTable(dt);
            RefreshTrees();
        }

        /// <summary>
        /// Selects the PBS element (cost object path, activity, resource) and the WBS element
        /// named by a mapping-grid row in the trees.
        /// </summary>
        public void LocateMeInTree(string coPath, string act, string res, string wbsFullName)
        {
            // The PBS and WBS lookups are independent. An element that is not found is simply not
            // selected, without any message.
            Guid pbsId = project.GetPBSItemId(coPath, act, res);
            TreeViewItemViewModel pbsItem = PbsTree.GetTreeViewById(pbsId);
            if (pbsItem != null) pbsItem.IsSelected = true;
            Guid wbsId = project.GetWBSItemGuid(wbsFullName);
            WbsTreeViewItemViewModel wbsItem = FindWbs(WbsTree, wbsId);
            if (wbsItem != null) wbsItem.IsSelected = true;
        }

        /// <summary>
        /// A depth-first, pre-order search that returns the first match. Only WbsElementViewModel
        /// nodes are compared by UniqueId; other nodes are only searched through.
        /// </summary>
        private static WbsTreeViewItemViewModel FindWbs(WbsTreeViewItemViewModel item, Guid id)
        {
            WbsElementViewModel ele = item as WbsElementViewModel;
            if (ele != null && ele.UniqueId == id) return item;
            foreach (var c in item.Children)
            {
                WbsTreeViewItemViewModel found = FindWbs(c, id);
                if (found != null) return found;
            }
            return null;
        }
        #endregion

        /// <summary>Rebuilds the three trees from the project.</summary>
        public void RefreshTrees()
        {
            // The environment given to the PBS tree holds the currency symbol and the
            // zero-activity flag as strings, for example "True", under keys supplied by Utility.
            SortedDictionary<string, string> env = new SortedDictionary<string, string>();
            env[EMViewerLib.Domain.Utility.GetCurrencySymbolStr()] = project.CurrencySymbol;
            env[EMViewerLib.Domain.Utility.GetShowZeroActsStr()] = showZeroActs.ToString();
            PbsTree = new TPSystemFolderViewModel(project.GetPbsTreeBase(), Msg, env, myStringMapper, imageHandler, this);
            // With no global cost-object tree, an empty item is used, and HideGenericCOsTabEvent
            // receives true so the window can hide that tab.
            GcoTree = project.GCOTree == null ? new GcoTopTreeItem() : new GcoTopTreeItem(project.GCOTree, Msg);
            WbsTree = project.WbsTree == null ? new WbsTopTreeItem() : new WbsTopTreeItem(project.WbsTree, Msg);
            if (HideGenericCOsTabEvent != null) HideGenericCOsTabEvent(this, new MainWindowViewModel_HideGenericCOsTabEventArgs(project.GCOTree == null));
            // Notifications are raised only after all three trees are replaced. Title is included
            // because a rebuild can follow a change in the dirty state.
            RaisePropertyChanged("PbsTree");
            RaisePropertyChanged("GcoTree");
            RaisePropertyChanged("WbsTree");
            RaisePropertyChanged("Title");
        }
    }
}
