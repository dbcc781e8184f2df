/*
 * Loads and saves per-user settings under HKEY_CURRENT_USER and exposes them as properties, partly
 * for display in a property grid. SetDefaultValues, run by the constructor, builds a
 * version-specific root key path, creates each missing Workspace subkey with default values, and
 * reads the stored values into fields. Property setters and the window methods change only those
 * fields. Save, AddRecentDocument, RemoveRecentDocument and UpdateTrendlines write them back, and
 * their save helpers skip a key that no longer exists rather than recreating it. A flag dictionary
 * records which grouped settings were edited, so ApplyChanges can raise the matching event once.
 */
using System;
using System.Windows.Forms;

using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing.Design;
using System.Drawing;
using System.Drawing.Text;
using System.Linq;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using ComponentFactory.Krypton.Toolkit;
using EvroRix;

namespace EvroRix
{
    /// <summary>
    /// Settings live in fields. The registry is read by SetDefaultValues and written only by the
    /// save methods, so an edit made through a property is lost unless one of those methods runs
    /// afterwards.
    /// </summary>
    public class AppOptions
    {
        #region Data Members

        /// <summary>
        /// Set to false on every load, and afterwards set only through the IsValid property, which
        /// Validate uses.
        /// </summary>
        private bool m_isValid;

        // Connections between EvroRix and Tool Plugins
        private string m_tfRootKeyPath = string.Empty;
        /// <summary>
        /// Root of a separate client key. This class only reads from it: the three finding flags
        /// below come from it, and nothing here creates or writes it.
        /// </summary>
        private string m_tpRootKeyPath = string.Empty;
        /// <summary>
        /// Built once at field initialisation from the application's major and minor version.
        /// SetDefaultValues does not rebuild it.
        /// </summary>
        private Connections m_connections = new Connections(ApplicationSpace.ApplicationInfo.MajorVersion, ApplicationSpace.ApplicationInfo.MinorVersion);

        // Config Files
        private int m_priceConfigFileVersion = 5;
        /// <summary>
        /// The file name is appended straight onto BaseDirectory, with no separator added here.
        /// </summary>
        private string m_priceConfigFileName = AppDomain.CurrentDomain.BaseDirectory + "Config.xml";
        /// <summary>
        /// Placed in the user's Personal folder. It is exposed read-only through MyConfigFileName
        /// and never changed by this class.
        /// </summary>
        private string m_myConfigFileName = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\MyConfig.xml";

        // Workspace/Form Settings
        private Dictionary<FormSizeAndPositionEnum, FormSizeAndPosition> m_formSizeAndPositionDict = new Dictionary<FormSizeAndPositionEnum, FormSizeAndPosition>();

        // Workspace/DataFormat Settings
        private uint m_decimal = 3;

        // Workspace/DataGridSettings
        private bool m_hideEmptyColumns = true;

        // Workspace/Pallette Setting
        private bool m_batchFindingCreation = false;
        /// <summary>
        /// These three flags are reloaded from the tool-plugin key on every SetDefaultValues call
        /// and have no setter or save path here.
        /// </summary>
        private bool m_autoUpdateFindings = false;
        private bool m_createCostObjectFindingOnly = false;

        // Pallette
        private string m_currentPallette = "Office 2010 Blue";

        /// <summary>
        /// Starts at -1. ConfigFile replaces it only when the ConfigFile key already existed, so it
        /// keeps its previous value when that key is first created. ConfigFileSave writes this
        /// field back, not m_priceConfigFileVersion.
        /// </summary>
        private int m_priceConfigFileVersionOnUserMachine = -1;

        /// <summary>
        /// Holds the keys "DataFormat", "DataGridSetting" and "PalletteSetting", added by
        /// SetDefaultValues. Setters set a flag to true when a value actually changes, and
        /// ApplyChanges sets it back to false after raising the event.
        /// </summary>
        private Dictionary<string, bool> m_brocastOptionChangedDict = new Dictionary<string, bool>();


        // Workspace/Copy Setting
        private GlobalDefinitions.CopyMode m_copyMode = GlobalDefinitions.CopyMode.Copy;

        // Trendlines
        private Dictionary<Trendline.TrendLineType, bool> m_trendlineShowDict = new Dictionary<Trendline.TrendLineType, bool>();

        // Recent Documents
        private List<string> m_recentDocumentList = new List<string>();

        /// <summary>
        /// 1033 is the fallback whenever the stored value is missing or not in the supported set.
        /// CountryCodeReg recomputes it on each load.
        /// </summary>
        private int m_countryCode = 1033;

        public event OptionPalletteChangedEventHandler OnOptionPalletteChanged; // this is raised whenever user changes pallette settings
        public delegate void OptionPalletteChangedEventHandler(object sender, EventArgs e);

        public event DataGridSettingChangedEventHandler OnDataGridSettingChanged; // this is raised whenever user changes data grid settings
        public delegate void DataGridSettingChangedEventHandler(object sender, EventArgs e);

        /// <summary>
        /// Raised by ApplyChanges after Decimal has changed, once per batch of changes.
        /// </summary>
        public event DataFormatChangedEventHandler OnDataFormatChanged;
        public delegate void DataFormatChangedEventHandler(object sender, EventArgs e);
        #endregion

