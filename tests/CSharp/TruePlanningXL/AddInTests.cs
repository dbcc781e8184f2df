using System;
using System.IO;
using Microsoft.Office.Tools.Excel;
using Microsoft.Win32;
using TruePlanningXLAddin;

namespace Program.Tests.TruePlanningXL
{
    /// <summary>
    /// Tests of the add-in as Excel loads it: each keeps the add-in's preferences in a folder of
    /// its own, named by TruePlanning's registry key as the add-in reads it.
    /// </summary>
    public abstract class AddInTests : IDisposable
    {
        protected readonly string Dir = Path.Combine(Path.GetTempPath(), "tpxl-" + Guid.NewGuid().ToString("N"));
        const string RegPath = "SOFTWARE\\PRICE Systems";
        readonly object OldDataPath;

        protected AddInTests()
        {
            // Excel loads the add-in once a process, each test anew: the ribbons kept of the last one go.
            typeof(ThisAddIn).Assembly.GetType("TruePlanningXLAddin.Globals")
                .GetField("ribbons", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static).SetValue(null, null);
            Directory.CreateDirectory(Dir);
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(RegPath))
            {
                OldDataPath = key.GetValue("AppDataPath");
                key.SetValue("AppDataPath", Dir);
            }
        }

        public virtual void Dispose()
        {
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(RegPath))
            {
                if (OldDataPath == null) key.DeleteValue("AppDataPath", false); else key.SetValue("AppDataPath", OldDataPath);
            }
            try { Directory.Delete(Dir, true); } catch (IOException) { }
        }
    }

    /// <summary>Excel loads the add-in with one workbook open.</summary>
    public abstract class OpenWorkbookTests : AddInTests
    {
        protected readonly ExcelAddInHost Host;
        protected readonly ITPXLApi Api;

        protected OpenWorkbookTests()
        {
            Host = new ExcelAddInHost(typeof(ThisAddIn));
            Host.NewWorkbook();
            Api = (ITPXLApi)Host.AutomationObject;
        }

        public override void Dispose()
        {
            Host.Dispose();
            base.Dispose();
        }
    }
}
