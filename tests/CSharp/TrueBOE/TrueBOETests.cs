/*
 * Builds a project with four hardware components through TruePlanning162 and saves it in a temp
 * folder with a configuration choosing WBS "M1", then drives the report engine over it. Engine
 * assembles a DataEngine by reflection instead of its constructor. Most tests call Open to load
 * the project, pick the mapping and fill the CER and report data, then check the workbook, data
 * tables, Word report or exported files. Configure rewrites the saved configuration and must run
 * before Open to take effect. Call runs ReportEngine's private steps and rethrows their own
 * exceptions.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using SpreadsheetGear;
using TrueBOE;
using TrueBOE.Model;
using TruePlanningStandIn;
using Xunit;

namespace Program.Tests.TrueBOE
{
    /// <summary>
    /// xUnit makes a new instance for each test, so every test gets its own folder, project file
    /// and engine, and Dispose deletes them afterwards.
    /// </summary>
    public class TrueBOETests : IDisposable
    {
        /// <summary>
        /// A new GUID names the folder, so tests never share files; every file the tests write goes
        /// under it.
        /// </summary>
        private readonly string _folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
        private readonly string _file;
        /// <summary>
        /// The engine is handed these same two instances, so tests read results from _dataSource
        /// and steer the engine through _configuration.
        /// </summary>
        private readonly ReportDataSource _dataSource = new ReportDataSource();
        private readonly ReportConfiguration _configuration = new ReportConfiguration();
        private readonly DataEngine _engine;

        /// <summary>The project the tests open, saved by the TruePlanning stand-in with a configuration choosing WBS "M1".</summary>
        public TrueBOETests()
        {
            // The folder must exist before SaveAs writes the project into it.
            Directory.CreateDirectory(_folder);
            _file = Path.Combine(_folder, "Estimate.tpprj");
            // The new project is passed in because _file does not exist yet, so Configure saves it
            // rather than reopening the file.
            Configure(new UserConfiguration { SelectMappingName = "M1" }, MakeProject());
            // The engine is built after the file exists but does not open it; each test opens it
            // itself.
            _engine = Engine(_dataSource, _configuration);
        }

        /// <summary>
        /// The project the tests open, made and saved by the TruePlanning stand-in for Jan and Feb
        /// 2024: under the system, hardware components Widget (weight 4, noted), Spare (weight
        /// 100, the default), Mount (20) and Bracket (50); the widget's development engineer and
        /// material mapped to element 1.2 "Design" of WBS "M1", and their worksheet burdens
        /// (labor: overhead 50 %, overtime 10 %, G&amp;A 10 %; material: 20 % burden, G&amp;A 10 %).
        /// No configuration is saved in it yet.
        /// </summary>
        private static Project MakeProject()
        {
            Project p = new TruePlanning162().Inner.NewProject("Estimate", null, null);
            p.StartDate = new DateTime(2024, 1, 1);
            // 2024 is a leap year, so ending on 29 February covers exactly two whole months,
            // January and February.
            p.EndDate = new DateTime(2024, 2, 29);
            CostObjectDefinition hardware = Catalog.Definitions.ItemByName("Hardware Component");
            CostObject widget = p.NewCostObject(hardware, "Widget", p.CostObjects.List[0]);
            widget.Inputs.ItemByName("Weight").Value = 4.0;
            // This note text is what the Word report test looks for.
            widget.Inputs.ItemByName("Weight").Note = "Lighter casing";
            p.NewCostObject(hardware, "Spare", p.CostObjects.List[0]);
            p.NewCostObject(hardware, "Mount", p.CostObjects.List[0]).Inputs.ItemByName("Weight").Value = 20.0;
            p.NewCostObject(hardware, "Bracket", p.CostObjects.List[0]).Inputs.ItemByName("Weight").Value = 50.0;
            // This is the project's only WBS, so GetMappingNames returns just "M1".
            p.Wbs["M1"] = new List<string[]> { new[] { "1", "Program" }, new[] { "1.1", "Management" }, new[] { "1.2", "Design" } };
            // Only the widget's development resources are mapped, all fully to element 1.2, so 1.2
            // is the one element with data.
            foreach (Resource r in widget.Activities.ItemByName("Development").Resources.List)
            {
                r.Mappings.Add(new WbsMapping { NodePath = "1.2", PercentLabor = 100, PercentNonLabor = 100 });
            }
            // The rates are fractions: overhead 0.5 on 3000 direct is 1500; overtime 0.1 on 3000 +
            // 1500 is 450; G&A 0.1 on 4950 is 495.
            WorksheetResource engineer = p.WorksheetSets.Default.Rate("Hardware Component", "Development", "Engineer", out _);
            engineer.Overhead = 0.5;
            engineer.Overtime = 0.1;
            engineer.GeneralAndAdministrative = 0.1;
            WorksheetResource material = p.WorksheetSets.Default.Rate("Hardware Component", "Development", "Material", out _);
            // Burden 0.2 on 750 material gives 900, and G&A 0.1 on that adds 90, for 990.
            material.MaterialBurden = 0.2;
            material.GeneralAndAdministrative = 0.1;
            return p;
        }

        public void Dispose()
        {
            // The recursive delete also removes the report and export files written into the
            // folder.
            if (Directory.Exists(_folder))
            {
                Directory.Delete(_folder, true);
            }
        }

        /// <summary>Saves the configuration into the project file, as the program's Save does.</summary>
        private void Configure(UserConfiguration saved, Project project = null)
        {
            // With no project given, the saved file is reopened, so this form only works after the
            // constructor has written _file.
            project = project ?? new StandInApplication().OpenProject(_file);
            // The configuration is stored in the project as JSON text, which the engine reads back
            // when the project is opened.
            project.BOEConfiguration = JsonConvert.SerializeObject(saved);
            project.SaveAs(_file);
        }

        /// <summary>
        /// The engine as MainWindow builds it, behind its constructor's line that starts
        /// TruePlanning through COM by the class id of the 16.2 application (which Mono can't):
        /// that application, the stand-in's, takes its place.
        /// </summary>
        private static DataEngine Engine(ReportDataSource dataSource, ReportConfiguration configuration)
        {
            // GetUninitializedObject runs neither the constructor nor any field initializer, so
            // each field the tested calls use must be set below; any other stays null.
            var engine = (DataEngine)FormatterServices.GetUninitializedObject(typeof(DataEngine));
            // The names must match the private instance fields exactly; otherwise GetField returns
            // null and Set throws a NullReferenceException.
            Set(engine, "_tpApiSupport", new TPApiSupport_16_2.TPApiSupport());
            Set(engine, "_application", new TruePlanning162());
            Set(engine, "_projectIds", new HashSet<string>());
            Set(engine, "_priceChartControl", new PRICEChartLibrary.PRICEChartControl());
            // These are the test's own instances, so the results land where the tests look for
            // them.
            Set(engine, "_reportDataSource", dataSource);
            Set(engine, "_reportConfiguration", configuration);
            return engine;
        }

        private static void Set(object target, string field, object value)
        {
            // This lookup does not find private fields declared on a base class, only those of
            // DataEngine's own type.
            target.GetType().GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).SetValue(target, value);
        }

        /// <summary>Open as DataSourceView and MainWindow run it: open, choose the mapping, load.</summary>
        private void Open()
        {
            Tuple<string, string> opened = _engine.OpenProject(_file);
            // The test requires the second item of the returned pair to be an empty string.
            Assert.Equal(string.Empty, opened.Item2);
            Assert.Equal(new[] { "M1" }, _engine.GetMappingNames(opened.Item1));
            // The order follows the window: the mapping is chosen first, FillCER takes its name,
            // then the report tables are created and filled.
            _configuration.SelectMappingName = "M1";
            _engine.FillCER(_configuration.SelectMappingName);
            _engine.CreateReportData();
            _engine.FillReportData();
        }

        /// <summary>The first main data row of a resource of the widget's development.</summary>
        private DataRow MainRow(string resource)
        {
            // First throws InvalidOperationException if no row matches; a resource has one row per
            // month, and the cost checks treat the first one as January.
            return _dataSource.MainDataTable.AsEnumerable().First(r => r[NameDefinition.CostObject].ToString() == "Widget"
                && r[NameDefinition.Activity].ToString() == "Development" && r[NameDefinition.Resource].ToString() == resource);
        }

        [Fact]
        public void OpenLoadsTheReportDataIntoRateMainMappingAndActivitySheets()
        {
            Open();

            IWorksheets sheets = _dataSource.Workbook.Worksheets;
            Assert.NotNull(sheets["Direct Rates"]);
            Assert.NotNull(sheets["Burden Rates"]);
            Assert.NotNull(sheets["Mapping_M1"]);
            IWorksheet main = sheets["Main Data"];
            // Widget: 10 h a unit of its inputs (4 + 5 + 1), 60 % on development: 60 h over two
            // months. Jan labor: 30 h at 100 = 3000 direct, overhead 1500, overtime 450: 4950, G&A 495.
            int total = _dataSource.MainDataColumnAddressDict[NameDefinition.TotalCost].Index;
            DataRow labor = MainRow("Engineer");
            // With G&A the row total is 4950 + 495 = 5445, compared to six decimal places; the
            // sheet row sits one below the row's index in the table.
            Assert.Equal(5445, Convert.ToDouble(main.Cells[_dataSource.MainDataTable.Rows.IndexOf(labor) + 1, total].Value), 6);
            // Jan material: a quarter of 100 a labor hour, 750, with a burden of 20 % = 900, G&A 90.
            Assert.Equal(990, Convert.ToDouble(main.Cells[_dataSource.MainDataTable.Rows.IndexOf(MainRow("Material")) + 1, total].Value), 6);
            // The activity total sums both months of labor and material: 2 × 5445 + 2 × 990 =
            // 12870.
            Assert.Equal(5445 * 2 + 990 * 2, _dataSource.ActivityIdToRowIndexesDict[labor[NameDefinition.ActivityID].ToString()].TotalCost, 6);
        }

        [Fact]
        public void CERSelectionPerWBSActivityTakesTheCostObjectsOfItsResources()
        {
            var saved = new UserConfiguration { SelectMappingName = "M1" };
            saved.Options.WBSActRes = true;
            // The option is saved into the file before Open, since Open reads the configuration
            // from the project.
            Configure(saved);

            Open();

            DataTable perActivity = _dataSource.CERDataSet.Tables[NameDefinition.CERSelectionForCostObjectsJalvelinTableName];
            // Exactly one row is expected, because only element 1.2 has mapped resources, and they
            // all belong to one cost object.
            DataRow row = Assert.Single(perActivity.AsEnumerable());
            Assert.Equal("1.2", row[NameDefinition.MappingItemID]);
            // "1.1" is the widget's cost object id, the owner of the resources mapped to 1.2.
            Assert.Equal("1.1", row[NameDefinition.CostObjectID]);
        }

        [Fact]
        public void CreateWritesTheWorkbookAndTheWordReport()
        {
            var saved = new UserConfiguration { SelectMappingName = "M1" };
            saved.Options.ShowHistoricalDataTable = true;
            saved.Options.IncludeInputDiff = true;
            var selections = new WBSCERSelectionForCostObject { MappingName = "M1" };
            // The two mapping items both take the widget's weight on the X axis and its labor
            // requirements on the Y axis.
            foreach (string item in new[] { "1.2.1", "1.2.2" })
            {
                selections.CERSelectionForCostObjects.Add(new CERSelectionForCostObject
                {
                    MappingItemId = item, CostObjectId = "1.1", InputName = "Weight", XAxisItemName = "Weight", XAxisItemShortName = "Weight", XAxisItemGroupShortName = "Inputs",
                    YAxisItemName = "Resource Labor Requirements", YAxisItemShortName = "ResourceLaborRequirements", YAxisItemGroupShortName = "Resources",
                });
            }
            saved.WBSCERSelectionForCostObjects.Add(selections);
            Configure(saved);
            Open();
            // Create reloads the data with the CER columns, then writes the report.
            _configuration.CalculateCER = true;
            _configuration.CreateMainDataColumnToDataTypeDict();
            _engine.CreateReportData();
            _engine.FillReportData();
            string folder = _folder;
            // ReportPath is the folder plus a trailing separator; the checks below read BOE.xlsx
            // and BOE.docx from it.
            _configuration.ReportPath = folder + Path.DirectorySeparatorChar;
            _configuration.ReportName = "BOE";
            var report = new ReportEngine(_dataSource, _configuration);

            Call(report, "WriteoutExcelDataFile", _configuration.ReportPath, _configuration.ReportName);
            // A picture another report left in the temp folder under a name of its own does not stop this one.
            string otherPicture = Path.Combine(Path.GetTempPath(), Guid.Empty + NameDefinition.ExtensionJPEG);
            // A directory sits under a picture's file name, so no file can be written at that path
            // while the report is built.
            Directory.CreateDirectory(otherPicture);
            try
            {
                WriteWordReport(report, Path.Combine(folder, "BOE.docx"));
            }
            finally
            {
                // This non-recursive Delete works because the directory was left empty, and it
                // runs in finally so the directory never outlives the test.
                Directory.Delete(otherPicture);
            }

            // Opening the file with ClosedXML also shows it is a readable workbook.
            using (var workbook = new ClosedXML.Excel.XLWorkbook(Path.Combine(folder, "BOE.xlsx")))
            {
                Assert.True(workbook.Worksheets.Contains("Main Data"));
            }
            // Body text is joined without separators, so the checks below look for substrings.
            string text = DocxText(Path.Combine(folder, "BOE.docx"));
            Assert.Contains(NameDefinition.SummaryofMapping, text);
            Assert.Contains("Engineer", text);
            Assert.Contains(NameDefinition.APPENDIX, text);
            // The engineer's development hours: 10 an input unit, 60 %, as the weight steps: 6 (x + 5 + 1).
            Assert.Contains("y = 6x + 36", text);
            Assert.Contains(NameDefinition.GoodnessOfFit, text);
            // This is the widget's weight note set in MakeProject.
            Assert.Contains("Lighter casing", text);
            using (var docx = System.IO.Compression.ZipFile.OpenRead(Path.Combine(folder, "BOE.docx")))
            {
                // A docx is a zip package, and an entry under media/ shows a picture was embedded.
                Assert.Contains(docx.Entries, e => e.FullName.Contains("media/"));
            }
        }

        /// <summary>
        /// WriteoutWordReport's steps on the Word stand-in's document, behind its line that starts
        /// Word through COM (which Mono can't).
        /// </summary>
        private static void WriteWordReport(ReportEngine report, string fileName)
        {
            var word = new Microsoft.Office.Interop.Word.ApplicationClass();
            var document = word.Documents.Add();
            // The format is adjusted first, so the page width and margins copied to the report are
            // those of the adjusted page.
            Call(report, "PreDocumentFormatAdjust", document);
            report.PageWidth = document.PageSetup.PageWidth;
            report.LeftMargin = document.PageSetup.LeftMargin;
            report.RightMargin = document.PageSetup.RightMargin;
            Call(report, "WriteDocumentSummary", document);
            Call(report, "InsertPageBreak", document);
            Call(report, "AddTableOfContents", document);
            Call(report, "InsertPageBreak", document);
            Call(report, "WriteMappingSummary", document);
            Call(report, "WriteItems", document, string.Empty, report.GetItemActColumnDict(), report.GetItemResColumnDict());
            // The input-diff section is written only when the option is on, as the Create test
            // sets it.
            if (report.ReportConfiguration.UserConfiguration.Options.IncludeInputDiff)
            {
                Call(report, "InsertPageBreak", document);
                Call(report, "WriteInputDiff", document);
            }
            Call(report, "WriteAppendix", document);
            Call(report, "PostDocumentFormatAdjust", document);
            // The interop SaveAs takes its argument as an object by ref, so the name goes into a
            // local first.
            object name = fileName;
            document.SaveAs(ref name);
        }

        private static object Call(object target, string method, params object[] arguments)
        {
            try
            {
                // Only non-public instance methods are found; a missing name gives null and a
                // NullReferenceException, and an overloaded name throws AmbiguousMatchException.
                return target.GetType().GetMethod(method, System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).Invoke(target, arguments);
            }
            catch (System.Reflection.TargetInvocationException e)
            {
                // The inner exception is rethrown with its own stack, so a failing step shows the
                // engine's exception instead of TargetInvocationException.
                System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(e.InnerException).Throw();
                throw;
            }
        }

        private static string DocxText(string fileName)
        {
            // The false argument opens the document read-only.
            using (var document = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(fileName, false))
            {
                return document.MainDocumentPart.Document.Body.InnerText;
            }
        }

        [Fact]
        public void AProjectNeverConfiguredOpensWithTheDefaultConfiguration()
        {
            string fresh = Path.Combine(_folder, "Fresh.tpprj");
            // This file is saved without any BOE configuration.
            MakeProject().SaveAs(fresh);

            Assert.Equal(string.Empty, _engine.OpenProject(fresh).Item2);
            _engine.FillCER("M1");
            // Comparing JSON strings checks every serialized member: the loaded configuration must
            // equal a fresh default one choosing "M1".
            Assert.Equal(JsonConvert.SerializeObject(new UserConfiguration { SelectMappingName = "M1" }), JsonConvert.SerializeObject(_configuration.UserConfiguration));
            _configuration.SelectMappingName = "M1";
            _engine.CreateReportData();
            _engine.FillReportData();
            // MainRow throws if no engineer row exists, so this shows the report data was built.
            Assert.NotNull(MainRow("Engineer"));
        }

        [Fact]
        public void SaveKeepsTheConfigurationInTheProjectAndOpenReadsItBack()
        {
            Open();
            _configuration.UserConfiguration.Options.ShowLaborCost = true;

            // An empty path saves into the opened project file, as the reopening below reads it
            // from _file.
            _engine.SaveUserConfiguration(string.Empty);

            var reopened = new ReportConfiguration();
            // A second engine with fresh instances, so nothing carries over from _engine except
            // the file.
            DataEngine engine = Engine(new ReportDataSource(), reopened);
            engine.OpenProject(_file);
            engine.FillCER("M1");
            // The saved configuration is checked after FillCER, by which point the engine has
            // loaded it.
            Assert.True(reopened.UserConfiguration.Options.ShowLaborCost);
            Assert.Equal("M1", reopened.UserConfiguration.SelectMappingName);
        }

        [Fact]
        public void SaveOfAProjectOfAnUnknownTypeGoesToTheNewFile()
        {
            Open();
            Assert.True(_engine.IsProjectCurrentVersion());
            // Changing only the project type flips IsProjectCurrentVersion from true to false.
            _dataSource.ProjectProperties.ProjectType = Global.ProjectTypes.UNKNOWN;
            Assert.False(_engine.IsProjectCurrentVersion());
            // The original bytes are kept to prove the save below leaves this file untouched.
            byte[] original = File.ReadAllBytes(_file);

            // With a path given, the configuration goes to that new file instead.
            _engine.SaveUserConfiguration(Path.Combine(_folder, "Estimate 2.tpprj"));

            Assert.Equal("M1", JsonConvert.DeserializeObject<UserConfiguration>(new StandInApplication().OpenProject(Path.Combine(_folder, "Estimate 2.tpprj")).BOEConfiguration).SelectMappingName);
            Assert.Equal(original, File.ReadAllBytes(_file));
        }

        [Fact]
        public void ProPricerExportWritesTheTaskResourceRateAndTimePhasedFiles()
        {
            Open();
            string folder = _folder;

            // The other files share the base name Est and the folder of the given path: .xml,
            // .csv, .bur and .ddr.
            _engine.ExportProPricerFiles(Path.Combine(folder, "Est.tsk"));

            Assert.Contains("\"1.2\",\"Design\",\"1\"", File.ReadAllLines(Path.Combine(folder, "Est.tsk")));
            var resources = System.Xml.Linq.XDocument.Load(Path.Combine(folder, "Est.xml")).Root.Elements("Resource").ToList();
            // Resources are numbered R1 and R2 in this order.
            Assert.Equal(new[] { "R1:Engineer", "R2:Material" }, resources.Select(r => r.Attribute("Id").Value + ":" + r.Attribute("Name").Value));
            string[] timePhased = File.ReadAllLines(Path.Combine(folder, "Est.csv"));
            // The engineer's February has 30 hours and no cost, and the material's January has 750
            // cost and no hours, matching 60 hours over two months.
            Assert.Contains("\"1.2\",\"R1\",\"02/01/2024\",\"30\",\"0\"", timePhased);
            Assert.Contains("\"1.2\",\"R2\",\"01/01/2024\",\"0\",\"750\"", timePhased);
            // The burden file carries the engineer's overhead of 0.5 from MakeProject.
            Assert.Contains("\"A_1_Engineer_Burden Pool\",\"Overhead\",\"0.5\"", File.ReadAllLines(Path.Combine(folder, "Est.bur")));
            string[] directRates = File.ReadAllLines(Path.Combine(folder, "Est.ddr"));
            // Names here carry an "A_1_" prefix; the per-activity export below has none.
            Assert.StartsWith("\"A_1_Engineer\",\"Labor\"", directRates[0]);
            Assert.EndsWith(",\"2024-01-01\",\"100\"", directRates[0]);
        }

        [Fact]
        public void ProPricerExportPerWBSActivityRatesTheBaseYearAtTheMonthsAverage()
        {
            var saved = new UserConfiguration { SelectMappingName = "M1" };
            saved.Options.WBSActRes = true;
            Configure(saved);
            Open();

            _engine.ExportProPricerFiles(Path.Combine(_folder, "Est.tsk"));

            // The engineer costs 100 an hour in both months, the material a rate of 1 a month.
            string[] directRates = File.ReadAllLines(Path.Combine(_folder, "Est.ddr"));
            // The base-year rate is the average over the months: (100 + 100) / 2 = 100 for the
            // engineer and (1 + 1) / 2 = 1 for the material.
            Assert.StartsWith("\"Engineer\",\"Labor\",\"Engineer\",,,\"Engineer_Burden Pool\",\"Hours\",\"100\",", directRates[0]);
            Assert.StartsWith("\"Material\",\"Material\",\"Material\",,,\"Material_Burden Pool\",\"Cost\",\"1\",", directRates[1]);
        }

        [Fact]
        public void ResourceByYearWritesTheYearsAfterAYearOfZeroCosts()
        {
            Open();
            // The column dictionary is rebuilt after the option changes, so it includes the
            // by-year columns.
            _configuration.UserConfiguration.Options.IncludeResourceByYear = true;
            _configuration.CreateReportTableResourcesColumnDict();
            // The widget's development, its January moved to a December 2023 that costs nothing.
            DataTable resources = _dataSource.MainDataTable.AsEnumerable().Where(r => r[NameDefinition.CostObject].ToString() == "Widget"
                && r[NameDefinition.Activity].ToString() == "Development").CopyToDataTable();
            foreach (DataRow row in resources.AsEnumerable().Where(r => r.Field<DateTime>(NameDefinition.Period).Month == 1))
            {
                row[NameDefinition.Period] = new DateTime(2023, 12, 1);
                row[NameDefinition.TotalCost] = 0d;
            }
            var word = new Microsoft.Office.Interop.Word.ApplicationClass();
            var document = word.Documents.Add();

            // The private step runs directly on the edited table, so no whole report is needed.
            Call(new ReportEngine(_dataSource, _configuration), "WriteResourceByYear", document, resources, _configuration.ReportTableResourceByYearColumnDict);

            object name = Path.Combine(_folder, "Years.docx");
            document.SaveAs(ref name);
            string text = DocxText((string)name);
            // The year whose costs are all zero gets no heading, while 2024 still does.
            Assert.DoesNotContain(NameDefinition.Resource + ": 2023", text);
            Assert.Contains(NameDefinition.Resource + ": 2024", text);
        }

        [Fact]
        public void OptionsChangeTheReportsResourceColumns()
        {
            Open();
            // Edits go to a clone, so the live options stay unchanged until Copy.
            Options edited = _configuration.UserConfiguration.Options.Clone();
            edited.ShowLaborCost = true;
            edited.ShowTotalCost = true;

            // OptionsView's OK: the edits go into the live options, then the columns are rebuilt.
            _configuration.UserConfiguration.Options.Copy(edited);
            _configuration.CreateReportTableResourcesColumnDict();

            // The keys are the column headings, with the currency sign in them.
            Assert.Contains("Labor ($)", _configuration.ReportTableResourcesColumnDict.Keys);
            Assert.Contains("Total ($)", _configuration.ReportTableResourcesColumnDict.Keys);
        }

        [Fact]
        public void CERSelectionPerCostObjectTypeIsCopiedToItsCostObjects()
        {
            var saved = new UserConfiguration { SelectMappingName = "M1" };
            var selections = new WBSCERSelectionForCostObject { MappingName = "M1" };
            selections.CERSelectionForCostObjects.Add(new CERSelectionForCostObject { MappingItemId = "1.1.1", CostObjectId = "1.1", CostObjectDefinitionName = "Hardware Component" });
            selections.CERSelectionForCostObjects.Add(new CERSelectionForCostObject { MappingItemId = "1.1.3", CostObjectId = "1.2", CostObjectDefinitionName = "Software Component", InputName = "Size" });
            saved.WBSCERSelectionForCostObjects.Add(selections);
            var byType = new CERSelectionsForCostObjectType { MappingName = "M1" };
            byType.CERSelectionForCostObjectTypes.Add(new CERSelectionForCostObjectType { CostObjectDefinitionName = "Hardware Component", InputName = "Weight", XAxisItemShortName = "Weight", YAxisItemShortName = "ActivityCosts" });
            saved.CERSelectionsForCostObjectTypes.Add(byType);
            // No project is opened; the configuration is assigned directly, and
            // UpdateCERSelectionForCostObjects works only on it.
            _configuration.UserConfiguration = saved;

            new ReportEngine(_dataSource, _configuration).UpdateCERSelectionForCostObjects();

            // The hardware selection takes its input and Y axis from the Hardware Component type
            // entry.
            Assert.Equal("Weight", selections.CERSelectionForCostObjects[0].InputName);
            Assert.Equal("ActivityCosts", selections.CERSelectionForCostObjects[0].YAxisItemShortName);
            // The software selection keeps its own input, since no type entry names Software
            // Component.
            Assert.Equal("Size", selections.CERSelectionForCostObjects[1].InputName);
        }

        [Fact]
        public void SensitivityFitsTheChosenEquationAndItsFitToHistoricalData()
        {
            // The engineer's hours of the design grow with the widget's weight as y = 10x + 5.
            Sensitivity sensitivity = Sensitivity.FromJson(new JObject
            {
                ["findingContentId"] = "F1", ["inputName"] = "Weight", ["defaultValue"] = 2.0, ["currentValue"] = new JObject { ["xAxisValue"] = 3.0 },
                ["xAxisItemName"] = "Weight", ["xAxisItemShortName"] = "Weight", ["yAxisItemName"] = "Design", ["yAxisItemShortName"] = "ResourceLaborRequirements",
                ["points"] = new JArray(new[] { 1.0, 2.0, 4.0, 5.0 }.Select(x => new JObject { ["xAxisValue"] = x, ["yValues"] = new JObject { ["Design:Engineer"] = 10 * x + 5 } })),
            }.ToString());
            var options = new Options { EquationType = Global.EquationType.Power, ShowChart = false };

            // Historical points arrive as a JSON array of name, x and y.
            sensitivity.Calculate("[[\"Old 1\",1,16],[\"Old 2\",2,24],[\"Old 3\",4,46]]", options, null);

            SensitivityResult power = sensitivity.XItemYItemToBytesDict[Tuple.Create("Weight", "Design:Engineer")];
            Assert.StartsWith("Power", power.Equation);
            // With ShowChart off, the test expects no chart bytes, only the equation.
            Assert.Null(power.Bytes);

            // The points lie exactly on a line, so the best-R² choice should be linear.
            options.EquationType = Global.EquationType.BestR2;
            sensitivity.Calculate("[[\"Old 1\",1,16],[\"Old 2\",2,24],[\"Old 3\",4,46]]", options, null);
            SensitivityResult best = sensitivity.XItemYItemToBytesDict[Tuple.Create("Weight", "Design:Engineer")];
            Assert.Equal("y = 10*x + 5", best.LiteralEquation);
            // At the current value 3 the line gives 10 × 3 + 5 = 35.
            Assert.Equal(35, best.CalculatedYValue, 9);
            // At the historical weights 1, 2 and 4 the line gives 15, 25 and 45.
            Assert.Equal(new[] { 15.0, 25.0, 45.0 }, best.ExpectedYValue.Select(v => Math.Round(v, 9)));

            var fit = new AldaVio.Statistics.PRICEGoodnessOfFit(new[] { 1.0, 2, 4 }, new[] { 16.0, 24, 46 }, best.ExpectedYValue.ToArray(), true);
            // The residuals 1, -1 and 1 sum to 3 when squared; divided by n − 2 = 1 that gives a
            // standard error of √3.
            Assert.Equal(Math.Sqrt(3), fit.StandardError, 9);
            double mean = (16 + 24 + 46) / 3.0;
            // The mean is 86 / 3 ≈ 28.67, the total sum of squares ≈ 482.67, so R² ≈ 1 − 3 /
            // 482.67 ≈ 0.9938.
            Assert.Equal(1 - 3 / new[] { 16.0, 24, 46 }.Sum(y => (y - mean) * (y - mean)), fit.R2, 9);
        }

        [Fact]
        public void TheLicenceCheckRefusesSoTheWindowCloses()
        {
            // MainWindow's CheckLicense passes only an empty message; the licence library refuses here.
            Assert.False(string.IsNullOrEmpty(Global.LicenseInfo.ErrorMessage));
        }
    }
}
