/*
 * Tests the TrueViewer side of TruePlanning in two ways. One is the TP2016_2 bridge, driven by
 * JSON command strings and cost calls. The other is the view model jobs that write findings and
 * chart workbooks, which are read back with ClosedXML. MakeTruePlanningProject exports a Radar or
 * Rover project whose Antenna weight differs, so heavier projects can be checked to cost more.
 * FindAntennas imports both projects into Vm, searches and checks the hits, and the findings and
 * chart tests depend on that state.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ClosedXML.Excel;
using Newtonsoft.Json.Linq;
using TrueViewerDomain;
using TrueViewerLib;
using TrueViewerViewModels;
using Xunit;
using TP = TruePlanningApi_16_2;

namespace Program.Tests.TrueViewer
{
    /// <summary>
    /// The jobs that run through TruePlanning, on projects made by the TruePlanning stand-in.
    /// </summary>
    [Collection("TrueViewer")]
    public class BridgeJobTests : TrueViewerTestBase
    {
        /// <summary>
        /// A 16.2 project made by the application: the project, an assembly "Array" and under it
        /// a hardware component "Antenna" of the given weight.
        /// </summary>
        string MakeTruePlanningProject(string name, double weight)
        {
            TP.Application app = new TP.Application();
            TP.Project p = app.NewProject(name, null, null, Type.Missing, 0);
            TP.CostObject root = null;
            // The root is the first cost object the project enumerates, because ?? keeps the first
            // value seen.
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

        static string Run(ITPBridge tp, string cmd, string data)
        {
            // Wraps the command name and its data in the JSON string that ProcessCommand takes.
            return tp.ProcessCommand(JsonTools.GenerateSimpleJsonCmdString(cmd, data));
        }

        /// <summary>
        /// The value of the grid tuple at that row and column.
        /// </summary>
        static JToken Cell(string json, int row, int col)
        {
            // The Grid holds [row, column, value] tuples, and Single throws unless exactly one
            // tuple matches.
            return JObject.Parse(json)["Grid"].Single(t => (int)t[0] == row && (int)t[1] == col)[2];
        }

        [Fact]
        public void CommandsReadUpdateCalculateAndSaveAProject()
        {
            string file = MakeTruePlanningProject("Radar", 100);
            ITPBridge tp = new TP2016_2();
            Assert.Equal(string.Empty, Run(tp, "OpenProject", file));
            // RowCnt 3 counts the project, Array and Antenna.
            Assert.Equal(3, (int)JObject.Parse(Run(tp, "GetInputData", file))["RowCnt"]);
            Assert.Contains("Estimated Cost", JObject.Parse(Run(tp, "GetAllMetricHeaders", file))["Headers"].Values<string>());
            Assert.Contains("Weight", JObject.Parse(Run(tp, "GetAllInputHeaders", file))["Headers"].Values<string>());
            Assert.Contains("Unit Cost", JObject.Parse(Run(tp, "CmdGetWorksheetSetData", file))["Headers"].Values<string>());
            // Attribute row 2 is Antenna, and column 2 holds its name.
            Assert.Equal("Antenna", (string)Cell(Run(tp, "CmdGetAttributeData", file), 2, 2));
            Assert.Equal("Success", (string)JObject.Parse(Run(tp, "CalculateProject", file))["Command"]);
            double before = (double)Cell(Run(tp, "GetMetricSubset", file + ";Estimated Cost"), 2, 0);

            // The update is built by hand because it carries a Grid: tuple [2, 0, 250] sets row 2
            // (Antenna) of the one named column, Weight, to 250.
            JObject update = new JObject { ["Command"] = "UpdateProject", ["CmdData"] = file + ";Weight", ["TupleCnt"] = 1, ["Grid"] = JArray.Parse("[[2,0,250]]") };
            Assert.Equal("Success", (string)JObject.Parse(tp.ProcessCommand(update.ToString()))["Command"]);
            Run(tp, "CalculateProject", file);
            // After recalculating, the heavier Antenna must give a higher Estimated Cost than
            // before the update.
            Assert.True((double)Cell(Run(tp, "GetMetricSubset", file + ";Estimated Cost"), 2, 0) > before);
            Assert.Equal("Success", (string)JObject.Parse(Run(tp, "SaveProject", string.Empty))["Command"]);

            // A new bridge reads the saved file, so 250 must have been written to disk and not
            // only held in the open session.
            Assert.Equal(250.0, (double)Cell(Run(new TP2016_2(), "GetInputSubset", file + ";Weight"), 2, 0));
        }

        [Fact]
        public void CostCallsGiveEachProjectsPhasesTotalAndLabour()
        {
            // The two projects differ only in Antenna weight, 100 and 300, and are passed as
            // directory, name and extension.
            List<DirFileElement> projects = new[] { MakeTruePlanningProject("Radar", 100), MakeTruePlanningProject("Rover", 300) }
                .Select(f => new DirFileElement { Path = Dir, FileName = Path.GetFileNameWithoutExtension(f), Extension = ".tpprj" }).ToList();
            ITPBridge tp = new TP2016_2();

            ExcelData phases = tp.GetCostByPhase(projects);
            ExcelData cost = tp.GetProjectEstimatedCost(projects);
            ExcelData labour = tp.GetProjectLaborRequirement(projects);
            ExcelData both = tp.GetProjectECandLR(projects);
            // Phase row 0 holds the headers, and rows 1 and 2 hold the projects in the order
            // given.
            Assert.Equal(new object[] { "Cost", "Development", "Production", "Operation and Support" }, Enumerable.Range(0, 4).Select(c => phases.GetCell(0, c)));
            for (int row = 1; row <= 2; row++)
            {
                Assert.Equal(projects[row - 1].FileName, cost.GetCell(row, 0));
                // Each project's Estimated Cost must equal the sum of its three phase costs to six
                // decimals, and the combined call must repeat both the cost and the labour values.
                Assert.Equal((double)cost.GetCell(row, 1), Enumerable.Range(1, 3).Sum(c => (double)phases.GetCell(row, c)), 6);
                Assert.Equal(cost.GetCell(row, 1), both.GetCell(row, 1));
                Assert.Equal(labour.GetCell(row, 1), both.GetCell(row, 2));
            }
            // Rover, the heavier project, must cost more than Radar.
            Assert.True((double)cost.GetCell(2, 1) > (double)cost.GetCell(1, 1));
        }

        /// <summary>
        /// Imports the two projects, finds the antenna and checks both projects it is found in.
        /// </summary>
        void FindAntennas()
        {
            foreach (string file in new[] { MakeTruePlanningProject("Radar", 100), MakeTruePlanningProject("Rover", 300) })
            {
                // Each import runs as a task, which is awaited before the next one starts.
                Vm.SingleImport(file);
                Gui.WaitForTask();
            }
            foreach (ProjectSelectionListItemViewModel item in Vm.SearchForFiles("antenna"))
            {
                item.IsChecked = true;
            }
        }

        [Fact]
        public void FindingsFileHoldsEveryRowOfTheCheckedProjects()
        {
            FindAntennas();
            string findings = Path.Combine(Dir, "findings.xlsx");
            // With false, every row of the checked projects is written: three rows each for Radar
            // and Rover.
            Vm.BuildFindingsFile(findings, false);
            Gui.WaitForTask();
            Assert.Equal("File: " + findings + " created", Gui.CompleteMsg);

            using (XLWorkbook wb = new XLWorkbook(findings))
            {
                IXLWorksheet ws = wb.Worksheet(1);
                List<string> headers = ws.Row(1).CellsUsed().Select(c => c.GetString()).ToList();
                // Column index 4, Excel column 5, holds the file each row came from.
                Assert.Equal("Source File", headers[4]);
                Assert.Contains("Estimated Cost (Number;;Metric)", headers);
                Assert.Equal(new[] { "Radar.tpprj", "Radar.tpprj", "Radar.tpprj", "Rover.tpprj", "Rover.tpprj", "Rover.tpprj" },
                    Enumerable.Range(2, 6).Select(r => ws.Cell(r, 5).GetString()));
            }
        }

        [Fact]
        public void FindingsOfASearchHoldOnlyTheFoundCostObjects()
        {
            FindAntennas();
            string findings = Path.Combine(Dir, "findings.xlsx");
            // With true, only the cost objects the search found are written.
            Vm.BuildFindingsFile(findings, true);
            Gui.WaitForTask();
            Assert.Equal("File: " + findings + " created", Gui.CompleteMsg);

            using (XLWorkbook wb = new XLWorkbook(findings))
            {
                IXLWorksheet ws = wb.Worksheet(1);
                Assert.Equal(new[] { "Level", "Row (Number;;Input)", "Name", "Definition Name", "Source File" }, Enumerable.Range(1, 5).Select(c => ws.Cell(1, c).GetString()));
                // Row 2 is checked at columns 1, 3 and 4, skipping the Row column.
                Assert.Equal(new[] { "2", "Antenna", "Hardware Component" }, Enumerable.Range(1, 4).Where(c => c != 2).Select(c => ws.Cell(2, c).GetString()));
                Assert.Equal(new[] { "Antenna", "Antenna" }, Enumerable.Range(2, 2).Select(r => ws.Cell(r, 3).GetString()));
                Assert.Equal(new[] { "Radar.tpprj", "Rover.tpprj" }, Enumerable.Range(2, 2).Select(r => ws.Cell(r, 5).GetString()));
                // The header plus one Antenna row per project ends the sheet at row 3.
                Assert.Equal(3, ws.LastRowUsed().RowNumber());
            }
        }

        [Fact]
        public void FindingsFromATemplateHoldOnlyItsColumns()
        {
            FindAntennas();
            string template = Path.Combine(Dir, "template.xlsx");
            using (XLWorkbook wb = new XLWorkbook())
            {
                IXLWorksheet ws = wb.AddWorksheet("Findings");
                // The template's headers choose the columns. Row and Definition Name are written
                // without a type suffix.
                string[] headers = { "Level", "Row", "Name", "Definition Name", "Weight (Number;;Input)", "Estimated Cost (Number;;Metric)" };
                for (int c = 0; c < headers.Length; c++)
                {
                    ws.Cell(1, c + 1).Value = headers[c];
                }
                wb.SaveAs(template);
            }
            string findings = Path.Combine(Dir, "findings.xlsx");
            Vm.BuildFindingsFileFromTemplate(template, findings, false);
            Gui.WaitForTask();

            using (XLWorkbook wb = new XLWorkbook(findings))
            {
                IXLWorksheet ws = wb.Worksheet(1);
                // The output carries the suffixed name Row (Number;;Input) and the header Cost
                // Object Name in place of the template's Row and Definition Name.
                Assert.Equal(new[] { "Level", "Row (Number;;Input)", "Name", "Cost Object Name", "Weight (Number;;Input)", "Estimated Cost (Number;;Metric)" },
                    ws.Row(1).CellsUsed().Select(c => c.GetString()));
                Assert.Equal(new[] { "0", "1", "2", "0", "1", "2" }, Enumerable.Range(2, 6).Select(r => ws.Cell(r, 1).GetString()));
                Assert.Equal(new[] { "Radar", "Array", "Antenna", "Rover", "Array", "Antenna" }, Enumerable.Range(2, 6).Select(r => ws.Cell(r, 3).GetString()));
                // Excel rows 4 and 7 are the two Antennas (rows 2 to 4 are Radar's, 5 to 7
                // Rover's), with weights 100 and 300.
                Assert.Equal(new[] { 100.0, 300.0 }, new[] { ws.Cell(4, 5).GetDouble(), ws.Cell(7, 5).GetDouble() });
                Assert.Equal(7, ws.LastRowUsed().RowNumber());
            }
        }

        [Fact]
        public void PhaseChartWorkbookHoldsCostAndLabourOfTheCheckedProjects()
        {
            FindAntennas();
            string chart = Path.Combine(Dir, "chart.xlsx");
            // Excel's folder is found only through COM, so opening the workbook in Excel fails here.
            Assert.ThrowsAny<Exception>(() => Vm.CreatePhaseChart(chart));

            using (XLWorkbook wb = new XLWorkbook(chart))
            {
                // The workbook is written before the opening step throws, so its sheets can still
                // be read.
                IXLWorksheet cost = wb.Worksheet("Cost by Project");
                Assert.Equal(new[] { "Project Name", "Estimated Cost" }, cost.Row(1).CellsUsed().Select(c => c.GetString()));
                Assert.Equal(new[] { "Radar", "Rover" }, new[] { cost.Cell(2, 1).GetString(), cost.Cell(3, 1).GetString() });
                Assert.True(cost.Cell(3, 2).GetDouble() > cost.Cell(2, 2).GetDouble());
                Assert.Equal("Labor Requirment", wb.Worksheet("Labor Requirement by Project").Cell(1, 2).GetString());
            }
        }
    }
}
