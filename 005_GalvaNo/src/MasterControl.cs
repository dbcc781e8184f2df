/*
 * Hosts one of three child screens inside a single docked panel and exposes them to a host
 * application through COM via ICSSExplorerInterface. The host passes in native handles, product
 * details and project state, which are stored in Globals or DotNetMessage, then names a starting
 * screen. SwitchControls builds each child screen the first time it is requested, keeps it in a
 * field for reuse, and shows it only once a resource handle has been set. Enter and Esc presses
 * are forwarded to whichever child is showing. A disposeResource notification from DotNetMessage
 * disposes the cached children. The static registration functions add ActiveX control entries when
 * the assembly is registered for COM.
 */
using System;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;

using Microsoft.Win32;

using AldaVio;

namespace GalvaNo
{
    [ProgId("GalvaNo.MasterControl.16.2"),
     ClassInterface(ClassInterfaceType.None)]
    public partial class MasterControl : UserControl, ICSSExplorerInterface
    {
        #region Member variables

        /// <summary>
        /// Cached child screens. SwitchControls removes them from the panel without disposing them,
        /// so each keeps its state between switches until DotNetMessage_disposeResource disposes it
        /// and sets the field back to null.
        /// </summary>
        private FileMasterControl _fileMasterControl = null;
        private StartMasterControl _startMasterControl = null;
        private CheckForUpdatesControl _checkForUpdatesControl = null;

        /// <summary>
        /// These two flags work together in MasterControl_Paint and MasterControl_Invalidated to
        /// decide whether a paint must force a full Refresh.
        /// </summary>
        private bool _isInvalidated = false;
        private bool _isPainted = false;

        #endregion

        #region ICSSExplorerInterface methods

        public void SetAdapterDllPtr(IntPtr adapterDllPtr)
        {
            DotNetMessage.AdapterDllPtr = adapterDllPtr;
        }

        public void SetResourceDllPtr(IntPtr resourceDllPtr)
        {
            Globals.ResourceDllPtr = resourceDllPtr;
        }

        /// <summary>
        /// Names are matched case-insensitively against the three type names, so
        /// "filemastercontrol" selects FileMasterControl. An unrecognised name leaves controlType
        /// null and nothing changes, and a null name throws at ToLower.
        /// </summary>
        public void SetStartingControl(string controlName)
        {
            Type controlType = null;
            string controlNameLower = controlName.ToLower();

            if (controlNameLower == typeof(FileMasterControl).Name.ToLower())
            {
                controlType = typeof(FileMasterControl);
            }
            else if (controlNameLower == typeof(StartMasterControl).Name.ToLower())
            {
                controlType = typeof(StartMasterControl);
            }
            else if (controlNameLower == typeof(CheckForUpdatesControl).Name.ToLower())
            {
                controlType = typeof(CheckForUpdatesControl);
            }

            // The file screen always starts in OPEN mode; the other two screens take no mode, so
            // they get UNKNOWN.
            if (controlType == typeof(FileMasterControl))
            {
                SwitchControls(controlType, Globals.FILECONTROL_TYPE.OPEN);
            }
            else if (controlType == typeof(StartMasterControl))
            {
                SwitchControls(controlType, Globals.FILECONTROL_TYPE.UNKNOWN);
            }
            else if (controlType == typeof(CheckForUpdatesControl))
            {
                SwitchControls(controlType, Globals.FILECONTROL_TYPE.UNKNOWN);
            }
        }

        public void SetCloudDrive(string cloudDriveName)
        {
            Globals.SetCloudDrive(cloudDriveName);
        }

        /// <summary>
        /// Only the file screen that is currently showing is refreshed, because
        /// GetFileMasterControl returns null while another screen is in the panel, even if a
        /// FileMasterControl is cached.
        /// </summary>
        public void SetProjectState(string projectStateString)
        {
            Globals.SetProjectState(projectStateString);

            // If FileMasterControl exists, Enable/Disable controls
            if (this.GetFileMasterControl() != null)
            {
                this.GetFileMasterControl().EnableDisableControls();
            }
        }

