/*
 * Holds the shared objects of the EvroRix application in static fields and hands them out through
 * static properties and matching instance getters. A caller constructs ApplicationSpace with a
 * defined owner, then calls Initialize with the command-line arguments. Initialize creates or
 * resets, in a fixed order, the dialogs, forms, user controls, workspace and engines, and wraps
 * each finder control in a page. It then reads the arguments to choose the ApplicationState and to
 * open or start a project. Clear releases the TruePlanning links and then, depending on the owner,
 * either disposes the main form or resets the other objects to defaults. Because every field is
 * static, all instances and all callers see one shared set.
 */
using System;
using System.Linq;
using System.Resources;
using System.Reflection;
using System.Windows.Forms;
using System.Data;
using System.Windows.Forms.Integration;

using TPSupport;
using AldaVio;
using Newtonsoft.Json;
using System.IO;
using System.Runtime.InteropServices;
using TruePlanningApi_16_2;

namespace EvroRix
{
    /// <summary>
    /// The constructor only records the owner, so almost nothing is usable until Initialize has
    /// run. Every property except ComApp returns a field that starts as null, Undefined, an empty
    /// string or true, and is set only by Initialize or a setter.
    /// </summary>
    public class ApplicationSpace
    {
        /// <summary>
        /// 외부에서 AldaVio의 ApplicationInfo 정보 접근. ApplicationSpace 초기화에 설정. 
        /// </summary>
        public static ApplicationInfo ApplicationInfo
        {
            get { return m_applicationInfo; }
            set { m_applicationInfo = value; }
        }

