/*
 * Keeps one shared project that links a product breakdown of cost objects, activities and
 * resources (PBS) to a work breakdown structure (WBS) through percentage assignments. Data comes
 * in through a version-specific bridge, after which FillTrees builds the PBS and global
 * cost-object trees, or from Excel, CSV and .tpmap XML files read through ExcelAccess and
 * IXmlHandler. Methods share the flat lists, the tree roots and the name lookups, so loaders
 * rebuild lists and trees together and then call RebuildDictionaries. Drop, pattern, copy and
 * mapping-table methods add assignments and mark the project dirty, and report methods turn the
 * trees into tables, workbooks or XML. Call SetLog first, because many methods write to the log
 * without a null check.
 */
namespace EMViewerLib.Domain
{
    using System;
    using System.Collections.Generic;
    using System.Collections.Specialized;
    using System.Configuration;
    using System.Data;
    using System.IO;
    using System.Linq;
    using System.Runtime.InteropServices;
    using System.Text;
    using System.Xml;
    using Microsoft.Win32;
    using System.Reflection;

    using EMViewerLib.DAL;
    using EMViewerLib.BL;

    using LaunchPadUtility;

    using SpreadsheetGear;
    using SpreadsheetGear.Data;
    using SpreadsheetGear.Utility;

    /// <summary>
    /// Only one instance exists, reached through Instance, because the constructor is private.
    /// Callers in the process share every field below, so any caller that loads a file or opens a
    /// project replaces the trees that all other callers see.
    /// </summary>
    public class TPProject
    {
        /// <summary>
        /// Created during type initialization, so the private constructor runs once, before the
        /// first use of Instance.
        /// </summary>
        private static readonly TPProject instance = new TPProject();
        /// <summary>
        /// Null means no backend session has been made. StoreMappingXml, NewWBSFileOpened, the
        /// file-import methods and the export methods check for null here to choose between
        /// bridge-backed behaviour and file-only behaviour.
        /// </summary>
        private static ITruePlanningBridge _tpBridge = null;
        /// <summary>
        /// Gates CloseProject, NewWBSFileOpened and the CSV WBS loader. It is set when a backend or
        /// file-backed project opens, and by AddGenericAssignments.
        /// </summary>
        private bool projectOpenFlag = false;
        /// <summary>
        /// Change this only through ProjectDirtyStatusChanged, which raises the event on each
        /// transition. The constructor is the only place that writes it directly.
        /// </summary>
        private bool projectDirtyFlag = false;
        /// <summary>
        /// True once a bridge session has been started by either private open method.
        /// CloseTruePlanning closes the backend session only while this is set.
        /// </summary>
        private bool tpOpen = false;
        /// <summary>
        /// Set to true only by FillPbsAndWbsFromFile. While true, GetNoteInfo reads notes from the
        /// in-memory tree and CloseProject skips the backend close. Both private open methods reset
        /// it to false.
        /// </summary>
        private bool OpenFromFile = false;
        private string projCurrencySymbol = string.Empty;
        /// <summary>
        /// Version string of the bridge now open. The private open methods compare it with the
        /// requested version to decide whether the session can be reused. CloseTruePlanning sets it
        /// to empty, so the next open always starts a new session.
        /// </summary>
        private string _TPVersion = null;
        /// <summary>
        /// Registry value name used by SetLastVersionUsed and GetLastVersionUsed.
        /// </summary>
        private const string lastUsedVersionKeyName = "TrueMapperLastUsedVersion";
        /// <summary>
        /// Default that GetLastVersionUsed receives when the registry value is missing, before it
        /// is passed through GetValidVersionString.
        /// </summary>
        public const string VersionNotSet = "NotFound";
        /// <summary>
        /// The versions, in this order, that ConfigureEnvironment and IsTPLicensed probe. A version
        /// found in the registry but missing from this list is never configured or license-checked
        /// there.
        /// </summary>
        private List<string> versionList = new List<string>() {
            "TruePlanning_14_2", "TruePlanning_14_3",
            "TruePlanning_16_0", "TruePlanning_16_1"
                ,"TruePlanning_16_2"
        };
        /// <summary>
        /// Flat WBS element list. Index 0 is the root element, which GenerateWBSTable skips.
        /// Loaders keep it in step with _wbsTreeNode by building one from the other.
        /// </summary>
        private WbsTreeList _wbsTreeList = null;
        private WbsTreeNode _wbsTreeNode = null;
        /// <summary>
        /// Flat PBS cost-object list with Indent and Order. Report, mapping and lookup methods walk
        /// it in list order while resolving nodes through _pbsTreeNode, so both must describe the
        /// same project.
        /// </summary>
        private PBSTreeList _pbsList = null;
        private PBSTreeNode _pbsTreeNode = null;
        /// <summary>
        /// Global cost-object tree: one entry per distinct cost-object type with its activities and
        /// resources. The Global and pattern drop methods match against it by name.
        /// </summary>
        private GCOTreeCostObject _gcoTreeNode = null;
        private List<Pattern> _patternList = new List<Pattern>();
        /// <summary>
        /// Pattern being recorded. It is keyed by the UniqueId of the WBS root's first child and is
        /// replaced when that key changes.
        /// </summary>
        private Pattern _curPattern = null;
        private IEMVLog _myLog = null;
        // project info
        private string projName;
        private string projOwner;
        private Guid projId;
        private string tpMapName;
        /// <summary>
        /// Loaded by SetLifeCycle and passed to the PBS fill and XML handler calls. It stays null
        /// if SetLifeCycle was never called.
        /// </summary>
        private LifeCylcleList lcList = null;   // load this once and only once;
        // not sure if this belongs here
        private SortedDictionary<string, int> actOrderList = new SortedDictionary<string, int>();  // need this to preserved the order of the activities  // activity name, order in pbs
        IStringMapper myStringMapper = null;
        /// <summary>
        /// Read by StoreMappingXml and SaveToExternalProduct to choose the target product and file.
        /// ProcessExternalFile overwrites its file names.
        /// </summary>
        private LaunchInfo myLaunchInfo;

        /// <summary>
        /// Version identifiers in the same form as the registry subkey names that
        /// GetAvailableTPVersions accepts.
        /// </summary>
        public const string TP2012SR1Name = "TruePlanning_12_1";
        public const string TP2012SR2Name = "TruePlanning_12_2";
        public const string TP2014Name = "TruePlanning_14_0";
        public const string TP2014SR1Name = "TruePlanning_14_1";
        public const string TP2014SR2Name = "TruePlanning_14_2";
        public const string TP2014SR3Name = "TruePlanning_14_3";
        public const string TP2016Name = "TruePlanning_16_0";
        public const string TP2016SR1Name = "TruePlanning_16_1";
        public const string TP2016SR2Name = "TruePlanning_16_2";

        /// <summary>
        /// Sheet and column captions. GetMappingColumnAndTypes puts these in the column order that
        /// ValidateDataSource requires.
        /// </summary>
        public const string PercentText = "Mapping Percentage";
        public const string MappingText = "Mapping";
        public const string PBSText = "PBS";
        public const string CostObjectText = "Cost Object";
        public const string ActivityText = "Activity";
        public const string ResourceText = "Resource";
        public const string WBSText = "WBS";




        /// <summary>
        /// Raised by CloseProject after the trees are cleared and the open flag is reset.
        /// </summary>
        public event EventHandler<TPProject_ProjectClosedArgs> ProjectClosedEvent;
        /// <summary>
        /// Raised at the start of CloseTruePlanning, before anything is closed, even when no
        /// project is open.
        /// </summary>
        public event EventHandler<TPProject_ProjectClosingArgs> ProjectClosingEvent;
        /// <summary>
        /// Raised only after the bridge has opened the project and returned its currency symbol.
        /// </summary>
        public event EventHandler<EventArgs> ProjectOpenEvent;
        /// <summary>
        /// Raised by ProjectDirtyStatusChanged only when the flag really changes value.
        /// </summary>
        public event EventHandler<TPProject_ProjectDirtyStatusArgs> ProjectDirtyStatusChangedEvent;

        #region Members and Functions
        /// <summary>
        /// Stores a new LaunchInfo built from li, not the caller's object.
        /// </summary>
        public void SetLaunchInfo(LaunchInfo li)
        {
            myLaunchInfo = new LaunchInfo(li);
        }

        /// <summary>
        /// Static and concatenated directly with file names such as LCInputList.txt and
        /// BOEMaxInt.exe, so those lookups need it to end with a path separator.
        /// </summary>
        public static string AppPath { get; set; }
        public void SetAppPath(string apath)
        {
            TPProject.AppPath = apath;
        }

        public uint ScrollRow { get; private set; }
        public uint ScrollColumn { get; private set; }
        /// <summary>
        /// Null until a WBS is loaded, and again after CloseProject or ClearData.
        /// </summary>
        public WbsTreeBase WbsTree { get { return _wbsTreeNode; } }
        public GCOTreeCostObject GCOTree { get { return _gcoTreeNode; } }
        public PBSTreeBase GetPbsTreeBase()
        {
            return _pbsTreeNode;
        }
        public bool IsProjectOpen() { return projectOpenFlag; }
        /// <summary>
        /// Only sets the flag. Nothing is opened and no event is raised.
        /// </summary>
        public void SetProjectOpen(bool isOpen) { projectOpenFlag = isOpen; }
        public bool IsOpenProjectFromFile() { return OpenFromFile; }
        public bool IsProjectDirty() { return projectDirtyFlag; }
        public string CurrencySymbol { get { return projCurrencySymbol; } }

        /// <summary>
        /// Puts every flag and tree in the closed, empty state. The launch mode defaults to
        /// CommandLine with empty file names.
        /// </summary>
        private TPProject()
        {
            projectOpenFlag = false;
            projectDirtyFlag = false;
            tpOpen = false;
            _tpBridge = null;
            _myLog = null;
            _wbsTreeList = null;
            _wbsTreeNode = null;
            _gcoTreeNode = null;
            OpenFromFile = false;
            projCurrencySymbol = string.Empty;

            // launching information 
            myLaunchInfo = new LaunchInfo();
            myLaunchInfo.LaunchFileName = string.Empty;
            myLaunchInfo.TargetFile = string.Empty;
            myLaunchInfo.curLaunchMode = LaunchInfo.LaunchMode.CommandLine;
            lcList = null;

            actOrderList = new SortedDictionary<string, int>();

            //pattern stuff
            _patternList = new List<Pattern>();

            ScrollRow = 0;
            ScrollColumn = 0;

            // forWBS Drop Selection (needed mostly when dropping Activities and Resources on to WBS elements
            _wbsElementFullNameDict = new Dictionary<string, WbsTreeBase>();
            _pbsGuidCoActResDict = new Dictionary<Tuple<string, string, string>, Guid>();
        }

        public static TPProject Instance
        {
            get
            {
                return instance;
            }
        }
        #endregion

        #region LogandLife
        /// <summary>
        /// LogMsg tolerates a null log, but FillTrees, GetCOName, the private open methods and many
        /// others call _myLog.AddMessage directly. Set the log before using those.
        /// </summary>
        public void SetLog(IEMVLog log)
        {
            _myLog = log;
        }
        /// <summary>
        /// Passed to every bridge and XML handler that gets created. ValidateDataSource reads its
        /// error texts from it.
        /// </summary>
        public void SetStringMapper(IStringMapper sm)
        {
            myStringMapper = sm;
        }
        /// <summary>
        /// The single-argument form logs at level "Normal". The two-argument form passes detail as
        /// the level, for example "Verbose".
        /// </summary>
        private void LogMsg(string msg) { if (_myLog != null) _myLog.AddMessage(msg, "Normal"); }
        private void LogMsg(string msg, string detail) { if (_myLog != null) _myLog.AddMessage(msg, detail); }

        /// <summary>
        /// Checks only for an empty AppPath, so a null AppPath passes the check. The two list files
        /// are then looked up directly under AppPath.
        /// </summary>
        public void SetLifeCycle()
        {
            if (AppPath == string.Empty) throw new Exception("LifeCycle data cannot be set without AppPath being set");

            string inputList = AppPath + "LCInputList.txt";
            string metricList = AppPath + "LCMetricList.txt";

            lcList = new LifeCylcleList(inputList, metricList);
        }
        public LifeCylcleList GetLifeCycleList() { return lcList; }
        #endregion

        #region Functions
        /// <summary>
        /// Has no body, so the SaveTPProject calls at the end of the Record methods have no effect.
        /// </summary>
        private void SaveTPProject()
        {
        }

        /// <summary>
        /// Opens TP filling trees from data retrieved  (using TPBridge object)
        /// This replaced OpenProject() function and allood backwards compatibility.
        /// This is called from the ProjectOpen Dialog
        /// </summary>
        /// <param name="td">the data selected by the user in the Dialog</param>
        public void OpenTruePlanning(TPProjectDetails td)
        {
            LogMsg("called: OpenTruePlanning");
            LogMsg("Start: " + ToString() + ".OpenTruePlanning");
            try
            {
                // A null td returns quietly, before any state changes.
                if (td == null) return;

                // Name and owner are stored before the open-project check, so they hold the new
                // values even when the method returns early.
                projName = td.Name;
                projOwner = td.Owner;

                if (projectOpenFlag)    // project is open
                {
                    // Same name as the project already open in the bridge means there is nothing
                    // to do. Only the name is compared, not the owner or the version.
                    if (projName == _tpBridge.GetOpenProjectName())
                    {
                        // we should not get here, do nothing just return
                        return;
                    }
                    else
                    {
                        // different project name
                        CloseProject();
                        // CloseTruePlanning calls CloseProject again. That second call returns at
                        // once because CloseProject has already cleared projectOpenFlag.
                        CloseTruePlanning();
                    }
                }
                // Only the backend session for td.TPVersion is started here. No project is loaded
                // and ProjectOpenEvent is not raised, so the open flag and the dirty flag are both
                // left false.
                projectOpenFlag = false;
                ProjectDirtyStatusChanged(false);
                OpenTruePlanning(td.TPVersion);

                
            }
            catch (Exception e)
            {
                // Logs and rethrows with throw; so the original stack trace is kept.
                LogMsg("Err: " + e.Message); throw;
            }
        }

        public void OpenProject(TPProjectDetails td)
        {
            // td must be non-null here, because FileName is read before either callee's null
            // check. An empty or null FileName selects the database path.
            if (string.IsNullOrEmpty(td.FileName)) OpenProjectFromDB(td);
            else OpenProjectWithTPFile(td);
        }

        public void OpenProjectFromDB(TPProjectDetails td)
        {
            LogMsg("called: OpenProject");
            LogMsg("Start: " + ToString() + ".OpenProject");
            try
            {
                if (td == null) return;

                projName = td.Name;
                projOwner = td.Owner;

                // A different project already open is closed, together with its backend session,
                // before the new one opens.
                if (projectOpenFlag)    // project is open
                {
                    if (projName == _tpBridge.GetOpenProjectName())
                    {
                        // we should not get here, do nothing just return
                        return;
                    }
                    else
                    {
                        // different project name
                        CloseProject();
                        CloseTruePlanning();
                    }
                }

                // Reuses the running session when the version matches. Otherwise OpenTruePlanning
                // closes the old session and starts a new one.
                OpenTruePlanning(td.TPVersion);
                // The open flag and the dirty flag are set before the bridge call. If the bridge
                // call fails, the inner catch clears only the open flag and then rethrows.
                projectOpenFlag = true;
                ProjectDirtyStatusChanged(true);

                try
                { 
                    _tpBridge.OpenProject(td);
                    // The currency symbol is later stamped on activity rows and passed to every
                    // XML export.
                    projCurrencySymbol = _tpBridge.GetOpenProjectCurrencySymbol();
                    // fire off the event
                    if (ProjectOpenEvent != null)
                    {
                        ProjectOpenEvent(this, new EventArgs());
                    }

                }
                catch
                {
                    projectOpenFlag = false;
                    throw;
                }
            }
            catch (Exception e)
            {
                LogMsg("Err: " + e.Message); throw;
            }
        }

        public void OpenProjectWithTPFile(TPProjectDetails td)
        {
            LogMsg("called: OpenProject");
            LogMsg("Start: " + ToString() + ".OpenProject");
            try
            {
                if (td == null) return;

                // A file-based open has no database name or owner, so both are cleared. No check
                // is made for a project that is already open.
                projName = string.Empty;
                projOwner = string.Empty;

                // Starts a no-session backend for the version. OpenTruePlanningForFile sets
                // OpenFromFile to false, so IsOpenProjectFromFile stays false after this path too.
                OpenTruePlanningForFile(td.TPVersion);
                projectOpenFlag = true;
                ProjectDirtyStatusChanged(true);

                try
                {
                    _tpBridge.OpenProjectFromFile(td);
                    projCurrencySymbol = _tpBridge.GetOpenProjectCurrencySymbol();
                    // fire off the event
                    if (ProjectOpenEvent != null)
                    {
                        ProjectOpenEvent(this, new EventArgs());
                    }

                }
                catch
                {
                    projectOpenFlag = false;
                    throw;
                }
            }
            catch (Exception e)
            {
                LogMsg("Err: " + e.Message); throw;
            }
        }
        /// <summary>
        /// This function fills the trees on the left and the right: All the data IN TP.
        /// This is only used when a project is open.
        /// </summary>
        public void FillTrees()
        {
            LogMsg("called: FillTrees");
            _myLog.AddMessage("TPProject.FillTrees: FillPbsTreeFromProject");

            // The PBS must be built first, because CalcPercentUsedForActivities below runs on
            // _pbsTreeNode and the bridge fills the global tree against the open project.
            FillPBSTreeFromProject();
            _myLog.AddMessage("TPProject.FillTrees FillGlobalCOTree");

            // This should be updated when the activities are updated as well
            _gcoTreeNode = new GCOTreeCostObject();
            _tpBridge.FillGlobalCOTree(ref _gcoTreeNode);
            _myLog.AddMessage("TPProject.FillTrees: CalcPercentUsedForActivities");
            _pbsTreeNode.CalcPercentUsedForActivities();
        }

        /// <summary>
        /// Clear all internal data
        /// </summary>
        public void ClearData()
        {
            // The flat lists and the trees are dropped, but the flags, the bridge, actOrderList
            // and the lookup dictionaries are kept. The dictionaries keep pointing at the old
            // nodes until RebuildDictionaries runs again.
            tpMapName = string.Empty;
            _pbsList = null;
            _pbsTreeNode = null;
            _wbsTreeList = null;
            _wbsTreeNode = null;
            _gcoTreeNode = null;
        }

        public void CloseProject()
        {
            LogMsg("called: CloseProject");
            LogMsg("Start: " + ToString() + ".CloseProject");

            try
            {
                // Repeated calls return here. This is what makes it harmless that OpenTruePlanning
                // and CloseTruePlanning both call it.
                if (!projectOpenFlag) return;   // no double call

                // A project loaded by FillPbsAndWbsFromFile never opened a project in the bridge,
                // so nothing is closed there.
                if (!OpenFromFile)  // if the project was opened from file it never opened the backend, no need to close
                {
                    _tpBridge.CloseProject();
                }

                _pbsList = null;
                _pbsTreeNode = null;
                _wbsTreeList = null;
                _wbsTreeNode = null;
                _gcoTreeNode = null;

                OpenFromFile = false;
                projectOpenFlag = false;
                // The dirty flag is cleared without saving. Callers that need the mappings kept
                // must store them first.
                ProjectDirtyStatusChanged(false);

                // fire off the event
                if (ProjectClosedEvent != null)
                {
                    ProjectClosedEvent(this, new TPProject_ProjectClosedArgs(this));
                }
            }
            catch (Exception e)
            {
                LogMsg("Err: " + e.Message); throw;
            }
        }

        public void CloseTruePlanning()
        {
            LogMsg("called: CloseTruePlanning");
            LogMsg("Start: " + ToString() + "CloseTruePlanning");

            try
            {

                // fire off the event
                if (ProjectClosingEvent != null)
                {
                    // Raised before CloseProject, so handlers still see the open project and its
                    // trees.
                    ProjectClosingEvent(this, new TPProject_ProjectClosingArgs(this));
                }
                CloseProject();
                // The backend session is closed only if one was started. The version is then
                // cleared, so the next private open always creates a new bridge.
                if (tpOpen) _tpBridge.CloseTruePlanning();
                tpOpen = false;
                _TPVersion = string.Empty;
                ProjectDirtyStatusChanged(false);
            }
            catch (Exception e)
            {
                LogMsg("Err: " + e.Message); throw;
            }
        }