        public void SetProductName(string productName)
        {
            Globals.ProductName = productName;
        }

        public void SetProductVersion(string productVersion)
        {
            Globals.ProductVersion = productVersion;
        }

        #endregion

        #region Public methods

        public void EnterKeyPressed()
        {
            // The panel holds at most one child, and keys are routed by exact runtime type. A
            // CheckForUpdatesControl or an empty panel ignores the key.
            if (panelMasterControl.Controls.Count > 0)
            {
                Control control = panelMasterControl.Controls[0];
                if (control.GetType() == typeof(NewMasterControl))
                {
                    ((NewMasterControl)control).EnterKeyPressed();
                }
                else if (control.GetType() == typeof(FileMasterControl))
                {
                    ((FileMasterControl)control).EnterKeyPressed();
                }
                else if (control.GetType() == typeof(StartMasterControl))
                {
                    ((StartMasterControl)control).EnterKeyPressed();
                }
            }
        }

        public void EscKeyPressed()
        {
            if (panelMasterControl.Controls.Count > 0)
            {
                Control control = panelMasterControl.Controls[0];
                if (control.GetType() == typeof(NewMasterControl))
                {
                    ((NewMasterControl)control).EscKeyPressed();
                }
                else if (control.GetType() == typeof(FileMasterControl))
                {
                    ((FileMasterControl)control).EscKeyPressed();
                }
                else if (control.GetType() == typeof(StartMasterControl))
                {
                    ((StartMasterControl)control).EscKeyPressed();
                }
            }
        }

        #endregion

        #region Constructors and destructor