        /// <summary>
        /// 외부에서 AldaVio내의 LicenseInfo에 접근. 초기화시 설정.
        /// </summary>
        public static LicenseInfo LicenseInfo
        {
            get { return m_licenseInfo; }
            // A LicenseInfo assigned here before Initialize is kept as it is, because Initialize
            // only builds one when the field is null. Its ErrorMessage then decides the
            // viewer-mode title suffix and the result of IsAppLicenseValid.
            set { m_licenseInfo = value; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 옵션 설정에 접근. 초기화시 설정
        /// </summary>
        public static AppOptions ApplicationOptions
        {
            get { return m_applicationOptions; }
            // When an options object is already stored, Initialize calls SetDefaultValues on it
            // rather than replacing it, so options assigned before the call are reset to defaults.
            set { m_applicationOptions = value; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 리소스에 접근. 초기화시 설정
        /// </summary>
        public static ResourceManager ApplicationResource
        {
            // Created once by CreateApplicationResource during the first Initialize; nothing in
            // this class replaces or clears it afterwards.
            get { return m_applicationResource; }
        }

        /// <summary>
        /// 외부에서 EvroRix에서 공유하는 workspace에 접근. 초기화시 설정
        /// </summary>
        public static Workspace Workspace
        {
            get { return m_workspace; }
            // When launched with one argument, Initialize calls OpenProjectFile or NewProject on
            // this instance, and DataUnitConversionEngine is built from its tables. A workspace
            // assigned before Initialize is therefore the one those calls use, after
            // SetDefaultValues has reset it.
            set { m_workspace = value; }
        }

        /// <summary>
        /// 외부에서 TruePlanning과 연결하기 위한 Application Interface 접근. 초기화시 설정
        /// </summary>
        public static TruePlanningApi_16_2.Application ComApp
        {
            get
            {
                // Created lazily: the first read with nothing stored creates a COM object from the
                // class registered under the fixed CLSID below. Later reads return that same
                // object until Clear or the setter replaces it.
                if(m_tpApp == null)
                {
                    // GetTypeFromCLSID returns a type even for an unregistered class, so a missing
                    // registration shows up as an exception from CreateInstance on the next line,
                    // not here.
                    Type type = Marshal.GetTypeFromCLSID(new Guid("975FB53E-09B1-46AF-9102-2665275F1BAC"));
                    m_tpApp = (TruePlanningApi_16_2.Application)Activator.CreateInstance(type);
                }
                return m_tpApp;
            }
            set
            {
                // The as cast turns a value of any other type into null, so assigning such a value
                // clears the cached application and the next read creates a fresh one.
                m_tpApp = value as TruePlanningApi_16_2.Application;
            } 
        }

        /// <summary>
        /// 외부에서 TPSupport.dll의 클래스에 접근. 초기화시 설정 
        /// </summary>
        public static TPSupport.TPSupport TPSupport
        {
            get { return m_tpSupport; }
            // A TPSupport assigned here survives Initialize, which only creates one when none is
            // stored. Clear disposes it and sets the field to null.
            set { m_tpSupport = value; }
        }

        /// <summary>
        /// 외부에서 TruePlanning에서 전달하는 커맨드 옵션들 접근. 초기화시 설정
        /// </summary>
        public static string[] ApplicationCmdArgs
        {
            // Returns the exact array passed to Initialize, possibly null. Clear sets it back to
            // null for owners other than EvroRix and PowerBI.
            get { return m_applicationCmdArgs; }
        }

        /// <summary>
        /// TP에서 전달 받는 Parameter
        /// </summary>
        public static AppParameter AppParameter
        {
            // After Initialize this is a blank AppParameter unless the single argument started
            // with "-p ". In that case it is the object deserialized from that argument's JSON
            // text, which replaces the blank one.
            get { return m_applicaitonParameter; }
        }

        /// <summary>
        /// TP와 함계 실행했을 때 TP에서 전달 받은 파일명
        /// </summary>
        public static string TempFilePathFromTP
        {
            // Set by Initialize only on a "-p " launch whose finding file does not exist yet (the
            // TransactionalNew case). Otherwise it keeps its previous value, which is an empty
            // string at start.
            get { return m_tempFilePathFromTP; }
            set { m_tempFilePathFromTP = value; }
        }

        /// <summary>
        /// 외부에서 EvroRix 실행 소유자에 접근. 초기화시 설정
        /// </summary>
        public static GlobalDefinitions.ApplicationOwner Owner
        {
            // Fixed by the constructor. Since the field is static, constructing another
            // ApplicationSpace changes the owner for every caller.
            get { return m_owner; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 메인폼에 접근. 초기화시 설정
        /// </summary>
        public static MainForm MainForm
        {
            // Initialize sets Visible at the end of a successful run: hidden for the PowerBI
            // owner, shown for any other owner.
            get { return m_mainForm; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 그리드 데이터를 Import, Validation하는 폼에 접근. 초기화시 설정
        /// </summary>
        public static ImportValidationForm ImportValidationForm
        {
            // Created once when missing; neither Initialize nor Clear resets it.
            get { return m_importValidationForm; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 컬럼을 Normalize하는 폼에 접근. 초기화시 설정
        /// </summary>
        public static NormalizeColumnForm NormalizeColumnForm
        {
            get { return m_normalizeColumnForm; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 옵션을 설정하는 폼에 접근. 초기화시 설정
        /// </summary>
        public static OptionsForm OptionsForm
        {
            get { return m_optionsForm; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 도움말을 보여주는 폼에 접근. 초기화시 설정
        /// </summary>
        public static HelpForm HelpForm
        {
            // The Help, About and CheckForUpdates forms are only created when missing. Unlike the
            // other forms, neither Initialize nor Clear resets them.
            get { return m_helpForm; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 정보를 보여주는 폼에 접근. 초기화시 설정
        /// </summary>
        public static AboutForm AboutForm
        {
            get { return m_aboutForm; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 버전업데이트 정보를 체크하는 폼에 접근. 초기화시 설정
        /// </summary>
        public static CheckForUpdatesForm CheckForUpdatesForm
        {
            get { return m_checkForUpdatesForm; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 Open Findings UserControl에 접근. 초기화시 설정
        /// </summary>
        public static OpenFindingsUserControl OpenFindingsUserControl
        {
            get { return m_openFindingsUserControl; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 Search UserControl에 접근. 초기화시 설정
        /// </summary>
        public static SearchUserControl SearchUserControl
        {
            get { return m_searchUserControl; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 Main data grid UserControl에 접근. 초기화시 설정
        /// </summary>
        public static MainDataGridUserControl MainDataGridUserControl
        {
            get { return m_mainDataUserControl; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 Distribution Finder UserControl에 접근. 초기화시 설정
        /// </summary>
        public static DistributionFinderUserControl DistributionFinderUserControl
        {
            get { return m_distributionFinderUserControl; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 Curve_Finder UserControl에 접근. 초기화시 설정
        /// </summary>
        public static CurveFinderUserControl CurveFinderUserControl
        {
            get { return m_curveFinderUserControl; }
        }

        /// <summary>
        /// Created and reset together with the other finder controls, and wrapped by
        /// MultiCurveFinderPage.
        /// </summary>
        public static MultiCurveFinderUserControl MultiCurveFinderUserControl
        {
            get { return m_multiCurveFinderUserControl; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 Dependency_Finder UserControl에 접근. 초기화시 설정
        /// </summary>
        public static DependencyFinderUserControl DependencyFinderUserControl
        {
            get { return m_dependencyFinderUserControl; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 Import Engine에 접근. 초기화시 설정
        /// </summary>
        public static ImportEngine ImportEngine
        {
            get { return m_importEngine; }
            // An ImportEngine assigned before Initialize is kept, because Initialize only creates
            // one when the field is null.
            set { m_importEngine = value; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 Unit Conversion Engine에 접근. 초기화시 설정
        /// </summary>
        public static DataUnitConversionEngine DataUnitConversionEngine
        {
            // Built once from six Workspace tables as they stand at the first Initialize. Later
            // Initialize calls and Clear leave this same engine in place.
            get { return m_dataUnitConversionEngine; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 Open Findings Page에 접근. 초기화시 설정
        /// </summary>
        public static EvroRixBasePage OpenFindingsPage
        {
            // Each page is created once around the user control that exists at that moment.
            // Initialize and Clear reset controls in place rather than replacing them, so a page
            // keeps wrapping the same control.
            get { return m_openFindingsPage; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 Search Page에 접근. 초기화시 설정
        /// </summary>
        public static EvroRixBasePage SearchPage
        {
            get { return m_searchPage; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 Maind data grid Page에 접근. 초기화시 설정
        /// </summary>
        public static EvroRixBasePage MainDataGridPage
        {
            get { return m_mainDataGridPage; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 DistributionFinder Page에 접근. 초기화시 설정
        /// </summary>
        public static EvroRixBasePage DistributionFinderPage
        {
            get { return m_distributionFinderPage; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 CurveFinder Page에 접근. 초기화시 설정
        /// </summary>
        public static EvroRixBasePage CurveFinderPage
        {
            get { return m_curveFinderPage; }
        }

        public static EvroRixBasePage MultiCurveFinderPage
        {
            get { return m_multiCurveFinderPage; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 DependencyFinder Page에 접근. 초기화시 설정
        /// </summary>
        public static EvroRixBasePage DependencyFinderPage
        {
            get { return m_dependencyFinderPage; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 OpenFileDialog에 접근. 초기화시 설정
        /// </summary>
        public static EvroRixOpenFileDialog EvroRixOpenFileDialog
        {
            get { return m_evroRixOpenFileDialog; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 SaveFileDialog에 접근. 초기화시 설정
        /// </summary>
        public static EvroRixSaveFileDialog EvroRixSaveFileDialog
        {
            get { return m_evroRixSaveFileDialog; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 MessageBox에 접근. 초기화시 설정
        /// </summary>
        public static EvroRixMessageBox EvroRixMessageBox
        {
            get { return m_evroRixMessageBox; }
        }

        /// <summary>
        /// A WinForms ContextMenuStrip kept beside the Krypton menu below. Initialize and Clear
        /// empty its Items rather than replacing it.
        /// </summary>
        public static ContextMenuStrip EvroRixMenuStrip
        {
            get { return m_evroRixMenuStrip; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 ContextMenu에 접근. 초기화시 설정
        /// </summary>
        public static ComponentFactory.Krypton.Toolkit.KryptonContextMenu EvroRixContextMenu
        {
            get { return m_evroRixContextMenu; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 AddtextPropertyForm에 접근. 초기화시 설정
        /// </summary>
        public static AddTextPropertyForm AddTextPropertyForm
        {
            get { return m_addTextPropertyForm; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 SaveFindingForm에 접근. 초기화시 설정
        /// </summary>
        public static SaveFindingForm SaveFindingForm
        {
            get { return m_saveFindingForm; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 SaveFindingsForm에 접근. 초기화시 설정
        /// </summary>
        public static SaveFindingsForm SaveFindingsForm
        {
            get { return m_saveFindingsForm; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 SaveGroupFindingsForm에 접근. 초기화시 설정
        /// </summary>
        public static SaveGroupFindingsForm SaveGroupFindingsForm
        {
            get { return m_saveGroupFindingsForm; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 Calibrate Findings form 접근. 초기화시 설정
        /// </summary>
        public static CalibrateFindingsForm CalibrateFindingsForm
        {
            get { return m_calibrateFindingsForm; }
        }

        /// <summary>
        /// License를 가지인 App인지 여부.
        /// </summary>
        public static bool IsLicensed
        {
            // Reads through m_licenseInfo, so Initialize must already have created the
            // LicenseInfo. Clear sets that field to null for owners other than EvroRix and
            // PowerBI, and the next Initialize builds a new one.
            get { return m_licenseInfo.IsLicensed; }
        }

        /// <summary>
        /// 외부에서 EvroRix의 Distribution Filter의 WPF User Control을 Hosting하는 Element Host에 접근하기 위한 속성. 
        /// </summary>
        public static ElementHost ElementHostFilter
        {
            // The filter and NYS hosts are created on the first Initialize and are never reset,
            // replaced or disposed in this class.
            get { return m_elementHostFilter; }
        }

        public static ElementHost ElementHostNYS
        {
            get { return m_elementHostNYS; }
        }

        /// <summary>
        /// EvroRix의 사용자에게 어떤 옵션으로 사용할 것인지 상태 정보
        /// </summary>
        public static GlobalDefinitions.ApplicationState ApplicationState
        {
            get { return m_applicationState; }
            // Initialize picks Full, TransactionalFullEdit, TransactionalEdit or TransactionalNew
            // from the arguments; the setter lets other code change it afterwards.
            set { m_applicationState = value; }
        }

        /// <summary>
        /// Distribution DataView ComboBox에 repaint 요청. RebuildOpenFindingsgrid()에서 요청. Distribution View 나타나기 직전에 repaint
        /// </summary>
        public static bool RebuildDVComboBox
        {
            // Starts true. This class neither reads nor changes it beyond this property.
            get { return m_rebuildDVComboBox; }
            set { m_rebuildDVComboBox = value; }
        }


        /*      -------------------------
                    Internal Properties
                -------------------------
        */
        #region Internal Properties
        public ApplicationInfo GetApplicationInfo()
        {
            return m_applicationInfo;
        }

        /// <summary>
        /// The instance getters from here down return the same static fields as the static
        /// properties above, so an instance and the static property always agree.
        /// </summary>
        public AppOptions GetApplicationOptions()
        {
            return m_applicationOptions;
        }

        /// <summary>
        /// Writes the same static field as the ApplicationOptions setter, so the change is visible
        /// through every instance and through the static property.
        /// </summary>
        public void SetApplicationOptions(AppOptions options)
        {
            m_applicationOptions = options;
        }

        public LicenseInfo GetLicenceInfo()
        {
            return m_licenseInfo;
        }

        public ResourceManager GetApplicationResource()
        {
            return m_applicationResource;
        }

        public Workspace GetWorkspace()
        {
            return m_workspace;
        }

        /// <summary>
        /// Same static field as the Workspace setter; it replaces the workspace for all callers.
        /// </summary>
        public void SetWorkspace(Workspace workspace)
        {
            m_workspace = workspace;
        }

        public string[] GetApplicationCmdArgs()
        {
            return m_applicationCmdArgs;
        }

        public GlobalDefinitions.ApplicationOwner GetOwner()
        {
            return m_owner;
        }

        public MainForm GetMainForm()
        {
            return m_mainForm;
        }

        public ImportValidationForm GetImportValidationForm()
        {
            return m_importValidationForm;
        }

        public NormalizeColumnForm GetNormalizeColumnForm()
        {
            return m_normalizeColumnForm;
        }

        public OptionsForm GetOptionsForm()
        {
            return m_optionsForm;
        }

        public HelpForm GetHelpForm()
        {
            return m_helpForm;
        }

        public AboutForm GetAboutForm()
        {
            return m_aboutForm;
        }

        public CheckForUpdatesForm GetCheckForUpdatesForm()
        {
            return m_checkForUpdatesForm;
        }

        public OpenFindingsUserControl GetOpenFindingsUserControl()
        {
            return m_openFindingsUserControl;
        }

        public SearchUserControl GetSearchUserControl()
        {
            return m_searchUserControl;
        }

        public MainDataGridUserControl GetMainDataGridUserControl()
        {
            return m_mainDataUserControl;
        }

        public DistributionFinderUserControl GetDistributionFinderUserControl()
        {
            return m_distributionFinderUserControl;
        }

        public CurveFinderUserControl GetCurveFinderUserControl()
        {
            return m_curveFinderUserControl;
        }

        public MultiCurveFinderUserControl GetMultiCurveFinderUserControl()
        {
            return m_multiCurveFinderUserControl;
        }

        public DependencyFinderUserControl GetDependencyFinderUserControl()
        {
            return m_dependencyFinderUserControl;
        }

        public EvroRixBasePage GetOpenFindingsPage()
        {
            return m_openFindingsPage;
        }

        public EvroRixBasePage GetSearchPage()
        {
            return m_searchPage;
        }

        public EvroRixBasePage GetMainDataGridPage()
        {
            return m_mainDataGridPage;
        }

        public EvroRixBasePage GetDistributionFinderPage()
        {
            return m_distributionFinderPage;
        }

        public EvroRixBasePage GetCurveFinderPage()
        {
            return m_curveFinderPage;
        }

        public EvroRixBasePage GetMultiCurveFinderPage()
        {
            return m_multiCurveFinderPage;
        }

        public EvroRixBasePage GetDependencyFinderPage()
        {
            return m_dependencyFinderPage;
        }
        public EvroRixOpenFileDialog GetEvroRixOpenFileDialog()
        {
            return m_evroRixOpenFileDialog;
        }

        public EvroRixSaveFileDialog GetEvroRixSaveFileDialog()
        {
            return m_evroRixSaveFileDialog;
        }

        public EvroRixMessageBox GetEvroRixMessageBox()
        {
            return m_evroRixMessageBox;
        }

        public ContextMenuStrip GetEvroRixContextMenuStrip()
        {
            return m_evroRixMenuStrip;
        }

        public ComponentFactory.Krypton.Toolkit.KryptonContextMenu GetEvroRixContextMenu()
        {
            return m_evroRixContextMenu;
        }

        public AddTextPropertyForm GetAddTextPropertyForm()
        {
            return m_addTextPropertyForm;
        }

        public SaveFindingForm GetSaveFindingForm()
        {
            return m_saveFindingForm;
        }

        public SaveFindingsForm GetSaveFindingsForm()
        {
            return m_saveFindingsForm;
        }

        public SaveGroupFindingsForm GetSaveGroupFindingsForm()
        {
            return m_saveGroupFindingsForm;
        }

        public CalibrateFindingsForm GetCalibrateFindingsForm()
        {
            return m_calibrateFindingsForm;
        }

        public bool GetIsLicensed()
        {
            // Dereferences the LicenseInfo the same way IsLicensed does, so it has the same need
            // for a created LicenseInfo.
            return m_licenseInfo.IsLicensed;
        }

        public GlobalDefinitions.ApplicationState GetApplicationState()
        {
            return m_applicationState;
        }

        #endregion Internal Properties
        /*      -------------------------
                    Constructor & Methods of EvroRix
                    --------------------------
        */
        #region Constructor


        public bool IsAppLicenseValid()
        {
            // LicenseManager is using internal global Message for storing Error Message.
            if (string.IsNullOrEmpty(m_licenseInfo.ErrorMessage))
            {
                // A null or empty ErrorMessage counts as valid. Initialize uses the same test,
                // inverted, to append the viewer-mode suffix to the title.
                return true;
            }
            else return false;
        }

        /// <summary>
        /// 실행한 애플리케이션의 오너를 정보로 애플리케이션 스페이스를 만들 때 사용하는 생성자. 
        /// </summary>
        /// <param name="owner">실행대상, TruePlanning or Standalone</param>
        public ApplicationSpace(GlobalDefinitions.ApplicationOwner owner)
        {

            // Undefined is the field's default, so rejecting it guarantees a constructed instance
            // has stored a real owner. Any other value, even one equal to the stored owner,
            // overwrites the static field for every instance.
            if (owner == GlobalDefinitions.ApplicationOwner.Undefined)
            {
                throw new Exception("EvroRix owner can't be null or empty");
            }

            m_owner = owner;

        }

        /// <summary>
        /// Built to run more than once: each object is created when its field is null and otherwise
        /// reset in place, so later calls reuse existing instances. Returns true on success; any
        /// exception shows its message, runs Clear and returns false.
        /// </summary>
        public bool Initialize(string[] args)
        {
            try
            {

                // The two WPF hosts are only created when missing; later calls do not reset them.
                if (m_elementHostFilter == null)
                {
                    m_elementHostFilter = new ElementHost();
                }

                if (m_elementHostNYS == null)
                {
                    m_elementHostNYS = new ElementHost();
                }

                #region OpenFileFialog     
                // Dialogs, the message box and both menus follow the create-or-reset pattern. A
                // reused menu loses all its items, so entries added elsewhere have to be added
                // again after each Initialize.
                if (m_evroRixOpenFileDialog == null)
                {
                    m_evroRixOpenFileDialog = new EvroRixOpenFileDialog();
                }
                else
                {
                    m_evroRixOpenFileDialog.SetDefaultValues();
                }
                #endregion OpenFileFialog

                #region SaveFileDialog
                if (m_evroRixSaveFileDialog == null)
                {
                    m_evroRixSaveFileDialog = new EvroRixSaveFileDialog();
                }
                else
                {
                    m_evroRixSaveFileDialog.SetDefaultValues();
                }
                #endregion SaveFIleDialog              

                #region MessageBox
                if (m_evroRixMessageBox == null)
                {
                    m_evroRixMessageBox = new EvroRixMessageBox();
                }
                else
                {
                    m_evroRixMessageBox.SetDefaultValues();
                }
                #endregion MessageBox

                #region ContextMenu
                if (m_evroRixMenuStrip == null)
                {
                    m_evroRixMenuStrip = new ContextMenuStrip();
                }
                else
                {
                    m_evroRixMenuStrip.Items.Clear();
                }

                if (m_evroRixContextMenu == null)
                {
                    m_evroRixContextMenu = new ComponentFactory.Krypton.Toolkit.KryptonContextMenu();
                }
                else
                {
                    m_evroRixContextMenu.Items.Clear();
                }
                #endregion ContextMenu

                #region TruePlanning args
                // Created or emptied here so that a launch without "-p " keeps no parameter values
                // from an earlier call. The "-p " branch below replaces this object entirely.
                if (m_applicaitonParameter == null)
                {
                    m_applicaitonParameter = new AppParameter();
                }
                else
                {
                    m_applicaitonParameter.Clear();
                }
                #endregion                

                #region Applicatintion Infor
                // ApplicationInfo has to exist before LicenseInfo, whose constructor takes its
                // CountryCode.
                if (m_applicationInfo == null)
                {
                    m_applicationInfo = new ApplicationInfo(Assembly.GetExecutingAssembly());
                }
                else
                {
                    m_applicationInfo.SetDefaultValues(Assembly.GetExecutingAssembly());
                }
                #endregion                

                #region License Infor
                // Only created when missing and never reset here. Clear sets the field to null,
                // which is what makes the next call build a new LicenseInfo.
                if (m_licenseInfo == null)
                {
                    m_licenseInfo = new LicenseInfo(LicenseManager.CPLicenseManager.FRAMEWORK_ENTITY_TYPE_EVRORIX_M, m_applicationInfo.CountryCode);
                }
                #endregion

                #region TP Support
                // Created when missing. After Clear has disposed it and set the field to null, the
                // next Initialize creates a new instance.
                if (m_tpSupport == null)
                {
                    m_tpSupport = new TPSupport.TPSupport();
                }
                #endregion                

                #region Application Option
                if (m_applicationOptions == null)
                {
                    m_applicationOptions = new AppOptions();
                }
                else
                {
                    m_applicationOptions.SetDefaultValues();
                }
                #endregion

                #region ApplicationResource
                // A non-empty license error marks viewer mode in the title, so a title T becomes T
                // + " (Viewer Mode)". This is the inverse of the IsAppLicenseValid test, and it
                // runs before any form below is created or reset.
                if (!string.IsNullOrEmpty(m_licenseInfo.ErrorMessage))
                {
                    m_applicationInfo.Title = m_applicationInfo.Title + " (Viewer Mode)";
                }

                // The resource manager is created once and shared; nothing later replaces it.
                if (m_applicationResource == null)
                {
                    m_applicationResource = CreateApplicationResource();
                }
                #endregion ApplicationResource

                #region Form
                // These forms are reset in place when they are reused; Help, About and
                // CheckForUpdates further down are only created when missing.
                if (m_addTextPropertyForm == null)
                {
                    m_addTextPropertyForm = new AddTextPropertyForm();
                }
                else
                {
                    m_addTextPropertyForm.SetDefaultValues();
                }

                if (m_saveFindingForm == null)
                {
                    m_saveFindingForm = new SaveFindingForm();
                }
                else
                {
                    m_saveFindingForm.SetDefaultValues();
                }

                if (m_saveFindingsForm == null)
                {
                    m_saveFindingsForm = new SaveFindingsForm();
                }
                else
                {
                    m_saveFindingsForm.SetDefaultValues();
                }

                if (m_saveGroupFindingsForm == null)
                {
                    m_saveGroupFindingsForm = new SaveGroupFindingsForm();
                }
                else
                {
                    m_saveGroupFindingsForm.SetDefaultValues();
                }

                if (m_normalizeColumnForm == null)
                {
                    m_normalizeColumnForm = new NormalizeColumnForm();
                }
                else
                {
                    m_normalizeColumnForm.SetDefaultValues();
                }

                if (m_calibrateFindingsForm == null)
                {
                    m_calibrateFindingsForm = new CalibrateFindingsForm();
                }
                else
                {
                    m_calibrateFindingsForm.SetDefaultValues();
                }

                if (m_helpForm == null)
                {
                    m_helpForm = new HelpForm();
                }

                if (m_aboutForm == null)
                {
                    m_aboutForm = new AboutForm();
                }
                if (m_checkForUpdatesForm == null)
                {
                    m_checkForUpdatesForm = new CheckForUpdatesForm();
                }
                if (m_optionsForm == null)
                {
                    m_optionsForm = new OptionsForm();
                }
                else
                {
                    m_optionsForm.SetDefaultValues();
                }
                #endregion Form

                #region Workspace
                // The workspace must exist before DataUnitConversionEngine, which reads its tables
                // through the Workspace property, and before the argument handling that opens or
                // starts a project in it.
                if (m_workspace == null)
                {
                    m_workspace = new Workspace();
                }
                else
                {
                    m_workspace.SetDefaultValues();
                }
                #endregion Workspace

                #region Args
                // Stored as given, possibly null; the state selection below counts these entries.
                m_applicationCmdArgs = args;
                #endregion Args

                #region UserControl
                // The user controls come before the pages because each page constructor receives
                // its control.
                if (m_openFindingsUserControl == null)
                {
                    m_openFindingsUserControl = new OpenFindingsUserControl();
                }
                else
                {
                    m_openFindingsUserControl.SetDefaultValues();
                }

                if (m_searchUserControl == null)
                {
                    m_searchUserControl = new SearchUserControl();
                }
                else
                {
                    m_searchUserControl.SetDefaultValues();
                }
                if (m_mainDataUserControl == null)
                {
                    m_mainDataUserControl = new MainDataGridUserControl();
                }
                else
                {
                    m_mainDataUserControl.SetDefaultValues();
                }

                if (m_distributionFinderUserControl == null)
                {
                    m_distributionFinderUserControl = new DistributionFinderUserControl();
                }
                else
                {
                    m_distributionFinderUserControl.SetDefaultValues();
                }

                if (m_curveFinderUserControl == null)
                {
                    m_curveFinderUserControl = new CurveFinderUserControl();
                }
                else
                {
                    m_curveFinderUserControl.SetDefaultValues();
                }

                if (m_multiCurveFinderUserControl == null)
                {
                    m_multiCurveFinderUserControl = new MultiCurveFinderUserControl();
                }
                else
                {
                    m_multiCurveFinderUserControl.SetDefaultValues();
                }

                if (m_dependencyFinderUserControl == null)
                {
                    m_dependencyFinderUserControl = new DependencyFinderUserControl();
                }
                else
                {
                    m_dependencyFinderUserControl.SetDefaultValues();
                }
                #endregion UserControl

                #region EvroRixBasePage
                // Pages are only created when missing, so on later calls each keeps the control it
                // was first built with, which is the same object that was just reset above.
                if (m_openFindingsPage == null)
                {
                    m_openFindingsPage = new EvroRixBasePage("Findings", m_openFindingsUserControl);
                }

                if (m_searchPage == null)
                {
                    m_searchPage = new EvroRixBasePage("Search", m_searchUserControl);
                }

                if (m_mainDataGridPage == null)
                {
                    m_mainDataGridPage = new EvroRixBasePage("Data", m_mainDataUserControl);
                }

                if (m_distributionFinderPage == null)
                {
                    m_distributionFinderPage = new EvroRixBasePage("Distribution Finder", m_distributionFinderUserControl);
                }

                if (m_curveFinderPage == null)
                {
                    m_curveFinderPage = new EvroRixBasePage("Curve Finder", m_curveFinderUserControl);
                }

                if (m_multiCurveFinderPage == null)
                {
                    m_multiCurveFinderPage = new EvroRixBasePage("MultiCurve Finder",
                        m_multiCurveFinderUserControl);
                }

                if (m_dependencyFinderPage == null)
                {
                    m_dependencyFinderPage = new EvroRixBasePage("Dependency Finder", m_dependencyFinderUserControl);
                }
                #endregion EvroRixBasePage

                #region MainForm
                // MainForm is built after all controls and pages exist, so every one of them is
                // reachable through the static properties while it is constructed.
                if (m_mainForm == null)
                {
                    m_mainForm = new MainForm();
                }
                else
                {
                    m_mainForm.SetDefaultValues();
                }

                // ImportValidationForm and ImportEngine are only created when missing and are
                // never reset here.
                if (m_importValidationForm == null)
                {
                    m_importValidationForm = new ImportValidationForm();
                }

                if (m_importEngine == null)
                {
                    m_importEngine = new ImportEngine();
                }

                // Takes six tables from the shared workspace when it is first created. It is not
                // rebuilt on later calls, even though the workspace itself is reset above.
                if (m_dataUnitConversionEngine == null)
                {
                    m_dataUnitConversionEngine = new DataUnitConversionEngine(
                        Workspace.DataTypes,
                        Workspace.DataUnitConversions,
                        Workspace.Countries,
                        Workspace.CVFactors,
                        Workspace.ExchangeRates,
                        Workspace.Escalations);
                }
                #endregion MainForm
                // Count<string>() on an array gives its Length; null arguments count as zero.
                int argsNum = 0;
                if (m_applicationCmdArgs != null)
                {
                    argsNum = m_applicationCmdArgs.Count<string>();
                }

                // Setup Application State
                if (argsNum == 0)
                {
                    // No arguments means a plain launch in the Full state. With two or more
                    // arguments neither branch runs, so m_applicationState keeps its previous
                    // value, which is Undefined on a first run.
                    m_applicationState = GlobalDefinitions.ApplicationState.Full;
                }
                else if (argsNum == 1) // TP.
                {
                    // A single argument is either a "-p " parameter block, read as JSON, or a file
                    // path to open in the Full state.
                    string strArg0 = m_applicationCmdArgs[0];
                    string strFindingFileName = "-p ";
                    if (strArg0.StartsWith(strFindingFileName))
                    {
                        // Substring(3) drops the three-character "-p " prefix and leaves the JSON
                        // text.
                        string str = strArg0.Substring(strFindingFileName.Length);
                        if (str.Contains(GlobalDefinitions.ArgsSeparator))
                        {
                            // When the separator token appears, it is turned into commas and every
                            // backslash is doubled so Windows paths survive JSON string parsing.
                            // For example, a quoted value C:\f\a.tpfkb becomes C:\\f\\a.tpfkb and
                            // deserializes back to single backslashes. Without the separator,
                            // nothing is doubled, so the text must already be valid JSON.
                            str = str.Replace(GlobalDefinitions.ArgsSeparator, ",").Replace("\\", "\\\\");
                        }

                        // Replaces the AppParameter created or cleared above, and the AppParameter
                        // property reads this new object from here on. Malformed JSON throws into
                        // the catch below, which returns false.
                        m_applicaitonParameter = JsonConvert.DeserializeObject<AppParameter>(str);

                        // An existing finding file is opened for editing. A missing one starts a
                        // new project and keeps the requested name in m_tempFilePathFromTP.
                        if (File.Exists(AppParameter.FindingFileName))
                        {
                            string fileExtension = Path.GetExtension(AppParameter.FindingFileName);
                            // The comparison is exact and case-sensitive: a.tpfkb gives
                            // TransactionalFullEdit, while a.TPFKB or any other extension gives
                            // TransactionalEdit.
                            if (fileExtension == ".tpfkb")
                            {
                                m_applicationState = GlobalDefinitions.ApplicationState.TransactionalFullEdit;
                            }
                            else
                            {
                                m_applicationState = GlobalDefinitions.ApplicationState.TransactionalEdit;
                            }

                            // The state is set before the project is opened, so any code reached
                            // from OpenProjectFile already sees the transactional state.
                            m_workspace.OpenProjectFile(AppParameter.FindingFileName);
                        }
                        else // New findings
                        {
                            m_tempFilePathFromTP = AppParameter.FindingFileName;

                            m_applicationState = GlobalDefinitions.ApplicationState.TransactionalNew;

                            // NewProject runs on the workspace that was reset above; the requested
                            // file name is kept only in m_tempFilePathFromTP.
                            m_workspace.NewProject();
                        }
                    }
                    else
                    {
                        // A single argument without the prefix is treated as a project path. The
                        // state is Full either way, and a path that does not exist is ignored
                        // without any message.
                        m_applicationState = GlobalDefinitions.ApplicationState.Full;
                        if (File.Exists(strArg0))
                        {
                            string fileExtension = Path.GetExtension(strArg0);
                            m_workspace.OpenProjectFile(strArg0);
                        }
                    }
                }

                // PowerBI launches keep the main form hidden; any other owner shows it. This is
                // reached only when every step above succeeded.
                if (m_owner == GlobalDefinitions.ApplicationOwner.PowerBI)
                {
                    m_mainForm.Visible = false;
                }
                else
                {
                    m_mainForm.Visible = true;
                }

                return true;
            }
            catch (Exception ex)
            {
                // The user sees only the exception message. Clear then releases and resets what it
                // can, and the nested catch stops a second exception from escaping, so the caller
                // still gets false.
                MessageBox.Show(ex.Message);
                try
                {
                    Clear();
                }
                catch (Exception)
                {
                    // Objects not yet created when Initialize failed cannot be reset.
                }
                return false;
            }
        }
              
        /// <summary>
        /// Walks the control tree depth-first, enabling each control before recursing into its
        /// children. Every descendant of the given collection ends up enabled whatever its previous
        /// state, and the recursion depth equals the nesting depth of the controls.
        /// </summary>
        private void EnableControls(Control.ControlCollection controls)
        {
            foreach (Control control in controls) 
            {
                control.Enabled = true;
                this.EnableControls(control.Controls);
            }
        }

        /// <summary>
        /// Static, so it works without an instance and acts on the shared fields. TPSupport and the
        /// COM application are released first on every call. After that, EvroRix and PowerBI owners
        /// only dispose the main form and stop, while any other owner resets each object in place,
        /// which needs Initialize to have created them, and then drops the LicenseInfo.
        /// </summary>
        public static void Clear()
        {
            if (m_tpSupport!=null)
            {
                m_tpSupport.Dispose();
            }              
            m_tpSupport = null;

            if (m_tpApp != null)
            {
                // Asks the COM application to close before the reference is dropped; the next
                // ComApp read creates a new instance.
                m_tpApp.CloseApplication();
            }
            m_tpApp = null;

            // For these two owners the rest of the state, including the arguments and the
            // LicenseInfo, is left as it is. A later Initialize reuses those objects and, since
            // the field is now null, creates a new MainForm.
            if ((m_owner == GlobalDefinitions.ApplicationOwner.EvroRix) || (m_owner == GlobalDefinitions.ApplicationOwner.PowerBI))
            {
                
                // The IsDisposed check skips a form that has already been disposed elsewhere; the
                // field is set to null in both cases.
                if (m_mainForm != null && !m_mainForm.IsDisposed)
                {
                    m_mainForm.Dispose();
                }
                m_mainForm = null;
                return;
            }

            // From here on each object is reset rather than replaced, so references to these
            // objects held elsewhere still point at the live instances.
            m_applicationCmdArgs = null;

            #region OpenFileDialog
            m_evroRixOpenFileDialog.SetDefaultValues();            
            #endregion OpenFileDialog

            #region SaveFileDialog
            m_evroRixSaveFileDialog.SetDefaultValues();
            #endregion SaveFileDialog

            #region MessageBox
            m_evroRixMessageBox.SetDefaultValues();
            #endregion MessageBox

            #region ContextMenu
            m_evroRixMenuStrip.Items.Clear();

            m_evroRixContextMenu.Items.Clear();          
            #endregion ContextMenu

            #region TruePlanning args
            m_applicaitonParameter.Clear();            
            #endregion

            #region ApplicationInfo
            m_applicationInfo.SetDefaultValues(Assembly.GetExecutingAssembly());            
            #endregion

            #region AppOptions
            m_applicationOptions.SetDefaultValues();
            #endregion AppOptions

            #region Forms 
            m_addTextPropertyForm.SetDefaultValues();            

            m_saveFindingForm.SetDefaultValues();            

            m_saveFindingsForm.SetDefaultValues();            

            m_saveGroupFindingsForm.SetDefaultValues();            

            m_normalizeColumnForm.SetDefaultValues();            

            m_calibrateFindingsForm.SetDefaultValues();            

            m_optionsForm.SetDefaultValues();
            #endregion Forms

            #region Workspace
            m_workspace.SetDefaultValues();            
            #endregion Workspace

            #region Usercontrol
            m_openFindingsUserControl.SetDefaultValues();            

            m_searchUserControl.SetDefaultValues();            

            m_mainDataUserControl.SetDefaultValues();            

            m_distributionFinderUserControl.SetDefaultValues();            

            m_curveFinderUserControl.SetDefaultValues();

            m_multiCurveFinderUserControl.SetDefaultValues();

            m_dependencyFinderUserControl.SetDefaultValues();            
            #endregion UserControl

            #region MainForm
            m_mainForm.SetDefaultValues();            
            #endregion MainForm

            // Setting LicenseInfo to null makes the next Initialize build a new one. Until then,
            // IsLicensed, GetIsLicensed and IsAppLicenseValid have no object to read.
            m_licenseInfo = null;
        }

        #endregion Constructor & Methods
        /*     --------------------
                    Prviate 
              --------------------
        */
        #region Privates
        private static ApplicationInfo m_applicationInfo = null;
        /// <summary>
        /// All state is static, so these fields are shared by every ApplicationSpace instance and
        /// by every caller of the static properties.
        /// </summary>
        private static LicenseInfo m_licenseInfo = null;
        private static AppOptions m_applicationOptions = null;
        private static ResourceManager m_applicationResource = null;
        private static Workspace m_workspace = null;
        private static TPSupport.TPSupport m_tpSupport = null;
        private static string[] m_applicationCmdArgs = null;
        private static AppParameter m_applicaitonParameter = null;
        /// <summary>
        /// Undefined until the constructor stores a real owner; Clear branches on this value.
        /// </summary>
        private static GlobalDefinitions.ApplicationOwner m_owner = GlobalDefinitions.ApplicationOwner.Undefined;
        /// <summary>
        /// Filled lazily by the ComApp getter or by its setter, and released and set to null by
        /// Clear.
        /// </summary>
        private static TruePlanningApi_16_2.Application m_tpApp = null;
        private static DataUnitConversionEngine m_dataUnitConversionEngine = null;
        /// <summary>
        /// Starts as an empty string rather than null, so readers get a string even when no new
        /// finding name was passed.
        /// </summary>
        private static string m_tempFilePathFromTP = "";

        #region OpenFileDialog
        private static EvroRixOpenFileDialog m_evroRixOpenFileDialog = null;
        #endregion OpenFileDialog

        #region SaveFileDialog
        private static EvroRixSaveFileDialog m_evroRixSaveFileDialog = null;
        #endregion SaveFileDialog

        #region MessageBox
        private static EvroRixMessageBox m_evroRixMessageBox = null;
        #endregion MessageBox

        #region ContextMenu
        private static ContextMenuStrip m_evroRixMenuStrip = null;
        private static ComponentFactory.Krypton.Toolkit.KryptonContextMenu m_evroRixContextMenu = null;
        #endregion ContextMenu

        #region Forms
        private static SaveFindingForm m_saveFindingForm = null;
        private static SaveFindingsForm m_saveFindingsForm = null;
        private static SaveGroupFindingsForm m_saveGroupFindingsForm = null;
        private static AddTextPropertyForm m_addTextPropertyForm = null;
        private static CalibrateFindingsForm m_calibrateFindingsForm = null;
        private static MainForm m_mainForm = null;
        private static ImportValidationForm m_importValidationForm = null;
        private static NormalizeColumnForm m_normalizeColumnForm = null;
        private static OptionsForm m_optionsForm = null;
        private static HelpForm m_helpForm = null;
        private static AboutForm m_aboutForm = null;
        private static CheckForUpdatesForm m_checkForUpdatesForm = null;
        #endregion Forms

        #region UserControl
        private static OpenFindingsUserControl m_openFindingsUserControl = null;
        private static SearchUserControl m_searchUserControl = null;
        private static MainDataGridUserControl m_mainDataUserControl = null;
        private static DistributionFinderUserControl m_distributionFinderUserControl = null;
        private static CurveFinderUserControl m_curveFinderUserControl = null;
        private static MultiCurveFinderUserControl m_multiCurveFinderUserControl = null;
        private static DependencyFinderUserControl m_dependencyFinderUserControl = null;
        #endregion UserControl

        #region EvroRixBasePage
        private static EvroRixBasePage m_openFindingsPage = null;        
        private static EvroRixBasePage m_searchPage = null;        
        private static EvroRixBasePage m_mainDataGridPage = null;          
        private static EvroRixBasePage m_distributionFinderPage = null;            
        private static EvroRixBasePage m_curveFinderPage = null;
        private static EvroRixBasePage m_multiCurveFinderPage = null;
        private static EvroRixBasePage m_dependencyFinderPage = null;
        #endregion EvroRixBasePage
        private static ElementHost m_elementHostFilter = null;
        private static ElementHost m_elementHostNYS = null;

        private static bool m_rebuildDVComboBox = true;
        
        /// <summary>
        /// Stays Undefined until an Initialize call sees zero or one argument.
        /// </summary>
        private static GlobalDefinitions.ApplicationState m_applicationState = GlobalDefinitions.ApplicationState.Undefined;

        private static ImportEngine m_importEngine = null;
        #endregion Privates

        #region Static Methods
        private static ResourceManager CreateApplicationResource()
        {
            // Looks up resources under the base name EvroRix.Properties.Resources in the executing
            // assembly. A missing resource set is only reported when a resource is first
            // requested, not when the manager is constructed here.
            return new ResourceManager("EvroRix.Properties.Resources", Assembly.GetExecutingAssembly());
        }
        #endregion Static Methods
    }
}