        public string GetCOName(Guid Id)
        {
            LogMsg("called: GetCOName");
            _myLog.AddMessage("Start: " + ToString() + ".GetCOName");
            string coName = string.Empty;
            try
            {
                // Passed straight to the bridge. This needs an open bridge and a log set with
                // SetLog.
                coName = _tpBridge.GetCOName(Id);
            }
            catch (Exception e)
            {
                _myLog.AddMessage("Err: " + e.Message); throw;
            }
            return coName;
        }

        public List<TPInput> GetInputs(Guid Id, bool incLifeCycle, bool hideZeroVal)
        {
            return GetInputsFromPbsNode(Id, incLifeCycle, hideZeroVal);
        }

        /// <summary>
        /// Reads inputs from the in-memory PBS node, not from the bridge. Life-cycle inputs are
        /// dropped unless incLifeCycle is set. With hideZeroVal, inputs that parse to 0 or less are
        /// hidden, but values that do not parse are kept. For example "0" and "-5" are hidden,
        /// while "n/a" is shown unchanged.
        /// </summary>
        public List<TPInput> GetInputsFromPbsNode(Guid Id, bool incLifeCycle, bool hideZeroVal)
        {
            List<TPInput> resList = new List<TPInput>();

            // A null result (no node for Id) gives an empty list.
            List<PBSTreeInput> inputsForBase = _pbsTreeNode.GetInputsForBase(Id);
            if (inputsForBase != null)
            {
                foreach (var input in inputsForBase)
                {
                    if (incLifeCycle || (!input.IsLifeCycle))
                    {
                        double num;
                        bool numFailed = false;
                        // Parsed with the NumStyle and EngCulture settings from Global. A failure
                        // is recorded so that hideZeroVal cannot hide text values.
                        if (!double.TryParse(input.Value, Global.NumStyle, Global.EngCulture, out num))
                        {
                            num = 0.0;
                            numFailed = true;
                        }

                        if (!hideZeroVal || numFailed || num > 0.0)
                        {
                            TPInput newrow = new TPInput();
                            newrow.Name = input.Name;
                            newrow.Unit = input.Unit;
                            newrow.Note = input.Note;
                            // Formatting is done by GetFormattedInput, which re-parses the raw
                            // value.
                            newrow.Value = GetFormattedInput(input.Value, input);
                            resList.Add(newrow);
                        }
                    }
                }
            }
            return resList;
        }

        /// <summary>
        /// This will setup each of the TP backends that are valid
        /// </summary>
        public void ConfigureEnvironment()
        {
            LogMsg("TPProject.IsTPLicensed started", "Normal");
            List<string> avail = null;
            try
            {
                avail = GetAvailableTPVersions();
            }
            catch (Exception e)
            {
                // A failed registry read is logged, and the method returns without configuring
                // anything.
                LogMsg(string.Format("TPProject.ConfigureEnvironment {0}", e.ToString()));
                return;
            }
            if (avail == null)
            {
                LogMsg("TPProject.ConfigureEnvironment: no versions were found in the registry");
            }


            try
            {

                // the lists below should be the same
                if (versionList == null)
                {
                    throw new Exception("TPPRoject.ConfigureEnvironment: versionList is null");
                }

                foreach (string tpVersion in versionList)
                {
                    LogMsg("TPProject.ConfigureEnvironment Checking " + tpVersion , "Verbose");
                    // Registry versions are matched against versionList by exact string.
                    if (!avail.Contains(tpVersion))
                    {
                        LogMsg("TPProject.ConfigureEnvironment " + tpVersion + " was not found in list of avaiable versions");
                        continue;    // next in list
                    }
                    else 
                    {

                        ITruePlanningBridge tpBridge = TPBridgeFactory.GetTPBridge(tpVersion, myStringMapper, _myLog);

                        if (tpBridge == null) throw new Exception("TruePlanning version: " + tpVersion + " is invalid");
                        LogMsg("TPProject.ConfigureEnvironment Checking: " + tpVersion, "Verbose");
                        tpBridge.ConfigureEnvironment();

                        LogMsg(tpVersion + " configured");
                    }
                }
            }
            catch (Exception e)
            {
                LogMsg(string.Format("TPProject.ConfigureEnvironment  {0}", e.ToString()));
            }
        }

        /// <summary>
        /// Returns true if at least one version present in both the registry and versionList
        /// reports a license. Any exception returns false, even one thrown after a licensed version
        /// has already been found.
        /// </summary>
        public bool IsTPLicensed()
        {
            LogMsg("TPProject.IsTPLicensed started" , "Normal");
            List<string> avail = null;
            try
            {
                avail = GetAvailableTPVersions();
            }
            catch (Exception e)
            {
                LogMsg(string.Format("TPProject.IsTPLicensed {0}" , e.ToString()));
                return false;
            }
            if (avail == null) 
            {
                LogMsg("TPProject.IsTPLicensed: no versions were found in the registry");
                return false;
            }

              
            bool foundActive = false;
            try 
            {
                
                // the lists below should be the same
                if (versionList == null)
                {
                    throw new Exception("TPPRoject.IsTPLicesed: versionList is null");
                }

                foreach (string tpVersion in versionList)
                {
                    LogMsg("TPProject.IsTPLicensed Checking " + tpVersion, "Verbose");
                    if (!avail.Contains(tpVersion))
                    {
                        LogMsg("TPProject.IsTPLicensed " + tpVersion +" was not found in list of avaiable versions");
                        continue;    // next in list
                    }
                    else
                    {

                        ITruePlanningBridge tpBridge = TPBridgeFactory.GetTPBridge(tpVersion, myStringMapper, _myLog);

                        if (tpBridge == null) throw new Exception("TruePlanning version: " + tpVersion + " is invalid");
                        LogMsg("TPProject.IsTPLicensed Checking: " + tpVersion, "Verbose");
                        // Each candidate gets its own new bridge. The loop does not stop at the
                        // first licensed version, so every candidate is logged.
                        if (tpBridge.IsTPLicensed())
                        {
                            foundActive = true;
                            LogMsg(tpVersion +" is Licensed");
                        }
                        else
                        {
                            LogMsg(tpVersion + " is NOT Licensed");
                        }
                        
                    }
                }
                return foundActive;
            }
            catch (Exception e)
            {
                LogMsg(string.Format("TPProject.IsTPLicensed  {0}", e.ToString()));     
                return false;
            }
        }

        /// <summary>
        /// Returns the registry list from GetAvailableTPVersions unchanged. No license query is
        /// made, and a missing registry key is not caught here.
        /// </summary>
        public List<string> GetLicensedVersions()
        {
            LogMsg("TPProject.GetLicenedVersions start", "Verbose");
            List<string> list = GetAvailableTPVersions();
            List<string> retVal = new List<string>();
            return list;
        }

        /// <summary>
        /// This function called from the ProjectOpen dialog to get the list.
        /// The possible projects list only PBS projects
        /// </summary>
        /// <param name="TPVersion"></param>
        /// <returns></returns>
        public List<TPProjectDetails> GetProjectList(string TPVersion)
        {
            LogMsg("Start: " + ToString() + ".GetProjectList");

            List<TPProjectDetails> projectList = null;

            try
            {
                ITruePlanningBridge tpBridge = TPBridgeFactory.GetTPBridge(TPVersion, myStringMapper, _myLog);
                tpBridge.OpenTruePlanning();
                projectList = tpBridge.GetProjectList(TPVersion);
                tpBridge.CloseTruePlanning();
            }
            catch (Exception e)
            {
                _myLog.AddMessage("Err: " + e.Message); throw;
            }
            LogMsg("End: " + ToString() + ".GetProjectList");
            return projectList;
        }

        /// <summary>
        /// Reuses the session when one is open with the same version. Otherwise it closes the
        /// current one (raising the closing and closed events) and creates, configures and opens a
        /// new bridge.
        /// </summary>
        private void OpenTruePlanning(string TPVersion)
        {
            OpenFromFile = false;
            LogMsg("called: OpenTruePlanning");
            _myLog.AddMessage("Start: " + ToString() + ".OpenTruePlanning");
            try
            {
                // The version test is a plain string comparison, so a differently spelled string
                // for the same version still reopens the session.
                if ((!tpOpen) || (TPVersion != _TPVersion))
                {
                    if (tpOpen) CloseTruePlanning();
                    _TPVersion = TPVersion;

                    _tpBridge = TPBridgeFactory.GetTPBridge(TPVersion, myStringMapper, _myLog);
                    // The connection name comes from the registry for this version. When none is
                    // found it is the literal "NOTFOUND", and that value is passed to the bridge
                    // as is.
                    _tpBridge.SetConnectionName(GetConnectionName(TPVersion));
                    _tpBridge.SetLog(_myLog);

                    _tpBridge.OpenTruePlanning();
                    tpOpen = true;
                }
            }
            catch (Exception e)
            {
                _myLog.AddMessage("Err: " + e.Message); throw;
            }
        }
        /// <summary>
        /// Same reuse rule as OpenTruePlanning, but it opens with OpenTruePlanningNoSession and
        /// sets no connection name. The reuse check does not tell the two kinds of session apart,
        /// so a session of the same version opened by the other method is kept.
        /// </summary>
        private void OpenTruePlanningForFile(string TPVersion)
        {
            OpenFromFile = false;
            LogMsg("called: OpenTruePlanning");
            _myLog.AddMessage("Start: " + ToString() + ".OpenTruePlanning");
            try
            {
                if ((!tpOpen) || (TPVersion != _TPVersion))
                {
                    if (tpOpen) CloseTruePlanning();
                    _TPVersion = TPVersion;

                    _tpBridge = TPBridgeFactory.GetTPBridge(TPVersion, myStringMapper, _myLog);
                    _tpBridge.SetLog(_myLog);


                    _tpBridge.OpenTruePlanningNoSession();
                    tpOpen = true;
                }
            }
            catch (Exception e)
            {
                _myLog.AddMessage("Err: " + e.Message); throw;
            }
        }
        /// <summary>
        /// Simple function to return a list of returned activities for the given pbs node
        /// </summary>
        /// <param name="Id"></param>
        /// <returns></returns>
        public List<TPActivityDetails> GetActivityInfo(Guid Id)
        {
            List<TPActivityDetails> actList = GetActivityInfoFromPbsNode(Id);
            double totalCostLabor = 0.0;
            double totalCost = 0.0;
            double totalLabor = 0.0;

            foreach (var act in actList)
            {
                totalCostLabor += act.GetRawEstimatedCostLabor();
                totalCost += act.GetRawEstimatedCost();
                totalLabor += act.GetRawLaborRequirement();
            }

            TPActivityDetails totalRow = new TPActivityDetails(projCurrencySymbol);
            totalRow.Name = "Total";
            totalRow.AddValues(totalCost, totalCostLabor, totalLabor);
            actList.Add(totalRow);
            return actList;
        }

        /// <summary>
        /// function created to address the old way of working.  Now the parentness is addresed by a flag.
        /// This is slow when we have many levels.
        /// TP Returns the costs with Children when it searches since it in the folder structure
        /// Here we need to add the children to imitate TP.
        /// </summary>
        /// <param name="Id"></param>
        /// <returns></returns>
        public List<TPActivityDetails> GetActivityInfoIncKids(Guid Id)
        {
            List<Guid> all = new List<Guid>();
            all.Add(_pbsTreeNode.GetCObyId(Id).Id);
            // The starting Id is added first, then GetChildCOGuids appends the descendants to the
            // same list.
            _pbsTreeNode.GetCObyId(Id).GetChildCOGuids(ref all);

            double totalCostLabor = 0.0;
            double totalCost = 0.0;
            double totalLabor = 0.0;

            SortedDictionary<int, TPActivityDetails> actDict = new SortedDictionary<int, TPActivityDetails>();

            foreach (Guid id in all)
            {
                List<TPActivityDetails> actList = null;
                actList = GetActivityInfoFromPbsNode(id);
                foreach (TPActivityDetails act in actList)
                {
                    totalCostLabor += act.GetRawEstimatedCostLabor();
                    totalCost += act.GetRawEstimatedCost();
                    totalLabor += act.GetRawLaborRequirement();

                    int actOrderIndex = -1;
                    // actOrderList is filled only when a PBS tree is built. An activity name not
                    // found there throws instead of being placed out of order.
                    if (!actOrderList.Keys.Contains(act.Name)) throw new Exception("Activity not found in Activity order list");
                    actOrderIndex = actOrderList[act.Name];

                    if (actDict.Keys.Contains(actOrderIndex))
                    {
                        // The first row seen for an activity is kept and receives the later sums.
                        // Those rows are new objects made by GetActivityInfoFromPbsNode, so the
                        // tree itself is not changed.
                        actDict[actOrderIndex].AddValues(act.GetRawEstimatedCost(), act.GetRawEstimatedCostLabor(), act.GetRawLaborRequirement());
                    }
                    else
                    {
                        actDict.Add(actOrderIndex, act);
                    }
                }
            }

            TPActivityDetails totalRow = new TPActivityDetails(projCurrencySymbol);
            totalRow.Name = "Total";
            totalRow.AddValues(totalCost, totalCostLabor, totalLabor);
            List<TPActivityDetails> actListOut = new List<TPActivityDetails>();
            foreach (var entry in actDict) actListOut.Add(entry.Value);
            actListOut.Add(totalRow);
            return actListOut;
        }

        /// <summary>
        /// Builds display rows from the in-memory PBS node, with each number turned into text by
        /// ToString in the current culture.
        /// </summary>
        public List<TPActivityDetails> GetActivityInfoFromPbsNode(Guid Id)
        {
            List<TPActivityDetails> actList = new List<TPActivityDetails>();

            List<PBSTreeAct> activitiesForBase = _pbsTreeNode.GetActivitiesForBase(Id);
            if (activitiesForBase != null)
            {
                foreach (var act in activitiesForBase)
                {
                    // An activity is skipped only when both labor and cost round to 0 or below.
                    // Math.Round rounds halves to even, so cost 0.5 with labor 0.4 is skipped,
                    // while cost 0.6 rounds to 1 and is kept.
                    if (Math.Round(act.LaborRequirement) <= 0.0 && Math.Round(act.EstimatedCost) <= 0.0)
                    {
                        continue;
                    }
                    TPActivityDetails newrow = new TPActivityDetails(projCurrencySymbol);
                    newrow.Name = act.Name;
                    newrow.EstimatedCost = act.EstimatedCost.ToString();
                    newrow.EstimatedCostLabor = act.EstimatedCostLabor.ToString();
                    newrow.LaborRequirement = act.LaborRequirement.ToString();
                    actList.Add(newrow);
                }
            }
            return actList;
        }

        public List<TPMetricDetails> GetMetricInfo(Guid Id, bool incLifeCycle, bool hideZeroMetrics)
        {
            return GetMetricInfoFromPbsNode(Id,incLifeCycle,hideZeroMetrics);
        }

        /// <summary>
        /// Same filtering as GetInputsFromPbsNode: life-cycle metrics are dropped unless
        /// incLifeCycle is set, and hideZeroMetrics hides only values that parse to 0 or less.
        /// </summary>
        public List<TPMetricDetails> GetMetricInfoFromPbsNode(Guid Id, bool incLifeCycle, bool hideZeroMetrics)
        {
            List<TPMetricDetails> resList = new List<TPMetricDetails>();

            List<PBSTreeMetric> metricsForBase = _pbsTreeNode.GetMetricsForBase(Id);
            if (metricsForBase != null)
            {
                foreach (var metric in metricsForBase)
                {
                    if (incLifeCycle || (!metric.IsLifeCycle))
                    {
                        double num;
                        bool numFailed = false;
                        if (!double.TryParse(metric.Value, Global.NumStyle, Global.EngCulture, out num))
                        {
                            num = 0.0;
                            numFailed = true;
                        }

                        if (!hideZeroMetrics || numFailed || num > 0.0)
                        {
                            TPMetricDetails newrow = new TPMetricDetails();
                            newrow.Name = metric.Name;
                            newrow.Unit = metric.Unit;
                            // Only values that parse are formatted. Text values are copied
                            // unchanged.
                            if (!numFailed)
                                newrow.Value = GetFormattedMetric(metric.Value, metric);
                            else
                                newrow.Value = metric.Value;
                            resList.Add(newrow);
                        }
                    }
                }
            }
            return resList;
        }

        /// <summary>
        /// Currency and hour values get no decimals (N0) and all others get two (N2), using the
        /// current culture. For example 1234.567 becomes "1,235" or "1,234.57" under an English
        /// culture. Text that does not parse is returned unchanged.
        /// </summary>
        private string GetFormattedInput(string value, PBSTreeInput m)
        {
            string ret = string.Empty;
            double num = 0.0;
            if (double.TryParse(value, Global.NumStyle, Global.EngCulture, out num))
            {
                if (m.IsCurrencyType || m.IsHoursType)
                {
                    ret = string.Format("{0:N0}", num);
                }
                else
                {
                    ret = string.Format("{0:N2}", num);
                }
            }
            else ret = value;
            return ret;
        }

        private string GetFormattedMetric(string value, PBSTreeMetric m)
        {
            string ret = string.Empty;
            double num = 0.0;
            if (double.TryParse(value, Global.NumStyle, Global.EngCulture, out num))
            {
                if (m.IsCurrencyType || m.IsHoursType)
                {
                    ret = string.Format("{0:N0}", num);
                }
                else
                {
                    ret = string.Format("{0:N2}", num);
                }
            }
            else ret = value;
            return ret;
        }
        public List<TPNoteDetail> GetNoteInfo(Guid Id)
        {
            // A project loaded from a map file has no bridge project to ask, so its notes come
            // from the tree.
            if (OpenFromFile)
            {
                return GetNoteInfoFromPbsNode(Id);
            }
            else
            {
                return GetNoteInfoFromProject(Id);
            }
        }

        public List<TPNoteDetail> GetNoteInfoFromPbsNode(Guid Id)
        {
            List<TPNoteDetail> nList = new List<TPNoteDetail>();

            // The cost object must exist in the tree, because the result is used without a null
            // check. The list always holds exactly one note.
            PBSTreeBase nbase = _pbsTreeNode.GetBaseForCO(Id);
            TPNoteDetail note = new TPNoteDetail();
            note.Note = nbase.Note;
            nList.Add(note);
            return nList;
        }

        public List<TPNoteDetail> GetNoteInfoFromProject(Guid Id)
        {
            LogMsg("called: GetNoteInfo");
            _myLog.AddMessage("Start: " + ToString() + ".GetNoteInfo");
            List<TPNoteDetail> nList = null;
            try
            {
                nList = new List<TPNoteDetail>();
                TPNoteDetail nNote = new TPNoteDetail();
                // The list always holds exactly one note, read from the bridge for the cost
                // object.
                nNote.Note = _tpBridge.GetNoteInfoFromCO(Id);
                nList.Add(nNote);
            }
            catch (Exception e)
            {
                _myLog.AddMessage("Err: " + e.Message); throw;
            }
            return nList;
        }
        /// <summary>
        /// Asks the open bridge for its first connection. It is separate from the public overload,
        /// which reads the default connection name from the registry.
        /// </summary>
        private string GetConnectionName()
        {
            LogMsg("called: GetConnectionName");
            _myLog.AddMessage("Start: " + ToString() + ".GetConnectionName");
            string cname = null;
            try
            {
                cname = _tpBridge.GetFirstConnectionName();
            }
            catch (Exception e)
            {
                _myLog.AddMessage("Err: " + e.Message); throw;
            }
            return cname;
        }

        /// <summary>
        /// This command will clear out any existing assignments of the mapping assigmnments between the COs and WBS
        /// </summary>
        public void ClearExistingMappings()
        {
            LogMsg("called: ClearExistingMappings");
            _myLog.AddMessage("Calling: ClearExistingWBSMappingTags");

            _myLog.AddMessage("ClearAssignments");
            if (_pbsTreeNode != null) _pbsTreeNode.ClearAssignments();
            if (_wbsTreeNode != null) _wbsTreeNode.Clear();
        }

