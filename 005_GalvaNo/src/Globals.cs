/*
 * Holds the application's shared static state and helpers for a template start screen: colors and
 * constants, the featured and personal template lists, the cloud drive, and WinForms utilities.
 * Registry paths under HKEY_CURRENT_USER are built lazily in a chain. The executing assembly's
 * file version gives TruePlanningRegistryPath, which roots the client, recent-projects and
 * connections paths, and the getter methods read values beneath them. Initialize resets the lists,
 * project state, product fields and selected title, then re-reads the online-search flag. A
 * TemplatesLocation built from those getters is created by a static field initializer. Pin state
 * is kept in the registry as one separator-joined string of template names.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;
using System.Linq;
using Microsoft.Win32;
using System.Drawing;

namespace GalvaNo
{
    public static class Globals
    {
        /// <summary>
        /// Window message that turns a window's redrawing off when wParam is false and back on when
        /// it is true. SuspendDrawing and ResumeDrawing must be called in pairs on the same
        /// control, or it stays unpainted.
        /// </summary>
        private const int WM_SETREDRAW = 0x0B;

        /// <summary>
        /// These four values are passed, in this order, to the AmazonCloudDrive constructor, both
        /// by the _cloudDrive field initializer and by SetCloudDrive.
        /// </summary>
        private static string _accessKeyId = "YOUR_ACCESS_KEY_ID";
        private static string _accessKey = "YOUR_SECRET_ACCESS_KEY";
        private static string _regionName = "us-east-1";
        private static string _bucketName = "ustemplates";

        /// <summary>
        /// Declared with a bool wParam so the redraw flag can be passed directly. Neither caller
        /// looks at the int result.
        /// </summary>
        [DllImport("user32.dll")]
        public static extern int SendMessage(IntPtr hWnd, Int32 wMsg, bool wParam, Int32 lParam);

        /// <summary>
        /// A null or disposed control is ignored. Reading Handle creates the window handle if it
        /// does not exist yet, so calling this on an unshown control forces handle creation.
        /// </summary>
        public static void SuspendDrawing(Control parent)
        {
            if (parent == null || parent.IsDisposed)
            {
                return;
            }
            SendMessage(parent.Handle, WM_SETREDRAW, false, 0);
        }

        public static void ResumeDrawing(Control parent)
        {
            if (parent == null || parent.IsDisposed)
            {
                return;
            }
            SendMessage(parent.Handle, Globals.WM_SETREDRAW, true, 0);
            // Changes made while redraw was off were never painted, so Refresh invalidates the
            // control and its children and repaints them at once.
            parent.Refresh();
        }


        #region Constants

        public static string TPPRJExtension = ".tpprj";
        public static string EXCELExtension = ".xlsx";
        public static string OLDEXCELExtension = ".xls";
        public static string TemplateExtension = ".tpprt";
        public static string ImageExtension = ".png";

        /// <summary>
        /// These name the docProps folder and the core.xml and app.xml parts that Office Open XML
        /// packages such as .xlsx files contain.
        /// </summary>
        public static string DocProps = "docProps";
        public static string CoreXML = "core.xml";
        public static string AppXML = "app.xml";
        public static string ImageFileName = "Thumbnail";

        public static string DefaultDescription = "This is the default description";
        public static string UnCategorized = "UnCategorized";

        public enum FILECONTROL_TYPE
        {
            NEW,
            OPEN,
            SAVE,
            SAVEAS,
            IMPORT,
            EXPORT,
            PRINT,
            SHARING,
            CLOSE,
            ACCOUNT,
            OPTIONS,
            EXIT,
            UNKNOWN
        };

        /// <summary>
        /// GenerateDisplayPath only rewrites paths for COMPUTER; every other value returns the path
        /// unchanged. The default value of this enum is COMPUTER, not UNKNOWN.
        /// </summary>
        public enum PLACE_TYPE
        {
            COMPUTER,
            DATABASE,
            OTHER,
            UNKNOWN
        };

        /// <summary>
        /// UNKNOWN is listed first, so default(PLACESWITCH) is UNKNOWN, unlike PLACE_TYPE, whose
        /// default is COMPUTER.
        /// </summary>
        public enum PLACESWITCH
        {
            UNKNOWN,
            RECENTPROJECTS,
            COMPUTER,
            DATABASE,
            ADDAPLACE,
            OTHER
        };

        public enum TEMPLATES_TYPE
        {
            FEATURED,
            PERSONAL
        };

        /// <summary>
        /// GetOrderedTemplateList moves BLANK to the front, and DownloadTemplates looks for an
        /// existing DOWNLOADED entry with the same title.
        /// </summary>
        public enum TEMPLATE_TYPE
        {
            DOWNLOADED,
            USERCREATE,
            BLANK,
            ONLINE
        };

        /// <summary>
        /// TemplateSelectedColor and ItemSelectedColor hold the same shade but are separate fields.
        /// FlashTemplateBackGround ends on the first, and
        /// UpdateTemplateSummaryControlsBackgroundColor uses the second, so changing one does not
        /// change the other.
        /// </summary>
        public static Color TemplateSelectedColor = ColorTranslator.FromHtml("#C2D5F2");
        public static Color TemplateMouseEnterColor = ColorTranslator.FromHtml("#D5E1F2");
        public static Color ItemSelectedColor = ColorTranslator.FromHtml("#C2D5F2");
        public static Color ItemEnterColor = ColorTranslator.FromHtml("#D5E1F2");

        public static Color FileControlItemSelectedColor = ColorTranslator.FromHtml("#3E6DB5");
        public static Color FileControlItemEnterColor = ColorTranslator.FromHtml("#19478A");

        public static Color BlueBackgroudColor = ColorTranslator.FromHtml("#2B579A");
        public static Color SeparatorColor = ColorTranslator.FromHtml("#E1E1E1");
        public static Color ShadeBackgroudColor = ColorTranslator.FromHtml("#919191");

        /// <summary>
        /// ConstructComputerPlaceString puts this multi-character token between the four fields of
        /// a place string. Code that splits such a string has to split on the whole token, not on a
        /// single character.
        /// </summary>
        public static string PlaceSeparator = "@@2@@";

        public static int MaxSuggestedSeachesNum = 7;

        public static string TemplatesIndexFile = "templatesIndexFile";
        public static string TemplatesIndexFileExtension = ".xml";
        public static string ImageCacheFolderName = "ImageCache";

        public static int CHECKFORUPDATE_TOKENSIZE = 5;

        #endregion

        #region Private Fields

        /// <summary>
        /// Starts false and is set by Initialize from the registry flag that
        /// CanSearchInternetTemplates reads.
        /// </summary>
        private static bool _searchOnlineTemplates = false;

        /// <summary>
        /// Static field initializers run in textual order, so the four credential fields above are
        /// already assigned when this drive is built. SetCloudDrive can replace it later.
        /// </summary>
        private static AldaVio.Cloud.BaseCloudDrive _cloudDrive = new AldaVio.Cloud.AmazonCloudDrive(_accessKeyId, _accessKey, _regionName, _bucketName);
        /// <summary>
        /// Initialize clears these lists in place, so references taken earlier still see the same
        /// list, but the property setters can replace them with new instances.
        /// </summary>
        private static List<Template> _featuredTemplates = new List<Template>();
        private static List<Template> _personalTemplates = new List<Template>();

        /// <summary>
        /// This constructor runs during static initialization, before the initializers of
        /// SPLIT_SEPARATOR and the fields below it. It only reaches the lazily filled path fields,
        /// which are still null here and are then computed on demand.
        /// </summary>
        private static TemplatesLocation _templatesLocation = new TemplatesLocation();

        /// <summary>
        /// Separates category names in Template.Category and template names in the PinnedTemplates
        /// registry value. Changing it changes how values already stored in the registry are
        /// parsed.
        /// </summary>
        public static char SPLIT_SEPARATOR = ';';

        /// <summary>
        /// Stays IntPtr.Zero until ResourceDllPtr is set. GetDisplayName passes whatever handle is
        /// stored here to LoadString.
        /// </summary>
        private static IntPtr _resourceDllPtr = IntPtr.Zero;

        private static ProjectState _projectState = new ProjectState();

        /// <summary>
        /// Cache fields for the lazy properties below. Each is null until its property is first
        /// read, and a property whose computed value is empty computes it again on the next read.
        /// </summary>
        private static string _majorVersion;
        private static string _minorVersion;
        private static string _appVersion;
        private static string _truePlanningRegistryPath;
        private static string _truePlannerRegistryPath;
        private static string _recentProjectsRegistryPath;
        private static string _connectionRegistryPath;
        private static string _pricePinnedTemplatePath;

        private static string _productName;
        private static string _productVersion;
        private static MasterControlMessage _masterControlMessage = new MasterControlMessage();

        #endregion

        #region Properties

        public static bool SearchOnlineTemplates
        {
            get { return _searchOnlineTemplates; }
            set { _searchOnlineTemplates = value; }
        }

        public static AldaVio.Cloud.BaseCloudDrive CloudDrive
        {
            get { return _cloudDrive; }
            set { _cloudDrive = value; }
        }

        public static List<Template> FeaturedTemplates
        {
            get { return _featuredTemplates; }
            set { _featuredTemplates = value; }
        }

        public static List<Template> PersonalTemplates
        {
            get { return _personalTemplates; }
            set { _personalTemplates = value; }
        }

        public static TemplatesLocation TemplatesLocation
        {
            get { return _templatesLocation; }
            set { _templatesLocation = value; }
        }

        public static IntPtr ResourceDllPtr
        {
            get { return _resourceDllPtr; }
            set { _resourceDllPtr = value; }
        }

        #region Registry Paths and Values

        public static string MajorVersion
        {
            get
            {
                if (String.IsNullOrEmpty(_majorVersion))
                {
                    // The value is computed once and cached. FileMajorPart 12 and FileMinorPart 3
                    // give the registry path "Software\TorsaNo\TruePlanning_12_3".
                    _majorVersion = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileMajorPart.ToString();
                }
                return _majorVersion;
            }
        }

        /// <summary>
        /// Built the same way as MajorVersion, from the file's minor version part, and cached after
        /// the first read.
        /// </summary>
        public static string MinorVersion
        {
            get
            {
                if (String.IsNullOrEmpty(_minorVersion))
                {
                    _minorVersion = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileMinorPart.ToString();
                }
                return _minorVersion;
            }
        }

        /// <summary>
        /// Takes the full FileVersion string. If the file carries no version string, FileVersion is
        /// null, so the lookup repeats on every read.
        /// </summary>
        public static string AppVersion
        {
            get
            {
                if (String.IsNullOrEmpty(_appVersion))
                {
                    _appVersion = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion;
                }
                return _appVersion;
            }
        }

        /// <summary>
        /// Root of every other registry path here, combining the major and minor numbers with
        /// underscores.
        /// </summary>
        public static string TruePlanningRegistryPath
        {
            get
            {
                if (String.IsNullOrEmpty(_truePlanningRegistryPath))
                {
                    _truePlanningRegistryPath = @"Software\TorsaNo\TruePlanning_" + MajorVersion + "_" + MinorVersion;
                }
                return _truePlanningRegistryPath;
            }
        }

        /// <summary>
        /// Path.Combine joins registry paths correctly because its separator on Windows is the
        /// backslash that registry paths use, giving "&lt;root&gt;\Client\TruePlanner".
        /// </summary>
        public static string TruePlannerRegistryPath
        {
            get
            {
                if (String.IsNullOrEmpty(_truePlannerRegistryPath))
                {
                    _truePlannerRegistryPath = Path.Combine(TruePlanningRegistryPath, @"Client\TruePlanner");
                }
                return _truePlannerRegistryPath;
            }
        }
        /// <summary>
        /// Gives "&lt;root&gt;\Client\TruePlanner\Workspace\MRU_List\Recent_Projects".
        /// GetRecentProjects reads every value under this key.
        /// </summary>
        public static string RecentProjectsRegistryPath
        {
            get
            {
                if (String.IsNullOrEmpty(_recentProjectsRegistryPath))
                {
                    _recentProjectsRegistryPath = Path.Combine(TruePlannerRegistryPath, @"Workspace\MRU_List\Recent_Projects");
                }
                return _recentProjectsRegistryPath;
            }
        }

        /// <summary>
        /// Gives "&lt;root&gt;\Connections". Each subkey describes one connection, and
        /// GetConnectionNameList reads it.
        /// </summary>
        public static string ConnectionRegistryPath
        {
            get
            {
                if (String.IsNullOrEmpty(_connectionRegistryPath))
                {
                    _connectionRegistryPath = Path.Combine(TruePlanningRegistryPath, @"Connections");
                }
                return _connectionRegistryPath;
            }
        }

        /// <summary>
        /// Not a registry path: this is a folder under the user's temp directory where
        /// pinned-template images are expected. Nothing here creates the folder.
        /// </summary>
        public static string PricePinnedTemplatePath
        {
            get
            {
                if (String.IsNullOrEmpty(_pricePinnedTemplatePath))
                {
                    _pricePinnedTemplatePath = Path.Combine(Path.GetTempPath(), @"WelmeTo");
                }
                return _pricePinnedTemplatePath;
            }
        }

        /// <summary>
        /// A missing client key gives false, while a present key without the value gives true
        /// through the default. Convert.ToBoolean accepts a DWORD, where 0 is false, or the strings
        /// "True" and "False"; any other string throws FormatException.
        /// </summary>
        public static bool GetShowStartScreenFlag()
        {
            RegistryKey templateLocationKey = Registry.CurrentUser.OpenSubKey(Globals.TruePlannerRegistryPath, false);

            if (templateLocationKey == null)
            {
                return false;
            }

            return Convert.ToBoolean(templateLocationKey.GetValue("ShowStartScreenFlag", true));
        }
        #endregion


        public static ProjectState ProjectState
        {
            get { return _projectState; }
            set { _projectState = value; }
        }


        public static string ProductName
        {
            get { return _productName; }
            set { _productName = value; }
        }

        public static string ProductVersion
        {
            get { return _productVersion; }
            set { _productVersion = value; }
        }

        public static MasterControlMessage MasterControlMessage
        {
            get { return _masterControlMessage; }
            set { _masterControlMessage = value; }
        }
        #endregion

        #region Public Methods

        /// <summary>
        /// Null or empty names give "". Otherwise the extension is appended after combining, so
        /// "Budget" gives "&lt;PricePinnedTemplatePath&gt;\Budget.png" and "a.png" gives
        /// "a.png.png".
        /// </summary>
        public static string GetPinnedImageFilePath(string templateName)
        {
            if (String.IsNullOrEmpty(templateName))
            {
                return "";
            }
            return Path.Combine(Globals.PricePinnedTemplatePath, templateName) + Globals.ImageExtension;
        }

        public static string ConstructComputerPlaceString(string path)
        {
            if (String.IsNullOrEmpty(path))
            {
                return "";
            }
            return path + Globals.PlaceSeparator + "Computer" + Globals.PlaceSeparator + Path.GetDirectoryName(path) + Globals.PlaceSeparator + Path.GetFileName(path);
        }

        /// <summary>
        /// Resets the shared state without replacing the list or ProjectState instances.
        /// CanSearchInternetTemplates reads the registry each time, so calling Initialize again
        /// picks up a changed flag.
        /// </summary>
        public static void Initialize()
        {
            // With the title empty, no control is highlighted by
            // UpdateTemplateSummaryControlsBackgroundColor unless a template's Name is itself
            // empty.
            CurrentlySelectedTemplateTitle = "";

            _featuredTemplates.Clear();
            _personalTemplates.Clear();
            _projectState.SetDefaultValues();

            _productName = "";
            _productVersion = "";

            Globals.SearchOnlineTemplates = Globals.CanSearchInternetTemplates();
        }

        /// <summary>
        /// Both sides are lower-cased, so "AMAZON" matches "Amazon". "Google" and "Microsoft" leave
        /// the current CloudDrive as it is, and any other name gets a new Amazon drive.
        /// cloudDriveName must not be null, because ToLower is called on it.
        /// </summary>
        public static void SetCloudDrive(string cloudDriveName)
        {
            if (cloudDriveName.ToLower() == "Amazon".ToLower())
            {
                Globals.CloudDrive = new AldaVio.Cloud.AmazonCloudDrive(_accessKeyId, _accessKey, _regionName, _bucketName);
            }
            else if (cloudDriveName.ToLower() == "Google".ToLower())
            {

            }
            else if (cloudDriveName.ToLower() == "Microsoft".ToLower())
            {

            }
            else
            {
                Globals.CloudDrive = new AldaVio.Cloud.AmazonCloudDrive(_accessKeyId, _accessKey, _regionName, _bucketName);               
            }
        }

        /// <summary>
        /// Updates the shared ProjectState instance in place instead of replacing it, so references
        /// held elsewhere see the parsed values.
        /// </summary>
        public static void SetProjectState(string projectStateString)
        {
            _projectState.ParseStateString(projectStateString);
        }

        /// <summary>
        /// load string from resources dll
        /// </summary>
        /// <param name="resourceId">string resource id</param>
        /// <param name="defaultString">default string</param>
        /// <returns></returns>
        public static string GetDisplayName(uint resourceId, string defaultString)
        {
            //load string
            StringBuilder sb = new StringBuilder(8192);
            // A positive return is taken as the number of characters written into sb, and only
            // that many are kept. Zero or a negative value leaves defaultString as the result.
            int outputCode = NativeMethods.LoadString(_resourceDllPtr, resourceId, sb, sb.Capacity);
            string outputString = defaultString;
            if (outputCode > 0)
            {
                outputString = sb.ToString(0, outputCode);
            }
            return outputString;
        }

        /// <summary>
        /// Returns the categories of the templates, ordered by how many templates use them
        /// </summary>
        /// <param name="templates"></param>
        /// <returns></returns>
        public static IOrderedEnumerable<KeyValuePair<string, long>> GetOrderedCategories(List<Template> templates)
        {
            // Null or empty input returns null, not an empty sequence, so callers must check for
            // null.
            if (templates == null || templates.Count == 0)
            {
                return null;
            }
            Dictionary<string, long> categoryDictionary = new Dictionary<string, long>();
            foreach (Template template in templates)
            {
                // Every piece of the split counts, including empty ones. For example,
                // "Cost;Schedule" and "Cost;" give Cost 2, Schedule 1 and "" 1. A template with a
                // null Category throws here.
                string[] categories = template.Category.Split(SPLIT_SEPARATOR);
                foreach (var category in categories)
                {
                    if (categoryDictionary.ContainsKey(category))
                    {
                        categoryDictionary[category] += 1;
                    }
                    else
                    {
                        categoryDictionary.Add(category, 1);
                    }
                }
            }
            // The ordering is deferred and stable, so categories with equal counts keep the order
            // in which they were first seen, and the dictionary is only enumerated when the result
            // is.
            return categoryDictionary.OrderByDescending(key => key.Value);
        }

        /// <summary>
        /// A missing client key gives false, while a missing value defaults to 1 and gives true.
        /// For example, a DWORD of 0 gives false. A non-numeric string value makes Convert.ToInt32
        /// throw.
        /// </summary>
        public static bool CanSearchInternetTemplates()
        {
            RegistryKey clientKey = Registry.CurrentUser.OpenSubKey(Globals.TruePlannerRegistryPath, false);
            if (clientKey == null)
            {
                return false;
            }

            if (Convert.ToInt32(clientKey.GetValue("SearchOnlineTemplatesFlag", 1)) == 1)
            {
                return true;
            }

            return false;
        }
        public static bool DetectInternetConnection()
        {            
            // Where the cloud drive is an S3-compatible service of the setting, that service is the
            // one to reach.
            string url = Environment.GetEnvironmentVariable("ALDAVIO_CLOUD_SERVICE_URL");
            if (String.IsNullOrEmpty(url))
            {
                url = "http://www.google.com";
            }
            WebResponse myResponse = null;
            try
            {
                WebRequest myRequest = WebRequest.Create(url);
                // The 10000 ms timeout bounds the GetResponse call below.
                myRequest.Timeout = 10000; //10s
                myResponse = myRequest.GetResponse();
            }
            catch (WebException)
            {
                // Failed requests and HTTP error statuses both surface as WebException and give
                // false. Other exceptions, such as UriFormatException from a malformed URL in the
                // environment variable, are not caught here.
                return false;
            }
            finally
            {
                if (myResponse != null)
                {
                    // The response is closed to release its connection. When GetResponse succeeds,
                    // the method returns true after this block runs.
                    myResponse.Close();
                }
            }
            return true;
        }

        /// <summary>
        /// A null list or null toCheck gives false. The comparison mode is up to the caller; for
        /// example, OrdinalIgnoreCase matches "a.tpprj" with "A.TPPRJ".
        /// </summary>
        public static bool ListContains(List<string> source, string toCheck, StringComparison comp)
        {
            return source != null
                && toCheck != null
                && source.Any(s => s.Equals(toCheck, comp));
        }

        /// <summary>
        /// Converts bytes to kilobytes and rounds to a whole number with Math.Round's default
        /// to-even rule. So 1536 bytes (1.5) gives 2, and 2560 bytes (2.5) also gives 2.
        /// </summary>
        public static long GetFileSize(double sizeInByte)
        {
            return (long)Math.Round((sizeInByte / 1024), 0);
        }

        /// <summary>
        /// Reads from the root key, not the client key. A missing key or value gives "".
        /// </summary>
        public static string GetAppDataPath()
        {
            RegistryKey templateLocationKey = Registry.CurrentUser.OpenSubKey(Globals.TruePlanningRegistryPath, false);
            string strDefault = "";
            if (templateLocationKey == null)
            {
                return strDefault;
            }
            return templateLocationKey.GetValue("AppDataPath", strDefault).ToString();
        }

        /// <summary>
        /// Like GetAppDataPath, this reads the root key and returns "" when either the key or the
        /// InstallDir value is missing.
        /// </summary>
        public static string GetInstallDir()
        {
            RegistryKey templateLocationKey = Registry.CurrentUser.OpenSubKey(Globals.TruePlanningRegistryPath, false);
            string strDefault = "";
            if (templateLocationKey == null)
            {
                return strDefault;
            }
            return templateLocationKey.GetValue("InstallDir", strDefault).ToString();
        }

        /// <summary>
        /// Reads UserTemplatesPath from the client key and returns "" when either the key or the
        /// value is missing.
        /// </summary>
        public static string GetPersonalTemplatePath()
        {
            RegistryKey templateLocationKey = Registry.CurrentUser.OpenSubKey(Globals.TruePlannerRegistryPath, false);

            if (templateLocationKey == null)
            {
                return "";
            }

            string strDefault = "";
            return templateLocationKey.GetValue("UserTemplatesPath", strDefault).ToString();
        }

        /// <summary>
        /// Reads WebTemplatesPath from the client key. TemplatesLocation treats this folder as the
        /// download location.
        /// </summary>
        public static string GetDownloadTemplatePath()
        {
            RegistryKey templateLocationKey = Registry.CurrentUser.OpenSubKey(Globals.TruePlannerRegistryPath, false);

            if (templateLocationKey == null)
            {
                return "";
            }

            string strDefault = "";
            return templateLocationKey.GetValue("WebTemplatesPath", strDefault).ToString();
        }

        /// <summary>
        /// Order of lookup: the client key's InstalledTemplatesPath, then the root key's
        /// InstallDir, then the executing assembly's folder, combined with CountryCode and
        /// "Templates". For example, InstallDir "C:\App" with no CountryCode value gives
        /// "C:\App\1033\Templates". A missing client key returns "" before any fallback.
        /// </summary>
        public static string GetInstalledTemplatePath()
        {
            RegistryKey templateLocationKey = Registry.CurrentUser.OpenSubKey(Globals.TruePlannerRegistryPath, false);

            if (templateLocationKey != null)
            {
                string strDefault = "";
                string installedTemplatesPath = templateLocationKey.GetValue("InstalledTemplatesPath", strDefault).ToString();
                string defaultCountryCode = "1033";
                if (installedTemplatesPath != null && installedTemplatesPath != "")
                {
                    return installedTemplatesPath;
                }

                // The variable is reused for the root key. If that key is missing, countryCode
                // stays "" and Path.Combine drops it, giving "<installDir>\Templates".
                templateLocationKey = Registry.CurrentUser.OpenSubKey(Globals.TruePlanningRegistryPath, false);
                string installDir = "";
                string countryCode = "";
                if (templateLocationKey != null)
                {
                    installDir = templateLocationKey.GetValue("InstallDir", strDefault).ToString();
                    countryCode = templateLocationKey.GetValue("CountryCode", defaultCountryCode).ToString();
                }
                if (installDir == "")
                {
                    // CodeBase is a file URI, so it goes through Uri.LocalPath to become a
                    // file-system path before its folder is taken.
                    installDir = Path.GetDirectoryName(new Uri(Assembly.GetExecutingAssembly().CodeBase).LocalPath);
                }
                if (installDir != "")
                {
                    return Path.Combine(Path.Combine(installDir, countryCode), "Templates");
                }
            }
            return "";
        }

        /// <summary>
        /// Reads WorkgroupTemplatesPath from the client key and returns "" when either the key or
        /// the value is missing.
        /// </summary>
        public static string GetWorkgroupTemplatePath()
        {
            RegistryKey templateLocationKey = Registry.CurrentUser.OpenSubKey(Globals.TruePlannerRegistryPath, false);

            if (templateLocationKey == null)
            {
                return "";
            }

            string strDefault = "";
            return templateLocationKey.GetValue("WorkgroupTemplatesPath", strDefault).ToString();
        }
        #endregion

        /// <summary>
        /// A missing key gives an empty list. Value names are ignored, so every value under the key
        /// is taken as a project path, in the order GetValueNames returns them.
        /// </summary>
        public static List<string> GetRecentProjects()
        {
            List<string> recentProjects = new List<string>();
            RegistryKey registryKey = Registry.CurrentUser.OpenSubKey(Globals.RecentProjectsRegistryPath, false);
            if (registryKey == null)
            {
                return recentProjects;
            }

            foreach (string valueName in registryKey.GetValueNames())
            {
                recentProjects.Add(registryKey.GetValue(valueName).ToString());
            }
            return recentProjects;
        }

        /// <summary>
        /// Each subkey of the connections key is one connection. Its ConnectionName value is
        /// collected, and empty names are skipped. Each subkey is disposed after it is read.
        /// </summary>
        public static List<string> GetConnectionNameList()
        {
            RegistryKey connectionRegistryKey = Registry.CurrentUser.OpenSubKey(Globals.ConnectionRegistryPath, false);
            List<string> connectionNameList = new List<string>();
            if (connectionRegistryKey != null)
            {
                foreach (string connectionKey in connectionRegistryKey.GetSubKeyNames())
                {
                    using (RegistryKey element = connectionRegistryKey.OpenSubKey(connectionKey, false))
                    {
                        string connectionName = element.GetValue("ConnectionName").ToString();
                        if (!String.IsNullOrEmpty(connectionName))
                        {
                            connectionNameList.Add(connectionName);
                        }
                    }
                }
            }
            return connectionNameList;
        }

        /// <summary>
        /// Only COMPUTER paths are rewritten. UNC paths lose their leading "\\", and a root such as
        /// "C:\" becomes "C:". Files under Documents or the Desktop show their folder relative to
        /// that location, without the file name. Any other path is returned whole.
        /// </summary>
        public static string GenerateDisplayPath(string path, PLACE_TYPE type)
        {
            if (String.IsNullOrEmpty(path))
            {
                return "";
            }
            string output = path;
            if (type == PLACE_TYPE.COMPUTER)
            {
                if (output.StartsWith(@"\\"))
                {
                    output = output.Remove(0, 2);
                }
                //Root
                else if (Path.GetPathRoot(path) == path)
                {
                    output = path.TrimEnd(Path.DirectorySeparatorChar);
                }
                else
                {
                    string folderPath = Path.GetDirectoryName(path);
                    //My Documents
                    if (folderPath.StartsWith(Environment.GetFolderPath(Environment.SpecialFolder.Personal)))
                    {
                        output = "My Documents" + folderPath.Replace(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "");
                    }
                    //Desktop
                    else if (folderPath.StartsWith(Environment.GetFolderPath(Environment.SpecialFolder.Desktop)))
                    {
                        output = "Desktop" + folderPath.Replace(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "");
                    }
                }
            }
            return output;
        }

        public static bool IsSpecialFolder(string path)
        {
            if (Path.GetPathRoot(path) == path || String.Equals(path, Environment.GetFolderPath(Environment.SpecialFolder.Personal)) || String.Equals(path, Environment.GetFolderPath(Environment.SpecialFolder.Desktop)))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Only borderless text boxes change. Multiline is switched on while the height is set
        /// because a single-line TextBox sizes its own height, and MinimumSize keeps 30 pixels
        /// after Multiline is turned back off.
        /// </summary>
        public static void FixTextboxBorderStyleIssue(TextBox textBox)
        {
            if (textBox.BorderStyle == BorderStyle.None)
            {
                textBox.Multiline = true;
                textBox.MinimumSize = new Size(0, 30);
                textBox.Size = new Size(textBox.Size.Width, 30);
                textBox.Multiline = false;
            }
        }

        /// <summary>
        /// Carries one Template with an event. The template is fixed at construction and exposed
        /// read-only.
        /// </summary>
        public class TemplateEventArgs : EventArgs
        {
            private readonly Template _template;
            public Template Template
            {
                get
                {
                    return _template;
                }
            }
            public TemplateEventArgs(Template template)
            {
                this._template = template;
            }
        }
        /// <summary>
        /// Control that does not paint its own background, so what lies beneath it shows through.
        /// </summary>
        public class TransparentCtrl : Control
        {
            public TransparentCtrl()
            {
                SetStyle(ControlStyles.SupportsTransparentBackColor, true);
                // With Opaque set, WinForms skips painting the background, so nothing under the
                // control is erased.
                SetStyle(ControlStyles.Opaque, true);
                this.BackColor = Color.Transparent;
            }
            protected override CreateParams CreateParams
            {
                get
                {
                    CreateParams cp = base.CreateParams;
                    // ORs one extended window style bit onto the CreateParams from the base class,
                    // keeping the bits the base class already set.
                    cp.ExStyle |= 0x20;
                    return cp;
                }
            }
        }
        /// <summary>
        /// GetType() == typeof matches the exact type only, so subclasses of TemplateSummaryControl
        /// and other controls are skipped. A control is highlighted when its Template.Name equals
        /// CurrentlySelectedTemplateTitle; every other one is set to transparent.
        /// </summary>
        public static void UpdateTemplateSummaryControlsBackgroundColor(FlowLayoutPanel flowLayoutPanel)
        {
            if (flowLayoutPanel == null || flowLayoutPanel.Controls.Count == 0)
            {
                return;
            }
            foreach (var control in flowLayoutPanel.Controls)
            {
                if (control.GetType() == typeof(TemplateSummaryControl))
                {
                    TemplateSummaryControl templateControl = (TemplateSummaryControl)control;
                    if (Globals.CurrentlySelectedTemplateTitle == templateControl.Template.Name)
                    {
                        templateControl.BackColor = Globals.ItemSelectedColor;
                    }
                    else
                    {
                        templateControl.BackColor = Color.Transparent;
                    }
                }
            }
        }

        /// <summary>
        /// A null panel, or a null or empty list, leaves the panel and its old controls untouched.
        /// Otherwise the old controls are disposed, so callers must not pass controls that were
        /// already in this panel.
        /// </summary>
        public static void AddControlsToTableLayoutPanel(TableLayoutPanel tlp, List<UserControl> controlList)
        {
            if (tlp == null || controlList == null || controlList.Count == 0)
            {
                return;
            }
            //Clear old row and column
            tlp.ColumnStyles.Clear();
            tlp.RowStyles.Clear();

            //Clear old controls
            foreach (var control in tlp.Controls.Cast<Control>().ToList())
            {
                control.Dispose();
            }
            tlp.Controls.Clear();

            tlp.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));

            tlp.ColumnCount = 1;
            tlp.RowCount = controlList.Count + 1;

            int rowNum = 0;
            foreach (UserControl control in controlList)
            {
                control.Dock = DockStyle.Fill;
                tlp.RowStyles.Add(new RowStyle(SizeType.AutoSize));
                tlp.Controls.Add(control, 0, rowNum);
                rowNum++;
            }
            // The final Percent row takes the leftover height so the AutoSize rows stack at the
            // top. With 3 controls, RowCount is 4: rows 0 to 2 are AutoSize and row 3 is the
            // filler.
            tlp.RowStyles.Add(new RowStyle(SizeType.Percent, 100));
        }

        /// <summary>
        /// Null input gives null, and an empty list is returned as the same instance. Otherwise a
        /// new list holds the blank template, then pinned templates by Title, then unpinned ones by
        /// most recent LastUsedTime and then Title. For example, unpinned A at t1, B and C at t2
        /// &gt; t1 give B, C, A.
        /// </summary>
        public static List<Template> GetOrderedTemplateList(List<Template> templateList)
        {
            if (templateList == null)
            {
                return null;
            }

            if (templateList.Count == 0)
            {
                return templateList;
            }

            List<Template> pinnedList = new List<Template>();
            List<Template> unPinnedList = new List<Template>();
            Template blankTemplate = null;

            foreach (Template element in templateList)
            {
                if (element.Type == Globals.TEMPLATE_TYPE.BLANK)
                {
                    // Only one blank template is kept; with several, the last one seen is the one
                    // placed first.
                    blankTemplate = element;
                }
                else
                {
                    if (element.IsPinned)
                    {
                        pinnedList.Add(element);
                    }
                    else
                    {
                        unPinnedList.Add(element);
                    }
                }
            }
            pinnedList = (from x in pinnedList orderby x.Title select x).ToList();
            unPinnedList = (from x in unPinnedList orderby x.LastUsedTime descending, x.Title select x).ToList();

            List<Template> orderList = new List<Template>();

            if (blankTemplate != null)
            {
                orderList.Add(blankTemplate);
            }
            orderList.AddRange(pinnedList);
            orderList.AddRange(unPinnedList);

            return orderList;
        }

        /// <summary>
        /// Opens the client key writable and returns without change if it is missing. Pinning
        /// appends the name plus separator, so "" becomes "Alpha;" and then "Alpha;Beta;".
        /// Unpinning splits, removes, and rejoins, so "Alpha;Beta;" becomes "Beta;".
        /// </summary>
        public static void UpdatePinnedTemplateInRegistry(Template template)
        {
            RegistryKey templateClientKey = Registry.CurrentUser.OpenSubKey(Globals.TruePlannerRegistryPath, true);
            if (templateClientKey == null)
            {
                return;
            }
            string strDefault = "";
            string pinnedTemplateNames = templateClientKey.GetValue("PinnedTemplates", strDefault).ToString();
            if (template.IsPinned)
            {
                // A name that is already listed is appended again. Unpinning then removes only the
                // first occurrence, so the name stays in the list.
                pinnedTemplateNames += template.Name + SPLIT_SEPARATOR;
            }
            else
            {
                List<string> pinnedTemplateNameList = pinnedTemplateNames.Split(SPLIT_SEPARATOR).ToList();
                if (pinnedTemplateNameList.Contains(template.Name))
                {
                    pinnedTemplateNameList.Remove(template.Name);
                }
                // The trailing empty element left by the split is joined back, which keeps the
                // trailing separator that later appends rely on.
                pinnedTemplateNames = String.Join(SPLIT_SEPARATOR.ToString(), pinnedTemplateNameList.ToArray());
            }
            templateClientKey.SetValue("PinnedTemplates", pinnedTemplateNames);

        }

        /// <summary>
        /// Returns null when the client key is missing. Otherwise the split always yields at least
        /// one element, and a trailing separator adds an empty name at the end.
        /// </summary>
        private static List<string> GetPinnedTemplateNamesFromRegistry()
        {
            RegistryKey templateClientKey = Registry.CurrentUser.OpenSubKey(Globals.TruePlannerRegistryPath, false);
            if (templateClientKey == null)
            {
                return null;
            }
            string strDefault = "";
            string pinnedTemplateNames = templateClientKey.GetValue("PinnedTemplates", strDefault).ToString();
            List<string> pinnedTemplateNameList = pinnedTemplateNames.Split(SPLIT_SEPARATOR).ToList();

            return pinnedTemplateNameList;
        }

        /// <summary>
        /// Only sets IsPinned to true and never clears it, so templates not named in the registry
        /// keep whatever flag they already had. Find marks only the first template with each name.
        /// </summary>
        public static void UpdateTemplatesPinnedInformation(List<Template> templateList)
        {
            if (templateList == null || templateList.Count == 0)
            {
                return;
            }
            List<string> pinnedTemplateNames = GetPinnedTemplateNamesFromRegistry();
            if (pinnedTemplateNames == null || pinnedTemplateNames.Count == 0)
            {
                return;
            }
            foreach (string pinnedTemplateName in pinnedTemplateNames)
            {
                Template template = templateList.Find(item => item.Name == pinnedTemplateName);
                if (template != null)
                {
                    template.IsPinned = true;
                }
            }

        }

        /// <summary>
        /// Runs on the calling thread and blocks it for about 800 ms. Update repaints each step at
        /// once because no messages are processed during Sleep. Only the first control whose
        /// template name matches is flashed, and it ends on TemplateSelectedColor.
        /// </summary>
        public static void FlashTemplateBackGround(FlowLayoutPanel flp, string templateName)
        {
            if (flp == null)
            {
                return;
            }

            foreach (var control in flp.Controls)
            {
                if (control.GetType() == typeof(TemplateSummaryControl))
                {
                    TemplateSummaryControl templateControl = (TemplateSummaryControl)control;
                    if (templateControl.Template.Name == templateName)
                    {
                        templateControl.BackColor = Color.Transparent;
                        templateControl.Update();
                        System.Threading.Thread.Sleep(200);

                        templateControl.BackColor = Color.LightSkyBlue;
                        templateControl.Update();
                        System.Threading.Thread.Sleep(200);

                        templateControl.BackColor = Color.LightSteelBlue;
                        templateControl.Update();
                        System.Threading.Thread.Sleep(200);

                        templateControl.BackColor = Color.Transparent;
                        templateControl.Update();
                        System.Threading.Thread.Sleep(200);

                        templateControl.BackColor = Globals.TemplateSelectedColor;
                        templateControl.Update();
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// If a featured template of type DOWNLOADED has the same Title, its local file is deleted
        /// and the list entry is replaced by the given template, which goes at the end of the list.
        /// The download runs either way, and a new title is not added to FeaturedTemplates here.
        /// </summary>
        public static void DownloadTemplates(Template template)
        {
            if (template == null)
            {
                return;
            }

            //Find the already downloaded template
            Template onlineTemplate = Globals.FeaturedTemplates.Find(item => item.Type == TEMPLATE_TYPE.DOWNLOADED && item.Title == template.Title);
            if (onlineTemplate != null)
            {
                // File.Delete throws when LocalPath is null or invalid, but not when the file is
                // simply absent.
                File.Delete(onlineTemplate.LocalPath);
                Globals.FeaturedTemplates.Remove(onlineTemplate);
                Globals.FeaturedTemplates.Add(template);
            }
            TemplatesEngine.DownloadTemplate(template);
        }

        /// <summary>
        /// Despite its name, this is compared with each control's Template.Name in
        /// UpdateTemplateSummaryControlsBackgroundColor. Initialize resets it to "".
        /// </summary>
        public static string CurrentlySelectedTemplateTitle { get; set; }
    }
    /// <summary>
    /// Takes a one-time snapshot of the template folders from the registry when constructed. Later
    /// registry changes are not seen by an instance that already exists.
    /// </summary>
    public class TemplatesLocation
    {
        private string _personalTemplatePath;
        private string _installedTemplatePath;
        private string _workgroupTemplatePath;
        private string _downloadTemplatePath;

        public List<string> FeaturedTemplateLocation { get; set; }
        public List<string> PersonalTemplateLocation { get; set; }

        public string TemplateDownloadLocation { get; set; }

        public string PersonalTemplatePath
        {
            get
            {
                return _personalTemplatePath;
            }
        }
        public string InstalledTemplatePath
        {
            get
            {
                return _installedTemplatePath;
            }
        }
        public string WorkgroupTemplatePath
        {
            get
            {
                return _workgroupTemplatePath;
            }
        }
        public string DownloadTemplatePath
        {
            get
            {
                return _downloadTemplatePath;
            }
        }


        /// <summary>
        /// Compares the file's folder with the download path as exact, case-sensitive strings. With
        /// a download path of "D:\Web", the file "D:\Web\a.tpprj" matches, but a stored "D:\Web\"
        /// would not.
        /// </summary>
        public bool IsDownloadedTemplate(string path)
        {
            if (Path.GetDirectoryName(path) == _downloadTemplatePath)
            {
                return true;
            }
            return false;
        }

        public TemplatesLocation()
        {

            PersonalTemplateLocation = new List<string>();
            if (string.IsNullOrEmpty(_personalTemplatePath))
            {
                _personalTemplatePath = Globals.GetPersonalTemplatePath();
            }
            // The personal path is added even when empty, so PersonalTemplateLocation always holds
            // exactly one entry here. Featured paths are added only when non-empty.
            PersonalTemplateLocation.Add(_personalTemplatePath);

            FeaturedTemplateLocation = new List<string>();
            if (String.IsNullOrEmpty(_downloadTemplatePath))
            {
                _downloadTemplatePath = Globals.GetDownloadTemplatePath();
            }
            if (String.IsNullOrEmpty(_installedTemplatePath))
            {
                _installedTemplatePath = Globals.GetInstalledTemplatePath();
            }
            if (String.IsNullOrEmpty(_workgroupTemplatePath))
            {
                _workgroupTemplatePath = Globals.GetWorkgroupTemplatePath();
            }
            // Featured folders are listed in this order: download, workgroup, installed, then the
            // personal entry appended below.
            if (!String.IsNullOrEmpty(_downloadTemplatePath))
            {
                FeaturedTemplateLocation.Add(_downloadTemplatePath);
            }
            if (!String.IsNullOrEmpty(_workgroupTemplatePath))
            {
                FeaturedTemplateLocation.Add(_workgroupTemplatePath);
            }
            if (!String.IsNullOrEmpty(_installedTemplatePath))
            {
                FeaturedTemplateLocation.Add(_installedTemplatePath);
            }

            if (PersonalTemplateLocation.Count > 0)
            {
                FeaturedTemplateLocation.AddRange(PersonalTemplateLocation);
            }

            TemplateDownloadLocation = _downloadTemplatePath;
        }
    }
    /// <summary>
    /// Clicking a data cell toggles its row's selection, so several rows can be selected without
    /// modifier keys. Header clicks, which have a RowIndex of -1, do nothing. Because base is not
    /// called, the grid's own mouse-down selection logic does not run.
    /// </summary>
    public class MyDataGridView : DataGridView
    {
        protected override void OnCellMouseDown(DataGridViewCellMouseEventArgs e)
        {
            if (e.RowIndex < 0)
            {
                return;
            }
            Rows[e.RowIndex].Selected = !Rows[e.RowIndex].Selected;
        }
    }
}
