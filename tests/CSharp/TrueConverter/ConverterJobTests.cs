using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using CalmeBexApiBL;
using ClosedXML.Excel;
using Ionic.Zip;
using LanviNia;
using Microsoft.Win32;
using TruePlanningStandIn;
using Xunit;

namespace Program.Tests.TrueConverter
{
    /// <summary>
    /// Each of TrueConverter's jobs on a project that the TruePlanning stand-in made and saved
    /// calculated, behind the line that makes TruePlanning or Excel through COM (ConverterJobs).
    /// </summary>
    [Collection("TrueConverter")]
    public class ConverterJobTests : IDisposable
    {
        private readonly string dir = ConverterEngineTests.TempDir();
        private readonly List<string> messages = new List<string>();

        public void Dispose()
        {
            Directory.Delete(dir, true);
        }

        private static void Map(CostObject co, string activity, string resource, string path, double percent)
        {
            co.Activities.ItemByName(activity).Resources.ItemByName(resource).Mappings.Add(new WbsMapping { NodePath = path, PercentLabor = percent, PercentNonLabor = percent });
        }

        /// <summary>
        /// "Rover Program", April 2025 to March 2026, fiscal years from October: under the Space
        /// System "Rover" (integration complexity 3), Chassis (weight 60, manufacturing complexity
        /// 6), Wheel (weight 4, quantity 6) and the software Autonomy (2000 new lines). An input's
        /// hours are 10 a unit, 60 % of them in development, spread evenly over the 12 months; an
        /// engineer hour costs 100, material a quarter of that; the first worksheet row has 30 %
        /// overhead and 10 % G&amp;A. WBS "Product": 1.1 Mobility takes the chassis' development
        /// engineer and material and half the wheel's development engineer, 1.2 Software the
        /// autonomy's; WBS "Contract" has two top elements: A takes 40 % of the chassis'
        /// development engineer, B the wheel's production engineer.
        /// </summary>
        private string MakeRover(string database = null)
        {
            Project p = new TruePlanning162().Inner.NewProject("Rover Program", null, null);
            p.StartDate = new DateTime(2025, 4, 1);
            p.EndDate = new DateTime(2026, 3, 31);
            Items<CostObjectDefinition> d = Catalog.Definitions;
            CostObject rover = p.NewCostObject(d.ItemByName("Space System"), "Rover", p.CostObjects.List[0]);
            rover.Inputs.ItemByName("Integration Complexity").Value = 3.0;
            CostObject chassis = p.NewCostObject(d.ItemByName("Hardware Component"), "Chassis", rover);
            chassis.Inputs.ItemByName("Weight").Value = 60.0;
            chassis.Inputs.ItemByName("Manufacturing Complexity").Value = 6.0;
            CostObject wheel = p.NewCostObject(d.ItemByName("Hardware Component"), "Wheel", rover);
            wheel.Inputs.ItemByName("Weight").Value = 4.0;
            wheel.Inputs.ItemByName("Quantity").Value = 6.0;
            p.NewCostObject(d.ItemByName("Software Component"), "Autonomy", rover).Inputs.ItemByName("New Code Size").Value = 2000.0;
            p.Wbs["Product"] = new List<string[]> { new[] { "1", "Rover" }, new[] { "1.1", "Mobility" }, new[] { "1.2", "Software" } };
            p.Wbs["Contract"] = new List<string[]> { new[] { "A", "CLIN 0001" }, new[] { "B", "CLIN 0002" } };
            Map(chassis, "Development", "Engineer", @"Product.1 Rover.1\.1 Mobility", 100);
            Map(chassis, "Development", "Material", @"Product.1 Rover.1\.1 Mobility", 100);
            Map(wheel, "Development", "Engineer", @"Product.1 Rover.1\.1 Mobility", 50);
            Map(p.CostObjects.ItemByName("Autonomy"), "Development", "Engineer", @"Product.1 Rover.1\.2 Software", 100);
            Map(chassis, "Development", "Engineer", "Contract.A CLIN 0001", 40);
            Map(wheel, "Production", "Engineer", "Contract.B CLIN 0002", 100);
            WorksheetResource engineer = p.WorksheetSets.Default.Rate("System Folder", "Development", "Engineer", out _);
            engineer.Overhead = 30;
            engineer.GeneralAndAdministrative = 0.1;
            p.Calculate();
            string file = Path.Combine(database ?? dir, "Rover.tpprj");
            p.SaveAs(file);
            return file;
        }