        /// <summary>
        /// Thsi funciton validates the data source to load
        /// </summary>
        /// <param name="fileName"></param>
        /// <returns></returns>
        public string ValidateMappingFile(string fileName)
        {
            SpreadsheetGear.IWorkbook b = Factory.GetWorkbook(fileName);
            foreach (SpreadsheetGear.IWorksheet sheet in b.Worksheets)
            {
                if (string.Compare(sheet.Name, TPProject.MappingText, true) == 0)
                {
                    // The used range of the sheet becomes a DataTable that ValidateDataSource
                    // checks against the required column names and types.
                    System.Data.DataTable dt = sheet.UsedRange.GetDataTable(GetDataFlags.None);
                    return ValidateDataSource(dt);
                }
            }

            return string.Empty;
        }

        public void NewWBSFileOpened(string fileName, bool importMappings)
        {
            LogMsg("called: NewWBSFileOpened");
            // Does nothing unless a project is open, so the WBS is never loaded without a PBS to
            // map against.
            if (!projectOpenFlag) return;
            _myLog.AddMessage("Opening wbs file from inside NewWBSFileOpened: " + fileName);

            // Old assignments point at the previous WBS, so they are cleared before the new WBS
            // replaces it.
            ClearExistingMappings();
            _myLog.AddMessage("CreateXMLForWBS");
            FillObjectsWithNewWBS(fileName, importMappings);

            _myLog.AddMessage("StoreFullWBS");

            _myLog.AddMessage("ProcessWBSElementsParentStatus");

            _gcoTreeNode = new GCOTreeCostObject();
            // Without a bridge the global cost-object tree is derived from _pbsList.
            // FillGCOTreeFromPBS also creates its own root.
            if (_tpBridge == null) FillGCOTreeFromPBS();
            else _tpBridge.FillGlobalCOTree(ref _gcoTreeNode);
        }

         private void FillObjectsWithNewWBS(string fileName, bool importMappings)
        {
            // The test is a case-sensitive substring match. "plan.csv" takes the CSV path, while
            // "plan.CSV" and "plan.xlsx" take the Excel path.
            if (fileName.Contains(".csv")) FillObjectsWithNewWBSFromCSV(fileName);
            else FillObjectsWithNewWBSFromExcel(fileName, importMappings);
        }

        private void FillObjectsWithNewWBSFromExcel(string fileName, bool importMappings)
        {
            ExcelAccess xa = new ExcelAccess(_myLog);

            //fills a SortedDictionary of element number and string[0-10]
            //where the dictionary member is one WBS and the string[10] are the levels + 1 for children
            var dict = xa.GetWBS(fileName);

            //we need to store the WBSTreeList
            _wbsTreeList = new WbsTreeList();

            //we need to store the WBS TREE
            _wbsTreeList.FillList(dict);

            // The first element becomes the root, so an empty WBS list makes First() throw.
            _wbsTreeNode = new WbsTreeNode(_wbsTreeList.eleList.First());

            //now we have everything to build the tree
            _myLog.AddMessage("BuildTree");
            _wbsTreeNode.BuildTree(_wbsTreeList);

            // Rebuilt before the mapping import, because FromMappingTable resolves WBS names
            // through _wbsElementFullNameDict.
            RebuildDictionaries();
            if (importMappings)
            {
                SpreadsheetGear.IWorkbook b = Factory.GetWorkbook(fileName);
                foreach (SpreadsheetGear.IWorksheet sheet in b.Worksheets)
                {
                    if (string.Compare(sheet.Name, TPProject.MappingText, true) == 0)
                    {
                        System.Data.DataTable dt = sheet.UsedRange.GetDataTable(GetDataFlags.None);
                        // FromMappingTable replaces the assignments of every PBS resource with the
                        // sheet's rows.
                        FromMappingTable(dt);
                    }
                }
            }
        }

        private void FillObjectsWithNewWBSFromCSV(string fileName)
        {
            LogMsg("called: CreateXMLForWBS");
            // With no open project the WBS is cleared and the file is not read.
            if (!projectOpenFlag)
            {
                _wbsTreeList = null;
                _wbsTreeNode = null;
                return;
            }

            StreamReader st = new StreamReader(fileName);

            // row order wbs name
            List<WbsTreeElement> sList = new List<WbsTreeElement>();

            string line = String.Empty;
            int elementOrder = 1;
            // load the file contents
            SortedDictionary<int, List<string>> eList = new SortedDictionary<int, List<string>>();

            // Each line must hold exactly an id and a name. It is first split on the quoted
            // separator "," and, if that does not give two parts, on plain commas.
            // "\"1.1\",\"Design\"" and 1.1,Design both give 1.1 and Design, while an unquoted name
            // containing a comma gives three parts and throws.
            while ((line = st.ReadLine()) != null)
            {
                string[] columns = System.Text.RegularExpressions.Regex.Split(line, "\",\"");
                if (columns.Length != 2)
                {
                    columns = System.Text.RegularExpressions.Regex.Split(line, ",");
                    if (columns.Length != 2) throw new Exception("WBS CSV file malformed at line: " + elementOrder.ToString());
                }

                // Quotes left over from splitting on the quoted separator are removed from both
                // parts.
                string id = System.Text.RegularExpressions.Regex.Replace(columns[0], "\"", "");
                string name = System.Text.RegularExpressions.Regex.Replace(columns[1], "\"", "");

                List<string> l = new List<string>();
                l.Add(id);
                l.Add(name);

                // Keys start at 1 and follow line order, which is the flat order that FillList
                // receives.
                eList.Add(elementOrder, l);

                elementOrder++;
            }
            st.Close();

            //we need to store the WBSTreeList
            _wbsTreeList = new WbsTreeList();

            //we need to store the WBS TREE
            _wbsTreeList.FillList(eList);

            // after:  the above populates only the in Id and flat order (1, 2, 3, ..NN)
            _wbsTreeNode = new WbsTreeNode(_wbsTreeList.eleList.First());

            //now we have everything to build the tree
            _myLog.AddMessage("BuildTree");
            _wbsTreeNode.BuildTree(_wbsTreeList);

            RebuildDictionaries();
        }
        public void StoreMappingXml(string fileName)
        {
            // Storing through this overload always clears the dirty flag.
            StoreMappingXml(fileName, true);
        }
        /// <summary>
        /// Without a bridge, the launch product's name picks the layout. The first named product
        /// uses its ExePath as the project name and parses its DefaultName as a Guid (a non-Guid
        /// throws). The next three names use fileName and a new Guid. Any other product gets an
        /// empty PBS/WBS skeleton named after the file.
        /// </summary>
        public void StoreMappingXml(string fileName, bool impactDirtyFlag)
        {
            LogMsg("called: StoreMappignXML");
            string xml = string.Empty;
            if (_tpBridge == null)
            {
                if (myLaunchInfo.CurExternalProduct.Name == "TruePlanning")
                {
                    IXmlHandler xh = XmlHandlerFactory.GetCurrentHandler(myStringMapper);
                    xh.SaveFullXmlToFile(myLaunchInfo.CurExternalProduct.ExePath
                        , new Guid(myLaunchInfo.CurExternalProduct.DefaultName)
                        , projCurrencySymbol
                        , _wbsTreeNode, _pbsTreeNode
                        , GetWbsFiscalYearDataForExport(), null, fileName);
                }
                else if (myLaunchInfo.CurExternalProduct.Name == "TPQDV")
                {
                    IXmlHandler xh = XmlHandlerFactory.GetCurrentHandler(myStringMapper);
                    xh.SaveFullXmlToFile(fileName   // just a random name
                   , System.Guid.NewGuid()
                   , projCurrencySymbol
                   , _wbsTreeNode, _pbsTreeNode
                   , GetWbsFiscalYearDataForExport(), null, fileName);
                }
                else if (myLaunchInfo.CurExternalProduct.Name == "commandline" || myLaunchInfo.CurExternalProduct.Name == "MapFromFile")
                {
                    IXmlHandler xh = XmlHandlerFactory.GetCurrentHandler(myStringMapper);
                    xh.SaveFullXmlToFile(
                                            fileName   // just a random name
                                            , System.Guid.NewGuid()
                                            , projCurrencySymbol
                                            , _wbsTreeNode, _pbsTreeNode
                                            , GetWbsFiscalYearDataForExport(), null, fileName);
                }
                else
                {
                    IXmlHandler xh = XmlHandlerFactory.GetCurrentHandler(myStringMapper);
                    xml = xh.GetEmptyPbsWbsXml(Path.GetFileNameWithoutExtension(fileName));
                    SaveXMLToFile(fileName, xml);
                }
            }
            else
            {
                // With a bridge, the open project's name and database id are written, so a reload
                // can identify the project.
                Guid openDbId = _tpBridge.GetOpenProjectdId();
                IXmlHandler xh = XmlHandlerFactory.GetCurrentHandler(myStringMapper);
                xh.SaveFullXmlToFile(_tpBridge.GetOpenProjectName()
                                        , openDbId
                                        , projCurrencySymbol
                                        , _wbsTreeNode, _pbsTreeNode
                                        , GetWbsFiscalYearDataForExport(), null, fileName);
            }
            // Pass false to write a copy without marking the project saved.
            if (impactDirtyFlag) ProjectDirtyStatusChanged(false);
        }

        /// <summary>
        /// Writes the map to myLaunchInfo.LaunchFileName and then runs the launch product's
        /// executable on that file. The log text names StoreMappignXML.
        /// </summary>
        public void SaveToExternalProduct()
        {
            LogMsg("called: StoreMappignXML");
            string xml = string.Empty;
            if (_tpBridge == null)
            {
                if (myLaunchInfo.CurExternalProduct.Name == "TPQDV")
                {
                    IXmlHandler xh = XmlHandlerFactory.GetCurrentHandler(myStringMapper);
                    xh.SaveFullXmlToFile(
                                            myLaunchInfo.CurExternalProduct.Name
                                       , System.Guid.NewGuid()
                                       , projCurrencySymbol
                                       , _wbsTreeNode, _pbsTreeNode
                                       , GetWbsFiscalYearDataForExport(), myLaunchInfo, myLaunchInfo.LaunchFileName);
                }
                else
                {
                    IXmlHandler xh = XmlHandlerFactory.GetCurrentHandler(myStringMapper);
                    xml = xh.GetEmptyPbsWbsXml(Path.GetFileNameWithoutExtension(myLaunchInfo.TargetFile));
                    SaveXMLToFile(myLaunchInfo.LaunchFileName, xml);
                }
            }
            else
            {
                Guid openDbId = _tpBridge.GetOpenProjectdId();
                IXmlHandler xh = XmlHandlerFactory.GetCurrentHandler(myStringMapper);
                xh.SaveFullXmlToFile(_tpBridge.GetOpenProjectName()
                                        , openDbId
                                        , projCurrencySymbol
                                        , _wbsTreeNode, _pbsTreeNode
                                        , GetWbsFiscalYearDataForExport(), myLaunchInfo, myLaunchInfo.LaunchFileName);
            }
            // Waits at most 200,000 ms for the product to finish, then returns whether or not it
            // has.
            PackageExternalFile(myLaunchInfo.CurExternalProduct, myLaunchInfo.LaunchFileName);
        }

        /// <summary>
        /// Always writes projName with a new Guid. The bridge's project id is fetched, but the
        /// result is not used.
        /// </summary>
        public void StoreFullXml(string fileName)
        {
            LogMsg("called: StoreFullXML");
            Guid newGuid = Guid.NewGuid();

            if (_tpBridge != null) _tpBridge.GetOpenProjectdId();
            IXmlHandler xh = XmlHandlerFactory.GetCurrentHandler(myStringMapper);
            xh.SaveFullXmlToFile(projName
                                    , newGuid
                                    , projCurrencySymbol
                                    , _wbsTreeNode, _pbsTreeNode, GetWbsFiscalYearDataForExport(), myLaunchInfo, fileName);
        }

        /// <summary>
        /// Overwrites fileName and writes xml in 10,000-character chunks, flushing and logging
        /// after each. For example 25,000 characters are written as 10,000 + 10,000 + 5,000
        /// starting at 0, 10,000 and 20,000. An empty string gives an empty file.
        /// </summary>
        private void SaveXMLToFile(string fileName, string xml)
        {
            LogMsg("called: SaveXMLToFile");
            int totalLen = xml.Length;
            int chunkSz = 10000;

            using (System.IO.StreamWriter sw = new System.IO.StreamWriter(fileName, false))
            {
                int curPos = 0;
                while (curPos < totalLen)
                {
                    int numToWrite = chunkSz;
                    if ((curPos + numToWrite) > totalLen) numToWrite = totalLen - curPos;
                    string chunk = xml.Substring(curPos, numToWrite);
                    sw.Write(chunk);
                    sw.Flush();
                    LogMsg(string.Format("Wrote chunk starting at: {0}", curPos.ToString()), "Verbose");
                    curPos = curPos + numToWrite;
                }
                sw.Close();
            }
        }

        /// <summary>
        /// ReadLine drops line breaks, so lines are joined with nothing between them: "&lt;a&gt;"
        /// and "&lt;b/&gt;" on two lines become "&lt;a&gt;&lt;b/&gt;".
        /// </summary>
        private string GetWbsXmlFromFileInChunks(string fileName)
        {
            LogMsg("called: GetWBSXmlfromFile");

            string wbsxml = string.Empty;

            StringBuilder sb = new StringBuilder();
            using (System.IO.StreamReader sr = new System.IO.StreamReader(fileName))
            {
                while (!(sr.Peek() < 0))
                {
                    sb.Append(sr.ReadLine());
                }
                sr.Close();
            }
            return sb.ToString();
        }

        /// <summary>
        /// Reads the whole file, line breaks included.
        /// </summary>
        private string GetWbsXmlFromFile(string fileName)
        {
            LogMsg("called: GetWBSXmlfromFile");

            string wbsxml = string.Empty;
            using (System.IO.StreamReader sr = new System.IO.StreamReader(fileName))
            {
                wbsxml = sr.ReadToEnd();
                sr.Close();
            }
            return wbsxml;
        }

        /// <summary>
        /// This function fills the tree on the right: The data coming from TP
        /// </summary>
        private void FillPBSTreeFromProject()
        {
            LogMsg("called: FillPBSTreeFromProject");

            if (!projectOpenFlag)
            {
                _pbsList = new PBSTreeList();
                _pbsTreeNode = null;
            }

            // Whatever the open flag, a new list replaces the old one here, and the bridge fills
            // it by ref.
            _pbsList = new PBSTreeList();
            _myLog.AddMessage("FillPBSTreeFromProject: Filling PBS");
            _myLog.AddMessage(string.Format("FillPBSTreeFromProject: AppPath: {0}", AppPath), "Verbose");
            
            _tpBridge.FillPbsTreeList(ref _pbsList, AppPath, lcList);

            _myLog.AddMessage("FillPBSTreeFromProject: Setting Parentness");
            
            // Parent status must be set on the flat list before BuildTree uses it.
            _pbsList.SetParentStatus(_myLog);

            foreach (var item in _pbsList.coList)
            {
                _myLog.AddMessage(string.Format("Sysfolder info: Name: {0}, Order: {1}, indent {2}, isparent {3}", item.Name, item.Order, item.Indent, item.isParent.ToString()));
            }
            if (_pbsList.coList.Count() > 0)
            {
                _myLog.AddMessage("FillPBSTreeFromProject: Buiding PBSTree");
                _pbsTreeNode = new PBSTreeNode(_pbsList.coList.First(), _myLog);
                _pbsTreeNode.BuildTree(_pbsList, _myLog);
                actOrderList.Clear();
                // Cleared first so that activities from a previously loaded PBS do not keep their
                // order indexes.
                _pbsTreeNode.BuildActivityOrderList(ref actOrderList);

                CostBucket cb = new CostBucket();
                // The bucket is new and is not read afterwards here. The call is made for its
                // effect on the cost objects.
                _pbsTreeNode.SetCOCostAndLabor(ref cb);
            }
            else
            {
                // An empty PBS still gets a root with no element, so later calls on _pbsTreeNode
                // do not meet a null root.
                _pbsTreeNode = new PBSTreeNode(null, _myLog);
            }
        }

        public void FillPBSAssignmentsAndWbsFromFile(string fileName)
        {
            string tempFileName = fileName;

            // Mappings are cleared before the existence check, so a missing file returns with all
            // assignments removed.
            ClearExistingMappings();
            if (!File.Exists(fileName)) return;

            // A file with a bad encoding label is read through a corrected temporary copy, which
            // is deleted once parsing is done.
            if (XmlHandlerFactory.FileContainsBadEncodingLabel(tempFileName)) tempFileName = XmlHandlerFactory.FixBadEncodingLabel(tempFileName);

            string ipath = string.Empty;

            IXmlHandler xh = XmlHandlerFactory.GetXmlHandler(tempFileName, myStringMapper);

            // The WBS is built against the current PBS tree, so the file's assignments attach to
            // existing PBS nodes. The currency symbol is replaced by the file's.
            _wbsTreeNode = xh.FillWbsNodeFromXml(_pbsTreeNode, tempFileName, AppPath, out projCurrencySymbol);

            //This should be updated when the activities are updated as well
            _gcoTreeNode = new GCOTreeCostObject();
            if (_tpBridge == null) FillGCOTreeFromPBS();
            else _tpBridge.FillGlobalCOTree(ref _gcoTreeNode);

            if(tempFileName != fileName) XmlHandlerFactory.DeleteTempXmlFile(tempFileName);

            // The flat list object is reused when one exists, and is emptied before being refilled
            // from the new tree.
            if (_wbsTreeList == null)
            {
                _wbsTreeList = new WbsTreeList();
            }
            else
            {
                if (_wbsTreeList.eleList == null) _wbsTreeList.eleList = new List<WbsTreeElement>();
                else _wbsTreeList.eleList.Clear();
            }
            _wbsTreeNode.FillWBSTreeList(ref _wbsTreeList);

            // Name lookups are refreshed to point at the new WBS nodes.
            RebuildDictionaries();
        }

        /// <summary>
        /// This function should be called only when TrueMapper launchs TrueEstimate
        /// There entire point is to support the non-com only session
        /// With the current approach we will not need to call GetWbsNode in the datavaccessor. that call will set a cursor and give the wbs name
        /// To do this we need to fill the gco tree and and populate the wbs name form the wbs tree
        /// </summary>
        /// <param name="fileName"></param>
        public void FillPBSAssignmentsAndWbsFromFileNoCOM(string fileName)
        {
            string tempFileName = fileName;

            ClearExistingMappings();
            if (!File.Exists(fileName)) return;

            if (XmlHandlerFactory.FileContainsBadEncodingLabel(tempFileName)) tempFileName = XmlHandlerFactory.FixBadEncodingLabel(tempFileName);

            string ipath = string.Empty;

            IXmlHandler xh = XmlHandlerFactory.GetXmlHandler(tempFileName, myStringMapper);
            // projName and projId come from the file, because no bridge is open to supply them.
            xh.GetProjectNameandId(out projName, out projId, tempFileName);
            _wbsTreeNode = xh.FillWbsNodeFromXml(_pbsTreeNode, tempFileName, AppPath, out projCurrencySymbol);
            // Needs _pbsList to be loaded already. Only parent flags are recomputed; the list is
            // not reloaded.
            _pbsList.SetParentStatus(_myLog);
            FillGCOTreeFromPBS(); // to fill the WBS Name incase we TE
            

            if (tempFileName != fileName) XmlHandlerFactory.DeleteTempXmlFile(tempFileName);
            RebuildDictionaries();
        }

