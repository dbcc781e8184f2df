/*
 * Drives the Excel add-in through its automation object inside an ExcelAddInHost, each test
 * starting from a project file that MakeProject builds and exports. Open lays out the sheet
 * columns before any project is opened, and the test then opens the project, runs one job (Monte
 * Carlo detail, a favorite report or a calculator lookup) and reads the sheets back. After each
 * job the API message is expected to be empty, while an unknown report yields a message naming it.
 * One test skips the add-in and asks the TP2016_2 bridge for a findings table of the saved file.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.Office.Interop.Excel;
using Microsoft.Office.Tools.Excel;
using TruePlanningXLAddin;
using TruePlanningXLVM.ViewModels;
using Xunit;
using TP = TruePlanningApi_16_2;

namespace Program.Tests.TruePlanningXL
{
    /// <summary>
    /// The add-in's jobs that TPMidApp_16_2 answers from the stand-in's Monte Carlo, report and
    /// calculator lookup views, done through MainViewModel as the add-in joins it.
    /// </summary>
    [Collection("TruePlanningXL add-in")]
    public class MidAppJobTests : AddInTests
    {
        /// <summary>A project "Radar": assembly "Array" holding hardware "Antenna" of weight 100, up to 50 % heavier.</summary>
        string MakeProject()
        {
            TP.Application app = new TP.Application();
            TP.Project p = app.NewProject("Radar", null, null, Type.Missing, 0);
            TP.CostObject root = p.CostObjects[0];
            TP.CostObject array = root.New(app.CostObjectDefinitions.ItemByName("Assembly"), "Array", TP.InsertAs.Child);
            array.New(app.CostObjectDefinitions.ItemByName("Hardware Component"), "Antenna", TP.InsertAs.Child);
            // Two grids are written in turn: the uncertainty method is set to Percent first, then
            // the pessimistic value to 50. Each pass builds its own grid options because GridName
            // differs.
            foreach (var uncertainty in new[] { Tuple.Create("UncertaintyMethod", (object)"Percent"), Tuple.Create("Pessimistic", (object)50.0) })
            {
                TP.GridOptions options = app.NewGridOptions("CProjectElementInputDataEngine");
                options.SetFeatureValue("ProjectToken", p.Id);
                options.SetFeatureValue("GridName", uncertainty.Item1);
                options.SetFeatureList("ColumnInfo", "Weight");
                // The tuple is row, column, value: row 2 is Antenna (root 0, Array 1, Antenna 2),
                // and column 0 is the only column named in ColumnInfo, Weight.
                app.GetDataSet(options).SetGrid(0, options, new object[,] { { 2, 0, uncertainty.Item2 } });
            }
            // Export writes Radar.tpprj into Dir, which is why the returned path is built from the
            // same name.
            p.Export("Radar", Dir);
            return Path.Combine(Dir, "Radar.tpprj");
        }

        /// <summary>
        /// Opens the selector, adds one column per name with its data on PBS, and confirms with OK.
        /// The tests call it before OpenProject so the Cost Objects sheet is laid out with these
        /// columns.
        /// </summary>
        static ITPXLApi Open(ExcelAddInHost host, string file, params string[] columns)
        {
            var api = (ITPXLApi)host.AutomationObject;
            api.LaunchInputMetricSelector();
            foreach (string column in columns)
            {
                api.SelectInputsMetrics_AddColumn();
                api.SelectInputsMetrics_SetColumnData(column, "PBS");
            }
            api.SelectInputsMetrics_OK();
            return api;
        }

        /// <summary>
        /// Copies one row of a sheet array into a list, with the column count taken from
        /// GetLength(1). For example, row 0 gives the headers.
        /// </summary>
        static List<object> Row(object[,] sheet, int row) => Enumerable.Range(0, sheet.GetLength(1)).Select(c => sheet[row, c]).ToList();

        [Fact]
        public void MonteCarloColumnsAndDetailShowTheSpreadOfTheCost()
        {
            string file = MakeProject();
            using (var host = new ExcelAddInHost(typeof(ThisAddIn)))
            {
                Workbook wb = host.NewWorkbook();
                ITPXLApi api = Open(host, file, "Input~!~Weight", "Metric~!~Estimated Cost");
                // The optimizer is set up before the project opens, and the headers then carry the
                // five MC columns after Estimated Cost.
                api.SetUpMCOptimizer();
                api.OpenProject(file, false, null, null);
                api.Calculate();

                object[,] sheet = api.GetSheetData("Cost Objects");
                // Array row = Excel row - 1: row 0 is the header, rows 1 to 3 are Radar, Array and
                // Antenna.
                List<object> headers = Row(sheet, 0), antenna = Row(sheet, 3);
                Assert.Equal("", api.GetAPIMessage());
                Assert.Equal(new object[] { "Level", "Name", "Cost Object Type", "Weight", "Estimated Cost", "MC Mean", "MC Std Dev", "MC 10%", "MC 50%", "MC 90%" }, headers);
                Assert.Equal("Antenna", antenna[1]);
                // Index 4 is Estimated Cost and indices 7, 8 and 9 are MC 10 %, 50 % and 90 %.
                // With only a pessimistic spread set, the point cost must lie below even the 10 %
                // value, and the percentiles must rise in order.
                double cost = (double)antenna[4];
                Assert.True(cost < (double)antenna[7] && (double)antenna[7] < (double)antenna[8] && (double)antenna[8] < (double)antenna[9]);
                Assert.True((double)antenna[6] > 0);

                // The detail job is given its cost object through the active sheet: a PBS sheet is
                // added and activated, and A4 names Antenna.
                Worksheet pbs = (Worksheet)wb.Worksheets.Add();
                pbs.Name = "PBS";
                pbs.Activate();
                host.ChangeCells("A4", "Antenna");
                api.DetailedMCResults();

                Assert.Equal("", api.GetAPIMessage());
                object[,] detail = api.GetSheetData("MC Optimizer Data");
                Assert.Equal(new object[] { "Confidence Level", "Estimated Cost", "Total Labor Hours" }, Row(detail, 0));
                // 20 rows are expected, the header plus 19 confidence levels. Row 10 must be the
                // 50 % level, and its cost must equal the MC 50% value (antenna[8]) read from the
                // Cost Objects sheet.
                Assert.Equal(20, detail.GetLength(0));
                Assert.Equal(new object[] { 50.0, antenna[8] }, Row(detail, 10).Take(2));
            }
        }

        [Fact]
        public void FavoriteReportSumsTheCostOfTheRowsCostObjectByActivity()
        {
            string file = MakeProject();
            using (var host = new ExcelAddInHost(typeof(ThisAddIn)))
            {
                Workbook wb = host.NewWorkbook();
                ITPXLApi api = Open(host, file, "Metric~!~Estimated Cost");
                api.OpenProject(file, false, null, null);
                api.Calculate();
                object[,] sheet = api.GetSheetData("Cost Objects");

                // Row 3 is an Excel row, so it is array row 2, Array. The report therefore covers
                // Array's cost.
                object[,] report = api.GetReport(wb.Name, 3, "Cost by Activity");

                Assert.Equal("", api.GetAPIMessage());
                Assert.Equal(new object[] { "Level", "Name", "Cost Object Type", "Estimated Cost" }, Row(sheet, 0));
                Assert.Equal(new object[] { "Activity", "Labor Hours", "Cost" }, Row(report, 0));
                Assert.Equal(4, report.GetLength(0));
                Assert.Equal(new object[] { "Development", "Production", "Operation and Support" }, Enumerable.Range(1, 3).Select(r => report[r, 0]));
                // The three activity costs must sum to Array's Estimated Cost (sheet[2, 3]) to six
                // decimal places.
                Assert.Equal((double)sheet[2, 3], Enumerable.Range(1, 3).Sum(r => (double)report[r, 2]), 6);

                // A favorite report name that does not exist returns no data check, only the
                // message naming it.
                api.GetReport(wb.Name, 3, "Cost by Month");
                Assert.Equal("No favorite report Cost by Month", api.GetAPIMessage());
            }
        }

        /// <summary>TP2016_2, the middle program's engine, reads the attribute view's columns after the cost object's four.</summary>
        [Fact]
        public void FindingsHoldEveryAttributeOfTheCostObjects()
        {
            string file = MakeProject();
            TP.Application app = new TP.Application();
            TP.Project p = app.OpenProject(file, Type.Missing, Type.Missing);
            // CostObjects[2] is Antenna, so both attributes are added to it.
            p.CostObjects[2].Attributes.New("Contract Type", "Text", "");
            p.CostObjects[2].Attributes.New("Vendor", "Text", "");
            TP.GridOptions options = app.NewGridOptions("CProjectElementAttributeDataEngine");
            options.SetFeatureValue("ProjectToken", p.Id);
            options.SetFeatureList("ColumnInfo", "Contract Type;Vendor");
            // Tuples {2, 0} and {2, 1} follow the ColumnInfo order, giving Antenna the Contract
            // Type FFP and the Vendor Acme.
            app.GetDataSet(options).SetGrid(0, options, new object[,] { { 2, 0, "FFP" }, { 2, 1, "Acme" } });
            p.Export("Radar", Dir);

            global::TrueViewerDomain.ExcelData findings = new TrueViewerLib.TP2016_2().GenerateFindingsFile(
                new List<global::TrueViewerDomain.DirFileElement> { new global::TrueViewerDomain.DirFileElement { Path = Dir, FileName = "Radar", Extension = ".tpprj" } });

            // The headers come from row 0 up to ColCnt, and the attribute columns are the last
            // two, each with its type in parentheses.
            List<object> headers = Enumerable.Range(0, findings.ColCnt).Select(c => findings.Data[0, c]).ToList();
            Assert.Equal(new object[] { "Contract Type (Text)", "Vendor (Text)" }, headers.Skip(headers.Count - 2));
            // Findings row 3 is Antenna (header, Radar, Array, Antenna), and column 2 holds the
            // cost object's name.
            Assert.Equal(new object[] { "Antenna", "FFP", "Acme" }, new[] { findings.Data[3, 2], findings.Data[3, headers.Count - 2], findings.Data[3, headers.Count - 1] });
        }

        [Fact]
        public void LookupPutsTheChosenEntrysValueIntoTheCalculatorCell()
        {
            string file = MakeProject();
            using (var host = new ExcelAddInHost(typeof(ThisAddIn)))
            {
                Workbook wb = host.NewWorkbook();
                ITPXLApi api = Open(host, file, "Input~!~Weight");
                // Adding the Weight Calculator for hardware components gives the workbook a Weight
                // Calculator sheet.
                api.LaunchCalculatorSelector();
                api.SelectCalculators_SelectForAdd("Hardware Component.Weight.Weight Calculator");
                api.SelectCalculators_Add();
                api.SelectCalculators_OK();
                api.OpenProject(file, false, null, null);
                MainViewModel vm = ((ThisAddIn)host.AddIn).GetMainVM();
                LookupCalcValViewModel shown = null;
                // The handler stands in for the user at the lookup dialog: it keeps the view model
                // for the asserts, chooses Steel and confirms.
                vm.LookupCalcValuesEvent += (s, e) =>
                {
                    shown = e.VM;
                    e.VM.InputSelected("Steel");
                    e.VM.IsCanceled(false);
                };
                ((Worksheet)wb.Worksheets["Weight Calculator"]).Activate();
                // Row 3 of the calculator names Antenna, the cost object the calculator values
                // belong to.
                host.ChangeCells("A3", "Antenna");

                vm.SetIsAPI(true);
                DialogTests.Answer(f => { });
                // The lookup is asked for row 3 at columns 2 and 3. Only column 2, Unit Weight, is
                // filled, with Steel's 7.85, and column 3, Units, stays empty.
                vm.LookupCalcValues(wb.Name, "Weight Calculator", 3, 2);
                vm.LookupCalcValues(wb.Name, "Weight Calculator", 3, 3);

                Assert.Equal("", api.GetAPIMessage());
                Assert.Equal(new object[] { "Name", "Unit Weight", "Units" }, Row(api.GetSheetData("Weight Calculator"), 1));
                Assert.Equal("Unit Weight by Material", shown.LookupName);
                Assert.Equal(new[] { "Aluminum", "Steel", "Titanium" }, shown.Values);
                Assert.Equal("7.85", Convert.ToString(api.GetSheetData("Weight Calculator")[2, 1]));
                Assert.Null(api.GetSheetData("Weight Calculator")[2, 2]);

                // With Units set to 2 in C3, running the calculators gives Weight = 7.85 × 2 =
                // 15.7, which is saved to the file.
                host.ChangeCells("C3", 2.0);
                api.RunCalculators();
                api.SaveProject(false);
                Assert.Equal("", api.GetAPIMessage());
            }
            // A new bridge reads the saved file, and the tuple for row 2, column 0 (Antenna's
            // Weight) must start with 15.7.
            string weight = new TrueViewerLib.TP2016_2().ProcessCommand(TrueViewerLib.JsonTools.GenerateSimpleJsonCmdString("GetInputSubset", file + ";Weight"));
            Assert.Contains("[2,0,15.7", weight);
        }
    }
}