        private TpToAceit Converter(string wbs = "Product")
        {
            return ConverterJobs.Converter(new ConverterJobs.Engine { Wbs = wbs }, messages);
        }

        private static string[] Row(IXLWorksheet sheet, int row)
        {
            return sheet.Row(row).Cells(1, sheet.LastColumnUsed().ColumnNumber()).Select(c => c.GetString()).ToArray();
        }

        /// <summary>
        /// The Results sheet of WBS "Contract" by fiscal year: its second top element is kept, and
        /// each element's one resource has a row of its own.
        /// </summary>
        [Fact]
        public void AceitImportFillsTheResultsSheetOfTheChosenWbs()
        {
            const string key = @"HKEY_CURRENT_USER\SOFTWARE\PRICE Systems\TruePlanning_16_2";
            object before = Registry.GetValue(key, "AppDataPath", null);
            Registry.SetValue(key, "AppDataPath", dir);
            try
            {
                string workbook = Path.Combine(dir, "Aceit.xlsx");
                var engine = new ConverterJobs.Engine { Wbs = "Contract" };
                ConverterJobs.AceitImport(ConverterJobs.Converter(engine, messages), MakeRover(), workbook);

                Assert.Equal(new[] { "Product", "Contract" }, engine.Offered);
                using (var book = new XLWorkbook(workbook))
                {
                    IXLWorksheet results = book.Worksheet("Results");
                    Assert.Equal(new[] { "Contract", "Total", "", "2025", "2026" }, Row(results, 1));
                    Assert.Equal(new[] { "A CLIN 0001", "Engineer", "B CLIN 0002", "Engineer" }, Enumerable.Range(2, 4).Select(r => results.Cell(r, 1).GetString().Trim()));
                    // A: 40 % of 402 h over 12 months, 6 of them in FY2025; B: 45 h.
                    Assert.Equal(new[] { 160.8, 80.4, 80.4, 45, 22.5, 22.5 }, new[] { 3, 5 }.SelectMany(r => new[] { 2, 4, 5 }.Select(c => Math.Round(results.Cell(r, c).GetDouble(), 6))));
                    IXLWorksheet rates = book.Worksheet("Rates");
                    IXLRow chassis = rates.RowsUsed().First(r => r.Cell(2).GetString() == "Hardware Component" && r.Cell(3).GetString() == "Development" && r.Cell(4).GetString() == "Engineer");
                    Assert.Equal(new[] { "HardwareComponentDevelopmentEngineer", "100", "$/Hour", "100" }, new[] { 5, 7, 8, 9 }.Select(c => chassis.Cell(c).GetString()));
                }
                Assert.True(File.Exists(Path.Combine(dir, "TruePlanning_16_2", "TrueConverter", "AceitUniqueIdList.xml")));
            }
            finally
            {
                if (before != null) Registry.SetValue(key, "AppDataPath", before);
                else Registry.CurrentUser.OpenSubKey(@"SOFTWARE\PRICE Systems\TruePlanning_16_2", true).DeleteValue("AppDataPath");
            }
        }

        [Fact]
        public void ProPricerImportWritesTasksTimePhasedResourcesBurdensAndRates()
        {
            ConverterJobs.ProPricerImport(Converter(), MakeRover(), dir);

            Assert.Empty(messages);
            string[] tasks = File.ReadAllLines(Path.Combine(dir, "tskFile.tsk"));
            Assert.Equal("1.1~2 Chassis Development~4/1/2025~3/1/2027~CLIN_BurdenPool~~~~1.1~~CLIN", tasks[1]);
            Assert.Contains("3.1~4 Autonomy Development~4/1/2025~3/1/2027~CLIN_BurdenPool~~~~1.2~~CLIN", tasks);
            string[] timePhased = File.ReadAllLines(Path.Combine(dir, "resData.csv"));
            Assert.Equal("\"1.1\",\"CLIN_Engineer\",\"\",\"\",\"\",\"\",\"H\",\"D\",\"2025-Apr\"" + string.Concat(Enumerable.Repeat(",\"33.5\"", 12)), timePhased[0]);
            Assert.Equal("\"1.1\",\"CLIN_Material\",\"\",\"\",\"\",\"\",\"\",\"D\",\"2025-Apr\"" + string.Concat(Enumerable.Repeat(",\"837.5\"", 12)), timePhased[1]);
            Assert.Equal("A_BurdenPool,A_BurdenPool,1/1/2013,2013,0.201,0.3,0.1,0,0", File.ReadLines(Path.Combine(dir, "burTest.bur")).First());
            string[] rates = File.ReadLines(Path.Combine(dir, "ddrTest.ddr")).First().Split(',');
            Assert.Equal(new[] { "A_Engineer", "Labor", "A_Engineer", "", "", "A_BurdenPool", "Hours", "100", "1/1/2013", "1/1/2016", "100" }, rates.Take(11));
            Assert.Equal("102.5", rates[10 + 12]);
            Assert.Contains("<Resource Name=\"A_Material\"><GeneralInfo Description=\"A_Material\" ResType=\"Material\"/></Resource>", File.ReadAllLines(Path.Combine(dir, "resList.xml")));
        }