        /// <summary>
        /// Fills the PBS assignments from the tpmap file.  Assumes that the WBS tree is already created by the input provided by the user.
        /// </summary>
        public void FillPBSAssignmentsAndWbsFromFileForTPQDV(string fileName)
        {
            string tempFileName = fileName;

            WbsTreeNode vWbsTreeItem = new WbsTreeNode(null);
            string vChildListAsString = string.Empty;
            string vCurrencySymbol = string.Empty;

            if (XmlHandlerFactory.FileContainsBadEncodingLabel(tempFileName)) tempFileName = XmlHandlerFactory.FixBadEncodingLabel(tempFileName);

            IXmlHandler xh = XmlHandlerFactory.GetXmlHandler(tempFileName, myStringMapper);
            // The file's WBS is parsed without assignments, only to get its shape and Guids.
            vWbsTreeItem = xh.FillWbsNodeFromXmlNoAssignment(_pbsTreeNode, tempFileName, AppPath, out vCurrencySymbol);  // probably no need for parentness at this time
            // Juse use the PBS as is in the current node
            // adjust the WBS items to be a 1 number by default


            int wbsCounter = 1;
            // Both trees are numbered from the same start, so elements at the same position get
            // the same dynamic id even though their Guids differ.
            vWbsTreeItem.AssignDynamicWbsNumber(wbsCounter.ToString());
            _wbsTreeNode.AssignDynamicWbsNumber(wbsCounter.ToString());

            SortedDictionary<int, List<string>> stuff = new SortedDictionary<int, List<string>>();
            vWbsTreeItem.GetDynamicWbsMap(ref stuff);

            // assumes that the order of the WBS out of QDV is maintained
            SortedDictionary<Guid, Guid> idKeeper = new SortedDictionary<Guid, Guid>();   // new id, old id    (pasted ids, qdv ids)
            foreach (var item in stuff)
            {
                // A file element with no counterpart stops the import before any assignment is
                // added.
                if (!_wbsTreeNode.DynamicWbsIdFound(item.Value[0])) throw new Exception("Selected *.tpmap file's WBS does not match the WBS file provided by QDV");
                // Maps each file element's Guid to the current element with the same dynamic id. A
                // repeated file Guid makes Add throw.
                idKeeper.Add(vWbsTreeItem.GetWbsElementByDynamicWbsId(item.Value[0]).UniqueId, _wbsTreeNode.GetWbsElementByDynamicWbsId(item.Value[0]).UniqueId);  // pasted id, qdv id
            }
            
            // The handler adds the file's assignments to the current PBS, translating WBS ids
            // through idKeeper.
            xh.AddAssignmentsToExistingWbsPBSFromFile(ref _pbsTreeNode, _wbsTreeNode, tempFileName, AppPath, idKeeper);

            if (tempFileName != fileName) XmlHandlerFactory.DeleteTempXmlFile(tempFileName);

            RebuildDictionaries();
        }

        /// <summary>
        /// Loads both trees from one map file and marks the project as file-based, so notes come
        /// from the tree and CloseProject skips the backend. projectOpenFlag is not set here.
        /// </summary>
        public void FillPbsAndWbsFromFile(string fileName)
        {
            string tempFileName = fileName;
            OpenFromFile = true;
            string ipath = string.Empty;

            if (XmlHandlerFactory.FileContainsBadEncodingLabel(tempFileName)) tempFileName = XmlHandlerFactory.FixBadEncodingLabel(tempFileName);

            IXmlHandler xh = XmlHandlerFactory.GetXmlHandler(tempFileName, myStringMapper);
            // The handler creates both roots and the currency symbol. The flat lists are derived
            // from them afterwards.
            xh.FillWbsAndPbsNodeFromXml(out _wbsTreeNode, out _pbsTreeNode, out projCurrencySymbol, tempFileName, AppPath, lcList);


            _pbsList = new PBSTreeList();
            // A file without a PBS leaves _pbsList empty and keeps the previous activity order
            // list.
            if (_pbsTreeNode != null)
            {
                _pbsTreeNode.FillPBSTreeList(ref _pbsList);

                actOrderList.Clear();
                _pbsTreeNode.BuildActivityOrderList(ref actOrderList);
            }
            _wbsTreeList = new WbsTreeList();
            if (_wbsTreeNode != null) _wbsTreeNode.FillWBSTreeList(ref _wbsTreeList);

            if (tempFileName != fileName) XmlHandlerFactory.DeleteTempXmlFile(tempFileName);

            RebuildDictionaries();
        }
        /// <summary>
        /// Builds one global entry per distinct cost-object InternalName from _pbsList. The first
        /// instance of each type provides its activities and resources, so for InternalNames
        /// Hardware, Software and Hardware the second Hardware is skipped even if its activities
        /// differ.
        /// </summary>
        private void FillGCOTreeFromPBS()
        {
            _gcoTreeNode = new GCOTreeCostObject();
            SortedDictionary<string, GCOTreeCostObject> copHier = new SortedDictionary<string, GCOTreeCostObject>();   // these can come from any PBS branch so need to use a hier to check existnace

            // build Costobject branches
            foreach (var item in _pbsList.coList)
            {
                // The "System Folder" entry only names the root and adds no child.
                if (item.InternalName == "System Folder")
                {
                    _gcoTreeNode.Name = item.Name;
                    _gcoTreeNode.InternalName = item.DefinitionName;
                }
                else if (!copHier.Keys.Contains(item.InternalName))
                {
                    // build activities - these should all be here since we are going by PBS and not Global
                    GCOTreeCostObject cop = new GCOTreeCostObject();
                    cop.Name = item.DefinitionName;
                    cop.InternalName = item.InternalName;

                    foreach (var act in item.GetAllActivitiesInOrder())
                    {
                        GCOTreeActivity gcoact = new GCOTreeActivity();
                        gcoact.Name = act.DefinitionName;
                        gcoact.InternalName = act.InternalName;

                        foreach (var res in act.myRes)
                        {
                            GCOTreeResource gcores = new GCOTreeResource();
                            gcores.Name = res.DefinitionName;
                            gcores.InternalName = res.InternalName;


                            // PBS resource types map to global types one-to-one. Anything not
                            // labor, material or other cost becomes Undefined.
                            if (res.Type == PBSTreeResource.PBSTreeResourceType.Labor)
                                gcores.Type = GCOTreeResource.ResourceType.Labor;
                            else if (res.Type == PBSTreeResource.PBSTreeResourceType.Material)
                                gcores.Type = GCOTreeResource.ResourceType.Material;
                            else if (res.Type == PBSTreeResource.PBSTreeResourceType.OtherCost)
                                gcores.Type = GCOTreeResource.ResourceType.Other;
                            else
                                gcores.Type = GCOTreeResource.ResourceType.Undefined;

                            gcoact.AddResource(gcores);
                        }
                        cop.AddActivity(gcoact);
                    }
                    copHier.Add(cop.InternalName, cop);
                }
            }

            // iterate through dictionary and add children to parent
            foreach (var item in copHier)
            {
                _gcoTreeNode.AddChild(item.Value);
            }
        }
        /// <summary>
        /// This function AddGenericAssignments will parse the file for the Activities/Resources.  It will parse the file for the WBS
        /// items and match them up.  This function is called from the TrueEstimate() with the local file of structure created by TrueEstimate
        /// The difference from FillPBSAssignmentsAndWbsFromFile() is that the WBS is filled without assignments and the generic assignments are added to the PBS.
        /// Since the active pbs node of the branch selected is the pbs of the branch user selected, nothing more is needed by this class.
        /// The WBS tree item is what it is.
        /// </summary>
        public void AddGenericAssignments(string fileName)
        {
            string tempFileName = fileName;

            ProjectDirtyStatusChanged(true);
            projectOpenFlag = true;

            ClearExistingMappings();
            if (XmlHandlerFactory.FileContainsBadEncodingLabel(tempFileName)) tempFileName = XmlHandlerFactory.FixBadEncodingLabel(tempFileName);

            IXmlHandler xh = XmlHandlerFactory.GetXmlHandler(tempFileName, myStringMapper);

            _wbsTreeNode = xh.FillWbsNodeFromXmlNoAssignment(_pbsTreeNode, tempFileName, AppPath, out projCurrencySymbol);

            SortedDictionary<string, PbsTreeWbsAssignmentElement> genericAssignments = xh.GetGenericAssignments(tempFileName, AppPath, lcList);
            // The batch is passed by ref so the WBS tree can rewrite the WBS ids in place before
            // the PBS uses them.
            _wbsTreeNode.UpdateWbsIdsInGenericAssigmentsBatch(ref genericAssignments);
            _pbsTreeNode.AddGenericAssignments(genericAssignments);
            
            if (tempFileName != fileName) XmlHandlerFactory.DeleteTempXmlFile(tempFileName);
        }
        /// <summary>
        /// Finds the cost object that owns the activity and asks its node whether the drop is
        /// allowed. A refused drop returns without marking the project dirty. Otherwise the
        /// assignment is stored with the WBS full name and order, the separate labor and non-labor
        /// percentages, and optional hours.
        /// </summary>
        public void RecordDrop(Guid ActId, Guid wbsId, double percentLabor, double percentNonLabor, bool hoursSpecified, double hours)
        {
            LogMsg("called: RecordDrop");
            Guid CostObjectId = _pbsList.FindCOByActId(ActId);
            if (!DropAllowedByHierarchy(CostObjectId, PbsTreeWbsAssignmentElement.PbsTreeWbsAssignmentElementType.ActivityInstance, ActId, wbsId)) return;

            ProjectDirtyStatusChanged(true);
            string fullname = _wbsTreeNode.GetWbsFullNameById(wbsId);
            int order = _wbsTreeNode.GetWbsOrder(wbsId);
            _pbsTreeNode.AddAssignment(ActId, wbsId, order, percentLabor, percentNonLabor, hoursSpecified, hours, fullname);
            SaveTPProject();
        }

        /// <summary>
        /// Like RecordDrop, but the assignment is stored on the resource, with the id of its owning
        /// activity as context.
        /// </summary>
        public void RecordResourceDrop(Guid ResId, Guid wbsId, double percentLabor, double percentNonLabor, bool hoursSpecified, double hours)
        {
            LogMsg("called: RecordResourceDrop");
            // the assumption is that we have the resourceId, and the Activity is above that.  Maintaining an assignment on the Activity is the 
            // original implementation but what is being dragged is maintained.
            Guid CostObjectId = _pbsList.FindCOByResId(ResId);
            Guid actId = _pbsList.FindActByResId(CostObjectId, ResId);
            if (!DropAllowedByHierarchy(CostObjectId, PbsTreeWbsAssignmentElement.PbsTreeWbsAssignmentElementType.ResourceInstance, ResId, wbsId)) return;

            ProjectDirtyStatusChanged(true);
            string fullname = _wbsTreeNode.GetWbsFullNameById(wbsId);
            int order = _wbsTreeNode.GetWbsOrder(wbsId);
            // Original assignmnet was on the Activity, now changing to on the resource.

            _pbsTreeNode.AddAssignment(ResId, actId, wbsId, order, percentLabor, percentNonLabor, hoursSpecified, hours, fullname);
            SaveTPProject();
        }

        /// <summary>
        /// The rules live in the cost object's PBS node. CostObjectId must resolve, because the
        /// node is used without a null check.
        /// </summary>
        private bool DropAllowedByHierarchy(Guid CostObjectId, PbsTreeWbsAssignmentElement.PbsTreeWbsAssignmentElementType aType, Guid TargetId, Guid WbsId)
        {
            LogMsg("called: DropAllowedByHierarchy", "Super Verbose");
            PBSTreeBase ptbase = _pbsTreeNode.GetBaseForCO(CostObjectId);
            return ptbase.DropAllowedByHierarchy(aType, TargetId, WbsId);
        }

        /// <summary>
        /// Single-percentage variant used by the Global, cost-object and pattern drops. It does not
        /// call SaveTPProject; callers do that after their loop.
        /// </summary>
        public void RecordDropInternal(Guid ActId, Guid wbsId, double percent, PbsTreeWbsAssignmentElement.PbsTreeWbsAssignmentElementType atype)
        {
            LogMsg("called: RecordDropInternal", "Super Verbose");
            Guid CostObjectId = _pbsList.FindCOByActId(ActId);
            if (!DropAllowedByHierarchy(CostObjectId, atype, ActId, wbsId)) return;

            ProjectDirtyStatusChanged(true);
            string fullname = _wbsTreeNode.GetWbsFullNameById(wbsId);
            int order = _wbsTreeNode.GetWbsOrder(wbsId);
            _pbsTreeNode.AddAssignment(ActId, wbsId, order, percent, atype, fullname);
        }

        /// <summary>
        /// Resource counterpart of RecordDropInternal. The owning cost object is found from the
        /// resource id.
        /// </summary>
        public void RecordDropInternalResource(Guid ResId, Guid wbsId, double percent, PbsTreeWbsAssignmentElement.PbsTreeWbsAssignmentElementType atype)
        {
            LogMsg("called: RecordDropInternal", "Super Verbose");
            Guid CostObjectId = _pbsList.FindCOByResId(ResId);
            if (!DropAllowedByHierarchy(CostObjectId, atype, ResId, wbsId)) return;

            ProjectDirtyStatusChanged(true);
            string fullname = _wbsTreeNode.GetWbsFullNameById(wbsId);
            int order = _wbsTreeNode.GetWbsOrder(wbsId);
            // Original assignmnet was on the Activity, now changing to on the resource.
            _pbsTreeNode.AddResourceAssignment(ResId, wbsId, order, percent, atype, fullname);
        }
        /// <summary>
        /// Applies one percentage, as a Global assignment, to every activity instance whose
        /// cost-object and activity definition names match. A cost-object type that appears three
        /// times in the PBS gets three assignments. Each instance passes the hierarchy check
        /// separately.
        /// </summary>
        public void RecordGlobalActivityDrop(string coName, string actName, Guid wbsId, double percent)
        {
            LogMsg("called: RecordGlobalActivityDrop");
            List<Guid> acts = _pbsList.GetActivitiesForCOByActDefName(coName, actName, _myLog);
            foreach (var act in acts)
            {
                RecordDropInternal(act, wbsId, percent, PbsTreeWbsAssignmentElement.PbsTreeWbsAssignmentElementType.Global);
            }
            SaveTPProject();
        }

        /// <summary>
        /// Resource counterpart of RecordGlobalActivityDrop. The log text names the activity
        /// variant.
        /// </summary>
        public void RecordGlobalResourceDrop(string coName, string actName, string resName, Guid wbsId, double percent)
        {
            LogMsg("called: RecordGlobalActivityDrop");
            List<Guid> ress = _pbsList.GetResourcesForCOByActAndResDefName(coName, actName, resName);
            foreach (var res in ress)
            {
                RecordDropInternalResource(res, wbsId, percent, PbsTreeWbsAssignmentElement.PbsTreeWbsAssignmentElementType.Global);
            }
            SaveTPProject();
        }

        /// <summary>
        /// Every activity of the cost object, and of all its descendants when includeChildren is
        /// set, gets the percentage as a CostObject assignment. Each one is checked on its own, so
        /// some may be refused while others are recorded.
        /// </summary>
        public void RecordCostObjectDropped(Guid coId, Guid wbsId, double percent, bool includeChildren)
        {
            LogMsg("called: RecordCostObjectDropped");
            PBSTreeBase ptbase = _pbsTreeNode.GetCObyId(coId);
            List<Guid> allActs = new List<Guid>();
            if (includeChildren) ptbase.GetAllActsForCOAndChildrenCOs(ref allActs);
            else ptbase.GetAllActsForCO(ref allActs);
            foreach (var act in allActs)
            {
                RecordDropInternal(act, wbsId, percent, PbsTreeWbsAssignmentElement.PbsTreeWbsAssignmentElementType.CostObject);
            }
            SaveTPProject();
        }

