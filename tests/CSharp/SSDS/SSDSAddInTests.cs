/*
 * Runs the SSDS add-in's ribbon jobs in an ExcelAddInHost, on workbooks that the SsdsJobs helpers
 * build in a temporary folder for each test. The tests then parse the saved .tpprj as XML and
 * check its cost objects. Click starts a button through SsdsJobs.AnsweringDialogs with the mapping
 * file and an output path, and returns the dialog texts in order. CostObject, Input and Children
 * are lookups into that XML. Further tests call DataEngine directly for indenture levels, or check
 * the error dialogs for a sheet that is not SSDS and for a bad mapping tab.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Microsoft.Office.Interop.Excel;
using Microsoft.Office.Tools.Excel;
using SSDSAddIn;
using SSDSExample;
using Xunit;

namespace Program.Tests.SSDS
{
    // The SSDS add-in's jobs, loaded into Excel's stand-in and started from its ribbon buttons, on
    // workbooks the tests make; dialogs are answered as a user would (SsdsJobs.AnsweringDialogs).
    // Each job makes TruePlanning from its CLSID, which Mono cannot pass; the tests go on behind
    // that line (SsdsJobs.MakeProject) and read the .tpprj the job saves.
    [Collection("TruePlanning registry")]
    public class SSDSAddInTests : IDisposable
    {
        /// <summary>
        /// xUnit makes a new instance for each test, so each test gets its own host and workbooks.
        /// </summary>
        private readonly ExcelAddInHost host = new ExcelAddInHost(typeof(ThisAddIn));
        /// <summary>
        /// A GUID folder keeps runs apart; Dispose removes it with everything in it.
        /// </summary>
        private readonly string dir = Path.Combine(Path.GetTempPath(), "ssds-" + Guid.NewGuid().ToString("N"));

        public SSDSAddInTests()
        {
            Directory.CreateDirectory(dir);
        }

        public void Dispose()
        {
            host.Dispose();
            Directory.Delete(dir, true);
        }

        /// <summary>
        /// mapping is the file given to the mapping-rule dialog, null for jobs that ask for none;
        /// the output is always Out.tpprj in the test folder.
        /// </summary>
        private List<string> Click(string button, string mapping = null)
        {
            return SsdsJobs.AnsweringDialogs(() => host.ClickButton(button), mapping, Path.Combine(dir, "Out.tpprj"));
        }

        private static XElement CostObject(XElement root, string name)
        {
            // Single throws when no cost object, or more than one, has that name, so the names a
            // test looks up must be unique in the project.
            return root.Descendants("CostObject").Single(c => (string)c.Element("Name") == name);
        }

        private static string Input(XElement co, string name, string attribute = "Value")
        {
            // Reads one attribute of the Input called name: Value by default, or others such as
            // UncertaintyMethod, Pessimistic or Note. A missing attribute gives null, while a
            // missing input throws.
            return (string)co.Elements("Input").Single(i => (string)i.Attribute("Name") == name).Attribute(attribute);
        }

        private static string[] Children(XElement co)
        {
            // Only direct children, in document order, each as "DefinitionName: Name", for example
            // "Assembly: 1 Radar".
            return co.Elements("CostObject").Select(c => (string)c.Element("DefinitionName") + ": " + (string)c.Element("Name")).ToArray();
        }

        [Fact]
        public void HardwareProjectHoldsTheSheetsUnitsWithInputsCalculatorUncertaintyPropertiesAndNotes()
        {
            string mapping = SsdsJobs.MakeMappingFile(host, Path.Combine(dir, "Mapping.xlsx"));
            Workbook book = SsdsJobs.MakeHardwareWorkbook(host, Path.Combine(dir, "Radar.xlsx"));

            // The dialogs must come in this order: the mapping-file prompt, the indenture levels,
            // create/overwrite, and the platform error where the job stops making TruePlanning.
            List<string> dialogs = Click("btnCreateProject", mapping);

            Assert.Equal(4, dialogs.Count);
            Assert.StartsWith("Please select the mapping rule file.", dialogs[0]);
            Assert.Contains("Indenture Levels", dialogs[1]);
            Assert.StartsWith("TruePlanner File Create/Overwrite", dialogs[2]);
            Assert.Contains("Operation is not supported on this platform", dialogs[3]);
            // The job must leave a sheet called Mapping Rule whose first custom property is the
            // mapping-rule marker.
            Worksheet rule = book.Worksheets["Mapping Rule"];
            Assert.Equal(Constants.CUSTOMPROPERTY_MAPPINGRULE, rule.CustomProperties[1].Name);

            string file = Path.Combine(dir, "Radar.tpprj");
            // The hardware job is carried on from that point (false here, where the software test
            // passes true), and it must open no dialogs.
            Assert.Empty(SsdsJobs.AnsweringDialogs(() => SsdsJobs.MakeProject(host, false, file), null, null));
            XElement root = XElement.Parse(SsdsJobs.ProjectXml(file));

            // Project properties in document order; the last one shows that a multi-line cell
            // keeps its CRLF.
            Assert.Equal(new[] { "J. Smith", "1.2", "Radar subsystem", "2024-05-01\r\nVersion 3" }, root.Elements("Property").Select(p => (string)p.Attribute("Value")));
            // Units nest by WBS number: 1.1 and 1.2 under 1, and 1.2.1 under 1.2, all below the
            // root Assembly.
            Assert.Equal(new[] { "Assembly: 1 Radar" }, Children(CostObject(root, "Assembly")));
            Assert.Equal(new[] { "Hardware Component: 1.1 Antenna", "Assembly: 1.2 Receiver" }, Children(CostObject(root, "1 Radar")));
            Assert.Equal(new[] { "Hardware Component: 1.2.1 Receiver board" }, Children(CostObject(root, "1.2 Receiver")));

            XElement antenna = CostObject(root, "1.1 Antenna");
            Assert.Equal("12.5", Input(antenna, "Weight of Structure"));
            Assert.Equal("2", Input(antenna, "Quantity Per Next Higher Level"));
            Assert.Equal("3", Input(antenna, "Number of Additional Prototypes"));
            Assert.Equal("6", Input(antenna, "Number of Additional Production Units"));
            Assert.Equal("70", Input(antenna, "Percent of Design Repeat for Electronics"));
            Assert.Equal("40", Input(antenna, "Percent of New Structure"));
            Assert.Equal("1.1", Input(antenna, "Material Index for Development Manufacturing"));
            XElement equipCalc = antenna.Descendants("Calculator").Single(c => (string)c.Attribute("Name") == "EquipCalc");
            // The EquipCalc calculator's inputs, in element order, end with the same 12.5 as the
            // structure weight.
            Assert.Equal(new[] { "Airborne", "Antenna", "Mechanical", "12.5" }, equipCalc.Elements().Select(i => (string)i.Attribute("Value")));
            Assert.Equal("Percent", Input(antenna, "Weight of Electronics", "UncertaintyMethod"));
            Assert.Equal("10", Input(antenna, "Weight of Structure", "Pessimistic"));
            Assert.Equal("Dish\nHard to build\nRange test", (string)antenna.Element("Notes"));
            Assert.Equal("Two spares", Input(antenna, "Number of Additional Prototypes", "Note"));

            XElement board = CostObject(root, "1.2.1 Receiver board");
            // The board gets its own pessimistic value and its own equipment type from the
            // mapping.
            Assert.Equal("5", Input(board, "Weight of Structure", "Pessimistic"));
            Assert.Equal("Electronic", (string)board.Descendants("CalculatorInput").Single(i => (string)i.Attribute("Name") == "Equipment Type").Attribute("Value"));
            // The receiver (an assembly, no MGA) takes no calculator and no uncertainty.
            Assert.Empty(CostObject(root, "1.2 Receiver").Elements("Input").Where(i => i.Attribute("Pessimistic") != null || i.Element("Calculator") != null));
        }

        [Fact]
        public void SoftwareProjectHoldsEverySoftwareSheetWithSizesLanguagesAndNotes()
        {
            SsdsJobs.MakeSoftwareWorkbook(host, Path.Combine(dir, "Software.xlsx"));

            // No mapping file is passed, as the software job asks for none.
            List<string> dialogs = Click("btnCreateProjectSoftware");

            // The Notes sheet only brings a message: the job goes on through create/overwrite to
            // the platform error.
            Assert.Equal(3, dialogs.Count);
            Assert.Contains("The sheet [Notes] is not a valid SSDS data sheet for Software.", dialogs[0]);
            Assert.StartsWith("TruePlanner File Create/Overwrite", dialogs[1]);
            Assert.Contains("Operation is not supported on this platform", dialogs[2]);

            string file = Path.Combine(dir, "Software.tpprj");
            // Here the dialogs of the continued job are not checked.
            SsdsJobs.AnsweringDialogs(() => SsdsJobs.MakeProject(host, true, file), null, null);
            XElement root = XElement.Parse(SsdsJobs.ProjectXml(file));

            Assert.Equal(new[] { "Assembly: Flight SW", "Assembly: Ground SW" }, Children(CostObject(root, "Assembly")));
            XElement flight = CostObject(root, "Flight SW");
            Assert.Equal(new[] { "Software Component: Guidance" }, Children(flight));
            // Each LF is turned into CRLF before the comparison, so notes stored with LF line ends
            // match the expected CRLF text.
            Assert.Contains("Preparer: A. Jones\r\nSecure Phone: 555-0111\r\nEmail: jones@acme.example\r\nCompany: Acme", ((string)flight.Element("Notes")).Replace("\n", "\r\n"));
            Assert.Contains("Preparer: B. Brown", (string)CostObject(root, "Ground SW").Element("Notes"));

            XElement guidance = CostObject(root, "Guidance");
            Assert.Equal("1.1", Input(guidance, "Contractor WBS Number"));
            Assert.Equal("800", Input(guidance, "New Size"));
            Assert.Equal("500", Input(guidance, "Adapted Size"));
            Assert.Equal("100", Input(guidance, "Deleted Size"));
            Assert.Equal("Both", Input(guidance, "Development Service Options"));
            Assert.Equal("25", Input(guidance, "Percent Development Outsourced"));
            Assert.Equal("Beta Corp", Input(guidance, "Percent Development Outsourced", "Note"));
            Assert.Equal("Reused from Lot 1", (string)guidance.Element("Notes"));
            // The first CalculatorInput of the Language calculator of the named cost object.
            Func<string, string> language = name => (string)CostObject(root, name).Descendants("Calculator")
                .Single(c => (string)c.Attribute("Name") == "Language").Element("CalculatorInput").Attribute("Value");
            Assert.Equal("C++", language("Guidance"));
            Assert.Equal("Java", language("Telemetry"));   // "Ada and Java": the known language of the words
        }

        [Fact]
        public void IndentureLevelsPutDeeperUnitsOnTheLowestLevelAndHoldersAboveIt()
        {
            System.Data.DataTable table = new System.Data.DataTable();
            table.Columns.Add(Constants.XL_WBS);
            foreach (string wbs in new[] { "2", "2.1", "2.2", "2.2.1", "2.2.1.1", "3" })
                table.Rows.Add(wbs);
            DataEngine engine = new DataEngine();
            // The first row's indent is the base that deeper WBS numbers are measured from.
            int start = engine.GetIndentLevel(table.Rows[0]);

            Func<int, string[]> place = levels => table.Rows.Cast<DataRow>().Select(r => engine.GetCostObjectInfo(table, r, 3, start, levels, "Hardware Component", "Folder"))
                .Select(i => i.Indent + " " + i.CostObjectType).ToArray();

            Assert.Equal(new[] { "3 Folder", "4 Hardware Component", "4 Folder", "5 Hardware Component", "5 Hardware Component", "3 Hardware Component" }, place(3));
            // With 2 levels, every unit below the first level lands on indent 4 as a component, so
            // 2.2 is no longer a folder.
            Assert.Equal(new[] { "3 Folder", "4 Hardware Component", "4 Hardware Component", "4 Hardware Component", "4 Hardware Component", "3 Hardware Component" }, place(2));
        }

        [Fact]
        public void AboutShowsTheAddInsTitleAndVersion()
        {
            string about = Assert.Single(Click("btnAbout"));
            Assert.StartsWith("About", about);
            Assert.Contains(Constants.ADDIN_TITLE, about);
            Assert.Contains("Version " + typeof(ThisAddIn).Assembly.GetName().Version, about);
        }

        [Fact]
        public void JobsStopAtASheetThatIsNotSsds()
        {
            // A new workbook whose only named sheet is Notes; each job shows one error, written as
            // title, message and button, and stops.
            host.NewWorkbook().ActiveSheet.Name = "Notes";

            Assert.Equal(new[] { "SSDS to TruePlanner Add-In: ERROR!\nThe active sheet [Notes] is not a valid SSDS data sheet for Hardware!\nOK" }, Click("btnCreateProject"));
            Assert.Equal(new[] { "SSDS to TruePlanner Add-In: ERROR!\nThe sheet [Notes] is not a valid SSDS data sheet for Software.\nOK" }, Click("btnCreateProjectSoftware"));
        }

        [Fact]
        public void HardwareJobStopsAtABadMappingTable()
        {
            Workbook book = SsdsJobs.MakeHardwareWorkbook(host, Path.Combine(dir, "Radar.xlsx"));
            // The mapping tab is added after the data sheet and marked with the custom property;
            // the data sheet is activated again so the job starts from it.
            Worksheet rule = book.Worksheets.Add(After: book.ActiveSheet);
            rule.Name = "Rule";
            rule.CustomProperties.Add(Constants.CUSTOMPROPERTY_MAPPINGRULE, null);
            book.Worksheets["Radar"].Activate();

            rule.Cells[1, 1].Value2 = "WBS";
            // No row with both a function and an equipment type.
            rule.Cells[2, 1].Value2 = "1.1";
            // Row 2 has a value in column 4 but none in column 5, so no row of the tab counts as
            // valid.
            rule.Cells[2, 4].Value2 = "Antenna";
            List<string> dialogs = Click("btnCreateProject");
            Assert.Contains("The mapping tab \"Rule\" has no valid data!", Assert.Single(dialogs));

            // Two rows for one WBS number once unpadded.
            rule.Cells[2, 5].Value2 = "Mechanical";
            // The apostrophe makes Excel keep "01.1" as text with its leading zero; unpadded, it
            // equals row 2's 1.1, so the table is refused.
            rule.Cells[3, 1].Value2 = "'01.1";
            rule.Cells[3, 4].Value2 = "Antenna";
            rule.Cells[3, 5].Value2 = "Electronic";
            dialogs = Click("btnCreateProject");
            Assert.StartsWith("SSDS to TruePlanner Add-In: ValidMappingTable Error!", Assert.Single(dialogs));
        }
    }
}
