using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.Office.Interop.Excel;
using Microsoft.Office.Tools.Excel;
using Microsoft.Win32;
using TruePlanningXLAddin;
using TrueViewerLib;
using Xunit;
using TP = TruePlanningApi_16_2;

namespace Program.Tests.TruePlanningXL
{
    /// <summary>
    /// The add-in loaded by Excel's stand-in, doing its jobs on a project made by the TruePlanning
    /// stand-in through TPMidApp_16_2.
    /// </summary>
    public class AddInJobTests : IDisposable
    {
        readonly string Dir = Path.Combine(Path.GetTempPath(), "tpxl-" + Guid.NewGuid().ToString("N"));
        const string RegPath = "SOFTWARE\\PRICE Systems";
        readonly object OldDataPath;

        /// <summary>The add-in keeps its preferences in the folder that TruePlanning's registry key names.</summary>
        public AddInJobTests()
        {
            Directory.CreateDirectory(Dir);
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(RegPath))
            {
                OldDataPath = key.GetValue("AppDataPath");
                key.SetValue("AppDataPath", Dir);
            }
        }

        public void Dispose()
        {
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(RegPath))
            {
                if (OldDataPath == null) key.DeleteValue("AppDataPath", false); else key.SetValue("AppDataPath", OldDataPath);
            }
            try { Directory.Delete(Dir, true); } catch (IOException) { }
        }

        /// <summary>A project with an assembly "Array" holding a hardware component "Antenna" of that weight.</summary>
        string MakeProject(string name, double weight)
        {
            TP.Application app = new TP.Application();
            TP.Project p = app.NewProject(name, null, null, Type.Missing, 0);
            TP.CostObject root = null;
            foreach (TP.CostObject co in p.CostObjects)
            {
                root = root ?? co;
            }
            TP.CostObject array = root.New(app.CostObjectDefinitions.ItemByName("Assembly"), "Array", TP.InsertAs.Child);
            TP.CostObject antenna = array.New(app.CostObjectDefinitions.ItemByName("Hardware Component"), "Antenna", TP.InsertAs.Child);
            antenna.Inputs.ItemByName("Weight").Value = weight;
            p.Export(name, Dir);
            return Path.Combine(Dir, name + ".tpprj");
        }

        static void SelectWeightAndCost(ITPXLApi api)
        {
            api.LaunchInputMetricSelector();
            api.SelectInputsMetrics_AddColumn();
            api.SelectInputsMetrics_SetColumnData("Input~!~Weight", "PBS");
            api.SelectInputsMetrics_AddColumn();
            api.SelectInputsMetrics_SetColumnData("Metric~!~Estimated Cost", "PBS");
            api.SelectInputsMetrics_OK();
        }

        [Fact]
        public void OpenChangeCalculateSaveAndClose()
        {
            string file = MakeProject("Radar", 100);
            using (var host = new ExcelAddInHost(typeof(ThisAddIn)))
            {
                Assert.False(host.ClickButton("btn_Calc"));
                Workbook wb = host.NewWorkbook();
                var api = (ITPXLApi)host.AutomationObject;
                SelectWeightAndCost(api);

                api.OpenProject(file, false, null, null);
                Assert.Equal("", api.GetAPIMessage());
                object[,] sheet = api.GetSheetData("Cost Objects");
                Assert.Equal(new object[] { "Name", "Weight", "Estimated Cost" }, new[] { sheet[0, 0], sheet[0, 1], sheet[0, 2] });
                Assert.Equal("Antenna", sheet[3, 0]);
                Assert.Equal(100.0, sheet[3, 1]);

                Assert.True(host.ClickButton("btn_Calc"));
                double before = (double)api.GetSheetData("Cost Objects")[3, 2];
                host.ChangeCells("B4", 250.0);
                Assert.True(api.GetCalculatedFlag());
                Assert.True(host.ClickButton("btn_Calc"));
                Assert.False(api.GetCalculatedFlag());
                Assert.True((double)api.GetSheetData("Cost Objects")[3, 2] > before);

                Assert.True(host.ClickButton("btn_Save"));
                Assert.False(api.GetProjectSavedFlag());
                string copy = Path.Combine(Dir, "Radar2.tpprj");
                api.SaveAsProject(false, copy);
                Assert.Equal(copy, api.GetCurrentProject());

                Workbook other = host.NewWorkbook();
                Assert.True(host.CloseWorkbook(wb));
                Assert.Equal("", api.GetCurrentProject());
                Assert.True(host.CloseWorkbook(other));
                Assert.False(host.ClickButton("btn_Calc"));
            }
            var tp = new TP2016_2();
            string weight = tp.ProcessCommand(JsonTools.GenerateSimpleJsonCmdString("GetInputSubset", Path.Combine(Dir, "Radar2.tpprj") + ";Weight"));
            Assert.Contains("[2,0,250", weight.Replace(".0", ""));
        }

        [Fact]
        public void CreateProjectFromTheCostObjectsSheetWithAnEscalationSet()
        {
            string file = Path.Combine(Dir, "Rover.tpprj");
            using (var host = new ExcelAddInHost(typeof(ThisAddIn)))
            {
                Workbook wb = host.NewWorkbook();
                ((Worksheet)wb.Worksheets[1]).Name = "Cost Objects";
                host.ChangeCells("A1:E4", new object[,]
                {
                    { "Level", "Name", "Definition Name", "Weight", "Estimated Cost" },
                    { 0, "Rover", "System Folder", null, null },
                    { 1, "Chassis", "Assembly", null, null },
                    { 2, "Wheel", "Hardware Component", 40.0, null },
                });
                var api = (ITPXLApi)host.AutomationObject;
                SelectWeightAndCost(api);

                api.CreateProject("United States", "United States Escalation Table (2015)", "2015", file);

                Assert.Equal("", api.GetAPIMessage());
                Assert.Equal(file, api.GetCurrentProject());
                object[,] sheet = api.GetSheetData("Cost Objects");
                Assert.Equal("Wheel", sheet[3, 1]);
                Assert.True((double)sheet[3, 4] > 0);
                Assert.False(api.GetProjectSavedFlag());

                api.CreateProject("Atlantis", "United States Escalation Table (2015)", "2015", Path.Combine(Dir, "Bad.tpprj"));
                Assert.Contains("No country Atlantis", api.GetAPIMessage());
                Assert.Equal(file, api.GetCurrentProject());
                Assert.False(File.Exists(Path.Combine(Dir, "Bad.tpprj")));
            }
            string weight = new TP2016_2().ProcessCommand(JsonTools.GenerateSimpleJsonCmdString("GetInputSubset", file + ";Weight"));
            Assert.Contains("[2,0,40", weight.Replace(".0", ""));
        }

        [Fact]
        public void SelectionsAreKeptForTheNextSessionAndFindingsAddEveryMetric()
        {
            string file = MakeProject("Radar", 100);
            using (var host = new ExcelAddInHost(typeof(ThisAddIn)))
            {
                Workbook wb = host.NewWorkbook();
                var api = (ITPXLApi)host.AutomationObject;
                SelectWeightAndCost(api);
                api.OpenProject(file, false, null, null);
                api.LaunchTemporalSelector();
                api.SelectTemporals_SelectForAdd("Hardware~!~Weight~!~Weight");
                api.SelectTemporals_Add();
                api.SelectTemporals_OK();
                api.LaunchCalculatorSelector();
                api.SelectCalculators_SelectForAdd("Hardware.Mass Calculator");
                api.SelectCalculators_Add();
                api.SelectCalculators_OK();

                api.GenerateFindingsSheet();
                object[,] sheet = api.GetSheetData("Cost Objects");
                List<object> headers = Enumerable.Range(0, sheet.GetLength(1)).Select(c => sheet[0, c]).ToList();
                Assert.Equal(2, headers.Count(h => (string)h == "Estimated Cost"));
                Assert.Equal(sheet[3, 2], sheet[3, headers.LastIndexOf("Estimated Cost")]);

                api.InputDiff();
                Assert.Contains("Invalid or no command", api.GetAPIMessage());
                host.CloseWorkbook(wb);
            }
            using (var host = new ExcelAddInHost(typeof(ThisAddIn)))
            {
                host.NewWorkbook();
                var api = (ITPXLApi)host.AutomationObject;
                api.LaunchTemporalSelector();
                Assert.Equal(new object[,] { { "Hardware~!~Weight~!~Weight" } }, api.SelectTemporals_GetSelectedTemporals());
                api.LaunchCalculatorSelector();
                Assert.Equal(new object[,] { { "Hardware.Mass Calculator" } }, api.SelectCalculators_GetSelectedCalculators());
                api.LaunchInputMetricSelector();
                Assert.Equal("Estimated Cost", api.SelectInputsMetrics_GetColumnData()[1, 0]);
            }
        }
    }
}