        /// <summary>
        /// Records into the current pattern, on wbsId, every resource of each global activity that
        /// matches coName and actName. A pattern is tied to the WBS root's first child, so a new
        /// pattern starts when no pattern exists or that child has changed.
        /// </summary>
        public void RecordPatternActivityDrop(string coName, string actName, Guid wbsId, double percent)
        {
            Guid patKey = _wbsTreeNode.GetFirstChildsUniqueId();    

            if (_curPattern == null)
            {
                _curPattern = new Pattern(patKey);
                _curPattern.SetLog(_myLog);
            }
            if (patKey != _curPattern.TopWbsNodeId)
            {
                _curPattern = new Pattern(patKey);
                _curPattern.SetLog(_myLog);
            }
            WbsTreeBase wbstb = _wbsTreeNode.GetWbsElement(wbsId);
            // The WBS element is added to the pattern before the resource paths are attached to
            // it.
            _curPattern.AddAssignement(_wbsTreeNode, wbsId);

            foreach (var cop in _gcoTreeNode.GetChildNodes())
            {
                if (cop.Name == coName)
                {
                    foreach (var act in cop.GetActs())
                    {
                        if (act.Name == actName)
                        {
                            foreach (var res in act.GetResources())
                            {
                                _myLog.AddMessage("Calling Patter::UpdateAssgignmentWithPbsInfo " + cop.InternalName + ":" + act.InternalName + ":" + res.InternalName , "Verbose");
                                _curPattern.UpdateAssignmentWithPbsInfo(wbsId, cop.InternalName, act.InternalName, res.InternalName, percent);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Like RecordPatternActivityDrop, but it records only the resource named resName.
        /// </summary>
        public void RecordPatternResourceDrop(string coName, string actName, string resName, Guid wbsId, double percent)
        {
            Guid patKey = _wbsTreeNode.GetFirstChildsUniqueId();

            if (_curPattern == null)
            {
                _curPattern = new Pattern(patKey);
            }
            if (patKey != _curPattern.TopWbsNodeId)
            {
                _curPattern = new Pattern(patKey);
            }
            WbsTreeBase wbstb = _wbsTreeNode.GetWbsElement(wbsId);
            _curPattern.AddAssignement(_wbsTreeNode, wbsId);

            foreach (var cop in _gcoTreeNode.GetChildNodes())
            {
                if (cop.Name == coName)
                {
                    foreach (var act in cop.GetActs())
                    {
                        if (act.Name == actName)
                        {
                            foreach (var res in act.GetResources())
                            {
                                if (res.Name == resName)
                                {
                                    _curPattern.UpdateAssignmentWithPbsInfo(wbsId, cop.InternalName, act.InternalName, res.InternalName, percent);
                                }
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Name matching, including any wildcard rules, is done by the PBS list. The project is
        /// marked dirty even when nothing matched.
        /// </summary>
        public void ClearAssignmentsFromGlobal(string coName, string actName, string resName)
        {
            List<Guid> resGuidList = _pbsList.GetResourceForCOByActAndResDefNameSupportWildcard(coName, actName, resName);
            foreach (var resGuid in resGuidList)
            {
                _pbsTreeNode.GetResource(resGuid).ClearAssignments();
            }
            ProjectDirtyStatusChanged(true);
        }
        // ***********Right now we only support activity level patterns
        public bool PatternExists()
        {
            if (_curPattern == null) return false;
            else return true;
        }

        public void ClearPattern()
        {
            _curPattern = null;
        }

        /// <summary>
        /// Needs a pattern. The pattern is replayed onto the subtree under the parent of wbsId, for
        /// the cost object PbsId and its descendants. Every pattern element must find its dynamic
        /// WBS id in that subtree, or an exception listing both numberings is thrown before any
        /// assignment is made.
        /// </summary>
        public void ApplyPattern(Guid wbsId, Guid PbsId)
        {
            WbsTreeBase wparent = _wbsTreeNode.GetWbsElementParent(wbsId);
            // Numbering restarts at "1" under the parent, so a pattern recorded under one top
            // element matches a sibling subtree of the same shape.
            wparent.AssignDynamicWbsNumber("1");

            // Do a check to see if the pattern will work here
            bool patternWorks = true;
            string firstbadone = string.Empty;
            // The loop does not stop at a miss, so the id reported as the first bad one is the
            // last non-matching id in iteration order.
            foreach (var item in _curPattern.GetPatternElements())
            {
                if (!wparent.DynamicWbsIdFound(item.Value.DynamicWbsId))
                {
                    patternWorks = false;
                    firstbadone = item.Value.DynamicWbsId;
                }
            }
            if (!patternWorks)
            {
                // Create data structures for the error message
                SortedDictionary<int, List<string>> patSorted = new SortedDictionary<int, List<string>>();

                // Sorted by pattern order for the message. Two elements with the same Order would
                // make Add throw.
                foreach (var item in _curPattern.GetPatternElements()) patSorted.Add(item.Value.Order, new List<string>() { item.Value.DynamicWbsId, item.Value.Id });

                StringBuilder sb = new StringBuilder();
                sb.Append("WBS element selected does not support pattern\n");
                sb.Append("Dynamic WBS element failing to match: ");
                sb.Append(firstbadone + "\n\n");
                sb.Append("Pattern Dynamic Wbs\n");
                foreach (var item in patSorted) sb.Append(item.Key.ToString() + " ** " + item.Value[0] + " ** " + item.Value[1] + "\n");
                sb.Append("\n\n");
                sb.Append("Wbs Dynamic Wbs\n");


                SortedDictionary<int, List<string>> wbsSorted = new SortedDictionary<int, List<string>>();
                wparent.GetDynamicWbsMap(ref wbsSorted);
                foreach (var item in wbsSorted)
                {
                    sb.Append(item.Key.ToString() + " ** " + item.Value[0] + " ** " + item.Value[1] + "\n");
                }

                throw new Exception(sb.ToString());
            }

            // The pattern works
            PBSTreeBase cop = _pbsTreeNode.GetCObyId(PbsId);
            List<Guid> costObjects = new List<Guid>();
            costObjects.Add(cop.Id);
            cop.GetChildCOGuids(ref costObjects);

            foreach (Guid cid in costObjects)
            {
                PBSTreeCO copbasic = cop.GetCObyId(cid).GetCO();

                // Cost objects whose type never appears in the pattern are skipped.
                if (!_curPattern.PatternContainsCOType(copbasic.InternalName))
                {
                    continue;
                }

                // Paths are InternalNames of cost object, activity and resource joined by dots.
                // Each path may map to several pattern WBS elements.
                List<string> copActResPaths = copbasic.GetInternalNamePaths();

                //Foreach assignments Work out the Path to get there
                foreach (var curPath in copActResPaths)
                {
                    List<string> dynWbsIds = _curPattern.GetDynamicWbsIdForPath(curPath);

                    foreach (var dwidForPath in dynWbsIds)    // cur Path
                    {
                        WbsTreeBase twbs = wparent.GetWbsElementByDynamicWbsId(dwidForPath);

                        if (twbs != null)
                        {
                            // Index 1 is the activity and index 2 the resource, so
                            // "HW.Design.Labor" resolves activity Design and resource Labor. A dot
                            // inside an InternalName would shift these parts.
                            string[] newpaths = curPath.Split('.');                         //we need the cop path  (index0)
                            PBSTreeAct actinst = copbasic.GetActivityByInternalName(newpaths[1]);    // we need the activity path, (index1)
                            PBSTreeResource resinst = actinst.GetResourceByInternalName(newpaths[2]);            // We only need the resource instance
                            double perc = _curPattern.GetPercentByDynamicWbsId(dwidForPath, curPath);
                            // Apply the assignment
                            RecordDropInternalResource(resinst.Id, twbs.UniqueId, perc, PbsTreeWbsAssignmentElement.PbsTreeWbsAssignmentElementType.Global);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The cost object must exist, because the result is used without a null check.
        /// </summary>
        public bool COIsParent(Guid coId)
        {
            return _pbsTreeNode.GetCObyId(coId).IsElementParent();
        }

        #region Output
        /// <summary>
        /// Builds the six tables of GetFullOutput and hands them to ExcelAccess keyed by sheet
        /// name. The row formatting that GetFullOutput returns is not passed on.
        /// </summary>
        public void ExportAllData(string fileName, bool showZeroActs)
        {
            LogMsg("called: ExportAllData");
            DataTable dtPercentl = new DataTable();
            DataTable dtPercentnl = new DataTable();
            DataTable dtHours = new DataTable();
            DataTable dtCostl = new DataTable();
            DataTable dtCost = new DataTable();
            DataTable dtCostnl = new DataTable();

            SortedDictionary<int, DataFormatInfo> formatting = null;

            formatting = GetFullOutput(showZeroActs, ref dtPercentl, ref dtPercentnl, ref dtHours, ref dtCostl, ref dtCost, ref dtCostnl);

            ExcelAccess xa = new ExcelAccess(_myLog);

            SortedDictionary<string, DataTable> tList = new SortedDictionary<string, DataTable>();
            tList.Add("Percent_Labor", dtPercentl);
            tList.Add("Percent_Non_Labor", dtPercentnl);
            tList.Add("Hours", dtHours);
            tList.Add("Cost_Labor", dtCostl);
            tList.Add("Cost_Total", dtCost);
            tList.Add("Cost_NonLabor", dtCostnl);
            xa.PlayWithExcel(tList, fileName);
        }

        /// <summary>
        /// Returns null, with null formatData, when no WBS is loaded. Otherwise it returns the six
        /// assignment tables plus the WBS totals table and one fiscal-year table for each activity
        /// type.
        /// </summary>
        public DataSet GetDataForDisplay(bool showZeroActs, ref SortedDictionary<int, DataFormatInfo> formatData)
        {
            LogMsg("called: GetDataForDiplay");
            DataTable dtPercentl = new DataTable();
            DataTable dtPercentnl = new DataTable();
            DataTable dtHours = new DataTable();
            DataTable dtCostl = new DataTable();
            DataTable dtCost = new DataTable();
            DataTable dtCostnl = new DataTable();
            DataTable wbsReportTable = new DataTable();
            DataTable wbsFiscalYearUndefinedTable = new DataTable();
            DataTable wbsFiscalYearDevTable = new DataTable();
            DataTable wbsFiscalYearProdTable = new DataTable();
            DataTable wbsFiscalYearMaintTable = new DataTable();

            if (_wbsTreeNode == null)
            {
                formatData = null;
                return null;
            }

            formatData = GetFullOutput(showZeroActs, ref dtPercentl, ref dtPercentnl, ref dtHours, ref dtCostl, ref dtCost, ref dtCostnl);
            wbsReportTable = GetWbsReportData();
            wbsFiscalYearUndefinedTable = GetWbsFiscalYearData("Undefined");
            wbsFiscalYearDevTable = GetWbsFiscalYearData("Development");
            wbsFiscalYearProdTable = GetWbsFiscalYearData("Production");
            wbsFiscalYearMaintTable = GetWbsFiscalYearData("Maintenance");

            DataSet ds = new DataSet();

            dtPercentl.TableName = "Percent_Labor";
            dtPercentnl.TableName = "Percent_Non_Labor";
            dtHours.TableName = "Hours";
            dtCostl.TableName = "Cost_Labor";
            dtCostnl.TableName = "Cost_NonLabor";
            dtCost.TableName = "Cost_Total";
            wbsReportTable.TableName = "Wbs_Totals";
            wbsFiscalYearUndefinedTable.TableName = "Wbs_FiscalYear";
            wbsFiscalYearDevTable.TableName = "Wbs_FY_Dev";
            wbsFiscalYearProdTable.TableName = "Wbs_FY_Prod";
            wbsFiscalYearMaintTable.TableName = "Wbs_FY_OnS";

            ds.Tables.Add(dtPercentl);
            ds.Tables.Add(dtPercentnl);
            ds.Tables.Add(dtHours);
            ds.Tables.Add(dtCostl);
            ds.Tables.Add(dtCost);
            ds.Tables.Add(dtCostnl);
            ds.Tables.Add(wbsReportTable);
            ds.Tables.Add(wbsFiscalYearUndefinedTable);
            ds.Tables.Add(wbsFiscalYearDevTable);
            ds.Tables.Add(wbsFiscalYearProdTable);
            ds.Tables.Add(wbsFiscalYearMaintTable);
            return ds;
        }

        /// <summary>
        /// Fills six parallel tables (labor %, non-labor %, hours, labor, total and non-labor
        /// cost). Each table has cost-object columns "CO 0".."CO n", then Total and Total Applied,
        /// then one column per WBS element. Rows are the project row, then each non-root cost
        /// object followed by its activities. The returned map gives the format of each row.
        /// </summary>
        public SortedDictionary<int, DataFormatInfo> GetFullOutput(bool showZeroActs, ref DataTable dtPercentl, ref DataTable dtPercentnl, ref DataTable dtHours, ref DataTable dtCostl, ref DataTable dtCost, ref DataTable dtCostnl)
        {
            LogMsg("called: GetFullOutput");
            dtPercentl.Clear();
            dtPercentnl.Clear();
            dtHours.Clear();
            dtCost.Clear();
            dtCostl.Clear();
            dtCostnl.Clear();

            SortedDictionary<int, DataFormatInfo> ret = new SortedDictionary<int, DataFormatInfo>();

            // One level more than the deepest indent. A PBS two levels deep gives CO 0 to CO 3, so
            // four name columns.
            int maxIndenture = _pbsTreeNode.GetMaxIndenture(0);
            maxIndenture++;

            for (int _i = 0; _i <= maxIndenture; _i++)
            {
                dtPercentl.Columns.Add("CO " + _i.ToString(), typeof(string));
                dtPercentnl.Columns.Add("CO " + _i.ToString(), typeof(string));
                dtHours.Columns.Add("CO " + _i.ToString(), typeof(string));
                dtCostl.Columns.Add("CO " + _i.ToString(), typeof(string));
                dtCost.Columns.Add("CO " + _i.ToString(), typeof(string));
                dtCostnl.Columns.Add("CO " + _i.ToString(), typeof(string));
            }
            dtPercentl.Columns.Add("Total", typeof(string));
            dtPercentnl.Columns.Add("Total", typeof(string));
            dtHours.Columns.Add("Total", typeof(string));
            dtCostl.Columns.Add("Total", typeof(string));
            dtCost.Columns.Add("Total", typeof(string));
            dtCostnl.Columns.Add("Total", typeof(string));
            //These need to always be visible
            dtPercentl.Columns.Add("Total Applied", typeof(string));
            dtPercentnl.Columns.Add("Total Applied", typeof(string));
            dtHours.Columns.Add("Total Applied", typeof(string));
            dtCostl.Columns.Add("Total Applied", typeof(string));
            dtCost.Columns.Add("Total Applied", typeof(string));
            dtCostnl.Columns.Add("Total Applied", typeof(string));

            SortedDictionary<int, WbsTreeBase> wbsBases = new SortedDictionary<int, WbsTreeBase>();   // this should be gotten once and stored
            // WBS elements in flat order. Every row appends its WBS cells in this same order.
            _wbsTreeNode.GetWbsElementInFlatList(ref wbsBases);

            int wbsCols = 0;
            foreach (var item in wbsBases)
            {
                var colName = item.Value.Id + " " + item.Value.Name;
                dtPercentl.Columns.Add(colName, typeof(string));
                dtPercentnl.Columns.Add(colName, typeof(string));
                dtHours.Columns.Add(colName, typeof(string));
                dtCostl.Columns.Add(colName, typeof(string));
                dtCost.Columns.Add(colName, typeof(string));
                dtCostnl.Columns.Add(colName, typeof(string));

                wbsCols++;
            }

            // add the rows to the columns
            int rowId = 0;

            // Key 0 is added before any data row, so map key k describes DataTable row k-1.
            DataFormatInfo dfi;
            dfi = new DataFormatInfo();
            dfi.rowId = rowId;
            dfi.bold = false;
            ret.Add(rowId, dfi);
            rowId++;
            int totCols = wbsBases.Count;


            List<object> a = new List<object>();
            List<object> al = new List<object>();
            List<object> ahr = new List<object>();
            List<object> ac = new List<object>();
            List<object> acl = new List<object>();
            List<object> acnl = new List<object>();


            a.Add(_pbsTreeNode.Name);
            al.Add(_pbsTreeNode.Name);
            ahr.Add(_pbsTreeNode.Name);
            ac.Add(_pbsTreeNode.Name);
            acl.Add(_pbsTreeNode.Name);
            acnl.Add(_pbsTreeNode.Name);

            //Total Row nullity
            for (int i = 1; i < maxIndenture + 1; i++)
            {
                a.Add(null);
                al.Add(null);
                ahr.Add(null);
                ac.Add(null);
                acl.Add(null);
                acnl.Add(null);
            }

            // Totals -  column then rows (column for total, add columns, rows for each WBS element)
            a.Add(null);
            al.Add(null);
            // The project row's Total column holds whole-project estimates. The percentage tables
            // leave it empty.
            ahr.Add(RoundDouble(_pbsTreeNode.TPLaborRequirement()));
            acl.Add(RoundDouble(_pbsTreeNode.TPEstimatedLaborCost()));
            ac.Add(RoundDouble(_pbsTreeNode.TPEstimatedCost()));
            acnl.Add(RoundDouble(_pbsTreeNode.TPEstimatedCost() - _pbsTreeNode.TPEstimatedLaborCost()));

            CostBucket cb = new CostBucket();
            _pbsTreeNode.GetTotalAppliedCostForProject(ref cb);
            a.Add(null);
            al.Add(null);
            // A value that rounds to 0.00 or less is left empty, otherwise it is shown rounded to
            // a whole number. So 0.004 gives an empty cell and 0.4 shows as 0.
            ahr.Add(RoundDouble2(cb.Hours) <= 0.0 ? null : (object)RoundDouble(cb.Hours));
            acl.Add(RoundDouble2(cb.LaborCost) <= 0.0 ? null : (object)RoundDouble(cb.LaborCost));
            ac.Add(RoundDouble(cb.TotalCost) <= 0.0 ? null : (object)RoundDouble(cb.TotalCost));
            acnl.Add(RoundDouble(cb.NonLaborCost) <= 0.0 ? null : (object)RoundDouble(cb.NonLaborCost));


            foreach (var item in wbsBases)   //   for each wbs element
            {
                SortedDictionary<string, double> sd = new SortedDictionary<string, double>();
                CostBucket totalCost = new CostBucket();
                // The project row's WBS cells total the cost mapped to each element.
                _pbsTreeNode.GetTotalWBSElementCost(item.Value.UniqueId, ref totalCost);

                a.Add(null);
                al.Add(null);
                ahr.Add(RoundDouble2(totalCost.Hours) <= 0.0 ? null : (object)RoundDouble(totalCost.Hours));
                acl.Add(RoundDouble2(totalCost.LaborCost) <= 0.0 ? null : (object)RoundDouble(totalCost.LaborCost));
                ac.Add(RoundDouble2(totalCost.TotalCost) <= 0.0 ? null : (object)RoundDouble(totalCost.TotalCost));
                acnl.Add(RoundDouble2(totalCost.NonLaborCost) <= 0.0 ? null : (object)RoundDouble(totalCost.NonLaborCost));
            }
            dtPercentl.Rows.Add(a.ToArray());
            dtPercentnl.Rows.Add(al.ToArray());
            dtHours.Rows.Add(ahr.ToArray());
            dtCostl.Rows.Add(acl.ToArray());
            dtCost.Rows.Add(ac.ToArray());
            dtCostnl.Rows.Add(acnl.ToArray());

            dfi = new DataFormatInfo();
            dfi.rowId = rowId;
            dfi.colId = 0;
            dfi.bold = true;
            ret.Add(rowId, dfi);
            rowId++;

            foreach (var pco in _pbsList.coList)
            {
                // The indent-0 root is already shown as the project row.
                if (pco.Indent == 0) continue;

                a.Clear();
                al.Clear();
                ahr.Clear();
                ac.Clear();
                acl.Clear();
                acnl.Clear();

                // The name goes in column "CO Indent". The leading nulls, the trailing nulls and
                // the extra null below fill the remaining name columns. With Indent 1 and four
                // name columns, the row starts null, name, null, null.
                for (int i = 0; i < pco.Indent; i++)
                {
                    a.Add(null);
                    al.Add(null);
                    ahr.Add(null);
                    ac.Add(null);
                    acl.Add(null);
                    acnl.Add(null);
                }
                a.Add(pco.Name);
                al.Add(pco.Name);
                ahr.Add(pco.Name);
                ac.Add(pco.Name);
                acl.Add(pco.Name);
                acnl.Add(pco.Name);

                for (int i = pco.Indent + 1; i < maxIndenture; i++)
                {
                    a.Add(null);
                    al.Add(null);
                    ahr.Add(null);
                    ac.Add(null);
                    acl.Add(null);
                    acnl.Add(null);
                }

                a.Add(null);
                al.Add(null);
                ahr.Add(null);
                ac.Add(null);
                acl.Add(null);
                acnl.Add(null);

                a.Add(null);
                al.Add(null);
                // The Total column shows the object's own estimates, without its children.
                ahr.Add(RoundDouble(_pbsTreeNode.GetCObyId(pco.Id).TPLaborRequirementNoChildren()));
                acl.Add(RoundDouble(_pbsTreeNode.GetCObyId(pco.Id).TPEstimatedLaborCostNoChildren()));
                ac.Add(RoundDouble(_pbsTreeNode.GetCObyId(pco.Id).TPEstimatedCostNoChildren()));
                acnl.Add(RoundDouble(_pbsTreeNode.GetCObyId(pco.Id).TPEstimatedNonLaborCostNoChildren()));

                CostBucket cop = new CostBucket();
                cop = _pbsTreeNode.GetCObyId(pco.Id).GetTotalAppliedCostForCO();   // this is done on the number baseobject
                a.Add(null);
                al.Add(null);
                ahr.Add(RoundDouble2(cop.Hours) <= 0.0 ? null : (object)RoundDouble(cop.Hours));
                acl.Add(RoundDouble2(cop.LaborCost) <= 0.0 ? null : (object)RoundDouble(cop.LaborCost));
                ac.Add(RoundDouble2(cop.TotalCost) <= 0.0 ? null : (object)RoundDouble(cop.TotalCost));
                acnl.Add(RoundDouble2(cop.NonLaborCost) <= 0.0 ? null : (object)RoundDouble(cop.NonLaborCost));

                foreach (var item in wbsBases)   //   for each wbs element
                {
                    CostBucket totCostBucket = new CostBucket();
                    // Cost-object WBS cells use the "Undefined" activity type.
                    totCostBucket = _pbsTreeNode.GetCObyId(pco.Id).GetCostDataForWBSElement(item.Value.UniqueId, "Undefined");
                    a.Add(null);
                    al.Add(null);
                    ahr.Add(RoundDouble2(totCostBucket.Hours) <= 0.0 ? null : (object)RoundDouble(totCostBucket.Hours));
                    acl.Add(RoundDouble2(totCostBucket.LaborCost) <= 0.0 ? null : (object)RoundDouble(totCostBucket.LaborCost));
                    ac.Add(RoundDouble2(totCostBucket.TotalCost) <= 0.0 ? null : (object)RoundDouble(totCostBucket.TotalCost));
                    acnl.Add(RoundDouble2(totCostBucket.NonLaborCost) <= 0.0 ? null : (object)RoundDouble(totCostBucket.NonLaborCost));
                }
                dtPercentl.Rows.Add(a.ToArray());
                dtPercentnl.Rows.Add(al.ToArray());
                dtHours.Rows.Add(ahr.ToArray());
                dtCostl.Rows.Add(acl.ToArray());
                dtCost.Rows.Add(ac.ToArray());
                dtCostnl.Rows.Add(acnl.ToArray());

                dfi = new DataFormatInfo();
                dfi.rowId = rowId;
                dfi.colId = pco.Indent;
                dfi.bold = true;
                // Rows are colored only when the object has its own estimated cost, so
                // SetColorBasedOnPercent never sees a zero base.
                if (_pbsTreeNode.GetCObyId(pco.Id).TPEstimatedCostNoChildren() > 0.0)
                {
                    dfi.SetColorBasedOnPercent(cop);
                }

                ret.Add(rowId, dfi);
                rowId++;


                PBSTreeBase baceCO = _pbsTreeNode.GetBaseForCO(pco.Id);
                foreach (PBSTreeAct act in pco.GetActivitiesInOrder(showZeroActs))
                {
                    // Activities with no cost are dropped unless showZeroActs is set. The same
                    // flag is also passed to GetActivitiesInOrder.
                    if (act.EstimatedCost <= 0.0 && !showZeroActs) continue;

                    a.Clear();
                    al.Clear();
                    ahr.Clear();
                    ac.Clear();
                    acl.Clear();
                    acnl.Clear();

                    // One more leading null than the cost-object row, so activity names sit one
                    // column to the right of their cost object.
                    for (int i = 0; i <= pco.Indent; i++)
                    {
                        a.Add(null);
                        al.Add(null);
                        ahr.Add(null);
                        ac.Add(null);
                        acl.Add(null);
                        acnl.Add(null);
                    }
                    a.Add(act.Name);
                    al.Add(act.Name);
                    ahr.Add(act.Name);
                    ac.Add(act.Name);
                    acl.Add(act.Name);
                    acnl.Add(act.Name);

                    for (int i = pco.Indent + 1; i < maxIndenture; i++)
                    {
                        a.Add(null);
                        al.Add(null);
                        ahr.Add(null);
                        ac.Add(null);
                        acl.Add(null);
                        acnl.Add(null);
                    }

                    a.Add(null);
                    al.Add(null);
                    ahr.Add(RoundDouble(act.LaborRequirement));
                    acl.Add(RoundDouble(act.EstimatedCostLabor));
                    ac.Add(RoundDouble(act.EstimatedCost));
                    acnl.Add(RoundDouble(act.EstimatedCost - act.EstimatedCostLabor));

                    CostBucket actcb = _pbsTreeNode.GetCObyId(pco.Id).GetTotalCostForActivity(act.Id);
                    // In the percentage tables, Total Applied holds the share of the activity
                    // already assigned.
                    a.Add(actcb.LaborPercent);
                    al.Add(actcb.NonLaborPercent);
                    ahr.Add(RoundDouble2(actcb.Hours) <= 0.0 ? null : (object)RoundDouble(actcb.Hours));
                    acl.Add(RoundDouble2(actcb.LaborCost) <= 0.0 ? null : (object)RoundDouble(actcb.LaborCost));
                    ac.Add(RoundDouble2(actcb.TotalCost) <= 0.0 ? null : (object)RoundDouble(actcb.TotalCost));
                    acnl.Add(RoundDouble2(actcb.NonLaborCost) <= 0.0 ? null : (object)RoundDouble(actcb.NonLaborCost));

                    wbsCols = 0;
                    foreach (var item in wbsBases)   //   for each wbs element
                    {
                        CostBucket totCostBucket = act.GetCostDataForWBSElement(item.Value.UniqueId);
                        // Activity WBS cells hold unrounded values, and only values above zero are
                        // filled in.
                        if (totCostBucket.LaborPercent <= 0) a.Add(null); else a.Add(totCostBucket.LaborPercent);
                        if (totCostBucket.NonLaborPercent <= 0) al.Add(null); else al.Add(totCostBucket.NonLaborPercent);
                        if (totCostBucket.Hours <= 0) ahr.Add(null); else ahr.Add(totCostBucket.Hours);
                        if (totCostBucket.LaborCost <= 0) acl.Add(null); else acl.Add(totCostBucket.LaborCost);
                        if (totCostBucket.NonLaborCost <= 0) acnl.Add(null); else acnl.Add(totCostBucket.NonLaborCost);
                        if (totCostBucket.TotalCost <= 0) ac.Add(null); else ac.Add(totCostBucket.TotalCost);
                        wbsCols++;
                    }

                    dtPercentl.Rows.Add(a.ToArray());
                    dtPercentnl.Rows.Add(al.ToArray());
                    dtHours.Rows.Add(ahr.ToArray());
                    dtCostl.Rows.Add(acl.ToArray());
                    dtCost.Rows.Add(ac.ToArray());
                    dtCostnl.Rows.Add(acnl.ToArray());

                    dfi = new DataFormatInfo();
                    dfi.rowId = rowId;
                    dfi.colId = pco.Indent + 1;
                    dfi.bold = false;
                    if (act.EstimatedCost > 0.0)
                    {
                        dfi.SetColorBasedOnPercent(actcb);
                    }

                    ret.Add(rowId, dfi);
                    rowId++;
                }
            }
            return ret;
        }
        /// <summary>
        /// Math.Round rounds halves to even: 2.5 gives 2 and 3.5 gives 4.
        /// </summary>
        private double RoundDouble(double val)
        {
            return Math.Round(val);
        }
        private double RoundDouble2(double val)
        {
            return Math.Round(val, 2);
        }
        /// <summary>
        /// This function attempts to convert the value into a double, if not stores the original value
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        private string RoundDoubleIfDouble(string value, int decPlaces)
        {
            string ret = value;
            double res = 0.0;
            if (double.TryParse(value, out res))
            {
                ret = Math.Round(res, decPlaces).ToString();
            }
            return ret;
        }

        #endregion

        /// <summary>
        /// This function is called to see if there are any mapping assignments
        /// </summary>
        /// <returns></returns>
        public bool ProjectHasMappingAssignments()
        {
            bool ret = false;
            if (_wbsTreeNode != null) ret = true;
            return ret;
        }

        /// <summary>
        /// This changes the dirty flag and the caption if it is cahnged
        /// </summary>
        /// <param name="curStatus"></param>
        public void ProjectDirtyStatusChanged(bool curStatus)
        {
            if (curStatus != projectDirtyFlag)
            {
                projectDirtyFlag = curStatus;
                if (ProjectDirtyStatusChangedEvent != null) ProjectDirtyStatusChangedEvent(this, new TPProject_ProjectDirtyStatusArgs(projectDirtyFlag));
            }
        }
        /// <summary>
        /// Product prefix, then the assembly's major.minor product version, then (if a map name is
        /// set) the map name, "*" when dirty and the project name when open. For map plan.tpmap,
        /// dirty, with project Alpha open, it ends "- [TPMap file: plan.tpmap* -- TP Project Name:
        /// Alpha]".
        /// </summary>
        public string GetCurrentMainWindowTitle()
        {
            StringBuilder retVal = new StringBuilder();

            retVal.Append("Northwind TrueMapper ");
            Assembly asm = Assembly.GetExecutingAssembly();
            System.Diagnostics.FileVersionInfo fvi = System.Diagnostics.FileVersionInfo.GetVersionInfo(asm.Location);
            string versionName = fvi.ProductMajorPart.ToString() + "." + fvi.ProductMinorPart.ToString();
            retVal.Append(versionName + " ");

            if (!string.IsNullOrEmpty(tpMapName))
            {
                retVal.Append(" - [");
                retVal.Append("TPMap file: ");
                retVal.Append(tpMapName);
                if (IsProjectDirty()) retVal.Append("*");
                
                if (IsProjectOpen())
                {
                    retVal.Append(" -- TP Project Name: ");
                    retVal.Append(projName);
                }
                retVal.Append("]");
            }

            return retVal.ToString();
        }
        /// <summary>
        /// The title gets a trailing "*" while the project is dirty.
        /// </summary>
        public string GetCurrentMapperWindowTitle()
        {
            StringBuilder retVal = new StringBuilder();
            retVal.Append("TruePlanning Mapper Data");
            if (IsProjectDirty()) retVal.Append("*");
            return retVal.ToString();
        }

        public string GetCurrentMapperAssignWindowTitle()
        {
            StringBuilder retVal = new StringBuilder();
            retVal.Append("TruePlanning Mapper Assign");
            if (IsProjectDirty()) retVal.Append("*");
            return retVal.ToString();
        }

        /// <summary>
        /// One row per WBS element in tree order, using "Undefined" roll-ups. Provided Cost holds
        /// the element's BottomsUpCost and Top Down Cost holds the rolled-up mapped cost. From the
        /// second element on, the last two cells are spreadsheet formulas.
        /// </summary>
        public DataTable GetWbsReportData()
        {
            // first get total totals for each wbs element
            // then go through tree to build each wbs data element string

            SortedDictionary<Guid, CostBucket> _rolledUpWbsDataByGuid = GetRolledUpWbsDataByGuid("Undefined");

            DataTable retTable = new DataTable();
            retTable.Columns.Add("Id");
            retTable.Columns.Add("Desc");
            retTable.Columns.Add("Provided Cost");
            retTable.Columns.Add("Top Down Cost");
            retTable.Columns.Add("Variance");
            retTable.Columns.Add("Variance %");

            int i = 1;
            foreach (var item in _wbsTreeNode.GetWbsBasesInOrder())
            {
                double cost = 0.0;
                if (_rolledUpWbsDataByGuid.ContainsKey(item.UniqueId)) cost = _rolledUpWbsDataByGuid[item.UniqueId].TotalCost;
                string cell1 = string.Empty;
                string cell2 = string.Empty;
                if (i > 1)
                {
                    // Sheet row 1 holds headers, so element i sits on row i+1. For i = 2 this
                    // gives "=C3-D3" and "=if(C3 = 0,0,(E3/C3)*100)", with the zero test keeping
                    // the percentage from dividing by zero.
                    cell1 = string.Format("=C{0}-D{1}", i + 1, i + 1);
                    // guard metric means we won't have this
                    cell2 = string.Format("=if(C{0} = 0,0,(E{0}/C{0})*100)", i + 1, i + 1, i + 1);
                }
                List<int> childOrders = item.GetChildrensOrder();
                string top = string.Empty;
                string bottom = string.Empty;
                // A leaf element shows its cost as a plain number. A parent gets it as a formula
                // "=cost". An element named "Wbs" gets no costs and no formulas.
                if (item.Name != "Wbs" && childOrders.Count == 0)
                {
                    top = cost.ToString(); //total cost from pbs.
                    bottom = item.BottomsUpCost.ToString();
                }
                else if (item.Name != "Wbs" && childOrders.Count > 0)
                {
                    // cost mmore than one item
                    StringBuilder costReport = new StringBuilder();
                    costReport.Append(string.Format("={0}", cost.ToString()));
                    foreach (var order in childOrders)
                    {
                        if (cost > 0.0) top = cost.ToString() + " + ";
                    }
                    top = costReport.ToString();
                    bottom = item.BottomsUpCost.ToString();
                }

                else// we should get here on the last WBS (dummy WBS item even if no mapping has taken place)
                {
                    cell1 = string.Empty;
                    cell2 = string.Empty;
                }

                List<string> l = new List<string> { item.Id, item.Name, bottom, top, cell1, cell2 };
                retTable.Rows.Add(l.ToArray());
                i++;
            }
            return retTable;
        }
        /// <summary>
        /// This fucntion returns the dataset table with the yearly cost for each WBS element
        /// </summary>
        /// <returns></returns>
        public DataTable GetWbsFiscalYearData(string actType)
        {
            SortedDictionary<Guid, CostBucket> _rolledUpWbsDataByGuid = GetRolledUpWbsDataByGuid(actType);  // the withered child just doesnt show as bottoms up cost

            //Find the range for the years
            int minyear = 4000;
            int maxyear = 0;
            foreach (var item in _wbsTreeNode.GetWbsBasesInOrder())
            {
                if (_rolledUpWbsDataByGuid.ContainsKey(item.UniqueId))
                {
                    List<SortedDictionary<int, double>> t = new List<SortedDictionary<int, double>>();
                    if (_rolledUpWbsDataByGuid[item.UniqueId].LaborCostOverTime != null) t.Add(_rolledUpWbsDataByGuid[item.UniqueId].LaborCostOverTime);
                    if (_rolledUpWbsDataByGuid[item.UniqueId].NonLaborCostOverTime != null) t.Add(_rolledUpWbsDataByGuid[item.UniqueId].NonLaborCostOverTime);

                    int min = GetEarliestDate(t);
                    int max = GetLatestDate(t);

                    if (min < minyear) minyear = min;
                    if (max > maxyear) maxyear = max;
                }
            }

            DataTable retTable = new DataTable();
            retTable.Columns.Add("Id");
            retTable.Columns.Add("Desc");
            retTable.Columns.Add("Provided Cost");
            retTable.Columns.Add("Top Down Cost");
            //Set up the columns
            for (int i = minyear; i <= maxyear; i++)
            {
                retTable.Columns.Add("FY" + i.ToString());
            }

            foreach (var item in _wbsTreeNode.GetWbsBasesInOrder())
            {
                double cost = 0.0;
                if (_rolledUpWbsDataByGuid.ContainsKey(item.UniqueId)) cost = _rolledUpWbsDataByGuid[item.UniqueId].TotalCost;
                List<string> wbsItem = new List<string>();
                wbsItem.Add(item.Id);
                wbsItem.Add(item.Name);
                wbsItem.Add(item.BottomsUpCost.ToString());
                wbsItem.Add(cost.ToString());
                for (int i = minyear; i <= maxyear; i++)
                {
                    double combinedFYLabCost = 0.0;
                    // GetRolledUpWbsDataByGuid gives every element of GetWbsBasesInOrder an entry,
                    // so this lookup finds one for each item.
                    if (_rolledUpWbsDataByGuid[item.UniqueId].LaborCostOverTime != null) if (_rolledUpWbsDataByGuid[item.UniqueId].LaborCostOverTime.Keys.Contains(i)) combinedFYLabCost += _rolledUpWbsDataByGuid[item.UniqueId].LaborCostOverTime[i];
                    if (_rolledUpWbsDataByGuid[item.UniqueId].NonLaborCostOverTime != null) if (_rolledUpWbsDataByGuid[item.UniqueId].NonLaborCostOverTime.Keys.Contains(i)) combinedFYLabCost += _rolledUpWbsDataByGuid[item.UniqueId].NonLaborCostOverTime[i];
                    wbsItem.Add(combinedFYLabCost.ToString());
                }
                retTable.Rows.Add(wbsItem.ToArray());
            }
            return retTable;
        }


        /// <summary>
        /// No dataset for this one
        /// </summary>
        private List<List<string>> GetWbsFiscalYearDataForExport()
        {
            List<List<string>> ret = new List<List<string>>();
            if (_wbsTreeNode == null) return ret;
            SortedDictionary<Guid, CostBucket> _rolledUpWbsDataByGuid = GetRolledUpWbsDataByGuid("Undefined"); // the withered child just doesnt show as bottoms up cost

            //Find the range for the years
            int minyear = 4000;
            int maxyear = 0;
            foreach (var item in _wbsTreeNode.GetWbsBasesInOrder())
            {
                if (_rolledUpWbsDataByGuid.ContainsKey(item.UniqueId))
                {
                    List<SortedDictionary<int, double>> t = new List<SortedDictionary<int, double>>();

                    if (_rolledUpWbsDataByGuid[item.UniqueId].LaborCostOverTime != null) t.Add(_rolledUpWbsDataByGuid[item.UniqueId].LaborCostOverTime);
                    if (_rolledUpWbsDataByGuid[item.UniqueId].NonLaborCostOverTime != null) t.Add(_rolledUpWbsDataByGuid[item.UniqueId].NonLaborCostOverTime);
                    // Hours take part in the year range here, unlike in GetWbsFiscalYearData.
                    if (_rolledUpWbsDataByGuid[item.UniqueId].LaborOverTime != null) t.Add(_rolledUpWbsDataByGuid[item.UniqueId].LaborOverTime);

                    int min = GetEarliestDate(t);
                    int max = GetLatestDate(t);

                    if (min < minyear) minyear = min;
                    if (max > maxyear) maxyear = max;
                }
            }
            foreach (var item in _wbsTreeNode.GetWbsBasesInOrder())
            {
                string eStartDate = string.Empty;
                double cost = 0.0;
                if (_rolledUpWbsDataByGuid.ContainsKey(item.UniqueId))
                {
                    cost = _rolledUpWbsDataByGuid[item.UniqueId].TotalCost;
                    // DateTime.MaxValue marks a bucket with no start date, which is written as an
                    // empty string.
                    if (_rolledUpWbsDataByGuid[item.UniqueId].EarliestStartDate < DateTime.MaxValue)
                        eStartDate = _rolledUpWbsDataByGuid[item.UniqueId].EarliestStartDate.ToShortDateString();
                    else
                        eStartDate = string.Empty;
                }
                List<string> item_out = new List<string>();
                item_out.Add(item.UniqueId.ToString());
                item_out.Add(cost.ToString());
                item_out.Add(eStartDate);

                StringBuilder periodStrLAB = new StringBuilder();
                StringBuilder periodStrLCL = new StringBuilder();
                StringBuilder periodStrNLCL = new StringBuilder();
                double totLab = 0.0;
                double totLCL = 0.0;
                double totNLCL = 0.0;

                bool isFirst = true;
                // Every year in the range is written, with "0" for missing years, joined by ";".
                // Over years Y..Y+1 with labor only in Y+1, the labor string is "FY{Y}" d "0" ;
                // "FY{Y+1}" d value, where d is Utility.GetDelimiter().
                for (int i = minyear; i <= maxyear; i++)
                {
                    if (isFirst)
                    {
                        isFirst = false;
                    }
                    else
                    {
                        periodStrLAB.Append(";");
                        periodStrLCL.Append(";");
                        periodStrNLCL.Append(";");
                    }
                    //Labor cost fields
                    if (_rolledUpWbsDataByGuid[item.UniqueId].LaborCostOverTime != null)
                    {
                        if (_rolledUpWbsDataByGuid[item.UniqueId].LaborCostOverTime.Keys.Contains(i))
                        {
                            periodStrLAB.Append("FY" + i.ToString() + Utility.GetDelimiter() + _rolledUpWbsDataByGuid[item.UniqueId].LaborCostOverTime[i].ToString());
                            // sum up the data
                            totLab = totLab + _rolledUpWbsDataByGuid[item.UniqueId].LaborCostOverTime[i];
                        }
                        else
                        {
                            periodStrLAB.Append("FY" + i.ToString() + Utility.GetDelimiter() + "0");
                        }
                    }
                    else
                    {
                        periodStrLAB.Append("FY" + i.ToString() + Utility.GetDelimiter() + "0");
                    }
                    //Non labor cost fields
                    if (_rolledUpWbsDataByGuid[item.UniqueId].NonLaborCostOverTime != null)
                    {
                        if (_rolledUpWbsDataByGuid[item.UniqueId].NonLaborCostOverTime.Keys.Contains(i))
                        {
                            periodStrNLCL.Append("FY" + i.ToString() + Utility.GetDelimiter() + _rolledUpWbsDataByGuid[item.UniqueId].NonLaborCostOverTime[i].ToString());
                            // sum up the data
                            totNLCL = totNLCL + _rolledUpWbsDataByGuid[item.UniqueId].NonLaborCostOverTime[i];
                        }
                        else
                        {
                            periodStrNLCL.Append("FY" + i.ToString() + Utility.GetDelimiter() + "0");
                        }
                    }
                    else
                    {
                        periodStrNLCL.Append("FY" + i.ToString() + Utility.GetDelimiter() + "0");
                    }
                    //Hour fields
                    if (_rolledUpWbsDataByGuid[item.UniqueId].LaborOverTime != null)
                    {
                        if (_rolledUpWbsDataByGuid[item.UniqueId].LaborOverTime.Keys.Contains(i))
                        {
                            periodStrLCL.Append("FY" + i.ToString() + Utility.GetDelimiter() + _rolledUpWbsDataByGuid[item.UniqueId].LaborOverTime[i].ToString());
                            // sum up the data
                            totLCL = totLCL + _rolledUpWbsDataByGuid[item.UniqueId].LaborOverTime[i];
                        }
                        else
                        {
                            periodStrLCL.Append("FY" + i.ToString() + Utility.GetDelimiter() + "0");
                        }
                    }
                    else
                    {
                        periodStrLCL.Append("FY" + i.ToString() + Utility.GetDelimiter() + "0");
                    }
                }

                //CS Cost Labor
                item_out.Add(periodStrLAB.ToString());
                item_out.Add(totLab.ToString());


                //CS Hours
                item_out.Add(periodStrLCL.ToString());
                item_out.Add(totLCL.ToString());

                //CS Cost non labor 
                item_out.Add(periodStrNLCL.ToString());
                item_out.Add(totNLCL.ToString());

                ret.Add(item_out);
            }
            return ret;
        }

        /// <summary>
        /// Returns 4000 when no series has any year, so callers' minimums are unchanged.
        /// </summary>
        private int GetEarliestDate(List<SortedDictionary<int, double>> DateList)
        {
            int minyear = 4000;
            foreach (var item in DateList)
            {
                if (item.Keys.Count > 0)
                {
                    if (item.Keys.Min() < minyear) minyear = item.Keys.Min();
                }
            }
            return minyear;
        }

        /// <summary>
        /// Returns 0 when no series has any year.
        /// </summary>
        private int GetLatestDate(List<SortedDictionary<int, double>> DateList)
        {
            int maxyear = 0;
            foreach (var item in DateList)
            {
                if (item.Keys.Count > 0)
                {
                    if (item.Keys.Max() > maxyear) maxyear = item.Keys.Max();
                }
            }
            return maxyear;
        }

        /// <summary>
        /// Consolidate cost on the WBS level.  If the assignment is not to the lowest WBS element these bottoms up calculations do not aggregate correctly
        /// </summary>
        private SortedDictionary<Guid, CostBucket> GetRolledUpWbsDataByGuid(string actType)
        {
            SortedDictionary<Guid, CostBucket> _rolledUpWbsDataByGuid = new SortedDictionary<Guid, CostBucket>();
            SortedDictionary<Guid, CostBucket> totCostSortedDictionaryList = new SortedDictionary<Guid, CostBucket>();
            if (_wbsTreeNode == null) return _rolledUpWbsDataByGuid; // blank

            // Costs per WBS Guid are taken straight from the PBS assignments for this activity
            // type.
            _pbsTreeNode.GetFullWbsData(ref totCostSortedDictionaryList, actType);   // not dependnt oon having a tree attached to the WBS items

            // We need to aggregate the WBS objects here in the order that the wbsTree Dictates
            foreach (var item in _wbsTreeNode.GetWbsBasesInOrder())
            {

                if (!_rolledUpWbsDataByGuid.Keys.Contains(item.UniqueId))
                {
                    _rolledUpWbsDataByGuid.Add(item.UniqueId, new CostBucket());
                    if (totCostSortedDictionaryList.Keys.Contains(item.UniqueId))
                        _rolledUpWbsDataByGuid[item.UniqueId].AddCostFromOtherBucket(totCostSortedDictionaryList[item.UniqueId]);
                }

                List<Guid> allChildren = new List<Guid>();
                item.GetAllChildren(ref allChildren);
                CostBucket lastCost = new CostBucket();
                foreach (Guid id in allChildren)
                {
                    if (id == item.UniqueId) continue;
                    if (totCostSortedDictionaryList.Keys.Contains(id))
                        _rolledUpWbsDataByGuid[item.UniqueId].AddCostFromOtherBucket(totCostSortedDictionaryList[id]);
                }
            }
           return _rolledUpWbsDataByGuid;
        }


        /// <summary>
        /// returns a list of all available TP versions
        /// </summary>
        /// <returns></returns>
        public List<string> GetAvailableTPVersions()
        {
            LogMsg("TPProject.GetAvailableTPVersions start", "Verbose");
            List<string> ret = new List<string>();
            RegistryKey software = Registry.CurrentUser.OpenSubKey(@"Software\PRICE Systems", false);
            foreach (string subKeyName in software.GetSubKeyNames())
            {
                if (string.Compare(subKeyName, "TruePlanning") == 0)
                {
                    continue;
                }
                if (subKeyName.Contains("TruePlanning"))
                {
                    string vers = TPBridgeFactory.GetValidVersionString(subKeyName);
                    if (vers == subKeyName) ret.Add(subKeyName);
                }
            }
            LogMsg("TPProject.GetAvailableTPVersions Complete", "Verbose");
            return ret;
        }

        /// <summary>
        /// Opens the vendor key for writing and stores an executable path under AppPath. It throws
        /// if the key does not exist.
        /// </summary>
        public void SetQdvRegistryEntry()
        {
            // the location of the QDV Launch Point
            RegistryKey  software = Registry.CurrentUser.OpenSubKey(@"Software\PRICE Systems", true);
            if (software == null) throw new Exception("Couldn't find Northwind registry entry in Current User");
            software.SetValue("TPViewMap", AppPath + @"QDVInt.exe");
        }

        public void SetLastVersionUsed(string version)
        {
            RegistryKey software = Registry.CurrentUser.OpenSubKey(@"Software\PRICE Systems", true);
            if (software == null) throw new Exception("Couldn't find Northwind registry entry in Current User");
            software.SetValue(lastUsedVersionKeyName, version);
        }

        /// <summary>
        /// The stored value is normalised through GetValidVersionString. A missing value starts as
        /// VersionNotSet.
        /// </summary>
        public string GetLastVersionUsed()
        {
            RegistryKey software = Registry.CurrentUser.OpenSubKey(@"Software\PRICE Systems", false);
            if (software == null) throw new Exception("Couldn't find Northwind registry entry in Current User");
            string lastVersionUsed = software.GetValue(lastUsedVersionKeyName, TPProject.VersionNotSet).ToString();
            lastVersionUsed = TPBridgeFactory.GetValidVersionString(lastVersionUsed);
            return lastVersionUsed;
        }

        /// <summary>
        /// Reads the default connection under the version's Connections subkey. A missing key or
        /// value gives "NOTFOUND".
        /// </summary>
        public string GetConnectionName(string dbVersion)
        {
            string connectionsPath = @"Software\PRICE Systems\" + dbVersion + @"\Connections";
            RegistryKey software = Registry.CurrentUser.OpenSubKey(connectionsPath);
            if (software == null) return "NOTFOUND";
            return software.GetValue("DefaultConnectionName", "NOTFOUND").ToString();

        }

        #region Copy package software
        // format of return is <original wbsElemInt, new wbsElemInt>
        // This is helpful in copying over the assignements
        public SortedDictionary<int, int> GetWbsOrderDistance(List<WbsCopyBucket> wl)
        {
            SortedDictionary<int, int> wbsOrders = new SortedDictionary<int, int>();
            foreach (var sbucket in wl)
            {
                foreach (var wbs in sbucket.elementList)
                {
                    if (!wbsOrders.Keys.Contains(wbs.element.WbsElementOrder))
                        wbsOrders.Add(wbs.element.WbsElementOrder, wbs.element.WbsElementOrder);
                }
            }

            if (wbsOrders.Count < 1) throw new Exception("WBS Copy: no WBS elements selected");

            SortedDictionary<int, int> ret = new SortedDictionary<int, int>();

            int start = wbsOrders.First().Key;
            foreach (var item in wbsOrders)
            {
                int diff = item.Key - start;
                ret.Add(item.Key, diff);
            }
            return ret;
        }

        /// <summary>
        /// Copies the source cost object's assignments to the target branch, shifted so that the
        /// first source WBS element lands on targetWbsElementId. The dirty flag is set first, so it
        /// stays set even when a check below throws.
        /// </summary>
        public void CopyWbs(Guid sourcePbsElement, Guid targetPbsElement, Guid targetWbsElementId, bool includeKids)
        {
            ProjectDirtyStatusChanged(true);
            PBSTreeBase cosource = _pbsTreeNode.GetCObyId(sourcePbsElement);
            PBSTreeBase cotarget = _pbsTreeNode.GetCObyId(targetPbsElement);

            List<WbsCopyBucket> sourceList = new List<WbsCopyBucket>();
            cosource.BuildBranchMap(0, 0, ref sourceList, includeKids);
            int tcvVal = cotarget.CompareBrancheMap(0, 0, ref sourceList, includeKids);
            // A target with fewer matching elements is refused. Three source buckets against a
            // compare result of 1 gives 2 > 1, and the method throws.
            if (sourceList.Count() - 1 > tcvVal) // This actualy works for only 1 layer deep right now.
            {
                throw new Exception(string.Format("Target PBS branch smaller than source PBS branch. Please copy elements individually"));
            }

            SortedDictionary<int, int> wbsOrderDist = GetWbsOrderDistance(sourceList);
            int targOrderId = _wbsTreeNode.GetWbsElement(targetWbsElementId).Order;
            // With source orders 7, 9 and 12 and a target at order 20, diff is 13. UpdateOrder
            // receives it together with the offsets 0, 2 and 5.
            int diff = targOrderId - wbsOrderDist.First().Key;

            // Every shifted order is checked before any assignment is added, so a bad target
            // leaves no partial copy.
            foreach (var scopBucket in sourceList)   // we need to update/check for all elemnts before applying the assignment
            {
                scopBucket.UpdateOrder(wbsOrderDist, diff);

                foreach (var wbs in scopBucket.elementList)
                {
                    // Checks for the validity of the WBS order.  One case was when a node is copied to a child element
                    WbsTreeBase wbs1 = _wbsTreeNode.GetWbsElementByOrder(wbs.NewOrder);
                    if (wbs1 == null) throw new Exception(string.Format("WBS Copy: Invalid WBS element order calculated: {0}", wbs.NewOrder));
                    // Assignments may only land on leaf WBS elements.
                    if (wbs1.IsElementParnet()) throw new Exception(string.Format("WBS Copy: Cannot copy WBS because one of the targeted WBS elements is not a child WBS element: {0}", wbs1.Name));
                }
            }

            foreach (var scopBucket in sourceList)
            {
                PBSTreeBase curTarg = _pbsTreeNode.GetCObyId(scopBucket.PbsTargetId);
                foreach (var assignment in scopBucket.elementList)
                {
                    WbsTreeBase wbs1 = _wbsTreeNode.GetWbsElementByOrder(assignment.NewOrder);
                    curTarg.AddAssignmentByWbsCostBucketAssignmentElement(assignment, wbs1.UniqueId, wbs1.Name, wbs1.Order);
                }
            }
        }

        #endregion

        #region ProPricer
        /// <summary>
        /// Seeds a temporary .tpmap file, runs the external integration executable under AppPath\PP
        /// on it, then loads the WBS and assignments it wrote back. The bridge path is used when a
        /// bridge exists, otherwise the file-only path. The temporary file is then deleted.
        /// </summary>
        public void GetWBSfromProPricer()
        {
            // GetTempFileName creates an empty .tmp file. It is deleted, and the .tpmap name is
            // derived from it and deleted as well, so the seed is written to a fresh path.
            string tpMapPath = System.IO.Path.GetTempFileName();
            System.IO.File.Delete(tpMapPath);  // delete as we don't want the special return
            tpMapPath = tpMapPath.Replace(".tmp", ".tpmap");
            System.IO.File.Delete(tpMapPath);

            IXmlHandler xh = XmlHandlerFactory.GetCurrentHandler(myStringMapper);
            xh.CreateAndSavetpMapFileforProPricer(tpMapPath);

            string procPath = AppPath + @"\PP\ProPricerInt_9_2_106.exe";

            var info = new System.Diagnostics.ProcessStartInfo(procPath, LaunchPadUtility.Utility.AddQuotes(tpMapPath)); 
            var proc = System.Diagnostics.Process.Start(info);
            proc.EnableRaisingEvents = true;
            proc.Exited += new EventHandler(myProcExited);

            // Waits at most 14,400,000 ms (four hours). The result is read back whether or not the
            // process has exited.
            if (!proc.WaitForExit(14400000))
            {
            }
            else
            {
                // nothing wbong
            }

            if (_tpBridge != null) FillPBSAssignmentsAndWbsFromFile(tpMapPath);
            else FillPBSAssignmentsAndWbsFromFileNoCOM(tpMapPath);
            File.Delete(tpMapPath);
        }

        /// <summary>
        /// Same exchange as the method above, with a different executable directly under AppPath.
        /// The result is always loaded through the bridge path.
        /// </summary>
        public void GetWBSfromBOEMax()
        {

            string tpMapPath = System.IO.Path.GetTempFileName();
            System.IO.File.Delete(tpMapPath);  // delete as we don't want the special return
            tpMapPath = tpMapPath.Replace(".tmp", ".tpmap");
            System.IO.File.Delete(tpMapPath);

            IXmlHandler xh = XmlHandlerFactory.GetCurrentHandler(myStringMapper);
            xh.CreateAndSavetpMapFileforProPricer(tpMapPath);

            string procPath = AppPath + @"BOEMaxInt.exe";

            var info = new System.Diagnostics.ProcessStartInfo(procPath, LaunchPadUtility.Utility.AddQuotes(tpMapPath));
            var proc = System.Diagnostics.Process.Start(info);
            proc.EnableRaisingEvents = true;
            proc.Exited += new EventHandler(myProcExited);

            if (!proc.WaitForExit(14400000))
            {
            }
            else
            {
                // nothing wbong
            }

            FillPBSAssignmentsAndWbsFromFile(tpMapPath);
            File.Delete(tpMapPath);

        }

        /// <summary>
        /// Subscribed so that Exited can be raised once EnableRaisingEvents is set, but it does
        /// nothing. The waiting is done by WaitForExit.
        /// </summary>
        private void myProcExited(object sender, EventArgs e)
        {
        }
        /// <summary>
        /// Creates a launching map for extFileName and records both paths in myLaunchInfo, where
        /// SaveToExternalProduct later finds them. It then runs the product's executable on the map
        /// for up to four hours and returns the map path.
        /// </summary>
        public string ProcessExternalFile(ExternalProduct ep, string extFileName)
        {
            string tempMapFile = CreateLaunchingTPMap(extFileName);

            myLaunchInfo.LaunchFileName = tempMapFile;
            myLaunchInfo.TargetFile = extFileName;

            string procPath = AppPath + ep.ExePath;

            var info = new System.Diagnostics.ProcessStartInfo(procPath, LaunchPadUtility.Utility.AddQuotes(tempMapFile));
            var proc = System.Diagnostics.Process.Start(info);
            proc.EnableRaisingEvents = true;
            proc.Exited += new EventHandler(myProcExited);

            if (!proc.WaitForExit(14400000))
            {
            }
            else
            {
                // nothing wbong
            }
            return tempMapFile;
        }

        /// <summary>
        /// Runs the product's executable on the map and waits at most 200,000 ms. The outcome is
        /// not checked.
        /// </summary>
        public void PackageExternalFile(ExternalProduct ep, string tempMapFile)
        {
            string procPath = AppPath + ep.ExePath;

            var info = new System.Diagnostics.ProcessStartInfo(procPath, LaunchPadUtility.Utility.AddQuotes(tempMapFile));
            var proc = System.Diagnostics.Process.Start(info);
            proc.EnableRaisingEvents = true;
            proc.Exited += new EventHandler(myProcExited);

            if (!proc.WaitForExit(200000))
            {
            }
            else
            {
                // nothing wbong
            }
        }

        /// <summary>
        /// Returns a unique .tpmap path with no file at it. For example tmpA1B2.tmp becomes
        /// tmpA1B2.tpmap. File.Delete does not throw when the file is missing.
        /// </summary>
        public string CreateTempTPMapFile()
        {
            string tempMapFile = System.IO.Path.GetTempFileName();
            System.IO.File.Delete(tempMapFile);  // delete as we don't want the special return
            tempMapFile = tempMapFile.Replace(".tmp", ".tpmap");
            System.IO.File.Delete(tempMapFile);

            return tempMapFile;
        }

        private string CreateLaunchingTPMap(string targetFile)
        {
            // The map is always created in LaunchTE mode for targetFile.
            string tempMapFile = CreateTempTPMapFile();

            // if its a site license we don't have a backend - handle differently we have all the data the from launchInfo, the wbs from the file and the pbs from the tpmap file
            // if this is a genuine session based set then we use the owner guid and the current production db version 
            XmlHandlerFactory.GetCurrentHandler(myStringMapper).CreateLaunchingTPMapFile(LaunchInfo.LaunchMode.LaunchTE, tempMapFile, targetFile);
            return tempMapFile;
        }


        public string GetPbsElementPath(Guid Id)
        {
            return _pbsTreeNode.GetPath(Id);
        }

        /// <summary>
        /// To support API call
        /// </summary>
        /// <param name="Id"></param>
        /// <returns></returns>
        public string GetWbsElementPath(Guid Id)
        {
            return _wbsTreeNode.GetPath(Id);
        }
        
        /// <summary>
        /// Returns null for an unknown id, but needs a PBS tree to be loaded.
        /// </summary>
        public PBSTreeCO GetPBSCO(Guid coId)
        {
            PBSTreeBase tbase = _pbsTreeNode.GetCObyId(coId);
            if (tbase != null) return tbase.GetCO();
            else return null;
        }

        /// <summary>
        /// Returns null when no PBS tree is loaded.
        /// </summary>
        public PBSTreeAct GetPBSAct(Guid actId)
        {
            if (_pbsTreeNode == null) return null;
            return _pbsTreeNode.GetActivity(actId);
        }

        public PBSTreeResource GetPBSRes(Guid resId)
        {
            if (_pbsTreeNode == null) return null;
            return _pbsTreeNode.GetResource(resId);
        }

        /// <summary>
        /// This function is called from Capi to return the Guid of a PBS item using Cost Object, activity, and resource names
        /// </summary>
        /// <param name="co"></param>
        /// <param name="act"></param>
        /// <param name="res"></param>
        /// <returns></returns>
        public Guid GetPBSItemId(string co, string act, string res)
        {
            Tuple<string, string, string> key = new Tuple<string, string, string>(co, act, res);
            if (_pbsGuidCoActResDict.ContainsKey(key))
                return _pbsGuidCoActResDict[key];
            else
                return Guid.Empty;
        }

        /// <summary>
        /// This function is called from Capi to return the Wbs object which contains name, Id, and order
        /// </summary>
        /// <param name="wbsId"></param>
        /// <returns></returns>
        public WbsTreeBase GetWBSItem(Guid wbsId)
        {
            if (_wbsTreeNode == null) return null;
            return _wbsTreeNode.GetWbsElement(wbsId);
        }
        /// <summary>
        /// Looks up the WBS full-name key. An unknown name gives Guid.Empty.
        /// </summary>
        public Guid GetWBSItemGuid(string wbsIdName)
        {
            if (_wbsElementFullNameDict.ContainsKey(wbsIdName)) return _wbsElementFullNameDict[wbsIdName].UniqueId;
            else return Guid.Empty;
        }
        public WbsTreeElement GetWBSElement(string wbsId)
        {
            if (_wbsTreeList == null) return null;
            return _wbsTreeList.GetWbsTreeElement(wbsId);
        }
        /// <summary>
        /// An empty entry gives an empty string, and a known full name is returned as is. Otherwise
        /// the root's name returns the root's full name, and any other text is passed to the flat
        /// list's GetWbsTreeElement and expanded to a full name through the tree. Returns an empty
        /// string when nothing matches.
        /// </summary>
        public string GetWBSItemFullName(string entry)
        {
            if (string.IsNullOrEmpty(entry)) return string.Empty;
            else if (_wbsElementFullNameDict.ContainsKey(entry)) return entry;
            else  // it is just the name
            {
                WbsTreeElement wte = null;
                if (_wbsTreeNode.Name == entry)
                {
                    return _wbsTreeNode.GetWbsFullNameById(_wbsTreeNode.UniqueId);
                }
                else
                {
                    wte = GetWBSElement(entry);
                    if (wte != null)
                    {
                        WbsTreeBase wbas = GetWBSItem(wte.UniqueId);
                        if (wbas != null) return wbas.GetWbsFullNameById(wte.UniqueId);
                    }
                    return string.Empty;
                }
            }
        }

        /// <summary>
        /// The result has the same length and order as the input, with null in place of each
        /// unknown name.
        /// </summary>
        public List<string> GetValidatedWBSFullNames(List<string> wbsFullNames)
        {
            List<string> retList = new List<string>();
            foreach (var item in wbsFullNames)
            {
                if (_wbsElementFullNameDict.ContainsKey(item)) retList.Add(item);
                else retList.Add(null);
            }
            return retList;
        }
        /// <summary>
        /// validates the wbsfullname to support the API
        /// </summary>
        /// <param name="wbsFullName"></param>
        /// <returns></returns>
        public bool IsValidWBSFullName(string wbsFullName)
        {
            if (_wbsElementFullNameDict.ContainsKey(wbsFullName)) return true;
            else return false;
        }

        // touch processing - 'stubs' used in Mapper.cs that don't need any other work in this file
        public void SetTPMapName(string name) { tpMapName = name; }
        /// <summary>
        /// Unlike SetTPMapName, a new map name marks the project dirty.
        /// </summary>
        public void SetNewTPMapName(string name) { tpMapName = name; ProjectDirtyStatusChanged(true); }
        public void MakeProjectDirty() { ProjectDirtyStatusChanged(true); } // needed for API to clear assignment
            #endregion
        #endregion

        #region New Pro Pricer Export module
        /// <summary>
        /// Writes an export map, with the bridge's project name and id when a bridge exists or the
        /// stored name and a new Guid otherwise. It then runs the external integration executable
        /// on it for up to four hours and deletes the map. Nothing is read back.
        /// </summary>
        public void ExportProPricer(string fileName)
        {
            string tpMapPath = System.IO.Path.GetTempFileName();
            System.IO.File.Delete(tpMapPath);
            tpMapPath = tpMapPath.Replace(".tmp", ".tpmap");
            System.IO.File.Delete(tpMapPath);

            // this feels a much different than the way the other launch processes depend upon launch info, this is one offs
            LaunchInfo li = new LaunchInfo();
            li.TargetFile = fileName;       // target file itself
            li.LaunchFileName = tpMapPath;   // tempor tpMap file
            li.curLaunchMode = LaunchInfo.LaunchMode.LaunchPP;
            li.CurExternalProduct.Name = "ExportToProPricer";
            li.CurExternalProduct.DefaultName = "ExportToProPricer";
            li.CurExternalProduct.ExePath = string.Empty;
            li.CurExternalProduct.Extension = "csv";


            IXmlHandler xh = XmlHandlerFactory.GetCurrentHandler(myStringMapper);
            string projName = this.projName;
            Guid id = Guid.NewGuid();
            if (_tpBridge != null)
            {
                projName = _tpBridge.GetOpenProjectName();
                id = _tpBridge.GetOpenProjectdId();
            }
            xh.CreateTPMapforProPricerExport(projName, id, projCurrencySymbol, _wbsTreeNode, _pbsTreeNode, GetWbsFiscalYearDataForExport(), li, tpMapPath);

            string procPath = AppPath + @"\PP\ProPricerInt_9_2_106.exe";
            var info = new System.Diagnostics.ProcessStartInfo(procPath, LaunchPadUtility.Utility.AddQuotes(tpMapPath));
            var proc = System.Diagnostics.Process.Start(info);
            proc.EnableRaisingEvents = true;
            proc.Exited += new EventHandler(myProcExited);

            if (!proc.WaitForExit(14400000))
            {
            }
            else
            {
                // nothing wbong
            }

            File.Delete(tpMapPath);
        }

        /// <summary>
        /// Needs an open bridge for the project name and id. After the external executable exits or
        /// times out, its rewritten map is loaded back and then deleted.
        /// </summary>
        public void ExportBOEMax()
        {
            string tpMapPath = System.IO.Path.GetTempFileName();
            System.IO.File.Delete(tpMapPath);
            tpMapPath = tpMapPath.Replace(".tmp", ".tpmap");
            System.IO.File.Delete(tpMapPath);

            // this feels a much different than the way the other launch processes depend upon launch info, this is one offs
            LaunchInfo li = new LaunchInfo();
            li.TargetFile = string.Empty;       // target file itself
            li.LaunchFileName = tpMapPath;   // tempor tpMap file
            li.curLaunchMode = LaunchInfo.LaunchMode.LaunchPP;
            li.CurExternalProduct.Name = "ExportToBOEMax";
            li.CurExternalProduct.DefaultName = "ExportToBOEMax";
            li.CurExternalProduct.ExePath = string.Empty;
            li.CurExternalProduct.Extension = "csv";

            IXmlHandler xh = XmlHandlerFactory.GetCurrentHandler(myStringMapper);
            xh.CreateTPMapforProPricerExport(_tpBridge.GetOpenProjectName(), _tpBridge.GetOpenProjectdId(), 
                projCurrencySymbol, _wbsTreeNode, _pbsTreeNode, GetWbsFiscalYearDataForExport(), li, tpMapPath);

            string procPath = AppPath + @"BOEMaxInt.exe";


            var info = new System.Diagnostics.ProcessStartInfo(procPath, LaunchPadUtility.Utility.AddQuotes(tpMapPath));
            var proc = System.Diagnostics.Process.Start(info);
            proc.EnableRaisingEvents = true;
            proc.Exited += new EventHandler(myProcExited);

            if (!proc.WaitForExit(14400000))
            {
            }
            else
            {
                // nothing wbong
            }

            FillPBSAssignmentsAndWbsFromFile(tpMapPath);
            File.Delete(tpMapPath);
        }
        #endregion



        #region On Screen Assignment Methods

        public DataTable ToMappingTable()
        {
            return GenerateMappingTable();
        }
        /// <summary>
        /// Replaces, for every PBS resource, its assignments with the table's rows for the same
        /// cost-object path, activity and resource. A resource with no row ends with no
        /// assignments. A null table does nothing and leaves the dirty flag unchanged.
        /// </summary>
        public void FromMappingTable(DataTable mappingTable)
        {
            if (mappingTable == null) return;
            ProjectDirtyStatusChanged(true);

            // cost object, activity, resource -> row numbers in the mapping table
            Dictionary<Tuple<string, string, string>, List<int>> impactedCalcResult = new Dictionary<Tuple<string, string, string>, List<int>>();

            // Groups row indexes by (cost object, activity, resource) so each resource finds its
            // rows without scanning the table again.
            for (int i = 0; i < mappingTable.Rows.Count; i++)
            {
                DataRow r = mappingTable.Rows[i];

                string co = r[CostObjectText].ToString();
                string act = r[ActivityText].ToString();
                string res = r[ResourceText].ToString();
                Tuple<string, string, string> tup = new Tuple<string, string, string>(co, act, res);

                if (impactedCalcResult.ContainsKey(tup))
                {
                    List<int> rl = impactedCalcResult[tup];
                    rl.Add(i);
                }
                else
                {
                    List<int> rl = new List<int>();
                    rl.Add(i);
                    impactedCalcResult.Add(tup, rl);
                }
            }

            foreach (var pco in _pbsList.coList)
            {
                string pbsPath = GetPbsElementPath(pco.Id);
                foreach (var act in pco.GetAllActivitiesInOrder())
                {
                    foreach (var res in act.myRes)
                    {
                        // Cleared before the lookup, which is why unmatched resources lose their
                        // old assignments.
                        res.AssignmentElements.Clear();
                        Tuple<string, string, string> entry = new Tuple<string, string, string>(pbsPath, act.Name, res.Name);
                        if (!impactedCalcResult.ContainsKey(entry)) continue;

                        List<int> rlist = impactedCalcResult[entry];
                        foreach (var rowNum in rlist)
                        {
                            DataRow r = mappingTable.Rows[rowNum];

                            object wbsObj = r[WBSText];
                            object percLbrObj = r[PercentText];
                            // A blank cell arrives as DBNull, whose text is empty and so is not
                            // found in the name lookup below. That row is skipped.
                            if (wbsObj == null) continue;

                            string wbsS = wbsObj.ToString();
                            if (!_wbsElementFullNameDict.ContainsKey(wbsS)) continue;

                            WbsTreeBase wbsT = _wbsElementFullNameDict[wbsS];

                            double? percLbrPT = null;
                            if (!IsObjectNullOrEmpty(percLbrObj)) percLbrPT = Convert.ToDouble(percLbrObj);

                            if ((percLbrPT != null))
                            {
                                // to better handle collisions from input data
                                if (!res.AssignmentElements.Keys.Contains(wbsT.UniqueId))
                                {
                                    res.AddAssignment(wbsT.UniqueId, wbsT.Order
                                        , PbsTreeWbsAssignmentElement.PbsTreeWbsAssignmentElementType.ResourceInstance
                                        , Convert.ToDouble(percLbrPT), Convert.ToDouble(percLbrPT)
                                        , false, 0.0
                                        , wbsT.Name);
                                }
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// True for null, DBNull and values whose text is empty. A single space counts as not
        /// empty.
        /// </summary>
        private bool IsObjectNullOrEmpty(object objValue)
        {
            if ((objValue != null && objValue != (object)DBNull.Value) && !string.IsNullOrEmpty(objValue.ToString())) return false;

            return true;
        }

        /// <summary>
        /// Returns an empty string when valid, otherwise a message from the string mapper. Columns
        /// are checked by position against GetMappingColumnAndTypes, and extra trailing columns are
        /// allowed. For double columns, every non-blank cell must parse under the current culture.
        /// </summary>
        private string ValidateDataSource(DataTable mappingTable)
        {
            if (mappingTable == null) return myStringMapper.GetValue("Err_MissingMappingWorksheet") ?? "";

            List<string> requiredColumns = new List<string>();
            var columnRequirements = GetMappingColumnAndTypes();
            System.Collections.IDictionaryEnumerator dicE = columnRequirements.GetEnumerator();
            while (dicE.MoveNext())
            {
                string colName = dicE.Key.ToString();
                requiredColumns.Add(colName);
            }

            // With fewer than five columns, the message lists all required names.
            if (mappingTable.Columns.Count < columnRequirements.Count)
            {
                string str = string.Join(",", requiredColumns);
                return myStringMapper.GetValue("Err_MissingRequiredMappingColumns") + " [" + str + "]";
            }
            int colIndex = 0;
            dicE.Reset();
            while (dicE.MoveNext())
            {
                string imporColName = mappingTable.Columns[colIndex].ToString();
                string reqColName = dicE.Key.ToString();

                if (imporColName != reqColName)
                {
                    // Placeholders are the imported name, the required name and a newline. Headers
                    // Cost Object, Activity, WBS fail at the third column, with "WBS" against
                    // "Resource".
                    return string.Format(myStringMapper.GetValue("Err_InvalidMappingColumnName"), imporColName, reqColName, Environment.NewLine);
                }

                Type reqType = (Type)dicE.Value;
                if (reqType == typeof(double))
                {
                    for (int j = 0; j < mappingTable.Rows.Count; ++j)
                    {
                        object value = mappingTable.Rows[j][reqColName];
                        if (value == null || value == DBNull.Value) continue;  // ie allow blanks in file

                        double x = 0.0;
                        // Reports the bad value, the zero-based row and the column position.
                        if (!double.TryParse(value.ToString(), out x)) return string.Format(myStringMapper.GetValue("Err_CannotConvertObjectAtRowCol"), value.ToString(), j, colIndex);
                    }
                }
                colIndex++;
            }

            return string.Empty;
        }

        /// <summary>
        /// The insertion order here is the required column order for validation and for generated
        /// tables.
        /// </summary>
        public OrderedDictionary GetMappingColumnAndTypes()
        {
            OrderedDictionary od = new OrderedDictionary();
            od.Add(CostObjectText, typeof(string));
            od.Add(ActivityText, typeof(string));
            od.Add(ResourceText, typeof(string));
            od.Add(WBSText, typeof(string));
            od.Add(PercentText, typeof(double));

            return od;
        }
        /// <summary>
        /// Writes the WBS sheet as text and, if asked, a Mapping sheet with a frozen header row and
        /// autofilter. The WBS sheet is selected before saving as .xlsx. Needs a flat WBS list.
        /// </summary>
        public void ExportMappingToFile(string fileName, bool includingMapping)
        {
            IWorkbook book = Factory.GetWorkbook();
            DataTable wbsTable = GenerateWBSTable();
            IWorksheet sheet = book.ActiveWorksheet;
            sheet.Name = wbsTable.TableName;
            // AllText keeps WBS ids such as 1.10 as text instead of converting them to numbers.
            WorksheetUtilityFunctions.CopyFromDataTable(sheet, wbsTable, SetDataFlags.AllText);
            sheet.UsedRange.Columns.AutoFit();

            if (includingMapping)
            {
                DataTable mappingTable = GenerateMappingTable();
                IWorksheet assignSheet = book.Worksheets.Add();
                assignSheet.Name = mappingTable.TableName;
                WorksheetUtilityFunctions.CopyFromDataTable(assignSheet, mappingTable, SetDataFlags.None);
                assignSheet.WindowInfo.ScrollColumn = 0;
                assignSheet.WindowInfo.SplitColumns = 0;
                assignSheet.WindowInfo.ScrollRow = 0;
                assignSheet.WindowInfo.SplitRows = 1;
                assignSheet.WindowInfo.FreezePanes = true;
                assignSheet.UsedRange.Columns.AutoFit();
                assignSheet.UsedRange.AutoFilter();
            }
            sheet.Select();
            book.SaveAs(fileName, FileFormat.OpenXMLWorkbook);
        }
        #endregion

        #region WBSTreeTest
        /// <summary>
        /// "1.2" and "Design" give "1.2 Design".
        /// </summary>
        public static string GetFullWBSIdName(string id, string name) { return id + " " + name; }

        /// <summary>
        /// Exact, case-sensitive match on table name. Returns null when there is none or for null
        /// or empty input.
        /// </summary>
        private DataTable GetDataTable(DataSet ds, string tableName)
        {
            if ((ds == null) || string.IsNullOrEmpty(tableName)) return null;
            for (int i = 0; i < ds.Tables.Count; ++i)
            {
                DataTable tab = ds.Tables[i];
                if (tab.TableName == tableName) return tab;
            }
            return null;
        }

        /// <summary>
        /// One row per resource that has no assignment or no positive share, with WBS and
        /// percentage left blank. Otherwise one row per WBS element with a positive share, taking
        /// the labor share when the resource type's integer value is 0 and the non-labor share
        /// otherwise. Missing PBS or WBS data gives an empty table with no name.
        /// </summary>
        private DataTable GenerateMappingTable()
        {
            DataTable dtOut = new DataTable();
            if ((_pbsList == null) || (_wbsTreeList == null)) return dtOut;
            if ((_pbsList.coList == null) || (_pbsList.coList.Count == 0)) return dtOut;
            if ((_wbsTreeList.eleList == null) || (_wbsTreeList.eleList.Count == 0)) return dtOut;


            dtOut.TableName = TPProject.MappingText;
            OrderedDictionary cd = GetMappingColumnAndTypes();
            System.Collections.IDictionaryEnumerator e = cd.GetEnumerator();
            while (e.MoveNext()) dtOut.Columns.Add(e.Key.ToString(), (Type)e.Value);
            foreach (var pco in _pbsList.coList)
            {
                string pbsName = GetPbsElementPath(pco.Id);
                foreach (var pact in pco.GetAllActivitiesInOrder())
                {
                    foreach (var pres in pact.myRes)
                    {
                        if (pres.AssignmentElements.Count == 0)
                        {
                            DataRow row = dtOut.NewRow();
                            row[TPProject.CostObjectText] = pbsName;
                            row[TPProject.ActivityText] = pact.Name;
                            row[TPProject.ResourceText] = pres.Name;
                            dtOut.Rows.Add(row);
                        }
                        else
                        {
                            Dictionary<string, DataRow> rowDictionary = new Dictionary<string, DataRow>();
                            foreach (var assign in pres.AssignmentElements)
                            {
                                Guid wbsUniq = assign.Key;

                                WbsTreeBase wbsItem = _wbsTreeNode.Get(wbsUniq);
                                if (wbsItem != null)
                                {
                                    double percentage = 0.0;
                                    if ((int)pres.Type == 0 && assign.Value.PercentLabor > 0.0) percentage = assign.Value.PercentLabor;
                                    else if ((int)pres.Type != 0 && assign.Value.PercentNonLabor > 0.0) percentage = assign.Value.PercentNonLabor;

                                    if (percentage > 0)
                                    {
                                        DataRow row = dtOut.NewRow();
                                        row[TPProject.CostObjectText] = pbsName;
                                        row[TPProject.ActivityText] = pact.Name;
                                        row[TPProject.ResourceText] = pres.Name;
                                        row[TPProject.WBSText] = wbsItem.GetWbsFullNameById(wbsItem.UniqueId);
                                        row[TPProject.PercentText] = percentage;
                                        // Rows are keyed by the WBS element's Id, so two assigned
                                        // elements sharing an Id make Add throw.
                                        rowDictionary.Add(wbsItem.Id, row);
                                    }
                                }
                            }
                            if (rowDictionary.Count > 0)
                            {
                                List<string> keyIds = rowDictionary.Keys.ToList();
                                // The rows are sorted only when every Id is comparable. If any Id
                                // is not, the rows keep the dictionary's order.
                                bool isComparable = true;
                                List<ComparableMappingItemId> keyIdsSortable = new List<ComparableMappingItemId>();
                                foreach (string keyId in keyIds)
                                {
                                    ComparableMappingItemId item = new ComparableMappingItemId(keyId);
                                    if (!item.IsComparable())
                                    {
                                        isComparable = false;
                                        break;
                                    }
                                    keyIdsSortable.Add(item);
                                }
                                if (isComparable)
                                {
                                    keyIdsSortable.Sort();
                                    keyIds.Clear();
                                    for (int _i = 0; _i < keyIdsSortable.Count; _i++) keyIds.Add(keyIdsSortable[_i].Id);
                                }

                                foreach (var keyId in keyIds) dtOut.Rows.Add(rowDictionary[keyId]);
                            }
                            else
                            {
                                DataRow row = dtOut.NewRow();
                                row[TPProject.CostObjectText] = pbsName;
                                row[TPProject.ActivityText] = pact.Name;
                                row[TPProject.ResourceText] = pres.Name;
                                dtOut.Rows.Add(row);
                            }
                        }
                    }
                }
            }
            return dtOut;
        }
        private DataTable GenerateWBSTable()
        {
            DataTable dtOut = new DataTable();
            dtOut.TableName = TPProject.WBSText;
            dtOut.Columns.Add("WBSID", typeof(string));
            dtOut.Columns.Add("Name", typeof(string));
            dtOut.Columns.Add("WBSIDName", typeof(string));
            // Starts at 1, skipping the root element. A list of root, 1 and 1.1 gives two rows.
            for (int i = 1; i < _wbsTreeList.eleList.Count; i++)
            {
                WbsTreeElement ele = _wbsTreeList.eleList[i];
                DataRow row = dtOut.NewRow();
                row["WBSID"] = ele.WbsId;
                row["Name"] = ele.Name;
                row["WBSIDName"] = TPProject.GetFullWBSIdName(ele.WbsId, ele.Name);
                dtOut.Rows.Add(row);
            }
            return dtOut;
        }
        #endregion

        #region Version 4.4 (member elements of api - p2z.cs)

        /// <summary>
        /// WBS full name to node. RebuildDictionaries replaces it with the tree's own dictionary
        /// rather than refilling it.
        /// </summary>
        Dictionary<string, WbsTreeBase> _wbsElementFullNameDict = new Dictionary<string, WbsTreeBase>();
        /// <summary>
        /// (cost-object path, activity, resource) to PBS Guid, with empty strings marking the
        /// cost-object and activity levels.
        /// </summary>
        Dictionary<Tuple<string, string, string>, Guid> _pbsGuidCoActResDict = new Dictionary<Tuple<string, string, string>,Guid>();

        /// <summary>
        /// Call after every tree load, so the API lookups point at the new nodes. Cost-object paths
        /// are computed through _pbsTreeNode for each flat-list entry.
        /// </summary>
        private void RebuildDictionaries()
        {
            // fill up the ordered dictionary using iteration across all branches of the wbsTree
            _wbsElementFullNameDict.Clear();
            _pbsGuidCoActResDict.Clear();
            // With no WBS tree, the dictionary stays empty after the clear above.
            if (_wbsTreeNode != null) _wbsElementFullNameDict = _wbsTreeNode.GetWbsElementFullNameDict();

            // we also need another type of two level hier :)
            if ((_pbsTreeNode != null) && (_pbsList != null))
            {
                
                foreach (var pco in _pbsList.coList)
                {
                    string copath = GetPbsElementPath(pco.Id);
                    Tuple<string, string, string> t1 = new Tuple<string, string, string>(copath, string.Empty, string.Empty);
                    PBSTreeBase cobase = _pbsTreeNode.GetCObyId(pco.Id);
                    // A flat-list entry with no node in the tree stops the rebuild, leaving the
                    // dictionary partly filled.
                    if (cobase == null) throw new Exception("Cost Object is not found in the tree: " + copath);
                    _pbsGuidCoActResDict.Add(t1, cobase.Id);
                    foreach (var act in pco.GetAllActivitiesInOrder())
                    {
                        Tuple<string, string, string> t2 = new Tuple<string, string, string>(copath, act.Name, string.Empty);
                        PBSTreeAct actInst = _pbsTreeNode.GetActivity(act.Id);
                        if (actInst == null) throw new Exception("Activity is not found in the tree: " + copath + "." + act.Name);
                        // Two activities with the same name under one cost-object path give the
                        // same key, and Add throws ArgumentException.
                        _pbsGuidCoActResDict.Add(t2, actInst.Id);

                        foreach (var res in act.myRes)
                        {
                            Tuple<string, string, string> t3 = new Tuple<string, string, string>(copath, act.Name, res.Name);
                            PBSTreeResource resIst = _pbsTreeNode.GetResource(res.Id);
                            if (resIst == null) throw new Exception("Resource is not found in the tree: " + copath + "." + act.Name + "." + res.Name);
                           _pbsGuidCoActResDict.Add(t3, resIst.Id);
                        }
                    }
                }
            }
        }
        #endregion
    }
}