        /// <summary>A worksheet set named with an ampersand and angle brackets reads back from the resource list.</summary>
        [Fact]
        public void ProPricerResourceListKeepsNamesWithXmlMarkup()
        {
            string file = MakeRover();
            Project p = new StandInApplication().OpenProject(file);
            p.WorksheetSets.Default.Name = "R&D <A>";
            p.SaveAs(file);
            string xml = Path.Combine(dir, "resList.xml");

            ConverterJobs.Call(Converter(), "BuildResourceXMLForPP", ConverterJobs.Loaded(file), xml);

            Assert.Equal("R&D <A>_Engineer", System.Xml.Linq.XDocument.Load(xml).Descendants("Resource").First().Attribute("Name").Value);
        }

        [Fact]
        public void AddAttributeGivesEveryCostObjectOfTheFileTheAttribute()
        {
            string file = MakeRover();

            ConverterJobs.AddAttribute(file, "CLIN");

            Project saved = new StandInApplication().OpenProject(file);
            Assert.All(saved.CostObjects.List, co => Assert.Equal("CLIN", co.Attributes.List.Single().Name));
        }

        /// <summary>
        /// Every cost object, each followed by its own activities with their resources, the last
        /// one included.
        /// </summary>
        [Fact]
        public void ResourceLoadedReportListsEachCostObjectWithItsActivitiesAndResources()
        {
            ConverterJobs.ResourceLoadedReport(Converter(), MakeRover(), Path.Combine(dir, "Loaded.xlsx"));

            string[] lines = File.ReadAllLines(Path.Combine(dir, "Loaded.csv"));
            Assert.Equal(19, lines.Length);
            Assert.Equal("\"1\",\"0\",\"Rover Program\",\"04/01/2025\",\"03/31/2026\",\"Engineer,Material\",\"Auto Scheduled\"", lines[1]);
            Assert.Equal("\"3\",\"1\",\"Production\",\"04/01/2025\",\"03/31/2026\",\"Engineer,Material\",\"Manually Scheduled\"", lines[3]);
            Assert.Equal(new[] { "Autonomy", "Development", "Operation and Support" }, lines.Skip(16).Select(l => l.Split(',')[2].Trim('"')));
        }

        /// <summary>
        /// A document per cost object with mapped resources: its activities, its changed inputs,
        /// the mapped hours and, for the changed complexity, the chart and its trend line.
        /// </summary>
        [Fact]
        public void BoeReportWritesADocumentPerCostObjectWithItsChangedInputsHoursAndChart()
        {
            ConverterJobs.BoeReport(Converter(), MakeRover(), Path.Combine(dir, "Boe.xlsx"));

            Assert.Equal(new[] { "0.docx", "1.docx", "2.docx", "2_Chassis_Development_Manufacturing Complexity.jpg" }, Directory.GetFiles(dir).Select(Path.GetFileName).Where(f => f != "Rover.tpprj").OrderBy(f => f));
            string chassis;
            using (var zip = ZipFile.Read(Path.Combine(dir, "0.docx")))
            using (var reader = new StreamReader(zip["word/document.xml"].OpenReader()))
                chassis = reader.ReadToEnd();
            // Development cost: 6 h a unit of the inputs (60 + complexity + 1) at 125.
            foreach (string text in new[] { "Chassis - Development", "Manufacturing Complexity", "402", "Linear : y = 750x + 45750" })
                Assert.Contains(text, chassis);
        }

        private static void Put(IXLWorksheet sheet, string at, params object[] values)
        {
            for (int i = 0; i < values.Length; i++)
                sheet.Cell(at).CellRight(i).Value = XLCellValue.FromObject(values[i]);
        }

