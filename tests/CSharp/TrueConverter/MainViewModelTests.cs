/*
 * Runs MainViewModel's commands directly, with the constructor's handlers taking the window's
 * place. They record every message and cursor change, and they answer the two file dialogs from
 * queues that each test fills before it calls a command. A queue that is empty leaves the view
 * model's property as the event found it, which is how a test answers "cancel". TestEngine keeps
 * the status texts so that a test can check them. Tests in the "TrueConverter" collection run one
 * at a time, and xUnit builds a new instance with fresh lists and queues for each test.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ClosedXML.Excel;
using CalmeBexApiBL;
using TrueConverter.ViewModels;
using Xunit;

namespace Program.Tests.TrueConverter
{
    /// <summary>
    /// MainViewModel's commands as the ribbon buttons run them, with the window's dialogs answered
    /// by the test through the view model's events and a test IGuiEngine.
    /// </summary>
    [Collection("TrueConverter")]
    public class MainViewModelTests
    {
        /// <summary>
        /// IGuiEngine that answers without any user. It adds each status text to Status, picks the
        /// first workbook name it is offered (an empty list would throw), and hands the unique-id
        /// tuple back as it came, so no id is changed.
        /// </summary>
        private class TestEngine : IGuiEngine
        {
            public readonly List<string> Status = new List<string>();
            public event EventHandler<IGuiEngine_SetStatus> SetStatusEvent;
            public void SetStatus(string inMsg) { Status.Add(inMsg); }
            public string GetSelectedWbsName(List<string> names) { return names[0]; }
            public Tuple<object[,], int, int> GetUpdatedUniqueIds(Tuple<object[,], int, int> inT) { return inT; }
            public void DisplayMsg(string msg) { }
        }

        /// <summary>
        /// Passed to the view model, so the status texts that the commands send end up in
        /// engine.Status.
        /// </summary>
        private readonly TestEngine engine = new TestEngine();
        private readonly MainViewModel mv;
        private readonly List<string> messages = new List<string>();
        private readonly List<string> cursors = new List<string>();
        /// <summary>
        /// Answers for the project dialog and the output-workbook dialog, taken one per ask in the
        /// order they were queued.
        /// </summary>
        private readonly Queue<string> tpFiles = new Queue<string>();
        private readonly Queue<string> outputFiles = new Queue<string>();
        /// <summary>
        /// Counts every raise of the output dialog, answered or not, so a test can see how many
        /// times a command asked.
        /// </summary>
        private int outputAsked;

        public MainViewModelTests()
        {
            mv = new MainViewModel(engine);
            mv.DisplayMessageEvent += (s, e) => messages.Add(e.Msg);
            mv.SetCursorEvent += (s, e) => cursors.Add(e.CursorType);
            // Without a queued project, TargetTPFile is not set, and the command sees a cancelled
            // dialog.
            mv.GetTargetTPFileEvent += (s, e) => { if (tpFiles.Count > 0) mv.TargetTPFile = tpFiles.Dequeue(); };
            mv.GetOutputExcelFileEvent += (s, e) => { outputAsked++; if (outputFiles.Count > 0) mv.OutputExcelFile = outputFiles.Dequeue(); };
        }

        /// <summary>
        /// The ACEIT, ProPricer, resource-loaded and add-attribute commands start no job when the
        /// project dialog is cancelled, and the three that write files ask again while the chosen
        /// workbook exists and stop when that dialog is cancelled.
        /// </summary>
        [Fact]
        public void BackgroundCommandsStartNoJobWithoutAProjectOrANewWorkbook()
        {
            // The key is used only to pick out AddAttribute, which writes no workbook and so skips
            // the second half of the loop.
            var commands = new Dictionary<string, Action>
            {
                { "ACEIT", mv.GenerateAcitImportFile }, { "ProPricer", mv.GenerateProPricerImportFile },
                { "ResourceLoaded", mv.GenerateResourceLoadedReport }, { "AddAttribute", mv.AddAttribute },
            };
            string dir = ConverterEngineTests.TempDir();
            string existing = Path.Combine(dir, "existing.xlsx");
            // The file only has to exist, so it is left empty; choosing it must be refused as not
            // new.
            File.WriteAllText(existing, "");
            foreach (var command in commands)
            {
                // Reset for each command, because every check below counts asks for one command
                // alone.
                outputAsked = 0;
                // Nothing is queued yet, so the project dialog is cancelled and the output dialog
                // must never be raised.
                command.Value();
                Assert.Equal(0, outputAsked);
                if (command.Key == "AddAttribute") continue;

                // Trace: the project is accepted, the output dialog gets existing.xlsx and the
                // command refuses it with the message, then it asks a second time, finds the queue
                // empty and stops, which gives 2 asks.
                tpFiles.Enqueue(Path.Combine(dir, "Radar.tpprj"));
                outputFiles.Enqueue(existing);
                command.Value();
                Assert.Equal(2, outputAsked);
                Assert.Equal("Only new Excel files can be created for now. Please select a new Excel file.", messages[messages.Count - 1]);
            }
            // One refusal message from each of the three file-writing commands, and none from
            // AddAttribute.
            Assert.Equal(3, messages.Count);
            // No job started, so the wait cursor was never set.
            Assert.Empty(cursors);
            Assert.Contains("Getting Excel file for results", engine.Status);
        }

        [Fact]
        public void SECoreEvmWritesOneCostObjectRowPerClinWithItsContractType()
        {
            string dir = ConverterEngineTests.TempDir();
            string outDir = ConverterEngineTests.TempDir();
            // The handler builds the funds-report workbook when the command asks for it, so the
            // file exists only once it is needed.
            mv.GetTargetExcelFileEvent += (s, e) => mv.TargetExcelFile = ConverterEngineTests.MakeFundsReport(dir, "CONTRACT FUNDS STATUS REPORT");
            outputFiles.Enqueue(Path.Combine(outDir, "Findings.xlsx"));

            mv.ProcessSECoreEvM();

            Assert.Equal(new[] { "Report complete" }, messages);
            Assert.Equal(new[] { "Wait", "Arrow" }, cursors);
            // The command writes "Findings_" plus a suffix rather than the chosen name itself;
            // Single fails if there is no such file or more than one.
            using (var wb = new XLWorkbook(Directory.GetFiles(outDir, "Findings_*.xlsx").Single()))
            {
                IXLWorksheet ws = wb.Worksheet("Cost Objects");
                Assert.Equal("Contract Type (Text;;Attribute)", ws.Cell(1, 10).GetString());
                // Columns 1 to 4 and 7 to 11 of the first cost-object row; the last of them is the
                // source workbook's name.
                Assert.Equal(new[] { "0001 Design", "Software Component", "N00019-17-C-0001", "FY2017 RDT&E", "1319", "5000", "8000", "CPFF", "cfsr.xlsx" },
                    new[] { 1, 2, 3, 4, 7, 8, 9, 10, 11 }.Select(c => ws.Cell(2, c).GetString()));
                Assert.Equal("FFP", ws.Cell(3, 10).GetString());
                // An empty row 4 shows that no third cost-object row was written.
                Assert.True(ws.Cell(4, 1).IsEmpty());
            }
        }

        [Fact]
        public void ExportToExcelStopsWhenEitherWorkbookIsNotChosen()
        {
            // The handler sets no workbook, so the command stops before it asks for the output
            // file, but it still sets the wait cursor and puts the arrow back.
            mv.GetTargetExcelFileEvent += (s, e) => { };
            mv.ProcessSRRData(TPBridgeIds.TP2014SR2Name);
            Assert.Equal(0, outputAsked);
            Assert.Equal(new[] { "Wait", "Arrow" }, cursors);

            cursors.Clear();
            // Handlers add up across the test, so the empty one above still runs first and this
            // one, run after it, sets the name.
            mv.GetTargetExcelFileEvent += (s, e) => mv.TargetExcelFile = "SRR.xlsx";
            // Cleared because the output queue is empty, so the dialog leaves no file and the
            // command stops after one ask.
            mv.OutputExcelFile = string.Empty;
            mv.ProcessSRRData(TPBridgeIds.TP2014SR2Name);
            Assert.Equal(1, outputAsked);
            Assert.Equal(new[] { "Wait", "Arrow" }, cursors);
            // A cancelled dialog shows no message.
            Assert.Empty(messages);
        }

        [Fact]
        public void ExportToExcelShowsAFailureAndPutsTheArrowBack()
        {
            string dir = ConverterEngineTests.TempDir();
            string srr = Path.Combine(dir, "SRR.xlsx");
            // Plain text under an .xlsx name, so reading the workbook fails inside the job.
            File.WriteAllText(srr, "not a workbook");
            mv.GetTargetExcelFileEvent += (s, e) => mv.TargetExcelFile = srr;
            outputFiles.Enqueue(Path.Combine(dir, "Summary.xlsx"));

            mv.ProcessSRRData(TPBridgeIds.TP2016SR2Name);

            // The failure is the only message; the cursor still goes from wait back to arrow.
            Assert.Single(messages);
            Assert.Equal(new[] { "Wait", "Arrow" }, cursors);
        }

        /// <summary>
        /// Closing the project dialog (its Close button clears the view model's project) makes no
        /// report.
        /// </summary>
        [Fact]
        public void SpaceMissionReportIsNotMadeWhenTheProjectDialogIsClosed()
        {
            string dir = ConverterEngineTests.TempDir();
            outputFiles.Enqueue(Path.Combine(dir, "SM.xlsx"));
            int asked = 0;
            // e.myMV is the view model itself, so clearing SelectedProject there is what the
            // command sees when the dialog returns.
            mv.SelectProjectEvent += (s, e) => { asked++; e.myMV.SelectedProject = null; };

            mv.ProduceSpaceMissionReport();

            Assert.Equal(1, asked);
            Assert.Empty(messages);
            // The queued SM.xlsx was never written.
            Assert.Empty(Directory.GetFiles(dir));
            // Only the arrow cursor is set, so the wait cursor never came up.
            Assert.Equal(new[] { "Arrow" }, cursors);
        }
    }
}