        #region Constructors
        /// <summary>
        /// Constructing an instance reads the registry and creates any missing setting keys under
        /// HKEY_CURRENT_USER as a side effect.
        /// </summary>
        public AppOptions()
        {
            SetDefaultValues();
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Despite the name, this loads the stored values and writes defaults only where a key or
        /// value is missing. m_tfRootKeyPath must be computed first, because every section loader
        /// builds its path from it. If called a second time, a missing scalar value is written from
        /// the current in-memory field, not the initial default; for example, with Decimal changed
        /// to 5 and its value deleted, 5 is written back.
        /// </summary>
        public void SetDefaultValues()
        {
            // The finding flags are cleared before the tool-plugin key is read, so a value absent
            // there reads as false.
            m_isValid = false;
            m_batchFindingCreation = false;
            m_autoUpdateFindings = false;
            m_createCostObjectFindingOnly = false;
            m_tfRootKeyPath = GetTFRootKeyPath();
            m_tpRootKeyPath = GetTPRootKeyPath();

            // Need to create registry key if it doesn't exist
            if (Microsoft.Win32.Registry.CurrentUser.OpenSubKey(m_tfRootKeyPath, true) == null)
            {
                // CreateSubKey also creates any missing intermediate keys along the path, so a
                // first run builds the whole version and client chain here.
                Microsoft.Win32.Registry.CurrentUser.CreateSubKey(m_tfRootKeyPath);
            }

            // Every section below is a subkey of Workspace named after the section.
            string workspaceKeyPath = m_tfRootKeyPath + "\\Workspace";
            if (Microsoft.Win32.Registry.CurrentUser.OpenSubKey(workspaceKeyPath, true) == null)
            {
                Microsoft.Win32.Registry.CurrentUser.CreateSubKey(workspaceKeyPath);
            }
            string formsKeyPath = workspaceKeyPath + "\\Forms";
            // Forms must run before any window size or position property is used, because those
            // properties index the dictionary it fills and would throw on a missing entry.
            Forms(formsKeyPath);

            string dataFormatKeyPath = workspaceKeyPath + "\\DataFormat";
            DataFormat(dataFormatKeyPath);

            string dataGridSettingKeyPath = workspaceKeyPath + "\\DataGridSetting";
            DataGridSetting(dataGridSettingKeyPath);

            string configFileKeyPath = workspaceKeyPath + "\\ConfigFile";
            ConfigFile(configFileKeyPath);

            string recentDocumentKeyPath = workspaceKeyPath + "\\RecentDocuments";
            RecentDocuments(recentDocumentKeyPath);

            string trendlineKeyPath = workspaceKeyPath + "\\Trendlines";
            Trendlines(trendlineKeyPath);

            string copySettingKeyPath = workspaceKeyPath + "\\CopySetting";
            CopySetting(copySettingKeyPath);

            // add new registries that may not be saved with users' registry yet
            GetBatchFindingCreation(m_tpRootKeyPath);
            GetAutoUpdateFindings(m_tpRootKeyPath);
            GetCreateCostObjectFindingOnly(m_tpRootKeyPath);
            // The country code is read from the version key itself, not from the owner's client
            // key.
            CountryCodeReg();

            // The dictionary is cleared first because Add throws on a key that is already present
            // when the settings are reloaded.
            m_brocastOptionChangedDict.Clear();
            m_brocastOptionChangedDict.Add("DataFormat", false);
            m_brocastOptionChangedDict.Add("DataGridSetting", false);
            m_brocastOptionChangedDict.Add("PalletteSetting", false);
        }



        /// <summary>
        /// The root is the version key plus "\\Client\\" plus the owner enum's name, so each owner
        /// keeps its own Workspace tree.
        /// </summary>
        private string GetTFRootKeyPath()
        {
            return GetHKCUClientKeyPath() + "\\Client\\" + ApplicationSpace.Owner.ToString();
        }

        /// <summary>
        /// Maps the current owner to a fixed tool-plugin key name. For any owner other than the two
        /// tested, toolOwner stays empty and the path ends in "\\Client\\", so the finding flags
        /// are read from that key.
        /// </summary>
        private string GetTPRootKeyPath()
        {
            string toolOwner = string.Empty;

            if (ApplicationSpace.Owner == GlobalDefinitions.ApplicationOwner.EvroRix)
            {
                toolOwner = "TruePlanner";
            }
            else if (ApplicationSpace.Owner == GlobalDefinitions.ApplicationOwner.EvroRixFixture)
            {
                toolOwner = "TruePlanningFixture";
            }

            return GetHKCUClientKeyPath() + "\\Client\\" + toolOwner;
        }

        /// <summary>
        /// The major and minor version are appended with underscores; for example, versions 3 and 1
        /// end the key name in "_3_1". Settings from one version are therefore not visible to
        /// another.
        /// </summary>
        private string GetHKCUClientKeyPath()
        {
            return @"Software\TorsaNo\TruePlanning_" + ApplicationSpace.ApplicationInfo.MajorVersion + "_" + ApplicationSpace.ApplicationInfo.MinorVersion;
        }

        /// <summary>
        /// Fills four dictionary entries (main and options form, current and default), each from
        /// its own size key and position key. Defaults are seeded only when a key is newly created.
        /// A key that exists but lacks a value reads as 0, because GetValue returns null and
        /// Convert.ToInt32(null) returns 0.
        /// </summary>
        private void Forms(string keyPath)
        {
            // The dictionary is cleared so that a repeat load does not throw on Add with the same
            // enum key.
            m_formSizeAndPositionDict.Clear();

            if (Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath, true) == null)
            {
                Microsoft.Win32.Registry.CurrentUser.CreateSubKey(keyPath);
            }

            // get current main form size information
            string mainFormKeyPath = keyPath + "\\MainForm";

            if (Microsoft.Win32.Registry.CurrentUser.OpenSubKey(mainFormKeyPath, true) == null)
            {
                Microsoft.Win32.Registry.CurrentUser.CreateSubKey(mainFormKeyPath);
            }

            string mainFormCurrentWindowSizeKeyPath = mainFormKeyPath + "\\CurrentWindowSize";

            // The key is opened writable only because the branch below may seed values into it.
            RegistryKey mainFormCurrentWindowSizeKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(mainFormCurrentWindowSizeKeyPath, true);

            if (mainFormCurrentWindowSizeKey == null)
            {
                mainFormCurrentWindowSizeKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(mainFormCurrentWindowSizeKeyPath);
                // The main window defaults to 1327 x 745 at 0,0. These values are written once,
                // when the key is created.
                mainFormCurrentWindowSizeKey.SetValue("Width", 1327);
                mainFormCurrentWindowSizeKey.SetValue("Height", 745);
            }

            Size currentMainFormSize = new Size();

            // The values are ints, so SetValue stored them as DWORDs, and Convert.ToInt32 reads
            // them back unchanged.
            currentMainFormSize.Width = Convert.ToInt32(mainFormCurrentWindowSizeKey.GetValue("Width"));
            currentMainFormSize.Height = Convert.ToInt32(mainFormCurrentWindowSizeKey.GetValue("Height"));

            string mainFormCurrentWindowPositionKeyPath = mainFormKeyPath + "\\CurrentWindowPosition";

            RegistryKey mainFormCurrentWindowPositionKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(mainFormCurrentWindowPositionKeyPath, true);

            if (mainFormCurrentWindowPositionKey == null)
            {
                mainFormCurrentWindowPositionKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(mainFormCurrentWindowPositionKeyPath);
                mainFormCurrentWindowPositionKey.SetValue("X", 0);
                mainFormCurrentWindowPositionKey.SetValue("Y", 0);
            }

            Point currentMainFormPosition = new Point();

            currentMainFormPosition.X = Convert.ToInt32(mainFormCurrentWindowPositionKey.GetValue("X"));
            currentMainFormPosition.Y = Convert.ToInt32(mainFormCurrentWindowPositionKey.GetValue("Y"));

            FormSizeAndPosition currentMainFormSizeAndPosition = new FormSizeAndPosition();
            currentMainFormSizeAndPosition.Size = currentMainFormSize;
            currentMainFormSizeAndPosition.Position = currentMainFormPosition;
            m_formSizeAndPositionDict.Add(FormSizeAndPositionEnum.MainFormCurrent, currentMainFormSizeAndPosition);

            // Get main form default size
            string mainFormDefaultWindowSizeKeyPath = mainFormKeyPath + "\\DefaultWindowSize";

            // The default entry is kept apart from the current one so
            // LoadDefaultWindowPositionAndSize can restore it. FormsSave never writes the default
            // keys, so they keep their first values unless edited outside this class.
            RegistryKey mainFormDefaultWindowSizeKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(mainFormDefaultWindowSizeKeyPath, true);

            if (mainFormDefaultWindowSizeKey == null)
            {
                mainFormDefaultWindowSizeKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(mainFormDefaultWindowSizeKeyPath);
                mainFormDefaultWindowSizeKey.SetValue("Width", 1327);
                mainFormDefaultWindowSizeKey.SetValue("Height", 745);
            }

            Size mainFormDefaultSize = new Size();

            mainFormDefaultSize.Width = Convert.ToInt32(mainFormDefaultWindowSizeKey.GetValue("Width"));
            mainFormDefaultSize.Height = Convert.ToInt32(mainFormDefaultWindowSizeKey.GetValue("Height"));

            string mainFormDefaultWindowPositionKeyPath = mainFormKeyPath + "\\DefaultWindowPosition";

            RegistryKey mainFormDefaultWindowPositionKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(mainFormDefaultWindowPositionKeyPath, true);

            if (mainFormDefaultWindowPositionKey == null)
            {
                mainFormDefaultWindowPositionKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(mainFormDefaultWindowPositionKeyPath);
                mainFormDefaultWindowPositionKey.SetValue("X", 0);
                mainFormDefaultWindowPositionKey.SetValue("Y", 0);
            }

            Point mainFormDefaultPosition = new Point();

            mainFormDefaultPosition.X = Convert.ToInt32(mainFormDefaultWindowPositionKey.GetValue("X"));
            mainFormDefaultPosition.Y = Convert.ToInt32(mainFormDefaultWindowPositionKey.GetValue("Y"));

            FormSizeAndPosition mainFormDefaultSizeAndPosition = new FormSizeAndPosition();
            mainFormDefaultSizeAndPosition.Size = mainFormDefaultSize;
            mainFormDefaultSizeAndPosition.Position = mainFormDefaultPosition;
            m_formSizeAndPositionDict.Add(FormSizeAndPositionEnum.MainFormDefault, mainFormDefaultSizeAndPosition);

            // just reading the default size and position of option form to mantain the values
            // to allow the main form to open the option form at the correct size and position
            string optionsFormKeyPath = keyPath + "\\OptionsForm";

            // The options form keys are read only to keep their values, so the main form can open
            // the options form at the stored size and position.
            if (Microsoft.Win32.Registry.CurrentUser.OpenSubKey(optionsFormKeyPath, true) == null)
            {
                Microsoft.Win32.Registry.CurrentUser.CreateSubKey(optionsFormKeyPath);
            }

            string optionsFormCurrentWindowSizeKeyPath = optionsFormKeyPath + "\\CurrentWindowSize";

            RegistryKey optionsFormCurrentWindowSizeKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(optionsFormCurrentWindowSizeKeyPath, true);

            if (optionsFormCurrentWindowSizeKey == null)
            {
                optionsFormCurrentWindowSizeKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(optionsFormCurrentWindowSizeKeyPath);
                // The options form defaults to 506 x 408 at 0,0.
                optionsFormCurrentWindowSizeKey.SetValue("Width", 506);
                optionsFormCurrentWindowSizeKey.SetValue("Height", 408);
            }

            Size currentOptionFormSize = new Size();

            currentOptionFormSize.Width = Convert.ToInt32(optionsFormCurrentWindowSizeKey.GetValue("Width"));
            currentOptionFormSize.Height = Convert.ToInt32(optionsFormCurrentWindowSizeKey.GetValue("Height"));

            string optionsFormCurrentWindowPositionKeyPath = optionsFormKeyPath + "\\CurrentWindowPosition";

            RegistryKey optionsFormCurrentWindowPositionKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(optionsFormCurrentWindowPositionKeyPath, true);

            if (optionsFormCurrentWindowPositionKey == null)
            {
                optionsFormCurrentWindowPositionKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(optionsFormCurrentWindowPositionKeyPath);
                optionsFormCurrentWindowPositionKey.SetValue("X", 0);
                optionsFormCurrentWindowPositionKey.SetValue("Y", 0);
            }

            Point currentOptionFormPosition = new Point();

            currentOptionFormPosition.X = Convert.ToInt32(optionsFormCurrentWindowPositionKey.GetValue("X"));
            currentOptionFormPosition.Y = Convert.ToInt32(optionsFormCurrentWindowPositionKey.GetValue("Y"));

            FormSizeAndPosition currentOptionFormSizeAndPosition = new FormSizeAndPosition();
            currentOptionFormSizeAndPosition.Size = currentOptionFormSize;
            currentOptionFormSizeAndPosition.Position = currentOptionFormPosition;
            m_formSizeAndPositionDict.Add(FormSizeAndPositionEnum.OptionsFormCurrent, currentOptionFormSizeAndPosition);

            string optionsFormDefaultWindowSizeKeyPath = optionsFormKeyPath + "\\DefaultWindowSize";

            RegistryKey optionsFormDefaultWindowSizeKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(optionsFormDefaultWindowSizeKeyPath, true);

            if (optionsFormDefaultWindowSizeKey == null)
            {
                optionsFormDefaultWindowSizeKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(optionsFormDefaultWindowSizeKeyPath);
                optionsFormDefaultWindowSizeKey.SetValue("Width", 506);
                optionsFormDefaultWindowSizeKey.SetValue("Height", 408);
            }

            Size optionFormDefaultSize = new Size();

            optionFormDefaultSize.Width = Convert.ToInt32(optionsFormDefaultWindowSizeKey.GetValue("Width"));
            optionFormDefaultSize.Height = Convert.ToInt32(optionsFormDefaultWindowSizeKey.GetValue("Height"));

            string optionsFormDefaultWindowPositionKeyPath = optionsFormKeyPath + "\\DefaultWindowPosition";

            RegistryKey optionsFormDefaultWindowPositionKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(optionsFormDefaultWindowPositionKeyPath, true);

            if (optionsFormDefaultWindowPositionKey == null)
            {
                optionsFormDefaultWindowPositionKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(optionsFormDefaultWindowPositionKeyPath);
                optionsFormDefaultWindowPositionKey.SetValue("X", 0);
                optionsFormDefaultWindowPositionKey.SetValue("Y", 0);
            }

            Point optionsFormDefaultPosition = new Point();

            optionsFormDefaultPosition.X = Convert.ToInt32(optionsFormDefaultWindowPositionKey.GetValue("X"));
            optionsFormDefaultPosition.Y = Convert.ToInt32(optionsFormDefaultWindowPositionKey.GetValue("Y"));

            FormSizeAndPosition optionsFormDefaultSizeAndPosition = new FormSizeAndPosition();
            optionsFormDefaultSizeAndPosition.Size = optionFormDefaultSize;
            optionsFormDefaultSizeAndPosition.Position = optionsFormDefaultPosition;
            m_formSizeAndPositionDict.Add(FormSizeAndPositionEnum.OptionsFormDefault, optionsFormDefaultSizeAndPosition);
        }

