/*
 * Loads ThisAddIn into ExcelAddInHost and drives it three ways: through the ITPXLApi automation
 * object, by clicking ribbon buttons, and by changing cells. Projects are made with the 16.2 API,
 * written to Dir, and afterwards read back with that API or with TP2016_2's GetInputSubset
 * command, so the checks see what reached the file. SelectWeightAndCost runs before a project is
 * opened or created. That puts Level, Name, Cost Object Type, Weight and Estimated Cost in the
 * sheet's columns 0 to 4, with the antenna in row 3. Each host is disposed at the end of its using
 * block, and the collection keeps these tests apart from other add-in tests.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.Office.Interop.Excel;
using Microsoft.Office.Tools.Excel;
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
    [Collection("TruePlanningXL add-in")]
    public class AddInJobTests : AddInTests
    {
        /// <summary>A project with an assembly "Array" holding a hardware component "Antenna" of that weight.</summary>
        string MakeProject(string name, double weight)
        {
            TP.Application app = new TP.Application();
            TP.Project p = app.NewProject(name, null, null, Type.Missing, 0);
            TP.CostObject root = null;
            foreach (TP.CostObject co in p.CostObjects)
            {
                // Keeps the first cost object the new project gives, its root folder.
                root = root ?? co;
            }
            TP.CostObject array = root.New(app.CostObjectDefinitions.ItemByName("Assembly"), "Array", TP.InsertAs.Child);
            // Root, Array and Antenna sit at levels 0, 1 and 2; under the header row this puts
            // Antenna in sheet row 3.
            TP.CostObject antenna = array.New(app.CostObjectDefinitions.ItemByName("Hardware Component"), "Antenna", TP.InsertAs.Child);
            antenna.Inputs.ItemByName("Weight").Value = weight;
            // Export writes name.tpprj into Dir, the path returned below.
            p.Export(name, Dir);
            return Path.Combine(Dir, name + ".tpprj");
        }

        static void SelectWeightAndCost(ITPXLApi api)
        {
            api.LaunchInputMetricSelector();
            api.SelectInputsMetrics_AddColumn();
            // The keys join the kind and the name with "~!~"; adding Weight before Estimated Cost
            // puts them in sheet columns 3 and 4.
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
                // With no workbook open, clicking Calc reports false.
                Assert.False(host.ClickButton("btn_Calc"));
                Workbook wb = host.NewWorkbook();
                var api = (ITPXLApi)host.AutomationObject;
                SelectWeightAndCost(api);

                api.OpenProject(file, false, null, null);
                // An empty API message means the call raised no error.
                Assert.Equal("", api.GetAPIMessage());
                object[,] sheet = api.GetSheetData("Cost Objects");
                Assert.Equal(new object[] { "Name", "Weight", "Estimated Cost" }, new[] { sheet[0, 1], sheet[0, 3], sheet[0, 4] });
                Assert.Equal(new object[] { 2.0, "Antenna", "Hardware Component" }, new[] { sheet[3, 0], sheet[3, 1], sheet[3, 2] });
                Assert.Equal(100.0, sheet[3, 3]);

                Assert.True(host.ClickButton("btn_Calc"));
                double before = (double)api.GetSheetData("Cost Objects")[3, 4];
                // D4 is the antenna's Weight cell (0-based row 3, column 3); the edit sets the
                // flag until the next Calc.
                host.ChangeCells("D4", 250.0);
                Assert.True(api.GetCalculatedFlag());
                Assert.True(host.ClickButton("btn_Calc"));
                Assert.False(api.GetCalculatedFlag());
                Assert.True((double)api.GetSheetData("Cost Objects")[3, 4] > before);

                Assert.True(host.ClickButton("btn_Save"));
                // The saved flag reads false once the Save button has run.
                Assert.False(api.GetProjectSavedFlag());
                string copy = Path.Combine(Dir, "Radar2.tpprj");
                // SaveAs moves the current project to the copy, so the later read-back looks at
                // Radar2.
                api.SaveAsProject(false, copy);
                Assert.Equal(copy, api.GetCurrentProject());

                // A second workbook stays open while the project's own workbook closes, and
                // closing that one clears the current project.
                Workbook other = host.NewWorkbook();
                Assert.True(host.CloseWorkbook(wb));
                Assert.Equal("", api.GetCurrentProject());
                Assert.True(host.CloseWorkbook(other));
                Assert.False(host.ClickButton("btn_Calc"));
            }
            var tp = new TP2016_2();
            string weight = tp.ProcessCommand(JsonTools.GenerateSimpleJsonCmdString("GetInputSubset", Path.Combine(Dir, "Radar2.tpprj") + ";Weight"));
            // ".0" is removed so that 250.0 matches however it is printed; this checks that the
            // edited weight reached Radar2.tpprj.
            Assert.Contains("[2,0,250", weight.Replace(".0", ""));
        }

        /// <summary>
        /// A blank workbook: Select Inputs/Metrics makes the Cost Objects sheet with the headers
        /// Create needs, whose rows (one cost object's name left blank) become the project.
        /// </summary>
        [Fact]
        public void CreateProjectFromABlankWorkbookFormattedBySelectInputsMetrics()
        {
            string file = Path.Combine(Dir, "Rover Study.tpprj");
            using (var host = new ExcelAddInHost(typeof(ThisAddIn)))
            {
                Workbook wb = host.NewWorkbook();
                var api = (ITPXLApi)host.AutomationObject;
                SelectWeightAndCost(api);
                ((Worksheet)wb.Worksheets["Cost Objects"]).Activate();
                // Four rows of Level, Name, Type and Weight; the last cost object has no name.
                host.ChangeCells("A2:D5", new object[,]
                {
                    { 0, "Rover", "System Folder", null },
                    { 1, "Chassis", "Assembly", null },
                    { 2, "Wheel", "Hardware Component", 40.0 },
                    { 1, null, "Hardware Component", 5.0 },
                });

                api.CreateProject("United States", "United States Escalation Table (2015)", "2015", file);

                Assert.Equal("", api.GetAPIMessage());
                Assert.Equal(file, api.GetCurrentProject());
                object[,] sheet = api.GetSheetData("Cost Objects");
                Assert.Equal("Wheel", sheet[3, 1]);
                // A cost above zero shows the new project was calculated.
                Assert.True((double)sheet[3, 4] > 0);
                Assert.False(api.GetProjectSavedFlag());

                // An unknown country fails with its own message, leaves the open project current,
                // and writes no file.
                api.CreateProject("Atlantis", "United States Escalation Table (2015)", "2015", Path.Combine(Dir, "Bad.tpprj"));
                Assert.Contains("No country Atlantis", api.GetAPIMessage());
                Assert.Equal(file, api.GetCurrentProject());
                Assert.False(File.Exists(Path.Combine(Dir, "Bad.tpprj")));
            }
            string weight = new TP2016_2().ProcessCommand(JsonTools.GenerateSimpleJsonCmdString("GetInputSubset", file + ";Weight"));
            Assert.Contains("[2,0,40", weight.Replace(".0", ""));
            // The nameless cost object is kept, so its line has two spaces between the level and
            // the definition.
            Assert.Equal(new[] { "0 Rover System Folder", "1 Chassis Assembly", "2 Wheel Hardware Component", "1  Hardware Component" },
                new TP.Application().OpenProject(file, Type.Missing, Type.Missing).CostObjects.Cast<TP.CostObject>().Select(c => c.Level + " " + c.Name + " " + c.Definition.Name));
        }

        /// <summary>
        /// A Cost Objects sheet without the headers Create needs (here the old "Definition Name")
        /// makes no project and says where to get them; Select Inputs/Metrics adds the missing one,
        /// and once its cells are filled Create makes the project.
        /// </summary>
        [Fact]
        public void CreateWithoutTheHeadersItNeedsSaysHowToGetThem()
        {
            string file = Path.Combine(Dir, "Probe.tpprj");
            using (var host = new ExcelAddInHost(typeof(ThisAddIn)))
            {
                Workbook wb = host.NewWorkbook();
                ((Worksheet)wb.Worksheets[1]).Name = "Cost Objects";
                // This sheet has "Definition Name" but no "Cost Object Type", so Create cannot
                // find its headers.
                host.ChangeCells("A1:C3", new object[,] { { "Level", "Name", "Definition Name" }, { 0, "Probe", "System Folder" }, { 1, "Body", "Assembly" } });
                var api = (ITPXLApi)host.AutomationObject;

                api.CreateProject("United States", "United States Escalation Table (2015)", "2015", file);

                Assert.StartsWith("Cannot create project because a valid Excel sheet with the minimum required headers was not found.", api.GetAPIMessage());
                Assert.Equal("", api.GetCurrentProject());
                Assert.False(File.Exists(file));

                SelectWeightAndCost(api);
                object[,] sheet = api.GetSheetData("Cost Objects");
                // Select adds Cost Object Type, Weight and Estimated Cost after the three existing
                // columns and keeps the data rows, such as Body in row 2.
                Assert.Equal(new object[] { "Level", "Name", "Definition Name", "Cost Object Type", "Weight", "Estimated Cost", "Body" },
                    new[] { sheet[0, 0], sheet[0, 1], sheet[0, 2], sheet[0, 3], sheet[0, 4], sheet[0, 5], sheet[2, 1] });
                // Fills the new Cost Object Type column for both rows.
                host.ChangeCells("D2:D3", new object[,] { { "System Folder" }, { "Assembly" } });
                api.CreateProject("United States", "United States Escalation Table (2015)", "2015", file);
                Assert.Equal("", api.GetAPIMessage());
                Assert.Equal(file, api.GetCurrentProject());
            }
            Assert.Equal(new[] { "0 Probe System Folder", "1 Body Assembly" },
                new TP.Application().OpenProject(file, Type.Missing, Type.Missing).CostObjects.Cast<TP.CostObject>().Select(c => c.Level + " " + c.Name + " " + c.Definition.Name));
        }

        /// <summary>
        /// A Create that fails before it makes a file (the sheet has lost a header it needs) leaves
        /// the project that was open, and its file, as they were.
        /// </summary>
        [Fact]
        public void FailedCreateKeepsTheOpenProjectsFile()
        {
            string file = MakeProject("Radar", 100);
            using (var host = new ExcelAddInHost(typeof(ThisAddIn)))
            {
                host.NewWorkbook();
                var api = (ITPXLApi)host.AutomationObject;
                SelectWeightAndCost(api);
                api.OpenProject(file, false, null, null);
                // Renaming the header in C1 takes away Cost Object Type after the project is open.
                host.ChangeCells("C1", "Type");

                api.CreateProject("United States", "United States Escalation Table (2015)", "2015", Path.Combine(Dir, "Probe.tpprj"));

                // The open project's file is still there after the failed Create.
                Assert.True(File.Exists(file));
                Assert.StartsWith("Cannot create project because a valid Excel sheet", api.GetAPIMessage());
                Assert.Equal(file, api.GetCurrentProject());
            }
        }

        [Fact]
        public void CreateDialogListsTheCountriesAndGlobalEscalationSets()
        {
            string file = Path.Combine(Dir, "Probe.tpprj");
            using (var host = new ExcelAddInHost(typeof(ThisAddIn)))
            {
                Workbook wb = host.NewWorkbook();
                ((Worksheet)wb.Worksheets[1]).Name = "Cost Objects";
                host.ChangeCells("A1:C3", new object[,] { { "Level", "Name", "Cost Object Type" }, { 0, "Probe", "System Folder" }, { 1, "Body", "Assembly" } });
                var api = (ITPXLApi)host.AutomationObject;
                SelectWeightAndCost(api);
                TruePlanningXLVM.ViewModels.CreateProjectInfoViewModel shown = null;
                ((ThisAddIn)host.AddIn).GetMainVM().CreateProjectInfoEvent += (s, e) =>
                {
                    shown = e.VM;
                    e.VM.SelectedCountryName = e.VM.Countries[1];
                    e.VM.SelectedEscalName = e.VM.Escalations.Last();
                    e.VM.SelectedPPPYear = e.VM.PPPYears.Last();
                    e.VM.IsCanceled = false;
                };

                DialogTests.Answer(f => { });
                api.CreateProject(null, null, null, file);

                Assert.Equal("", api.GetAPIMessage());
                Assert.Equal(new[] { "United States", "United Kingdom" }, shown.Countries);
                Assert.Equal("United States Escalation Table (2013)", shown.Escalations[0]);
                Assert.Equal(new[] { "2013", "2014", "2015", "2016" }, shown.PPPYears);
                Assert.Equal(file, api.GetCurrentProject());
            }
            TP.Project project = new TP.Application().OpenProject(file, Type.Missing, Type.Missing);
            // United Kingdom was Countries[1], the one the handler picked.
            Assert.Equal("United Kingdom", project.Country.Name);
        }

        [Fact]
        public void InputDiffListsTheInputsChangedFromTheirDefaults()
        {
            // A weight of 250, against the 100 that the diff reports as the default, so exactly
            // one input differs.
            string file = MakeProject("Radar", 250);
            using (var host = new ExcelAddInHost(typeof(ThisAddIn)))
            {
                Workbook wb = host.NewWorkbook();
                var api = (ITPXLApi)host.AutomationObject;
                SelectWeightAndCost(api);
                api.OpenProject(file, false, null, null);

                api.InputDiff();

                Assert.Equal("", api.GetAPIMessage());
                object[,] diff = api.GetSheetData("Input Diff");
                Assert.Equal(new object[] { "Element", "Input", "Value", "Default Value" }, new[] { diff[0, 0], diff[0, 3], diff[0, 4], diff[0, 5] });
                Assert.Equal(new object[] { "Antenna", "Weight", 250.0, 100.0 }, new[] { diff[1, 0], diff[1, 3], diff[1, 4], diff[1, 5] });
                // The header row and the one changed input.
                Assert.Equal(2, diff.GetLength(0));
                host.CloseWorkbook(wb);
            }
        }

        [Fact]
        public void PivotSheetHoldsEachResourceOfTheProject()
        {
            string file = MakeProject("Radar", 100);
            using (var host = new ExcelAddInHost(typeof(ThisAddIn)))
            {
                Workbook wb = host.NewWorkbook();
                var api = (ITPXLApi)host.AutomationObject;
                SelectWeightAndCost(api);
                api.OpenProject(file, false, null, null);
                // Calculate runs first so the pivot has costs to sum.
                api.Calculate();
                var vm = ((ThisAddIn)host.AddIn).GetMainVM();

                vm.SetIsAPI(true);
                vm.GetPivotData(wb.Name);

                Assert.Equal("", api.GetAPIMessage());
                object[,] pivot = api.GetSheetData("Pivot Table Data");
                Assert.Equal(new object[] { "Element", "Activity", "Resource", "Cost" }, new[] { pivot[0, 0], pivot[0, 3], pivot[0, 4], pivot[0, 7] });
                int antenna = Enumerable.Range(1, pivot.GetLength(0) - 1).Count(r => (string)pivot[r, 0] == "Antenna");
                Assert.Equal(6, antenna);
                Assert.True(Enumerable.Range(1, pivot.GetLength(0) - 1).Sum(r => Convert.ToDouble(pivot[r, 7])) > 0);
            }
        }

        [Fact]
        public void ChangedCalculatorSheetRunsItsCalculatorIntoTheProject()
        {
            string file = MakeProject("Radar", 100);
            TP.Application tp = new TP.Application();
            TP.Project p = tp.OpenProject(file, Type.Missing, Type.Missing);
            TP.GridOptions options = tp.NewGridOptions("CProjectElementCalculatorInputDataEngine");
            options.SetFeatureValue("CostObjectName", "Hardware Component");
            options.SetFeatureValue("InputName", "Weight");
            options.SetFeatureValue("CalculatorName", "Weight Calculator");
            options.SetFeatureList("ColumnInfo", "Unit Weight;Units");
            // Sets the Weight Calculator's grid on the project before export, so the add-in opens
            // a project with calculator data already in it.
            tp.GetDataSet(options).SetGrid(0, options, new object[,] { { 2, 0, 5.0 }, { 2, 1, 4.0 } });
            p.Export("Radar", Dir);
            using (var host = new ExcelAddInHost(typeof(ThisAddIn)))
            {
                Workbook wb = host.NewWorkbook();
                var api = (ITPXLApi)host.AutomationObject;
                SelectWeightAndCost(api);
                api.LaunchCalculatorSelector();
                // The first tree row joins the definition, the input and the calculator with dots.
                string path = (string)api.SelectCalculators_GetTreeData("")[0, 0];
                Assert.Equal("Hardware Component.Weight.Weight Calculator", path);
                api.SelectCalculators_SelectForAdd(path);
                api.SelectCalculators_Add();
                api.SelectCalculators_OK();
                api.OpenProject(file, false, null, null);

                ((Worksheet)wb.Worksheets["Weight Calculator"]).Activate();
                // The cell edit marks the calculator sheet as changed before RunCalculators.
                host.ChangeCells("A3", "Antenna");
                api.RunCalculators();
                // Saved so the read-back below sees the calculator's result.
                api.SaveProject(false);

                Assert.Equal("", api.GetAPIMessage());
            }
            string weight = new TP2016_2().ProcessCommand(JsonTools.GenerateSimpleJsonCmdString("GetInputSubset", file + ";Weight"));
            // The expected weight 20 differs from the 100 the project was made with.
            Assert.Contains("[2,0,20", weight.Replace(".0", ""));
        }

        [Fact]
        public void CalibrationSetsTheInputSoTheMetricMeetsTheSheetsTarget()
        {
            string file = MakeProject("Radar", 100);
            using (var host = new ExcelAddInHost(typeof(ThisAddIn)))
            {
                Workbook wb = host.NewWorkbook();
                var api = (ITPXLApi)host.AutomationObject;
                SelectWeightAndCost(api);
                ((ThisAddIn)host.AddIn).GetMainVM().LaunchSetupCalibrationEvent += (s, e) => { };
                api.SetupCalibration("", "Weight", "", "Estimated Cost", 0.001, 50, false, false, false, true);
                api.OpenProject(file, false, null, null);
                api.Calculate();
                double cost = (double)api.GetSheetData("Cost Objects")[3, 4];
                // E4 is the antenna's Estimated Cost cell; the target is three times the
                // calculated cost.
                host.ChangeCells("E4", cost * 3);

                api.RunCalibration();

                Assert.Equal("", api.GetAPIMessage());
                object[,] sheet = api.GetSheetData("Cost Objects");
                // The check accepts 0.1 % either side of the target.
                Assert.InRange((double)sheet[3, 4], cost * 3 * 0.999, cost * 3 * 1.001);
                // Tripling the cost has to raise the weight from 100 to above 200.
                Assert.True((double)sheet[3, 3] > 200);
            }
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
                // Run twice, yet the headers below show every column only once.
                api.GenerateFindingsSheet();
                object[,] sheet = api.GetSheetData("Cost Objects");
                List<object> headers = Enumerable.Range(0, sheet.GetLength(1)).Select(c => sheet[0, c]).ToList();
                Assert.Equal(new object[] { "Level", "Name", "Cost Object Type", "Weight", "Estimated Cost", "Total Labor Hours", "Total Cost", "Labor Requirement", "Total Weight" }, headers);
                // Findings filled the antenna's Total Labor Hours.
                Assert.NotNull(sheet[3, 5]);

                host.CloseWorkbook(wb);
            }
            // A new host, a fresh session, still shows the temporal, calculator and input/metric
            // choices made above.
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
