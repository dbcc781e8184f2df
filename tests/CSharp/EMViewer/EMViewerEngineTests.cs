/*
 * Drives EMViewer's TPProject engine end to end on a project the tests write into a fresh
 * temporary folder: a PBS saved as a .tpmap and loaded back, plus a WBS read from CSV or from a
 * workbook. TPProject.Instance is one shared object, so each test refills it through OpenProject
 * or OpenThroughBridge before using it. The xUnit collection keeps these tests from running in
 * parallel. Tests record drops of cost objects, activities and resources onto WBS elements, then
 * check roll-ups, exports, round trips across .tpmap versions and the trees built from
 * TruePlanning project files. CloseBridge removes the bridge state again, because the map-only
 * tests need it absent.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using EMViewerLib.BL;
using EMViewerLib.Domain;
using LaunchPadUtility;
using Xunit;

namespace Program.Tests.EMViewer
{
    /// <summary>
    /// EMViewer's engine (TPProject.Instance) on a small project the tests write: a system folder
    /// with two cost objects of one kind, each with a "Design" activity of a labor and a material
    /// resource, and a six-element WBS imported from CSV.
    /// </summary>
    [Collection("EMViewer")]
    public class EMViewerEngineTests : IDisposable
    {
        /// <summary>
        /// Discards every message, so the engine can log without a sink.
        /// </summary>
        internal class NullLog : IEMVLog
        {
            public void AddMessage(string msg) { }
            public void AddMessage(string msg, string detail) { }
        }

        /// <summary>
        /// The Guids are created once per test run and identify the cost objects, activities and
        /// resources, so each test can find them again after a save and reload.
        /// </summary>
        internal static readonly Guid CoA = Guid.NewGuid(), CoB = Guid.NewGuid(), ActA = Guid.NewGuid(), ActB = Guid.NewGuid();
        internal static readonly Guid LaborA = Guid.NewGuid(), PartsA = Guid.NewGuid(), LaborB = Guid.NewGuid(), PartsB = Guid.NewGuid();
        /// <summary>
        /// xUnit makes a new instance for each test, so each test gets its own folder, and Dispose
        /// deletes that folder with its contents.
        /// </summary>
        private readonly string dir;

        public EMViewerEngineTests()
        {
            dir = Path.Combine(Path.GetTempPath(), "emv" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
        }

        public void Dispose() { Directory.Delete(dir, true); }

        internal static PBSTreeNode MakePbs()
        {
            IEMVLog log = new NullLog();
            PBSTreeList list = new PBSTreeList();
            // The root is a System Folder at indent 0. SetParentStatus and BuildTree turn the flat
            // ordered list, with the two Hardware objects at indent 1, into a tree rooted at the
            // first entry.
            list.AddCO(new PBSTreeCO(log) { Id = Guid.NewGuid(), Name = "Project", DefinitionName = "System Folder", InternalName = "System Folder", Order = 1, Indent = 0 });
            list.AddCO(MakeCO(CoA, "Hardware A", 2, ActA, LaborA, PartsA, 1.0));
            list.AddCO(MakeCO(CoB, "Hardware B", 3, ActB, LaborB, PartsB, 2.0));
            list.SetParentStatus(log);
            PBSTreeNode root = new PBSTreeNode(list.coList[0], log);
            root.BuildTree(list, log);
            return root;
        }

        private static PBSTreeCO MakeCO(Guid id, string name, int order, Guid actId, Guid laborId, Guid partsId, double scale)
        {
            // scale is 1 for A and 2 for B. It scales the activity's 1000 cost, which is the 600
            // labor plus the 400 parts, and the 10 labor hours, so B's figures are double A's.
            PBSTreeCO co = new PBSTreeCO(null) { Id = id, Name = name, DefinitionName = "Hardware", InternalName = "HW", Order = order, Indent = 1, Note = name + " note" };
            PBSTreeAct act = new PBSTreeAct(null, null) { Id = actId, Name = "Design", DefinitionName = "Design", InternalName = "Dev", Order = 1, TypeStr = "Development",
                EstimatedCost = 1000 * scale, EstimatedCostLabor = 600 * scale, LaborRequirement = 10 * scale };
            PBSTreeResource labor = new PBSTreeResource(null) { Id = laborId, Name = "Engineer", DefinitionName = "Engineer", InternalName = "Eng",
                EstimatedCost = 600 * scale, LaborRequirement = 10 * scale, StartDate = new DateTime(2020, 11, 1), FiscalMonth = 10 };
            labor.SetResourceType(PBSTreeResource.PBSTreeResourceType.Labor);
            // The two monthly costs, 300 + 300, add up to the resource's 600.
            labor.FillEstimatedCostMonths(new List<double> { 300 * scale, 300 * scale });
            labor.FillLaborRateMonths(new List<double> { 5 * scale, 5 * scale });
            PBSTreeResource parts = new PBSTreeResource(null) { Id = partsId, Name = "Parts", DefinitionName = "Parts", InternalName = "Mat", EstimatedCost = 400 * scale };
            parts.SetResourceType(PBSTreeResource.PBSTreeResourceType.Material);
            act.myRes.Add(labor);
            act.myRes.Add(parts);
            co.SetActList(new List<PBSTreeAct> { act });
            // Weight, internal name Wt, is the input that the life-cycle list hides in
            // CostObjectDetailsListInputsActivitiesAndNotesAndHideLifeCycleInputs.
            co.SetInputsList(new List<PBSTreeInput> { new PBSTreeInput { Name = "Weight", InternalName = "Wt", Unit = "lbs", Value = "12.5" } });
            return co;
        }

        /// <summary>
        /// Opens the test project the way the program opens a .tpmap file, then imports the WBS CSV.
        /// </summary>
        internal static TPProject OpenProject(string dir)
        {
            // Every call returns the same project object, and the steps below overwrite whatever
            // an earlier test left in it.
            TPProject p = TPProject.Instance;
            p.SetLog(new NullLog());
            p.SetStringMapper(StringMapperFactory.GetCurrentMapper());
            LaunchInfo li = new LaunchInfo();
            li.CurExternalProduct.Name = "commandline";
            p.SetLaunchInfo(li);
            string map = Path.Combine(dir, "start.tpmap");
            // Writes the PBS alone in the 1.4 map format, with "$" as the currency, then loads it
            // the way a .tpmap is opened.
            new XmlHandlerV1_4(null).SaveFullXmlToFile("Test", Guid.NewGuid(), "$", null, MakePbs(), null, null, map);
            p.FillPbsAndWbsFromFile(map);
            p.SetProjectOpen(true);
            string csv = Path.Combine(dir, "wbs.csv");
            // Both quoted and bare fields appear. "Design, phase 1" has to be quoted because of
            // its comma, and the dotted ids give each row its level.
            File.WriteAllLines(csv, new[] { "\"1\",\"Air Vehicle\"", "\"1.1\",\"Design, phase 1\"", "1.2,Build", "2,Ground Station", "2.1,Design", "2.2,Build" });
            p.NewWBSFileOpened(csv, false);
            return p;
        }

        /// <summary>
        /// A full name is the id, a space and the name, for example "1.1 Design, phase 1".
        /// </summary>
        private static Guid Wbs(TPProject p, string fullName) { return p.GetWBSItemGuid(fullName); }

        [Fact]
        public void CsvWbsImportBuildsTheTreeAndTheGlobalCostObjects()
        {
            TPProject p = OpenProject(dir);
            var top = p.WbsTree.GetChildren();
            Assert.Equal(new[] { "Air Vehicle", "Ground Station" }, top.Select(w => w.Name));
            Assert.Equal(new[] { "Design, phase 1", "Build" }, top[0].GetChildren().Select(w => w.Name));
            // IsElementParnet is true for "1", which has the two children above.
            Assert.True(top[0].IsElementParnet());
            // Both cost objects have the definition Hardware, so the global tree holds a single
            // Hardware node.
            Assert.Equal("Hardware", p.GCOTree.GetChildNodes().Single().Name);
            Assert.Equal("Engineer", p.GCOTree.GetChildNodes()[0].GetActs()[0].GetResources()[0].Name);

            string bad = Path.Combine(dir, "bad.csv");
            File.WriteAllLines(bad, new[] { "1,One", "1.1,Two,Three" });
            Exception e = Assert.Throws<Exception>(() => p.NewWBSFileOpened(bad, false));
            Assert.Contains("line: 2", e.Message);
        }

        [Theory]
        [InlineData("1.0")]
        [InlineData("1.1")]
        [InlineData("1.2")]
        [InlineData("1.3")]
        [InlineData("1.4")]
        public void TpmapRoundTripKeepsPbsWbsAndMappingForEachFileVersion(string version)
        {
            TPProject p = OpenProject(dir);
            Guid design = Wbs(p, "1.1 Design, phase 1");
            // LaborA goes on 1.1 at 40% with its hours flag set to 3.5, which only the newer file
            // versions keep.
            p.RecordResourceDrop(LaborA, design, 40, 40, true, 3.5);
            p.RecordDrop(ActB, Wbs(p, "2.2 Build"), 100, 100, false, 0);

            string file = Path.Combine(dir, "v" + version + ".tpmap");
            // Picks the handler for the version by type name, for example "1.3" gives
            // XmlHandlerV1_3, and passes one null constructor argument, as the other handlers get.
            IXmlHandler writer = (IXmlHandler)Activator.CreateInstance(typeof(XmlHandlerV1_4).Assembly.GetType("EMViewerLib.BL.XmlHandlerV" + version.Replace('.', '_')), new object[] { null });
            writer.SaveFullXmlToFile("Test", Guid.NewGuid(), "$", (WbsTreeNode)p.WbsTree, (PBSTreeNode)p.GetPbsTreeBase(), null, null, file);
            // Only the 1.0 format omits the Version element.
            Assert.Equal(version == "1.0", !File.ReadAllText(file).Contains("<Version>"));
            // labelled as Earned Value writes the file: utf-16 and the unversioned schema
            string[] lines = File.ReadAllLines(file);
            // File.WriteAllLines writes UTF-8, so the declaration now says utf-16 while the bytes
            // stay UTF-8. The reader has to accept that label, and the schema name that no longer
            // carries a version.
            lines[0] = lines[0].Replace("utf-8", "utf-16");
            lines[1] = lines[1].Replace("TPWbsV" + version.Replace('.', '_') + ".xsd", "TPWbs.xsd");
            File.WriteAllLines(file, lines);

            // Closing first makes the assertions below depend only on what was read back from the
            // file.
            p.CloseProject();
            p.FillPbsAndWbsFromFile(file);
            p.SetProjectOpen(true);

            Assert.Equal("Hardware B", p.GetPBSCO(CoB).Name);
            Assert.Equal("1.1 Design, phase 1", p.WbsTree.GetWbsFullNameById(design));
            var labor = p.GetPBSRes(LaborA).AssignmentElements[design];
            Assert.Equal(40, labor.PercentLabor);
            // The hours flag survives only in 1.3 and 1.4, and the two monthly costs survive only
            // in 1.4.
            Assert.Equal(version == "1.3" || version == "1.4", labor.HoursSpecified);
            Assert.Equal(100, p.GetPBSRes(PartsB).AssignmentElements.Values.Single().PercentNonLabor);
            Assert.Equal(version == "1.4" ? 2 : 0, p.GetPBSRes(LaborA).EstimatedCostMonths.Count);

            // saving again writes the current version, which reads back the same
            string again = Path.Combine(dir, "again.tpmap");
            // Saving clears the dirty flag and always writes version 1.4, whatever version was
            // loaded.
            p.StoreMappingXml(again);
            Assert.False(p.IsProjectDirty());
            Assert.Contains("<Version>1.4</Version>", File.ReadAllText(again));
            p.FillPbsAndWbsFromFile(again);
            Assert.Equal(40, p.GetPBSRes(LaborA).AssignmentElements[design].PercentLabor);
        }

        [Fact]
        public void AMapLabelledLittleEndianUtf16IsRead()
        {
            TPProject p = OpenProject(dir);
            p.RecordResourceDrop(LaborA, Wbs(p, "1.1 Design, phase 1"), 40, 40, false, 0);
            string file = Path.Combine(dir, "le.tpmap");
            p.StoreMappingXml(file);
            string[] lines = File.ReadAllLines(file);
            // Only the label changes, to utf-16le; the content is still UTF-8.
            lines[0] = lines[0].Replace("utf-8", "utf-16le");
            File.WriteAllLines(file, lines);

            p.CloseProject();
            p.FillPbsAndWbsFromFile(file);
            Assert.Equal("Hardware B", p.GetPBSCO(CoB).Name);
            Assert.Equal(40, p.GetPBSRes(LaborA).AssignmentElements.Values.Single().PercentLabor);
        }

        [Fact]
        public void MappingRecordsCostsAndRefusesDropsAcrossWbsLevels()
        {
            TPProject p = OpenProject(dir);
            Guid av = Wbs(p, "1 Air Vehicle"), design = Wbs(p, "1.1 Design, phase 1"), build = Wbs(p, "1.2 Build");
            // The activity drop maps 50% of its labor and 25% of its non-labor to 1.1.
            p.RecordDrop(ActA, design, 50, 25, false, 0);
            p.RecordResourceDrop(PartsA, build, 75, 75, false, 0);
            Assert.True(p.IsProjectDirty());
            Assert.True(p.ProjectHasMappingAssignments());

            // the labor resource is on 1.1 already: its parent 1 is refused
            p.RecordResourceDrop(LaborA, av, 10, 10, false, 0);
            // The refused drop leaves no entry at all for 1, not even one of 0%.
            Assert.False(p.GetPBSRes(LaborA).AssignmentElements.ContainsKey(av));

            // The format dictionary starts as null and is passed by reference.
            SortedDictionary<int, DataFormatInfo> fmt = null;
            DataSet ds = p.GetDataForDisplay(true, ref fmt);
            // rolled up to "1 Air Vehicle": 50 % of the labor, 25 % + 75 % of the parts; the labor
            // months (Nov and Dec 2020) fall in fiscal year 2021, which starts in October
            DataRow airVehicle = ds.Tables["Wbs_FiscalYear"].Rows.Cast<DataRow>().Single(r => (string)r["Id"] == "1");
            // The total is 300 of labor, plus 100 and 300 of parts, which gives 700. Half of each
            // 300 labor month gives the FY2021 figure of 300. The cells hold text.
            Assert.Equal("700", airVehicle["Top Down Cost"]);
            Assert.Equal("300", airVehicle["FY2021"]);
            CostBucket cb = p.GetPbsTreeBase().GetCObyId(CoA).GetCostDataForWBSElement(design, "Undefined");
            Assert.Equal(300, cb.LaborCost);   // 50 % of 600 labor
            Assert.Equal(100, cb.NonLaborCost); // 25 % of 400 parts
            // 5 hours is 50% of the labor resource's 10.
            Assert.Equal(5, cb.Hours);
            // 75% of 400 parts on 1.2 gives 300.
            Assert.Equal(300, p.GetPbsTreeBase().GetCObyId(CoA).GetCostDataForWBSElement(build, "Undefined").NonLaborCost);

            // mapping table out and back in
            DataTable map = p.ToMappingTable();
            Assert.Equal(new[] { "Cost Object", "Activity", "Resource", "WBS", "Mapping Percentage" }, map.Columns.Cast<DataColumn>().Select(c => c.ColumnName));
            // The Cost Object column holds the path from the root joined by dots, for example
            // "Project.Hardware A".
            DataRow laborRow = map.Rows.Cast<DataRow>().Single(r => (string)r["Resource"] == "Engineer" && (string)r["Cost Object"] == "Project.Hardware A");
            Assert.Equal("1.1 Design, phase 1", laborRow["WBS"]);
            // This extra 5% on 2.1 is not in the table, so the reload below drops it.
            p.RecordResourceDrop(LaborA, Wbs(p, "2.1 Design"), 5, 5, false, 0);
            // Loading the table replaces the current assignments: LaborA is left with only its 50%
            // on 1.1, and PartsA keeps its two.
            p.FromMappingTable(map);
            Assert.Equal(50, p.GetPBSRes(LaborA).AssignmentElements.Values.Single().PercentLabor);
            Assert.Equal(2, p.GetPBSRes(PartsA).AssignmentElements.Count);

            // by kind: every Engineer of every Hardware, then cleared again by kind
            Guid gs = Wbs(p, "2.1 Design");
            // The drop is by kind, so it reaches the Engineer of both Hardware objects, B's
            // included.
            p.RecordGlobalResourceDrop("Hardware", "Design", "Engineer", gs, 20);
            Assert.Equal(20, p.GetPBSRes(LaborB).AssignmentElements[gs].PercentLabor);
            // Clearing by kind removes only the Engineer assignments and leaves the Parts ones.
            p.ClearAssignmentsFromGlobal("Hardware", "Design", "Engineer");
            Assert.Empty(p.GetPBSRes(LaborA).AssignmentElements);
            Assert.Equal(2, p.GetPBSRes(PartsA).AssignmentElements.Count);

            // a whole cost object with the ones below it
            Guid station = Wbs(p, "2.2 Build");
            // Dropping the root with the flag set reaches every resource of both Hardware objects
            // below it, at 10%.
            p.RecordCostObjectDropped(p.GetPbsTreeBase().Id, station, 10, true);
            Assert.Equal(10, p.GetPBSRes(LaborB).AssignmentElements[station].PercentLabor);
            Assert.Equal(10, p.GetPBSRes(PartsA).AssignmentElements[station].PercentNonLabor);
        }

        [Fact]
        public void PatternCreatedOnOneBranchAppliesToAnotherAndCopyWbsMovesAssignments()
        {
            TPProject p = OpenProject(dir);
            // Recording a pattern assigns nothing yet; LaborA is still empty after the pattern is
            // applied to B.
            p.RecordPatternResourceDrop("Hardware", "Design", "Engineer", Wbs(p, "1.1 Design, phase 1"), 60);
            p.RecordPatternResourceDrop("Hardware", "Design", "Parts", Wbs(p, "1.2 Build"), 100);
            Assert.True(p.PatternExists());

            // The pattern was recorded under 1, and applying it under 2 maps 1.1 to 2.1 and 1.2 to
            // 2.2 for B's resources.
            p.ApplyPattern(Wbs(p, "2 Ground Station"), CoB);
            Assert.Equal(60, p.GetPBSRes(LaborB).AssignmentElements[Wbs(p, "2.1 Design")].PercentLabor);
            Assert.Equal(100, p.GetPBSRes(PartsB).AssignmentElements[Wbs(p, "2.2 Build")].PercentNonLabor);
            Assert.Empty(p.GetPBSRes(LaborA).AssignmentElements);

            // copying B's mapping onto A, shifted from 2.1 to 1.1
            p.CopyWbs(CoB, CoA, Wbs(p, "1.1 Design, phase 1"), false);
            Assert.Equal(60, p.GetPBSRes(LaborA).AssignmentElements[Wbs(p, "1.1 Design, phase 1")].PercentLabor);
            Assert.Equal(100, p.GetPBSRes(PartsA).AssignmentElements[Wbs(p, "1.2 Build")].PercentNonLabor);
        }

        [Fact]
        public void WorkbookExportsCarryTheSixResultSheetsAndTheMappingBackIn()
        {
            TPProject p = OpenProject(dir);
            Guid design = Wbs(p, "1.1 Design, phase 1");
            p.RecordResourceDrop(LaborA, design, 70, 70, false, 0);

            string results = Path.Combine(dir, "results.xlsx");
            p.ExportAllData(results, true);
            SpreadsheetGear.IWorkbook book = SpreadsheetGear.Factory.GetWorkbook(results);
            // The sheet names are sorted before comparison, so their order in the workbook is not
            // tested.
            Assert.Equal(new[] { "Cost_Labor", "Cost_NonLabor", "Cost_Total", "Hours", "Percent_Labor", "Percent_Non_Labor" },
                book.Worksheets.Cast<SpreadsheetGear.IWorksheet>().Select(w => w.Name).OrderBy(n => n));

            string mapping = Path.Combine(dir, "mapping.xlsx");
            p.ExportMappingToFile(mapping, true);
            // An empty string means the workbook raised no validation message.
            Assert.Equal(string.Empty, p.ValidateMappingFile(mapping));

            // a fresh load of the project takes WBS and mapping from the workbook
            OpenProject(dir);
            Assert.Empty(p.GetPBSRes(LaborA).AssignmentElements);
            // With the flag set, the workbook supplies the mapping as well as the WBS.
            p.NewWBSFileOpened(mapping, true);
            Assert.Equal(new[] { "Air Vehicle", "Ground Station" }, p.WbsTree.GetChildren().Select(w => w.Name));
            Assert.Equal(70, p.GetPBSRes(LaborA).AssignmentElements[Wbs(p, "1.1 Design, phase 1")].PercentLabor);

            string wbsOnly = Path.Combine(dir, "wbs.xlsx");
            p.ExportMappingToFile(wbsOnly, false);
            OpenProject(dir);
            p.NewWBSFileOpened(wbsOnly, false);
            // The list holds one entry beyond the six elements from the CSV, hence the minus one.
            Assert.Equal(6, p.WbsTree.GetWbsBasesInOrder().Count - 1);
            // A workbook exported without mapping brings back the WBS and no assignments.
            Assert.Empty(p.GetPBSRes(LaborA).AssignmentElements);
        }

        [Fact]
        public void CostObjectDetailsListInputsActivitiesAndNotesAndHideLifeCycleInputs()
        {
            // Lines starting with "#" are skipped. "HW,Wt" names the Weight input of HW cost
            // objects as a life-cycle input.
            File.WriteAllLines(Path.Combine(dir, "LCInputList.txt"), new[] { "# comment", "HW,Wt" });
            File.WriteAllText(Path.Combine(dir, "LCMetricList.txt"), string.Empty);
            TPProject p = TPProject.Instance;
            // The lists are read from the app path, given here with a trailing separator and reset
            // to empty at the end so later tests do not pick them up.
            p.SetAppPath(dir + Path.DirectorySeparatorChar);
            p.SetLifeCycle();
            OpenProject(dir);

            // With the second argument false, the life-cycle input is left out; true lists it
            // again below.
            Assert.Empty(p.GetInputs(CoA, false, false));
            TPInput weight = p.GetInputs(CoA, true, false).Single();
            Assert.Equal("Weight", weight.Name);

            List<TPActivityDetails> acts = p.GetActivityInfo(CoB);
            // A Total row follows the activities.
            Assert.Equal(new[] { "Design", "Total" }, acts.Select(a => a.Name));
            Assert.Equal(2000, acts.Last().GetRawEstimatedCost());
            // 2000 and 1200 are B's doubled 1000 and 600. The "$" comes from the currency written
            // with the map.
            Assert.Equal("$1,200", acts.Last().EstimatedCostLabor);
            Assert.Equal("Hardware A note", p.GetNoteInfo(CoA).Single().Note);
            p.SetAppPath(string.Empty);
        }

        /// <summary>
        /// Opens a TruePlanning project file through the bridge of the version, as the program does
        /// once the user picks the file, and fills the trees.
        /// </summary>
        private TPProject OpenThroughBridge(string version, string file)
        {
            // Empty lists, so no inputs are hidden for projects opened here.
            File.WriteAllText(Path.Combine(dir, "LCInputList.txt"), string.Empty);
            File.WriteAllText(Path.Combine(dir, "LCMetricList.txt"), string.Empty);
            TPProject p = TPProject.Instance;
            p.SetLog(new NullLog());
            p.SetStringMapper(StringMapperFactory.GetCurrentMapper());
            p.SetAppPath(dir + Path.DirectorySeparatorChar);
            p.SetLifeCycle();
            // The project file is opened first, and the trees are filled only afterwards, by
            // FillTrees.
            p.OpenProject(new TPProjectDetails { Name = "Radar", TPVersion = version, FileName = file });
            p.FillTrees();
            return p;
        }

        private static void CloseBridge(TPProject p)
        {
            p.CloseTruePlanning();
            p.SetAppPath(string.Empty);
            // the other tests open maps alone, which the engine does only while no bridge was made
            typeof(TPProject).GetField("_tpBridge", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static).SetValue(null, null);
        }

        /// <summary>
        /// Opens a TruePlanning project file through each bridge that reaches the stand-in application
        /// and fills the PBS and the global cost object trees, over-time inputs included.
        /// </summary>
        [Theory]
        [InlineData(TPProject.TP2014SR3Name)]
        [InlineData(TPProject.TP2016SR1Name)]
        [InlineData(TPProject.TP2016SR2Name)]
        public void OpeningATruePlanningProjectFillsThePbsAndGlobalCostObjectTrees(string version)
        {
            // The project file is written in 2016 SR1 form and then opened through each bridge
            // named in the data.
            string file = Program.Tests.TruePlanning.TPDataTests.MakeProject(TPDomain.TPUtility.TP2016SR1Name, dir);
            TPProject p = TPProject.Instance;
            try
            {
                OpenThroughBridge(version, file);

                PBSTreeBase array = p.GetPbsTreeBase().GetChildren().Single();
                Assert.Equal("Array", array.Name);
                Assert.Equal(new[] { "Antenna", "Tracker" }, array.GetChildren().Select(c => c.Name));
                // Input values come back as text.
                Assert.Equal("0", p.GetPBSCO(array.GetChildren()[0].Id).GetInputs().Single(i => i.Name == "Production Quantity").Value);
                // The names are sorted, so the order of the global tree's nodes is not tested.
                Assert.Equal(new[] { "Assembly", "Hardware Component", "Software Component" }, p.GCOTree.GetChildNodes().Select(g => g.Name).OrderBy(n => n));
            }
            finally
            {
                CloseBridge(p);
            }
        }

        /// <summary>
        /// A project of another version than the running session's, from its file and then from the
        /// database (the stand-in's folder) of a version that has no connections set up here.
        /// </summary>
        [Fact]
        public void AProjectOpenedUnderAnotherVersionStaysOpen()
        {
            string file = Program.Tests.TruePlanning.TPDataTests.MakeProject(TPDomain.TPUtility.TP2016SR1Name, dir);
            TPProject p = TPProject.Instance;
            // Points the database location at the test folder. It is cleared in finally so later
            // tests do not see it.
            Environment.SetEnvironmentVariable("TRUEPLANNING_DATABASE", dir);
            try
            {
                OpenThroughBridge(TPProject.TP2016SR1Name, file);
                // Opening the same file under a different version than the running session's
                // leaves a project open.
                p.OpenProject(new TPProjectDetails { Name = "Radar", TPVersion = TPProject.TP2016SR2Name, FileName = file });
                Assert.True(p.IsProjectOpen());

                p.CloseProject();
                // Without a file name, the project is found by name and owner in the database
                // folder.
                p.OpenProject(new TPProjectDetails { Name = "Radar", Owner = Environment.UserName, TPVersion = TPProject.TP2014SR3Name });
                Assert.True(p.IsProjectOpen());
                p.FillTrees();
                Assert.Equal("Array", p.GetPbsTreeBase().GetChildren().Single().Name);
            }
            finally
            {
                Environment.SetEnvironmentVariable("TRUEPLANNING_DATABASE", null);
                CloseBridge(p);
            }
        }

        [Fact]
        public void AProjectOpenedThroughABridgeShowsItsCurrencyInTheCostsAndTheSavedMap()
        {
            // A project made with the United Kingdom as its country, holding one Hardware
            // Component called Antenna under its first cost object.
            TruePlanningStandIn.Project made = new TruePlanningStandIn.StandInApplication().NewProject("Radar", TruePlanningStandIn.Catalog.Countries.Single(c => c.Name == "United Kingdom"), null);
            made.NewCostObject(TruePlanningStandIn.Catalog.Definitions.ItemByName("Hardware Component"), "Antenna", made.CostObjects.List[0]);
            string file = Path.Combine(dir, "Radar.tpprj");
            made.SaveAs(file);
            TPProject p = TPProject.Instance;
            try
            {
                OpenThroughBridge(TPProject.TP2016SR2Name, file);

                List<TPActivityDetails> costs = p.GetActivityInfo(p.GetPbsTreeBase().GetChildren().Single().Id);
                // Every estimated cost starts with the pound sign.
                Assert.All(costs, a => Assert.StartsWith("\u00a3", a.EstimatedCost));
                string map = Path.Combine(dir, "radar.tpmap");
                p.StoreMappingXml(map);
                // The saved map records that currency as the CurrencySymbol attribute.
                Assert.Contains("CurrencySymbol=\"\u00a3\"", File.ReadAllText(map));
            }
            finally
            {
                CloseBridge(p);
            }
        }
    }
}
