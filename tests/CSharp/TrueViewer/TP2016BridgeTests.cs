/*
 * Exercises TP2016_2 through its JSON command interface, and ExcelData's grid operations, without
 * any project open. Run wraps a command name and its data in the JSON form ProcessCommand takes,
 * then parses the reply; the reply's Command field reads Error when a command is refused. The grid
 * test builds a findings table step by step, and each assertion checks the grid the previous step
 * left.
 */
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;
using TrueViewerDomain;
using TrueViewerLib;
using Xunit;

namespace Program.Tests.TrueViewer
{
    [Collection("TrueViewer")]
    public class TP2016BridgeTests : TrueViewerTestBase
    {
        static JObject Run(ITPBridge tp, string cmd, string data)
        {
            return JObject.Parse(tp.ProcessCommand(JsonTools.GenerateSimpleJsonCmdString(cmd, data)));
        }

        [Fact]
        public void CommandsNeedAKnownNameAndUpdatesAndSavesAnOpenProject()
        {
            ITPBridge tp = new TP2016_2();
            JObject unknown = Run(tp, "Explode", "x");
            Assert.Equal("Error", (string)unknown["Command"]);
            Assert.Contains("Invalid or no command supplied", (string)unknown["CmdData"]);

            // UpdateProject also takes TupleCnt and Grid fields, so this command is written out by
            // hand; it is still refused because no project is open.
            JObject update = JObject.Parse(tp.ProcessCommand("{\"Command\":\"UpdateProject\",\"CmdData\":\"p.tpprj;Weight\",\"TupleCnt\":1,\"Grid\":[[0,0,5]]}"));
            Assert.Equal("Error", (string)update["Command"]);
            Assert.Contains("Project Not open", (string)update["CmdData"]);
            Assert.Contains("Save Project called when project not open", (string)Run(tp, "SaveProject", "")["CmdData"]);
        }

        [Fact]
        public void FindingsGridsMergeByHeaderAndKeepChosenRowsAndColumns()
        {
            ExcelData first = Grid(new object[,] { { "Level", "Name", "Weight" }, { 1, "Radar", 10 }, { 2, "Antenna", 4 } });
            ExcelData metrics = Grid(new object[,] { { "Level", "Name", "Cost" }, { 1, "Radar", 100.0 }, { 2, "Antenna", 40.0 } });
            // Appends metrics from column 2 on, so only Cost joins. AddColumn(1) then inserts an
            // empty column with a null header at position 1.
            first.AppendEData(metrics, 2);
            first.AddColumn(1);
            Assert.Equal(new object[] { "Level", null, "Name", "Weight", "Cost" }, Row(first, 0));

            ExcelData findings = new ExcelData();
            // Merging into an empty grid takes the first grid as it is.
            findings.MergeTwoGrids(first);
            // Columns are matched by header: Cost lands under the existing Cost, Speed is new and
            // goes last, and the Rover row gets null wherever it has no value.
            findings.MergeTwoGrids(Grid(new object[,] { { "Level", "Name", "Speed", "Cost" }, { 1, "Rover", 7, 30.0 } }));
            Assert.Equal(new object[] { "Level", null, "Name", "Weight", "Cost", "Speed" }, Row(findings, 0));
            Assert.Equal(new object[] { 1, null, "Rover", null, 30.0, 7 }, Row(findings, 3));

            // The kept rows stay in grid order, header first, whatever order the list gives.
            findings.PruneRows(new List<int> { 3, 0 });
            // Only columns 2 and 4, Name and Cost, remain.
            findings.RemoveUnusedColumns(new List<int> { 2, 4 });
            Assert.Equal(new object[,] { { "Name", "Cost" }, { "Rover", 30.0 } }, findings.Data);
        }

        static ExcelData Grid(object[,] data)
        {
            return new ExcelData { Data = data };
        }

        static object[] Row(ExcelData ed, int row)
        {
            return Enumerable.Range(0, ed.ColCnt).Select(c => ed.Data[row, c]).ToArray();
        }
    }
}