        /// <summary>
        /// An SRR of release R5: Track Fusion in C++ (56 new lines, 40 % of the build) and Java (25,
        /// 20 %), Display in C# (26, 40 %); 2000 development hours (design 1200, code 800), 100 of
        /// maintenance, 100 cross-project; the Configuration gives assemblies integration
        /// complexity 5 and both assemblies and components the worksheet set "SRR Rates", whose
        /// software development multiplier is 1.5. A deleted code size given goes to the components.
        /// </summary>
        private string MakeSrr(string deletedCodeSize = null)
        {
            string file = Path.Combine(dir, "SRR.xlsx");
            using (var book = new XLWorkbook())
            {
                IXLWorksheet report = book.AddWorksheet("Build Report");
                Put(report, "A1", "Software Resources Report");
                Put(report, "A12", "DEVELOPMENT RESOURCE EFFORT & CAPABILITY - SECTION 2.3.2");
                Put(report, "B13", "SOFTWARE ACTIVITY", "Section 2.3.2.1 Hours", "Section 2.3.2.2 Total FTE's", "Section 2.3.2.3 Duration (days)", "Section 2.3.2.4 Resource Capability");
                string[] blocks = { "SOFTWARE DESIGN", "SOFTWARE ENGINEERING", "Senior Engineer", "CODE AND UNIT TEST", "PROGRAMMER", "Developer",
                    "MAINTENANCE RESOURCES - SECTION 2.3.3", "SOFTWARE MAINTENANCE", "PROGRAMMER", "Maintainer",
                    "CROSS PROJECT RESOURCES - SECTION 2.3.4", "DOCUMENTATION", "TECHNICAL WRITER", "Writer", "Section 2.4 REQUIREMENTS REPORTING" };
                var hours = new Dictionary<string, int> { { "Senior Engineer", 1200 }, { "Developer", 800 }, { "Maintainer", 100 }, { "Writer", 100 } };
                for (int i = 0; i < blocks.Length; i++)
                {
                    if (blocks[i].Contains("SECTION")) Put(report, "A" + (14 + i), blocks[i]);
                    else if (hours.ContainsKey(blocks[i])) Put(report, "B" + (14 + i), blocks[i], hours[blocks[i]], 1, 60, "Nominal");
                    else Put(report, "B" + (14 + i), blocks[i]);
                }
                Put(report, "B30", "SECTION 2.5.1 Capability Requirement Name", "SECTION 2.5.2 Standardized Capability Name", "SECTION 2.5.3 Language",
                    "SECTION 2.5.4 % Auto Generated", "SECTION 2.5.5 New Code", "SECTION 2.5.6 Deleted Code", "SECTION 2.5.7 Modified Code",
                    "SECTION 2.5.8 Unmodified Code", "SECTION 2.5.9 Application Type", "SECTION 2.5.10 Estimated % of Total Effort (Build)",
                    "SECTION 2.5.11 Total Labor Hours per Size Unit", "SECTION 2.5.12 Size Units this Capability",
                    "SECTION 2.5.13 Total Labor Hours this Capability", "SECTION 2.5.14 Percent of Total Labor (Build)");
                Put(report, "B31", "Track Fusion", "Fusion", "C++", 0, 56, 0, 0, 0, "Real Time", 0.4);
                Put(report, "B32", "Track Fusion", "Fusion", "Java", 0, 25, 0, 0, 0, "Real Time", 0.2);
                Put(report, "B33", "Display", "HMI", "C#", 0, 26, 0, 0, 0, "Interactive", 0.4);
                Put(report, "B34", "Total Counts for all Capabilities Delivered in the Build");
                Put(book.AddWorksheet("Global Inputs"), "L7", "R5");
                IXLWorksheet config = book.AddWorksheet("Configuration");
                Put(config, "A1", "Assembly", "Integration Complexity", 5);
                Put(config, "A2", "Assembly", "WorksheetSet Name", "SRR Rates");
                Put(config, "A3", "Software Component", "WorksheetSet Name", "SRR Rates");
                Put(config, "A4", "Software Component", "Development", 1.5);
                if (deletedCodeSize != null) Put(config, "A5", "Software Component", "Deleted Code Size", deletedCodeSize);
                book.SaveAs(file);
            }
            return file;
        }

