using System;
using System.Data;
using System.IO;
using System.Linq;
using Newtonsoft.Json;
using SpreadsheetGear;
using TrueBOE;
using TrueBOE.Model;
using Xunit;

namespace Program.Tests.TrueBOE
{
    public class TrueBOETests : IDisposable
    {
        private readonly string _folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
        private readonly TrueBOEProject _project = new TrueBOEProject();
        private readonly ReportDataSource _dataSource = new ReportDataSource();
        private readonly ReportConfiguration _configuration = new ReportConfiguration();
        private readonly DataEngine _engine;

        public TrueBOETests()
        {
            var saved = new UserConfiguration { SelectMappingName = "M1" };
            _project.BOEConfiguration = JsonConvert.SerializeObject(saved);
            _engine = _project.Engine(_dataSource, _configuration);
        }

        public void Dispose()
        {
            if (Directory.Exists(_folder))
            {
                Directory.Delete(_folder, true);
            }
        }

        /// <summary>Open as DataSourceView and MainWindow run it: open, choose the mapping, load.</summary>
        private void Open()
        {
            Tuple<string, string> opened = _engine.OpenProject("Estimate.tpprj");
            Assert.Equal("P1", opened.Item1);
            Assert.Equal(new[] { "M1" }, _engine.GetMappingNames(opened.Item1));
            _configuration.SelectMappingName = "M1";
            _engine.FillCER(_configuration.SelectMappingName);
            _engine.CreateReportData();
            _engine.FillReportData();
        }

        [Fact]
        public void OpenLoadsTheReportDataIntoRateMainMappingAndActivitySheets()
        {
            Open();

            Assert.Equal("M1", _project.Features["MappingName"]);
            IWorksheets sheets = _dataSource.Workbook.Worksheets;
            Assert.NotNull(sheets["Direct Rates"]);
            Assert.NotNull(sheets["Burden Rates"]);
            Assert.NotNull(sheets["Mapping_M1"]);
            Assert.NotNull(sheets["A1"]);
            IWorksheet main = sheets["Main Data"];
            // Jan labor: 10 h at 100 = 1000 direct, fringe 300, overhead 650, overtime 195: 2145, G&A 214.5.
            int total = _dataSource.MainDataColumnAddressDict[NameDefinition.TotalCost].Index;
            Assert.Equal(2359.5, Convert.ToDouble(main.Cells[1, total].Value), 6);
            // Jan material: 500 with a burden of 20 % = 600, G&A 60.
            Assert.Equal(660.0, Convert.ToDouble(main.Cells[3, total].Value), 6);
            Assert.Equal(2359.5 * 3 + 660, _dataSource.ActivityIdToRowIndexesDict["A1"].TotalCost, 6);
        }

        [Fact]
        public void CERSelectionPerWBSActivityTakesTheCostObjectsOfItsResources()
        {
            var saved = new UserConfiguration { SelectMappingName = "M1" };
            saved.Options.WBSActRes = true;
            _project.BOEConfiguration = JsonConvert.SerializeObject(saved);

            Open();

            DataTable perActivity = _dataSource.CERDataSet.Tables[NameDefinition.CERSelectionForCostObjectsJalvelinTableName];
            DataRow row = Assert.Single(perActivity.AsEnumerable());
            Assert.Equal("1.1", row[NameDefinition.MappingItemID]);
            Assert.Equal("1.1", row[NameDefinition.CostObjectID]);
        }