        public MasterControl()
        {
            // Any exception during setup is only shown in a message box, so the control can exist
            // with Globals not initialised or without the disposeResource handler attached.
            try
            {
                InitializeComponent();

                Globals.Initialize();

                DotNetMessage.disposeResource += DotNetMessage_disposeResource;

                this.Dock = DockStyle.Fill;

                this.Invalidated += MasterControl_Invalidated;
                _isInvalidated = false;
                _isPainted = false;
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        private void DotNetMessage_disposeResource()
        {
            // Unsubscribing first means this cleanup runs once per subscription. The fields are
            // reset to null so that a later SwitchControls builds new children instead of reusing
            // disposed ones.
            DotNetMessage.disposeResource -= DotNetMessage_disposeResource;

            if (_fileMasterControl != null)
            {
                _fileMasterControl.Dispose();
                _fileMasterControl = null;
            }

            if (_startMasterControl != null)
            {
                _startMasterControl.Dispose();
                _startMasterControl = null;
            }

            if (_checkForUpdatesControl != null)
            {
                _checkForUpdatesControl.Dispose();
                _checkForUpdatesControl = null;
            }
        }
        #endregion

        public void MasterControlChanged(Type controlType, Globals.FILECONTROL_TYPE fileControlType)
        {
            SwitchControls(controlType, fileControlType);
        }

        /// <summary>
        /// A null type returns before drawing is suspended, which keeps the SuspendDrawing and
        /// ResumeDrawing calls paired.
        /// </summary>
        public void SwitchControls(Type controlType, Globals.FILECONTROL_TYPE fileControlType)
        {
            if (controlType == null)
            {
                return;
            }

            Globals.SuspendDrawing(panelMasterControl);

            // Clear only detaches the current child; the cached instance stays alive in its field
            // for the next switch.
            panelMasterControl.Controls.Clear();

            bool initialized = false;
            
            // Until SetResourceDllPtr has supplied a non-zero handle, nothing is added, so the
            // panel is left empty and key presses do nothing.
            if (Globals.ResourceDllPtr != IntPtr.Zero)
            {
                initialized = true;
            }

            if (initialized)
            {
                if (controlType == typeof(FileMasterControl))
                {
                    if (_fileMasterControl == null)
                    {
                        _fileMasterControl = new FileMasterControl(this, fileControlType);
                    }
                    else
                    {
                        // A reused file screen is told the new mode here, because only a new
                        // instance receives the mode through its constructor.
                        _fileMasterControl.SwitchControl(fileControlType);
                    }

                    _fileMasterControl.Dock = DockStyle.Fill;
                    panelMasterControl.Controls.Add(_fileMasterControl);
                }
                else if (controlType == typeof(StartMasterControl))
                {
                    if (_startMasterControl == null)
                    {
                        _startMasterControl = new StartMasterControl(this);
                    }

                    _startMasterControl.Dock = DockStyle.Fill;
                    panelMasterControl.Controls.Add(_startMasterControl);
                }
                else if (controlType == typeof(CheckForUpdatesControl))
                {
                    if (_checkForUpdatesControl == null)
                    {
                        // Product name and version are read only when this control is first
                        // created, so later SetProductName or SetProductVersion calls do not reach
                        // an existing instance.
                        _checkForUpdatesControl = new CheckForUpdatesControl(Globals.ProductName, Globals.ProductVersion);
                    }

                    _checkForUpdatesControl.Dock = DockStyle.Fill;
                    panelMasterControl.Controls.Add(_checkForUpdatesControl);
                }
            }

            Globals.ResumeDrawing(panelMasterControl);
        }

        public FileMasterControl GetFileMasterControl()
        {
            if (panelMasterControl.Controls.Count == 0 || panelMasterControl.Controls[0].GetType() != typeof(FileMasterControl))
            {
                return null;
            }

            return (FileMasterControl)panelMasterControl.Controls[0];
        }

        #region COM framework related code
        /// <summary>
        /// Called during COM registration with the full class key path. The hive prefix is removed
        /// because OpenSubKey works relative to ClassesRoot.
        /// </summary>
        [ComRegisterFunction]
        public static void RegisterClass(string i_Key)
        {
            System.Text.StringBuilder sBuilder = new System.Text.StringBuilder(i_Key);
            sBuilder.Replace(@"HKEY_CLASSES_ROOT\", "");

            RegistryKey regKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(sBuilder.ToString(), true);
            // An empty "Control" subkey marks the class as an ActiveX control for COM containers.
            regKey.CreateSubKey("Control").Close();

            RegistryKey inprocKey = regKey.OpenSubKey("InprocServer32", true);
            // CodeBase tells COM where to load the assembly from when it is not in the global
            // assembly cache.
            inprocKey.SetValue("CodeBase", Assembly.GetExecutingAssembly().CodeBase);
            inprocKey.Close();
            regKey.Close();
        }

        [ComUnregisterFunction]
        public static void UnregisterClass(string i_Key)
        {
            System.Text.StringBuilder sBuilder = new System.Text.StringBuilder(i_Key);
            sBuilder.Replace(@"HKEY_CLASSES_ROOT\", "");

            RegistryKey regKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(sBuilder.ToString(), true);
            // Passing false means a missing key raises no error, so unregistering twice does not
            // throw.
            regKey.DeleteSubKey("Control", false);
            RegistryKey inprocKey = regKey.OpenSubKey("InprocServer32", true);
            inprocKey.DeleteSubKey("CodeBase", false);
            regKey.Close();
        }
        #endregion

        private void MasterControl_Paint(object sender, PaintEventArgs e)
        {
            // A paint that arrives with no Invalidated event since the last paint forces one full
            // Refresh of the control and its children. Refresh raises Invalidated, which sets
            // _isInvalidated, and _isPainted stops a re-entered paint from calling Refresh again.
            // Both flags are cleared afterwards, so the next such paint triggers the same check.
            if (!_isPainted && !_isInvalidated)
            {
                _isPainted = true;

                this.Refresh();
            }

            _isInvalidated = false;
            _isPainted = false;
        }

        private void MasterControl_Invalidated(object sender, InvalidateEventArgs e)
        {
            _isInvalidated = true;
        }
    }
}