        /// <summary>
        /// Each capability's summary row, and a calibration row per assembly and component: its
        /// share of the capability's SRR hours met by moving its functional complexity.
        /// </summary>
        [Fact]
        public void SrrExportWritesEachCapabilitysSummaryAndCalibration()
        {
            string output = Path.Combine(dir, "Summary.xlsx");
            ConverterJobs.SrrExport(MakeSrr(), output);

            using (var book = new XLWorkbook(output))
            {
                IXLWorksheet sheet = book.Worksheet("Cost Objects");
                Assert.Equal(new[] { "Display", "Track Fusion" }, new[] { 2, 3 }.Select(r => sheet.Cell(r, 1).GetString()));
                // Track Fusion's 60 % of the build's 2000 + 100 + 100 hours.
                Assert.Equal(1320, sheet.Cell(3, 26).GetDouble(), 6);
            }
            using (var book = new XLWorkbook(Path.Combine(dir, "Summary_Calibration.xlsx")))
            {
                IXLWorksheet sheet = book.Worksheet("Calibration Results");
                Assert.Equal(6, sheet.LastRowUsed().RowNumber());
                IXLRangeRow cpp = sheet.RangeUsed().Rows().Single(r => r.Cell(2).GetString() == "Track Fusion C++");
                // 60 % of 2000 h is 1200; the C++ component's 10 h a unit of its inputs (56 + complexity
                // 5), development at 1.5, is 610 of the assembly's 1000 (Java 300, its own 90), so
                // its target is 61 % of 1200.
                Assert.Equal(new[] { 1200.0, 1000, 610, 732 }, new[] { 7, 8, 9, 11 }.Select(c => double.Parse(cpp.Cell(c).GetString())));
                Assert.InRange(double.Parse(cpp.Cell(12).GetString()), 732 * 0.995, 732 * 1.005);
                Assert.Equal("OK", cpp.Cell(15).GetString());
            }
            Assert.Equal(2, Directory.GetFiles(dir, "SRR_*.tpprj").Length);
        }

        /// <summary>
        /// A component input of two values and no language list ("3; 5") gives every component its
        /// first value: the C++ component's hours come from 56 + 3 + complexity 5.
        /// </summary>
        [Theory]
        [InlineData(false)]
        [InlineData(true)]
        public void SrrExportGivesAValueWithoutLanguagesToEveryComponent(bool release161)
        {
            ConverterJobs.SrrExport(MakeSrr("3; 5"), Path.Combine(dir, "Summary.xlsx"), release161 ? new TP2016SR1Bridge() : null);

            using (var book = new XLWorkbook(Path.Combine(dir, "Summary_Calibration.xlsx")))
            {
                IXLRangeRow cpp = book.Worksheet("Calibration Results").RangeUsed().Rows().Single(r => r.Cell(2).GetString() == "Track Fusion C++");
                Assert.Equal(640, double.Parse(cpp.Cell(9).GetString()));
            }
        }

        [Fact]
        public void SpaceMissionReportGivesEachResourceAndCostObjectItsCostByActivity()
        {
            string database = ConverterEngineTests.TempDir();
            Environment.SetEnvironmentVariable("TRUEPLANNING_DATABASE", database);
            try
            {
                MakeRover(database);
                Assert.Equal("$1,861,750.00", new global::TrueConverter.ViewModels.MainViewModel(new ConverterJobs.Engine()).GetProjectList().Single().Cost);

                string saved = ConverterJobs.SpaceMissionReport(new CalmeBexGenMsg(), "Rover Program", Environment.UserName, Path.Combine(dir, "Mission.xlsx"));

                using (var book = new XLWorkbook(saved.Replace('\\', Path.DirectorySeparatorChar)))
                {
                    IXLWorksheet sheet = book.Worksheet("Cost Objects");
                    Assert.Equal(new[] { "", "", "Mass", "Development", "Production", "Operation and Support", "Total Cost" }, Row(sheet, 1));
                    // Engineers of all cost objects: 10 h a unit, 60 % development, 100 an hour.
                    Assert.Equal(new[] { "Engineer", "", "", "1254600", "25800", "209000", "1489400" }, Row(sheet, 2));
                    Assert.Equal(new[] { "Rover", "", "84" }, Row(sheet, 6).Take(3));
                    Assert.Equal(new[] { "", "Wheel", "24", "11250", "5625", "1875", "18750" }, Row(sheet, 8));
                }
            }
            finally
            {
                Environment.SetEnvironmentVariable("TRUEPLANNING_DATABASE", null);
                Directory.Delete(database, true);
            }
        }
    }
}