        [Fact]
        public void CreateWritesTheWorkbookAndTheWordReport()
        {
            var saved = new UserConfiguration { SelectMappingName = "M1" };
            saved.Options.ShowHistoricalDataTable = true;
            saved.Options.IncludeInputDiff = true;
            var selections = new WBSCERSelectionForCostObject { MappingName = "M1" };
            foreach (string item in new[] { "1.1.1", "1.1.2" })
            {
                selections.CERSelectionForCostObjects.Add(new CERSelectionForCostObject
                {
                    MappingItemId = item, CostObjectId = "1.1", InputName = "Weight", XAxisItemName = "Weight", XAxisItemShortName = "Weight", XAxisItemGroupShortName = "Inputs",
                    YAxisItemName = "Engineer", YAxisItemShortName = "ResourceLaborRequirements", YAxisItemGroupShortName = "Resources",
                });
            }
            saved.WBSCERSelectionForCostObjects.Add(selections);
            _project.BOEConfiguration = JsonConvert.SerializeObject(saved);
            Open();
            // Create reloads the data with the CER columns, then writes the report.
            _configuration.CalculateCER = true;
            _configuration.CreateMainDataColumnToDataTypeDict();
            _engine.CreateReportData();
            _engine.FillReportData();
            string folder = _folder;
            Directory.CreateDirectory(folder);
            _configuration.ReportPath = folder + Path.DirectorySeparatorChar;
            _configuration.ReportName = "BOE";
            var report = new ReportEngine(_dataSource, _configuration);

            Call(report, "WriteoutExcelDataFile", _configuration.ReportPath, _configuration.ReportName);
            // A picture another report left in the temp folder under a name of its own does not stop this one.
            string otherPicture = Path.Combine(Path.GetTempPath(), Guid.Empty + NameDefinition.ExtensionJPEG);
            Directory.CreateDirectory(otherPicture);
            try
            {
                WriteWordReport(report, Path.Combine(folder, "BOE.docx"));
            }
            finally
            {
                Directory.Delete(otherPicture);
            }

            using (var workbook = new ClosedXML.Excel.XLWorkbook(Path.Combine(folder, "BOE.xlsx")))
            {
                Assert.True(workbook.Worksheets.Contains("Main Data"));
            }
            string text = DocxText(Path.Combine(folder, "BOE.docx"));
            Assert.Contains(NameDefinition.SummaryofMapping, text);
            Assert.Contains("Engineer", text);
            Assert.Contains(NameDefinition.APPENDIX, text);
            Assert.Contains("y = 10x + 5", text);
            Assert.Contains(NameDefinition.GoodnessOfFit, text);
            Assert.Contains("Heavier casing", text);
            using (var docx = System.IO.Compression.ZipFile.OpenRead(Path.Combine(folder, "BOE.docx")))
            {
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
            if (report.ReportConfiguration.UserConfiguration.Options.IncludeInputDiff)
            {
                Call(report, "InsertPageBreak", document);
                Call(report, "WriteInputDiff", document);
            }
            Call(report, "WriteAppendix", document);
            Call(report, "PostDocumentFormatAdjust", document);
            object name = fileName;
            document.SaveAs(ref name);
        }

        private static object Call(object target, string method, params object[] arguments)
        {
            try
            {
                return target.GetType().GetMethod(method, System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).Invoke(target, arguments);
            }
            catch (System.Reflection.TargetInvocationException e)
            {
                System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(e.InnerException).Throw();
                throw;
            }
        }

        private static string DocxText(string fileName)
        {
            using (var document = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(fileName, false))
            {
                return document.MainDocumentPart.Document.Body.InnerText;
            }
        }

        [Fact]
        public void SaveKeepsTheConfigurationInTheProjectAndOpenReadsItBack()
        {
            Open();
            _configuration.UserConfiguration.Options.ShowLaborCost = true;

            _engine.SaveUserConfiguration(string.Empty);

            Assert.Equal(1, _project.Saves);
            var reopened = new ReportConfiguration();
            DataEngine engine = _project.Engine(new ReportDataSource(), reopened);
            engine.OpenProject("Estimate.tpprj");
            engine.FillCER("M1");
            Assert.True(reopened.UserConfiguration.Options.ShowLaborCost);
            Assert.Equal("M1", reopened.UserConfiguration.SelectMappingName);
        }

        [Fact]
        public void SaveOfAProjectOfAnUnknownTypeGoesToTheNewFile()
        {
            Open();
            _dataSource.ProjectProperties.ProjectType = Global.ProjectTypes.UNKNOWN;
            Assert.False(_engine.IsProjectCurrentVersion());

            _engine.SaveUserConfiguration("Estimate 2.tpprj");

            Assert.Equal("Estimate 2.tpprj", _project.SavedAs);
            Assert.Equal(0, _project.Saves);
        }

        [Fact]
        public void ProPricerExportWritesTheTaskResourceRateAndTimePhasedFiles()
        {
            Open();
            string folder = _folder;
            Directory.CreateDirectory(folder);

            _engine.ExportProPricerFiles(Path.Combine(folder, "Est.tsk"));

            Assert.Contains("\"1.1\",\"Design\",\"1\"", File.ReadAllLines(Path.Combine(folder, "Est.tsk")));
            var resources = System.Xml.Linq.XDocument.Load(Path.Combine(folder, "Est.xml")).Root.Elements("Resource").ToList();
            Assert.Equal(new[] { "R1:Engineer", "R2:Parts" }, resources.Select(r => r.Attribute("Id").Value + ":" + r.Attribute("Name").Value));
            string[] timePhased = File.ReadAllLines(Path.Combine(folder, "Est.csv"));
            Assert.Contains("\"1.1\",\"R1\",\"02/01/2024\",\"20\",\"0\"", timePhased);
            Assert.Contains("\"1.1\",\"R2\",\"01/01/2024\",\"0\",\"500\"", timePhased);
            Assert.Contains("\"WS1_1_Engineer_Burden Pool\",\"Fringe\",\"0.3\"", File.ReadAllLines(Path.Combine(folder, "Est.bur")));
            string[] directRates = File.ReadAllLines(Path.Combine(folder, "Est.ddr"));
            Assert.StartsWith("\"WS1_1_Engineer\",\"Labor\"", directRates[0]);
            Assert.EndsWith(",\"100\",\"110\"", directRates[0]);
        }

        [Fact]
        public void OptionsChangeTheReportsResourceColumns()
        {
            Open();
            Options edited = _configuration.UserConfiguration.Options.Clone();
            edited.ShowLaborCost = true;
            edited.ShowTotalCost = true;

            // OptionsView's OK: the edits go into the live options, then the columns are rebuilt.
            _configuration.UserConfiguration.Options.Copy(edited);
            _configuration.CreateReportTableResourcesColumnDict();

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
            _configuration.UserConfiguration = saved;

            new ReportEngine(_dataSource, _configuration).UpdateCERSelectionForCostObjects();

            Assert.Equal("Weight", selections.CERSelectionForCostObjects[0].InputName);
            Assert.Equal("ActivityCosts", selections.CERSelectionForCostObjects[0].YAxisItemShortName);
            Assert.Equal("Size", selections.CERSelectionForCostObjects[1].InputName);
        }

        [Fact]
        public void SensitivityFitsTheChosenEquationAndItsFitToHistoricalData()
        {
            Sensitivity sensitivity = Sensitivity.FromJson(TrueBOEProject.Sensitivity().ToString());
            var options = new Options { EquationType = Global.EquationType.Power, ShowChart = false };

            sensitivity.Calculate("[[\"Old 1\",1,16],[\"Old 2\",2,24],[\"Old 3\",4,46]]", options, null);

            SensitivityResult power = sensitivity.XItemYItemToBytesDict[Tuple.Create("Weight", "Design:Engineer")];
            Assert.StartsWith("Power", power.Equation);
            Assert.Null(power.Bytes);

            options.EquationType = Global.EquationType.BestR2;
            sensitivity.Calculate("[[\"Old 1\",1,16],[\"Old 2\",2,24],[\"Old 3\",4,46]]", options, null);
            SensitivityResult best = sensitivity.XItemYItemToBytesDict[Tuple.Create("Weight", "Design:Engineer")];
            Assert.Equal("y = 10*x + 5", best.LiteralEquation);
            Assert.Equal(35, best.CalculatedYValue, 9);
            Assert.Equal(new[] { 15.0, 25.0, 45.0 }, best.ExpectedYValue.Select(v => Math.Round(v, 9)));

            var fit = new AldaVio.Statistics.PRICEGoodnessOfFit(new[] { 1.0, 2, 4 }, new[] { 16.0, 24, 46 }, best.ExpectedYValue.ToArray(), true);
            Assert.Equal(Math.Sqrt(3), fit.StandardError, 9);
            double mean = (16 + 24 + 46) / 3.0;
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
