// Example host of GalvaNo's MasterControl. It does the part of the native TruePlanning client, which
// is not rebuilt here: it keeps the client's settings in the registry (template folders), creates
// the control, hands it a cloud drive, the project state, product name and version and a starting
// page, shows it, hands it the Enter and Esc keys, and prints the message the control sends back.
//   GalvaNoHost.exe [StartMasterControl|FileMasterControl|CheckForUpdatesControl]
// The cloud drive is the S3 stand-in when ALDAVIO_CLOUD_SERVICE_URL names it (see the README).
using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using GalvaNo;
using Microsoft.Win32;

namespace GalvaNoHost
{
    public static class Program
    {
        private static DotNetMessage.MessageBackCallback _callback;

        [STAThread]
        public static void Main(string[] args)
        {
            string here = Path.GetDirectoryName(typeof(Program).Assembly.Location);
            string exampleFolder = Path.GetFullPath(Path.Combine(here, "..", ".."));
            string downloads = Path.Combine(Path.GetTempPath(), "GalvaNoHost", "Downloads");
            Directory.CreateDirectory(downloads);

            // The client's settings, under the key of the control's version.
            FileVersionInfo version = FileVersionInfo.GetVersionInfo(typeof(MasterControl).Assembly.Location);
            string truePlanningKey = @"Software\TorsaNo\TruePlanning_" + version.FileMajorPart + "_" + version.FileMinorPart;
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(truePlanningKey))
            {
                key.SetValue("AppDataPath", Path.GetTempPath());
            }
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(truePlanningKey + @"\Client\TruePlanner"))
            {
                key.SetValue("InstalledTemplatesPath", Path.Combine(exampleFolder, "Templates", "Featured"));
                key.SetValue("UserTemplatesPath", Path.Combine(exampleFolder, "Templates", "Personal"));
                key.SetValue("WebTemplatesPath", downloads);
            }

            Application.EnableVisualStyles();
            MasterControl control = new MasterControl();
            HostForm form = new HostForm(control);

            _callback = (message, param, path) =>
            {
                Console.WriteLine("Message back: " + message + " " + param + " " + path);
                // A project chosen to open comes as a place string, whose fields the client splits.
                if (message == DotNetMessage.DOTNETMESSAGE_OPEN && path.Contains(Globals.PlaceSeparator))
                    Console.WriteLine("Open: " + String.Join(" | ", path.Split(new[] { Globals.PlaceSeparator }, StringSplitOptions.None)));
                // Closed once the control's own click is done, as the client does after the call returns.
                form.BeginInvoke((Action)form.Close);
            };
            control.SetAdapterDllPtr(Marshal.GetFunctionPointerForDelegate(_callback));
            // The client hands in its resource DLL; this host's module has no string table, so the
            // control's own texts show.
            control.SetResourceDllPtr(Marshal.GetHINSTANCE(typeof(Program).Module));
            control.SetCloudDrive("Amazon");
            control.SetProjectState("False;False;False;;;False");
            control.SetProductName("TruePlanning");
            control.SetProductVersion(version.FileMajorPart + "," + version.FileMinorPart + "," + version.FileBuildPart + "," + version.FilePrivatePart);
            control.SetStartingControl(args.Length > 0 ? args[0] : "StartMasterControl");
            Application.Run(form);
            DotNetMessage.DisposeResource();
        }
    }

    /// <summary>
    /// The client's window: like the client's dialog manager it takes Enter and Esc for itself and
    /// hands them to the control through its key methods.
    /// </summary>
    public class HostForm : Form
    {
        private readonly MasterControl _control;

        public HostForm(MasterControl control)
        {
            _control = control;
            Text = "GalvaNo host";
            Width = 1000;
            Height = 720;
            Controls.Add(control);
        }

        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            if (keyData == Keys.Enter)
                _control.EnterKeyPressed();
            else if (keyData == Keys.Escape)
                _control.EscKeyPressed();
            else
                return base.ProcessCmdKey(ref msg, keyData);
            return true;
        }
    }
}
