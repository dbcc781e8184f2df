/*
 * Works ITPData through TPDataFactory, with three helpers shared by the tests. Data sets the
 * factory up and gets an instance for a version. MakeProject creates a four-object project, lets a
 * callback act on it before export, and returns the exported path. TempDir makes a new folder each
 * call. Most tests then reopen that file with a second ITPData instance, so what they check was
 * read back from the file. The database test sets a process-wide environment variable and clears
 * it again in finally.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using TPDomain;
using Xunit;

namespace Program.Tests.TruePlanning
{
    /// <summary>
    /// ITPData jobs through TPDataFactory, run against the TruePlanning stand-in (the 14.2 and 16.1
    /// implementations make the application with "new Application()", which reaches it).
    /// </summary>
    public class TPDataTests
    {
        internal static ITPData Data(string version)
        {
            // Setup runs before every GetTPData, so the Prod factory is in place whichever test
            // calls first.
            TPDataFactory.Setup(TPDataFactory.DataFactoryType.Prod);
            return TPDataFactory.GetTPData(version);
        }

        /// <summary>
        /// Makes a project through CreateProject and CreateSysFolderAndChildrenInTP (an assembly
        /// with a hardware and a software component) and exports it to a .tpprj file.
        /// </summary>
        internal static string MakeProject(string version, string dir, Action<ITPData> more = null)
        {
            ITPData data = Data(version);
            var proj = new TPProject
            {
                Name = "Radar", Country = "United States", Escalation = "United States Escalation Table (2014)",
                StartDate = new DateTime(2016, 1, 1), EndDate = new DateTime(2016, 12, 31), FiscalYear = "10",
                OutputYear = new DateTime(2016, 1, 1), EconBaseYear = new DateTime(2016, 1, 1), IsApplyEscalation = true,
            };
            // proj goes by ref into CreateProject.
            data.CreateProject(ref proj);
            var list = new TPCostObjectList();
            // Each row holds the indent, the definition and the name: Radar at 0, Array at 1, and
            // Antenna and Tracker at 2 under Array.
            string[][] rows = { new[] { "0", "System Folder", "Radar" }, new[] { "1", "Assembly", "Array" },
                new[] { "2", "Hardware Component", "Antenna" }, new[] { "2", "Software Component", "Tracker" } };
            for (int i = 0; i < rows.Length; i++)
                list.coList.Add(new TPCostObjectListElement { Order = i, Indent = int.Parse(rows[i][0]), CODefName = rows[i][1], COCustName = rows[i][2] });
            // AssignParentness runs on the full list before BuildTree reads it.
            list.AssignParentness();
            var root = new TPCostObjectNode(list.coList[0], null);
            root.BuildTree(list, false);
            // A ref argument must have the exact parameter type, so the node is copied into a
            // TPCostObjectBase variable first.
            TPCostObjectBase sysFolder = root;
            data.CreateSysFolderAndChildrenInTP(ref sysFolder);
            // The callback runs after the tree is in the project and before the export, so its
            // changes are saved in the file.
            more?.Invoke(data);
            data.ExportProject("Radar.tpprj", dir);
            return Path.Combine(dir, "Radar.tpprj");
        }

        internal static string TempDir()
        {
            // The "N" format gives 32 hex digits without hyphens, so each call gets a new, empty
            // folder; the folders are not removed.
            string dir = Path.Combine(Path.GetTempPath(), "tp-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        [Theory]
        [InlineData(TPUtility.TP2016SR1Name)]
        [InlineData(TPUtility.TP2014SR2Name)]
        public void CreatedProjectOpensCalculatesAndGivesItsCostObjectTree(string version)
        {
            string file = MakeProject(version, TempDir());

            ITPData data = Data(version);
            data.LoadAndCalcProjectFromFile(file);
            TPProject proj = data.GetProjectData();
            Assert.Equal("Radar", proj.Name);
            Assert.Equal("United States", proj.Country);

            // The tree is read through data from the project that was just loaded, not from the
            // empty TPProject used to call the method.
            TPCostObjectNode root = new TPProject().GetNodesFromProject(data);
            Assert.Equal("Radar", root.COCustName);
            var array = (TPCostObjectNode)root.GetChildren().Single();
            Assert.Equal(new[] { "Antenna", "Tracker" }, array.GetChildren().Select(c => c.COCustName));

            data.FillActivityList(root, 10);
            // Child 1 of Array is Tracker, the software component.
            Assert.Equal(new[] { "Development", "Operation and Support" }, root.GetActivityListFromCO(array.GetChildren()[1].Id));
        }
    

        [Fact]
        public void AttributeAddedToTheFileShowsInTheAttributeAndWorksheetGrids()
        {
            string file = MakeProject(TPUtility.TP2016SR1Name, TempDir());
            // The attribute goes into the file on disk through one instance, and a second instance
            // loads the file to see it.
            Data(TPUtility.TP2016SR1Name).CreateAttribute(file, "CLIN", "Text", "", "");

            ITPData data = Data(TPUtility.TP2016SR1Name);
            data.LoadAndCalcProjectFromFile(file);
            object[,] attributes = data.GetAttributeData();
            // Row 0 of the grid holds the column headers.
            Assert.Contains("CLIN", Enumerable.Range(0, attributes.GetLength(1)).Select(c => attributes[0, c]));
            Assert.Equal(5, attributes.GetLength(0)); // header and four cost objects
            object[,] worksheet = data.GetWorksheetDataDumpFast();
            // The first cell of the worksheet dump is the set name, "A", the only set a new
            // project has.
            Assert.Equal("A", worksheet[0, 0]);
        }

        [Theory]
        [InlineData(TPUtility.TP2016SR1Name)]
        [InlineData(TPUtility.TP2014SR2Name)]
        public void WorksheetSetResourcesAndCalculatorsComeFromTheOpenProject(string version)
        {
            string file = MakeProject(version, TempDir());
            ITPData data = Data(version);
            data.LoadAndCalcProjectFromFile(file);

            List<TPWorksheetSetResource> resources = data.GetWorksheetSetResources();
            Assert.NotEmpty(resources);
            Assert.All(resources, r => Assert.Equal("A", r.WorksheetSetName));
            var calculators = data.ListCalculators();
            // Nested by definition, then by input, to the list of calculator names.
            Assert.Equal(new[] { "Weight Calculator" }, calculators["Hardware Component"]["Weight"]);
        }

        /// <summary>
        /// An input changed from its default, with a note, goes into the BOE data of the cost
        /// object's activities; a complexity input also gets its sensitivity chart.
        /// </summary>
        [Fact]
        public void BoeDataTakesChangedInputsDatesAndSensitivityCharts()
        {
            string file = MakeProject(TPUtility.TP2016SR1Name, TempDir());
            TruePlanningApi_16_1.IApplication app = new TruePlanningApi_16_1.Application();
            // Opened directly through the 16.1 API so that one input can be moved off its default
            // and saved with a note.
            TruePlanningApi_16_1.Project proj = app.OpenProject(file, Type.Missing, Type.Missing);
            TruePlanningApi_16_1.Input complexity = proj.CostObjects[1].Inputs.ItemByName("Functional Complexity");
            complexity.Value = 8.0;
            complexity.Note = "two radars";
            proj.Save();

            // COName and COOrder pick the Array cost object; GetInputNoteDescriptionData fills
            // inputs, resource dates and charts into this same object, through the ref list.
            var act = new TPBOEAct { COName = "Array", COOrder = "1", Name = "Development", myRes = new List<TPBOERes> { new TPBOERes { Name = "Engineer" } } };
            var acts = new List<TPBOEAct> { act };
            Data(TPUtility.TP2016SR1Name).GetInputNoteDescriptionData(file, ref acts, new GenStatus());

            TPBOEInput input = act.inputs.Single();
            Assert.Equal("Functional Complexity", input.Name);
            // The value comes back as the string "8", not as a double.
            Assert.Equal("8", input.Value);
            Assert.Equal("two radars", input.Note);
            // The resource's start date is the project start date that MakeProject set.
            Assert.Equal("1/1/2016", act.myRes[0].StartDate);
            Assert.NotEmpty(act.ChartInfoList);
        }
    

        /// <summary>
        /// Worksheet rows as the Excel sheet gives them (1-based, headers in row 1): a new set with
        /// an activity multiplier and a resource's rate.
        /// </summary>
        [Fact]
        public void WorksheetRowsMakeANewSetWithItsMultipliersAndRates()
        {
            string[] headers = { "Worksheet Name", "Country", "Escalation", "Cost Object Name", "Activity Name", "Resource Name", "Multiplier", "Unit Cost",
                "Overhead", "Overtime", "Cost Of Money", "Fee Or Profit", "General And Administrative", "Economic Base Year", "Material Burden", "Availability", "Time Worked", "Time Worked Unit", "Distribution" };
            object[][] rows =
            {
                new object[] { "SRR", "United States", "United States Escalation Table (2014)", "Hardware Component", "Development", "Activity Multiplier", 1.5 },
                new object[] { "SRR", "United States", "United States Escalation Table (2014)", "Hardware Component", "Development", "Engineer", 2.0, 150.0 },
            };
            // 1-based, like an Excel range: row 0 and column 0 stay empty, headers go in row 1 and
            // data from row 2. For 2 rows and 19 headers this gives a 4 by 20 array.
            var values = new object[rows.Length + 2, headers.Length + 1];
            var columns = new SortedDictionary<string, int>();
            for (int c = 0; c < headers.Length; c++)
            {
                values[1, c + 1] = headers[c];
                // Maps each header to its 1-based column, which AddWorksheetsToProject looks up by
                // name.
                columns[headers[c]] = c + 1;
            }
            for (int r = 0; r < rows.Length; r++)
                for (int c = 0; c < rows[r].Length; c++)
                    values[r + 2, c + 1] = rows[r][c];
            // rows.Length + 1 is the index of the last filled row, here 3.
            string file = MakeProject(TPUtility.TP2016SR1Name, TempDir(), d => d.AddWorksheetsToProject(values, rows.Length + 1, headers.Length, columns));

            ITPData data = Data(TPUtility.TP2016SR1Name);
            data.LoadAndCalcProjectFromFile(file);
            TPWorksheetSetResource engineer = data.GetWorksheetSetResources()
                .Single(r => r.WorksheetSetName == "SRR" && r.CostObjectName == "Hardware Component" && r.ActivityName == "Development" && r.ResourceName == "Engineer");
            Assert.Equal(150.0, engineer.UnitCost);
            Assert.Equal(2.0, engineer.Multiplier);
        }
    

        /// <summary>
        /// The 16.0 worksheet dump put back under another set name, its columns headed in the order
        /// the dump writes them: the new set is made from the activity row that comes first, with
        /// that row's country and escalation.
        /// </summary>
        [Fact]
        public void WorksheetDumpLoadsBackAsANewSet()
        {
            string[] headers = { "Worksheet Name", "Cost Object Name", "Activity Name", "Resource Name", "Multiplier", "Unit Cost", "Unit Cost Unit",
                "Overhead", "Overtime", "Cost Of Money", "Fee Or Profit", "General And Administrative", "Escalation", "Economic Base Year", "Material Burden",
                "Availability", "Availability Unit", "Time Worked", "Time Worked Unit", "Distribution", "Country" };
            // The 21 headers take the columns in the order that the dump writes its fields.
            var columns = new SortedDictionary<string, int>();
            for (int c = 0; c < headers.Length; c++)
                columns[headers[c]] = c + 1;
            List<TPWorksheetSetResource> resources = null;
            MakeProject(TPUtility.TP2016Name, TempDir(), d =>
            {
                List<List<string>> dump = d.GetWorkSheetDataDump();
                var values = new object[dump.Count + 2, headers.Length + 1];
                for (int r = 0; r < dump.Count; r++)
                {
                    // Renames the set in column 0 of every dump row, so the rows load as a new set
                    // beside the existing one.
                    dump[r][0] = "SRR";
                    for (int c = 0; c < dump[r].Count; c++)
                        values[r + 2, c + 1] = dump[r][c];
                }
                d.AddWorksheetsToProject(values, dump.Count + 1, headers.Length, columns);
                // Read inside the callback, on the same instance, because MakeProject hands back
                // only the path.
                resources = d.GetWorksheetSetResources();
            });

            Assert.Contains(resources, r => r.WorksheetSetName == "SRR" && r.ResourceName == "Engineer");
        }

        /// <summary>
        /// A project saved to the database (the stand-in's folder, set by TRUEPLANNING_DATABASE)
        /// is listed by the 14.2 session, with its cost and owner, and opened by name.
        /// </summary>
        [Fact]
        public void SavedProjectLoadsByNameFromTheSession()
        {
            // The database folder is set for the whole process; finally clears it again even if an
            // assertion fails.
            Environment.SetEnvironmentVariable("TRUEPLANNING_DATABASE", TempDir());
            try
            {
                MakeProject(TPUtility.TP2014SR2Name, TempDir(), d => d.SaveProject());

                // The fresh folder holds only this project, so Single gets its one row.
                System.Data.DataRow listed = Data(TPUtility.TP2014SR2Name).GetProjectList().Rows.Cast<System.Data.DataRow>().Single();
                Assert.Equal("Radar", listed["Project Name"]);
                Assert.Equal(Environment.UserName, listed["Owner"]);

                ITPData data = Data(TPUtility.TP2014SR2Name);
                data.LoadAndCalcProject("Radar");
                // The four cost objects that MakeProject built.
                Assert.Equal(4, data.GetCostObjectListFast().coList.Count);
            }
            finally
            {
                Environment.SetEnvironmentVariable("TRUEPLANNING_DATABASE", null);
            }
        }
    }
}