        /// <summary>
        /// Handles three cases. A missing key is created and seeded with m_decimal, and a missing
        /// value is written from m_decimal; in both cases the field is unchanged. A present value
        /// replaces the field; for example, a stored "5" sets m_decimal to 5. A negative or
        /// non-numeric value makes Convert.ToUInt32 throw.
        /// </summary>
        private void DataFormat(string keyPath)
        {
            RegistryKey dataFormatKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath, true);

            if (dataFormatKey == null)
            {
                dataFormatKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(keyPath);
                dataFormatKey.SetValue("Decimal", m_decimal);
            }
            else
            {
                if (dataFormatKey.GetValue("Decimal") == null)
                {
                    dataFormatKey.SetValue("Decimal", m_decimal);
                }
                else
                {
                    m_decimal = Convert.ToUInt32(dataFormatKey.GetValue("Decimal"));
                }
            }
        }

        /// <summary>
        /// Follows the same three cases as DataFormat. A bool passed to SetValue is stored as the
        /// text "True" or "False", which Convert.ToBoolean parses back.
        /// </summary>
        private void DataGridSetting(string keyPath)
        {
            RegistryKey dataGridSettingKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath, true);

            if (dataGridSettingKey == null)
            {
                dataGridSettingKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(keyPath);
                dataGridSettingKey.SetValue("HideEmptyColumns", m_hideEmptyColumns);
            }
            else
            {
                if (dataGridSettingKey.GetValue("HideEmptyColumns") == null)
                {
                    dataGridSettingKey.SetValue("HideEmptyColumns", m_hideEmptyColumns);
                }
                else
                {
                    m_hideEmptyColumns = Convert.ToBoolean(dataGridSettingKey.GetValue("HideEmptyColumns"));
                }
            }
        }

        /// <summary>
        /// Unlike its sibling loaders, the second branch reads the value back even after writing
        /// the default. For example, a missing PriceVersion is written as 5, then read, so the
        /// on-machine version becomes 5. In the first branch nothing is read back.
        /// </summary>
        private void ConfigFile(string keyPath)
        {
            RegistryKey configFileKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath, true);

            if (configFileKey == null)
            {
                configFileKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(keyPath);
                configFileKey.SetValue("PriceVersion", m_priceConfigFileVersion);
            }
            else
            {
                if (configFileKey.GetValue("PriceVersion") == null)
                {
                    configFileKey.SetValue("PriceVersion", m_priceConfigFileVersion);
                }
                m_priceConfigFileVersionOnUserMachine = Convert.ToInt32((configFileKey.GetValue("PriceVersion")).ToString());
            }
        }

        /// <summary>
        /// Every value under the key is taken as a document path regardless of its name, in the
        /// order GetValueNames returns. No length limit is applied here.
        /// </summary>
        private void RecentDocuments(string keyPath)
        {
            m_recentDocumentList.Clear();

            RegistryKey recentDocumentKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath, true);

            if (recentDocumentKey == null)
            {
                recentDocumentKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(keyPath);
            }
            else
            {
                string[] valueNames = recentDocumentKey.GetValueNames();
                foreach (string valueName in valueNames)
                {
                    m_recentDocumentList.Add(recentDocumentKey.GetValue(valueName).ToString());
                }
            }
        }

        /// <summary>
        /// Handles three cases. A missing key gets the defaults written. A stored value count that
        /// differs from the valid type count, say 4 against 5, replaces the dictionary with
        /// defaults and writes them. Otherwise each value name is parsed as an enum name. Only the
        /// count is compared, so a stored name that is not in the enum makes Enum.Parse throw.
        /// </summary>
        private void Trendlines(string keyPath)
        {
            m_trendlineShowDict.Clear();

            RegistryKey trendlineKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath, true);

            if (trendlineKey == null)
            {
                // user doesn't have any trendline in the registry, use default values
                trendlineKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(keyPath);

                // The dictionary must be filled before the loop below, which writes its entries as
                // registry values.
                CreateTrendlineShowDict();

                foreach (KeyValuePair<Trendline.TrendLineType, bool> trendlineShow in m_trendlineShowDict)
                {
                    trendlineKey.SetValue(trendlineShow.Key.ToString(), trendlineShow.Value);
                }
            }
            else
            {
                string[] registryValueNames = trendlineKey.GetValueNames();

                if (registryValueNames.Count() != Trendline.Globals.GetValidTrendlineTypes().Count)
                {
                    // user's Trendline registry isn't current
                    CreateTrendlineShowDict();

                    foreach (KeyValuePair<Trendline.TrendLineType, bool> trendlineShow in m_trendlineShowDict)
                    {
                        trendlineKey.SetValue(trendlineShow.Key.ToString(), trendlineShow.Value);
                    }
                }
                else
                {
                    foreach (string valueName in registryValueNames)
                    {
                        // The registry value name is the enum member's name, matching how
                        // TrendlinesSave writes it.
                        Trendline.TrendLineType trendlineType = (Trendline.TrendLineType)Enum.Parse(typeof(Trendline.TrendLineType), valueName);
                        bool trendlineShow = Convert.ToBoolean(trendlineKey.GetValue(valueName));
                        m_trendlineShowDict.Add(trendlineType, trendlineShow);
                    }
                }
            }
        }

        /// <summary>
        /// The mode is stored by enum name and parsed back by name, so a stored name not in
        /// CopyMode makes Enum.Parse throw.
        /// </summary>
        private void CopySetting(string keyPath)
        {
            RegistryKey copySettingKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath, true);

            if (copySettingKey == null)
            {
                copySettingKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(keyPath);
                copySettingKey.SetValue("CurrentCopyMode", m_copyMode.ToString());
            }
            else
            {
                if (copySettingKey.GetValue("CurrentCopyMode") == null)
                {
                    copySettingKey.SetValue("CurrentCopyMode", m_copyMode.ToString());
                }
                else
                {
                    m_copyMode = (GlobalDefinitions.CopyMode)Enum.Parse(typeof(GlobalDefinitions.CopyMode), copySettingKey.GetValue("CurrentCopyMode").ToString());
                }
            }
        }

        /// <summary>
        /// Opens the tool-plugin key read-only and never creates it. A missing key or value gives
        /// false. Convert.ToBoolean treats a DWORD as true when nonzero and parses the text "True"
        /// or "False".
        /// </summary>
        private void GetBatchFindingCreation(string keyPath)
        {
            RegistryKey permissionKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath, false);
            if (permissionKey != null && permissionKey.GetValue("PrototypeOption5") != null)
            {
                m_batchFindingCreation = Convert.ToBoolean(permissionKey.GetValue("PrototypeOption5"));
            }
            else
            {
                m_batchFindingCreation = false;
            }
        }

        /// <summary>
        /// Uses the same pattern as GetBatchFindingCreation, with a different value name and target
        /// field.
        /// </summary>
        private void GetAutoUpdateFindings(string keyPath)
        {
            RegistryKey permissionKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath, false);
            if (permissionKey != null && permissionKey.GetValue("PrototypeOption6") != null)
            {
                m_autoUpdateFindings = Convert.ToBoolean(permissionKey.GetValue("PrototypeOption6"));
            }
            else
            {
                m_autoUpdateFindings = false;
            }
        }
        
        /// <summary>
        /// Uses the same pattern again, setting the cost-object-only flag.
        /// </summary>
        private void GetCreateCostObjectFindingOnly(string keyPath)
        {
            RegistryKey permissionKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath, false);
            if (permissionKey != null && permissionKey.GetValue("PrototypeOption7") != null)
            {
                m_createCostObjectFindingOnly = Convert.ToBoolean(permissionKey.GetValue("PrototypeOption7"));
            }
            else
            {
                m_createCostObjectFindingOnly = false;
            }
        }

        /// <summary>
        /// The GetValue default "1033" covers a missing value. A parsed code is kept only if
        /// SupportedCountryCodeHashSet contains it; any other number falls back to 1033.
        /// </summary>
        private void CountryCodeReg()
        {
            string registryPath = GetHKCUClientKeyPath();
            // The field is reset before reading, so a missing version key leaves 1033.
            m_countryCode = 1033;
            RegistryKey hkcu = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(registryPath, false);

            if (hkcu != null)
            {
                if (int.TryParse(hkcu.GetValue("CountryCode", "1033").ToString(), out m_countryCode))
                {
                    if (!GlobalDefinitions.SupportedCountryCodeHashSet.Contains(m_countryCode))
                    {
                        m_countryCode = 1033; 
                    }
                }
            }
        }
        #endregion

        #region  Class Public Properties
        // ---------------------------------------------------
        // A. Prototype Options/Data Grid Setting Section
        // ---------------------------------------------------
        [Category("Data Grid Setting"), DefaultValue(true)]
        public bool HideEmptyColumns
        {
            get 
            { 
                return m_hideEmptyColumns; 
            }
            // The flag is set only when the value actually differs, so assigning the same value
            // does not make ApplyChanges raise the event.
            set
            {
                if (m_hideEmptyColumns != value)
                {
                    m_hideEmptyColumns = value;
                    m_brocastOptionChangedDict["DataGridSetting"] = true;
                }
            }
        }

        // ---------------------------------------------------
        // B. Prototype Options/Data Format Section
        // ---------------------------------------------------
        [Category("Data Format"), DefaultValue(true), Description("Changing this setting only affects the number formatting in \"Dependency Finder\" and \"Curve Finder\"")]
        public uint Decimal
        {
            get 
            { 
                return m_decimal; 
            }
            // Follows the same rule as HideEmptyColumns: only a real change marks "DataFormat" for
            // ApplyChanges.
            set 
            { 
                if (m_decimal != value)
                { 
                    m_decimal = value;
                    m_brocastOptionChangedDict["DataFormat"] = true;
                } 
            }
        }

        // ---------------------------------------------------
        // G. Prototype Options/Config Files Section
        // ---------------------------------------------------
        [Category("Config Files"), ReadOnly(true)]
        public string MyConfigFileName
        {
            get 
            { 
                return m_myConfigFileName; 
            }
        }

        /// <summary>
        /// There is no setter, and ReadOnly(true) makes a property grid show the path without
        /// allowing edits.
        /// </summary>
        [Category("Config Files"), ReadOnly(true)]
        public string PRICEConfigFileName
        {
            get 
            { 
                return m_priceConfigFileName; 
            }
        }

        /// <summary>
        /// Browsable(false) hides the flag from a property grid. Its value comes only from the
        /// tool-plugin key at load time.
        /// </summary>
        [Browsable(false)]
        public bool BatchFindingCreation
        {
            get
            {
                return m_batchFindingCreation;
            }
        }

        [Browsable(false)]
        public bool AutoUpdateFindings
        {
            get
            {
                return m_autoUpdateFindings;
            }
        }

        [Browsable(false)]
        public bool CreateCostObjectFindingOnly 
        {
            get
            {
                return m_createCostObjectFindingOnly;
            }
        }

        /// <summary>
        /// Setting this changes memory only. It reaches the registry when SaveVisibleOptions calls
        /// ConfigFileSave.
        /// </summary>
        [Browsable(false)]
        public int PRICEConfigFileVersionOnUserMachine
        {
            get 
            { 
                return m_priceConfigFileVersionOnUserMachine; 
            }
            set 
            { 
                m_priceConfigFileVersionOnUserMachine = value; 
            }
        }

        /// <summary>
        /// Returns the live list, so a caller's edits change this object's state directly. Neither
        /// edits nor the setter write the registry; only AddRecentDocument and RemoveRecentDocument
        /// do.
        /// </summary>
        [Browsable(false)]
        public List<string> RecentDocumentList
        {
            get 
            { 
                return m_recentDocumentList; 
            }
            set 
            { 
                m_recentDocumentList = value; 
            }
        }

        // ---------------------------------------------------
        // Pallette Options
        // ---------------------------------------------------
        [Browsable(false), TypeConverter(typeof(PalletteNameConverter)), Category("Pallette Settings")]
        public string CurrentPallette { get { return m_currentPallette; } }

        /// <summary>
        /// The setter parses an enum name and throws on one that is not in CopyMode. It sets no
        /// change flag. The value is persisted by SaveVisibleOptions.
        /// </summary>
        [TypeConverter(typeof(CopyModeConverter)), Category("Copy Settings")]
        public string CurrentCopyMode
        {
            get { return m_copyMode.ToString(); }
            set { m_copyMode = (GlobalDefinitions.CopyMode)Enum.Parse(typeof(GlobalDefinitions.CopyMode), value.ToString()); }
        }

        [Browsable(false)]
        public bool IsValid
        {
            get { return m_isValid; }
            set { m_isValid = value; }
        }

        /// <summary>
        /// This is the version set at field initialisation (5), distinct from the value found on
        /// the user's machine.
        /// </summary>
        [Browsable(false)]
        public int PRICEConfigFileVersion
        {
            get 
            { 
                return m_priceConfigFileVersion; 
            }
        }

        /// <summary>
        /// Replacing the dictionary changes what NumerOfShownTrendlines counts and what
        /// UpdateTrendlines writes. Nothing is written until UpdateTrendlines is called.
        /// </summary>
        [Browsable(false)]
        public Dictionary<Trendline.TrendLineType, bool> TrendlineShowDict
        {
            get
            {
                return m_trendlineShowDict;
            }
            set
            {
                m_trendlineShowDict = value;
            }
        }

        /// <summary>
        /// Exposes the live flag dictionary, so outside code can set a flag such as
        /// "PalletteSetting", which no setter in this class marks.
        /// </summary>
        [Browsable(false)]
        public Dictionary<string, bool> BrocastOptionChangedDict
        {
            get
            {
                return m_brocastOptionChangedDict;
            }
        }

        // B. Workspace/Forms Settings
        [Browsable(false)]
        public Point MainFormCurrentWindowPosition
        {
            get
            {
                return m_formSizeAndPositionDict[FormSizeAndPositionEnum.MainFormCurrent].Position;
            }
            // Assigning through the indexer updates the stored entry in place, which compiles only
            // because FormSizeAndPosition is a reference type. The change stays in memory until
            // Save.
            set
            {
                m_formSizeAndPositionDict[FormSizeAndPositionEnum.MainFormCurrent].Position = value;
            }
        }

        [Browsable(false)]
        public Size MainFormCurrentWindowSize
        {
            get
            {
                return m_formSizeAndPositionDict[FormSizeAndPositionEnum.MainFormCurrent].Size;
            }
            set
            {
                m_formSizeAndPositionDict[FormSizeAndPositionEnum.MainFormCurrent].Size = value;
            }
        }

        /// <summary>
        /// The default-entry setters change memory only, because FormsSave writes just the two
        /// current entries.
        /// </summary>
        [Browsable(false)]
        public Point MainFormDefaultWindowPosition
        {
            get
            {
                return m_formSizeAndPositionDict[FormSizeAndPositionEnum.MainFormDefault].Position;
            }
            set
            {
                m_formSizeAndPositionDict[FormSizeAndPositionEnum.MainFormDefault].Position = value;
            }
        }

        [Browsable(false)]
        public Size MainFormDefaultWindowSize
        {
            get
            {
                return m_formSizeAndPositionDict[FormSizeAndPositionEnum.MainFormDefault].Size;
            }
            set
            {
                m_formSizeAndPositionDict[FormSizeAndPositionEnum.MainFormDefault].Size = value;
            }
        }

        [Browsable(false)]
        public Point OptionsFormCurrentWindowPosition
        {
            get
            {
                return m_formSizeAndPositionDict[FormSizeAndPositionEnum.OptionsFormCurrent].Position;
            }
            set
            {
                m_formSizeAndPositionDict[FormSizeAndPositionEnum.OptionsFormCurrent].Position = value;
            }
        }

        [Browsable(false)]
        public Size OptionsFormCurrentWindowSize
        {
            get
            {
                return m_formSizeAndPositionDict[FormSizeAndPositionEnum.OptionsFormCurrent].Size;
            }
            set
            {
                m_formSizeAndPositionDict[FormSizeAndPositionEnum.OptionsFormCurrent].Size = value;
            }
        }

        [Browsable(false)]
        public Point OptionsFormDefaultWindowPosition
        {
            get
            {
                return m_formSizeAndPositionDict[FormSizeAndPositionEnum.OptionsFormDefault].Position;
            }
            set
            {
                m_formSizeAndPositionDict[FormSizeAndPositionEnum.OptionsFormDefault].Position = value;
            }
        }

        [Browsable(false)]
        public Size OptionsFormDefaultWindowSize
        {
            get
            {
                return m_formSizeAndPositionDict[FormSizeAndPositionEnum.OptionsFormDefault].Size;
            }
            set
            {
                m_formSizeAndPositionDict[FormSizeAndPositionEnum.OptionsFormDefault].Size = value;
            }
        }

        // Registry Keys are saved
        public void Save()
        {
            // Writes the window geometry, then the grid-visible options. Recent documents and
            // trendlines are not included; they have their own write methods.
            SaveFormsOptions();
            SaveVisibleOptions();
        }

        /// <summary>
        /// The path matches the one Forms read from, so the values land in the keys created at load
        /// time.
        /// </summary>
        private void SaveFormsOptions()
        {
            // "Software\\TorsaNo\\TruePlanning_[Major]_[Minor]\\Client\\EvroRix\\Workspace\\Forms\\MainForm\\CurrentWindowSize"
            string formsKeyPath = m_tfRootKeyPath + "\\Workspace" + "\\Forms";

            FormsSave(formsKeyPath);
        }

        /// <summary>
        /// Public so the grid-visible settings can be persisted on their own, without the window
        /// geometry.
        /// </summary>
        public void SaveVisibleOptions()
        {
            // "Software\\TorsaNo\\TruePlanning_[Major]_[Minor]\\Client\\EvroRix\\Workspace\\DataFormat\\Decimal"
            string workspaceKeyPath = m_tfRootKeyPath + "\\Workspace";
            string dataFormatKeyPath = workspaceKeyPath + "\\DataFormat";
            DataFormatSave(dataFormatKeyPath);

            // "Software\\TorsaNo\\TruePlanning_[Major]_[Minor]\\Client\\EvroRix\\Workspace\\DataGridSetting\\HideEmptyColumns"
            string dataGridSettingKeyPath = workspaceKeyPath + "\\DataGridSetting";
            DataGridSettingSave(dataGridSettingKeyPath);

            string configFileKeyPath = workspaceKeyPath + "\\ConfigFile";
            ConfigFileSave(configFileKeyPath);

            string copySettingKeyPath = workspaceKeyPath + "\\CopySetting";
            CopySettingSave(copySettingKeyPath);
        }

        /// <summary>
        /// Writes only the main form and options form current entries. It returns at the first
        /// missing key, so every later key in the sequence is skipped, and it never creates keys.
        /// </summary>
        private void FormsSave(string keyPath)
        {
            // get current main form size and position information
            string mainFormKeyPath = keyPath + "\\MainForm";

            string mainFormCurrentWindowSizeKeyPath = mainFormKeyPath + "\\CurrentWindowSize";

            RegistryKey mainFormCurrentWindowSizeKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(mainFormCurrentWindowSizeKeyPath, true);

            if (mainFormCurrentWindowSizeKey == null)
            {
                return;
            }

            mainFormCurrentWindowSizeKey.SetValue("Width", m_formSizeAndPositionDict[FormSizeAndPositionEnum.MainFormCurrent].Size.Width);
            mainFormCurrentWindowSizeKey.SetValue("Height", m_formSizeAndPositionDict[FormSizeAndPositionEnum.MainFormCurrent].Size.Height);

            string mainFormCurrentWindowPositionKeyPath = mainFormKeyPath + "\\CurrentWindowPosition";
            RegistryKey mainFormCurrentWindowPositionKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(mainFormCurrentWindowPositionKeyPath, true);

            if (mainFormCurrentWindowPositionKey == null)
            {
                return;
            }

            mainFormCurrentWindowPositionKey.SetValue("X", m_formSizeAndPositionDict[FormSizeAndPositionEnum.MainFormCurrent].Position.X);
            mainFormCurrentWindowPositionKey.SetValue("Y", m_formSizeAndPositionDict[FormSizeAndPositionEnum.MainFormCurrent].Position.Y);

            // just maintain option form information. no changes to option form size and position in EvroRix
            string optionsFormKeyPath = keyPath + "\\OptionsForm";

            string optionsFormCurrentWindowSizeKeyPath = optionsFormKeyPath + "\\CurrentWindowSize";

            RegistryKey optionsFormCurrentWindowSizeKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(optionsFormCurrentWindowSizeKeyPath, true);

            if (optionsFormCurrentWindowSizeKey == null)
            {
                return;
            }

            optionsFormCurrentWindowSizeKey.SetValue("Width", m_formSizeAndPositionDict[FormSizeAndPositionEnum.OptionsFormCurrent].Size.Width);
            optionsFormCurrentWindowSizeKey.SetValue("Height", m_formSizeAndPositionDict[FormSizeAndPositionEnum.OptionsFormCurrent].Size.Height);

            string optionsFormCurrentWindowPositionKeyPath = optionsFormKeyPath + "\\CurrentWindowPosition";
            RegistryKey optionsFormCurrentWindowPositionKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(optionsFormCurrentWindowPositionKeyPath, true);

            if (optionsFormCurrentWindowPositionKey == null)
            {
                return;
            }

            optionsFormCurrentWindowPositionKey.SetValue("X", m_formSizeAndPositionDict[FormSizeAndPositionEnum.OptionsFormCurrent].Position.X);
            optionsFormCurrentWindowPositionKey.SetValue("Y", m_formSizeAndPositionDict[FormSizeAndPositionEnum.OptionsFormCurrent].Position.Y);
        }

        /// <summary>
        /// A missing key means nothing is written. The key normally exists because SetDefaultValues
        /// created it, unless it was deleted since.
        /// </summary>
        private void DataFormatSave(string keyPath)
        {
            RegistryKey dataFormatKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath, true);

            if (dataFormatKey == null)
            {
                return;
            }
            dataFormatKey.SetValue("Decimal", m_decimal);
        }

        private void DataGridSettingSave(string keyPath)
        {
            RegistryKey dataGridSettingKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath, true);

            if (dataGridSettingKey == null)
            {
                return;
            }
            dataGridSettingKey.SetValue("HideEmptyColumns", m_hideEmptyColumns);
        }

        private void ConfigFileSave(string keyPath)
        {
            RegistryKey configFileKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath, true);

            if (configFileKey == null)
            {
                return;
            }
            // Writes the on-machine version field, which may have been changed through
            // PRICEConfigFileVersionOnUserMachine.
            configFileKey.SetValue("PriceVersion", m_priceConfigFileVersionOnUserMachine);
        }

        /// <summary>
        /// List.Remove deletes only the first entry equal to the path, using case-sensitive string
        /// equality. If nothing matches, the list is unchanged but the registry is still rewritten.
        /// </summary>
        public void RemoveRecentDocument(string recentDocmentPath)
        {
            m_recentDocumentList.Remove(recentDocmentPath);

            UpdateRecentDocuments();
        }

        /// <summary>
        /// The newest path goes to index 0, and the path is not checked for duplicates, so a
        /// repeated path appears twice. Only one entry is trimmed: with a limit of 10 and 10
        /// entries, the insert makes 11 and the last one drops, leaving 10.
        /// </summary>
        public void AddRecentDocument(string recentDocmentPath)
        {
            m_recentDocumentList.Insert(0, recentDocmentPath);

            if (m_recentDocumentList.Count > GlobalDefinitions.RecentDocNum)
            {
                m_recentDocumentList.RemoveAt(m_recentDocumentList.Count - 1);               
            }

            UpdateRecentDocuments();
        }

        /// <summary>
        /// This is the only route by which the recent-document list reaches the registry.
        /// </summary>
        private void UpdateRecentDocuments()
        {
            // "Software\\TorsaNo\\TruePlanning_[Major]_[Minor]\\Client\\EvroRix\\Workspace\\RecentDocuments"
            string keyPath = m_tfRootKeyPath + "\\Workspace" + "\\RecentDocuments";

            RecentDocumentSave(keyPath);
        }

        /// <summary>
        /// Deletes every existing value, then writes the list in order. Removed paths therefore
        /// disappear, and the names are renumbered from Item1 on each save.
        /// </summary>
        private void RecentDocumentSave(string keyPath)
        {
            RegistryKey recentDocumentKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath, true);

            if (recentDocumentKey == null)
            {
                return;
            }

            // Clean all the old registry keys in the RecentFile services before adding new keys
            foreach (var regValueName in recentDocumentKey.GetValueNames())
            {
                recentDocumentKey.DeleteValue(regValueName);
            }

            // Index is incremented before use, so list index 0 is written as Item1.
            int index = 0;
            foreach (var recentDocment in m_recentDocumentList)
            {
                index++;
                var itemName = "Item" + index.ToString();
                recentDocumentKey.SetValue(itemName, recentDocment);
            }
        }

        /// <summary>
        /// Counts entries whose value is true, and returns 0 for a null dictionary. For example,
        /// five valid types under the defaults, with Log and Alcost hidden, give 3.
        /// </summary>
        public int NumerOfShownTrendlines()
        {
            int numOfShown = 0;

            if (m_trendlineShowDict == null) 
            {
                return numOfShown;
            }

            foreach (KeyValuePair<Trendline.TrendLineType, bool> trendlineShow in m_trendlineShowDict)
            {
                if (trendlineShow.Value)
                {
                    numOfShown++;
                }
            }
            return numOfShown;
        }

        /// <summary>
        /// Clears the dictionary, then marks every valid type as shown except Log and Alcost, which
        /// default to hidden.
        /// </summary>
        private void CreateTrendlineShowDict()
        {
            m_trendlineShowDict.Clear();

            List<Trendline.TrendLineType> trendlineTypeList = Trendline.Globals.GetValidTrendlineTypes();

            foreach (Trendline.TrendLineType type in trendlineTypeList)
            {
                if (type == Trendline.TrendLineType.Log ||
                    type == Trendline.TrendLineType.Alcost)
                {
                    m_trendlineShowDict.Add(type, false);
                }
                else
                {
                    m_trendlineShowDict.Add(type, true);
                }
            }
        }

        /// <summary>
        /// The public write path for trendline visibility. It is not part of Save, so callers must
        /// invoke it after changing TrendlineShowDict.
        /// </summary>
        public void UpdateTrendlines()
        {
            // "Software\\TorsaNo\\TruePlanning_[Major]_[Minor]\\Client\\EvroRix\\Workspace\\Trendlines"
            string keyPath = m_tfRootKeyPath + "\\Workspace" + "\\Trendlines";

            TrendlinesSave(keyPath);
        }

        /// <summary>
        /// Deletes all old values before writing, so a type no longer in the dictionary disappears
        /// from the registry.
        /// </summary>
        private void TrendlinesSave(string keyPath)
        {
            RegistryKey trendlineKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath, true);

            if (trendlineKey == null)
            {
                return;
            }

            // Clean all the old registry keys in the Trendlines services before adding new keys
            foreach (var regValueName in trendlineKey.GetValueNames())
            {
                trendlineKey.DeleteValue(regValueName);
            }

            foreach (KeyValuePair<Trendline.TrendLineType, bool> trendlineShow in m_trendlineShowDict)
            {
                string trendlineType = trendlineShow.Key.ToString();
                trendlineKey.SetValue(trendlineType, trendlineShow.Value);
            }
        }

        /// <summary>
        /// SetValue stores an object that is not an Int32 as its ToString text, so the enum name is
        /// written, matching what CopySetting parses.
        /// </summary>
        private void CopySettingSave(string keyPath)
        {
            RegistryKey copySettingKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath, true);

            if (copySettingKey == null)
            {
                return;
            }

            copySettingKey.SetValue("CurrentCopyMode", m_copyMode);
        }

        // This is fired when the EvroRix window is loading up
        public void LoadCurrentWindowPositionAndSize(Form form)
        {
            // A null form is ignored.
            if (form == null)
            {
                return;
            }

            // The form is matched by its Name. Any form other than "MainForm" or "OptionsForm" is
            // left untouched.
            if (form.Name == "MainForm")
            {
                form.Location = m_formSizeAndPositionDict[FormSizeAndPositionEnum.MainFormCurrent].Position;
                form.Size = m_formSizeAndPositionDict[FormSizeAndPositionEnum.MainFormCurrent].Size;
            }
            else if (form.Name == "OptionsForm")
            {
                form.Location = m_formSizeAndPositionDict[FormSizeAndPositionEnum.OptionsFormCurrent].Position;
                form.Size = m_formSizeAndPositionDict[FormSizeAndPositionEnum.OptionsFormCurrent].Size;
            }
            else
            {
                return;
            }
        }

        // This is when EvroRix is closing
        public void SaveCurrentWindowPositionAndSize(Form form)
        {
            // A null form is ignored, leaving the stored entries unchanged.
            if (form == null)
            {
                return;
            }

            bool normal = false;
            // Any state other than Normal, meaning maximized or minimized, takes values from
            // RestoreBounds instead.
            if (form.WindowState == FormWindowState.Normal)
            {
                normal = true;
            }

            if (form.Name == "MainForm")
            {
                m_formSizeAndPositionDict[FormSizeAndPositionEnum.MainFormCurrent].Position = (normal) ? form.Location : form.RestoreBounds.Location;
                // When the form is maximized or minimized, its restore bounds are stored instead
                // of its current size, so the next start opens at the normal size. Example: a 1327
                // x 745 window that is maximized on a 1920 x 1080 screen still saves 1327 x 745.
                // The location likewise comes from the restore bounds in that case.
                m_formSizeAndPositionDict[FormSizeAndPositionEnum.MainFormCurrent].Size = (normal) ? form.Size : form.RestoreBounds.Size;
            }
            else if (form.Name == "OptionsForm")
            {
                m_formSizeAndPositionDict[FormSizeAndPositionEnum.OptionsFormCurrent].Position = form.Location;
                m_formSizeAndPositionDict[FormSizeAndPositionEnum.OptionsFormCurrent].Size = (normal) ? form.Size : form.RestoreBounds.Size;
            }
            else
            {
                return;
            }
        }

        // This is called when user pressed "Restore" button
        public void LoadDefaultWindowPositionAndSize(Form form)
        {
            // Applies the default entries read at load time, which FormsSave never overwrites.
            if (form == null)
            {
                return;
            }

            if (form.Name == "MainForm")
            {
                form.Location = m_formSizeAndPositionDict[FormSizeAndPositionEnum.MainFormDefault].Position;
                form.Size = m_formSizeAndPositionDict[FormSizeAndPositionEnum.MainFormDefault].Size;
            }
            else if (form.Name == "OptionsForm")
            {
                form.Location = m_formSizeAndPositionDict[FormSizeAndPositionEnum.OptionsFormDefault].Position;
                form.Size = m_formSizeAndPositionDict[FormSizeAndPositionEnum.OptionsFormDefault].Size;
            }
            else
            {
                return;
            }
        }
        #endregion

        #region  Class Read/Write Properties

        [Browsable(false)]
        public Connections Connections
        {
            get { return m_connections; }
        }

        [Browsable(false)]
        public int CountryCode
        {
            get
            {
                return m_countryCode;
            }
        }

        public void Validate()
        {
            // if EvroRix Server isn't listening to anyone, with the exception of calling for Price Row and Column Ext
            // EvroRix Options and EvroRix program are both valid (aka don't show reload dialog)
            bool isValid = true;

            // Validity depends only on m_connections.IsValid.
            if (m_connections.IsValid == false)
            {
                isValid = false;
            }

            IsValid = isValid;
        }

        /// <summary>
        /// Raises events in this order: palette, data grid, data format. Each event is raised only
        /// if its flag is set and a handler is attached. A flag is cleared only after its event is
        /// raised, so with no subscriber it stays set and fires on a later call. The indexers rely
        /// on the keys added by SetDefaultValues.
        /// </summary>
        public void ApplyChanges()
        {
            if (m_brocastOptionChangedDict["PalletteSetting"] && OnOptionPalletteChanged != null)
            {
                OnOptionPalletteChanged(this, EventArgs.Empty);
                m_brocastOptionChangedDict["PalletteSetting"] = false;
            }

            if (m_brocastOptionChangedDict["DataGridSetting"] && OnDataGridSettingChanged != null)
            {
                OnDataGridSettingChanged(this, EventArgs.Empty);
                m_brocastOptionChangedDict["DataGridSetting"] = false;
            }

            if (m_brocastOptionChangedDict["DataFormat"] && OnDataFormatChanged != null)
            {
                OnDataFormatChanged(this, EventArgs.Empty);
                m_brocastOptionChangedDict["DataFormat"] = false;
            }
        }

        /// <summary>
        /// Maps Copy to copying without header text and CopyWithHeader to always including header
        /// text. Any other CopyMode value yields Disable.
        /// </summary>
        public DataGridViewClipboardCopyMode GetCopyMode()
        {
            var mode = DataGridViewClipboardCopyMode.Disable;
            if (m_copyMode == GlobalDefinitions.CopyMode.Copy)
            {
                mode = DataGridViewClipboardCopyMode.EnableWithoutHeaderText;
            }
            else if (m_copyMode == GlobalDefinitions.CopyMode.CopyWithHeader)
            {
                mode = DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText;
            }

            return mode;
        }
        #endregion

        #region Custom Data Converter Classes

        // Pallette Converter Class
        public class PalletteNameConverter : StringConverter
        {
            /// <summary>
            /// Supplies the palette names for a property grid drop-down. GetStandardValuesExclusive
            /// is not overridden, so the base returns false and the grid also accepts typed text.
            /// </summary>
            string[] palletteList = { "Office 2010 Blue", "Office 2010 Silver", "Office 2010 Black", "Office 2007 Blue",
                                "Office 2007 Silver", "Office 2007 Black", "Office 2003", "Sparkle - Blue", "Sparkle - Orange", "Sparkle - Purple", "System" };

            public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
            {
                return true;
            }

            public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
            {
                return new StandardValuesCollection(palletteList);
            }
        }

        /// <summary>
        /// Lists the CopyMode names in the order Enum.GetValues returns, by ascending underlying
        /// value. Every entry offered can therefore be parsed by the CurrentCopyMode setter.
        /// </summary>
        public class CopyModeConverter : StringConverter
        {
            public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
            {
                return true;
            }

            public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
            {
                Array enumValues = Enum.GetValues(typeof(GlobalDefinitions.CopyMode));
                List<string> copyModeList = new List<string>();
                foreach (var enumValue in enumValues)
                {
                    copyModeList.Add(enumValue.ToString());
                }
                return new StandardValuesCollection(copyModeList);
            }
        }

        #endregion

    }
}
