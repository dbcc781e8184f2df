/*
 * Exercises the EvroRix classes that can be built without ApplicationSpace. They cover
 * knowledge-base zipping, calibration and filter-condition round trips through SpreadsheetGear
 * workbooks, and number formatting under a comma-decimal culture. They also cover grid helpers,
 * CSV escaping, distribution statistics and curve fits, header parsing and validation errors.
 * Round trips write a workbook or archive and read it back with a second instance. Temporary files
 * and folders get GUID names under the temp path and are removed in finally blocks. Where a member
 * is private or a constructor reaches ApplicationSpace, reflection or an uninitialized object is
 * used to call the code directly.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using EvroRix;
using Xunit;

namespace Program.Tests.EvroRix
{
    /// <summary>
    /// The program's classes that load under Mono (ApplicationSpace itself needs
    /// WindowsFormsIntegration, which Mono lacks).
    /// </summary>
    public class EvroRixTests
    {
        [Fact]
        public void KnowledgeBaseFolderZipsAndOpensAgain()
        {
            // The try/finally removes the whole tree even when an assertion fails.
            string root = Path.Combine(Path.GetTempPath(), "kb-" + Guid.NewGuid().ToString("N"));
            try
            {
                EvroRixFile saved = new EvroRixFile { KBFolderPath = Path.Combine(root, "saved") };
                // The KB folder has to exist before any files are written into it.
                saved.CreateKBFolder();
                File.WriteAllText(Path.Combine(saved.KBFolderPath, "FilterConditions.xml"), "<FilterConditions/>");
                Directory.CreateDirectory(Path.Combine(saved.KBFolderPath, "Findings"));
                File.WriteAllBytes(Path.Combine(saved.KBFolderPath, "Findings", "Finding.xlsx"), new byte[] { 1, 2, 3 });
                string kb = Path.Combine(root, "Project.tpfkb");
                // ZipKBFile packs the folder's contents, including subfolders, into the single
                // .tpfkb archive.
                saved.ZipKBFile(kb);

                EvroRixFile opened = new EvroRixFile { KBFolderPath = Path.Combine(root, "opened") };
                // Extracted into a different folder, so the checks below can only pass on the
                // extracted copies and not on the originals.
                opened.UnZipKBFile(kb);

                // Both a text file at the top level and a binary file in a subfolder come back
                // byte for byte.
                Assert.Equal("<FilterConditions/>", File.ReadAllText(Path.Combine(opened.KBFolderPath, "FilterConditions.xml")));
                Assert.Equal(new byte[] { 1, 2, 3 }, File.ReadAllBytes(Path.Combine(opened.KBFolderPath, "Findings", "Finding.xlsx")));
            }
            finally
            {
                if (Directory.Exists(root)) Directory.Delete(root, true);
            }
        }

        [Fact]
        public void OpeningSkipsEntriesThatLeaveTheFolder()
        {
            string root = Path.Combine(Path.GetTempPath(), "kb-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(root);
            try
            {
                string kb = Path.Combine(root, "Bad.tpfkb");
                // The archive is built directly with DotNetZip so it can hold an entry name that a
                // normal save never produces.
                using (Ionic.Zip.ZipFile zip = new Ionic.Zip.ZipFile())
                {
                    zip.AddEntry("Data.csv", "a");
                    // Extracted as written, this entry would land in root, beside the kb folder
                    // rather than inside it.
                    zip.AddEntry("../Outside.csv", "b");
                    zip.Save(kb);
                }
                EvroRixFile opened = new EvroRixFile { KBFolderPath = Path.Combine(root, "kb") };
                opened.UnZipKBFile(kb);

                // The ordinary entry is still extracted; only the one whose path leaves the folder
                // is skipped.
                Assert.True(File.Exists(Path.Combine(root, "kb", "Data.csv")));
                Assert.False(File.Exists(Path.Combine(root, "Outside.csv")));
            }
            finally
            {
                Directory.Delete(root, true);
            }
        }

        [Fact]
        public void CalibrationsSavedWithAKnowledgeBaseOpenAgainOnTheNewRowIds()
        {
            string root = Path.Combine(Path.GetTempPath(), "calib-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(root);
            try
            {
                // Calibrations.xlsx of a saved knowledge base: row 7 did not converge.
                DataTable calibrations = CalibrateFindingsForm.CreateNameValueDataTable();
                // Columns are name, cost object, input, target, tolerance and iterations. The
                // tolerance and iterations are text here and must come back as the numbers 0.5 and
                // 30.
                calibrations.Rows.Add("Weight-Total Cost", "Hardware Component", "Weight", "Total Cost", "0.5", "30");
                DataTable statuses = CalibrateFindingsForm.CreateStatusDataTable();
                // The status row is keyed by calibration name and the saved row id "7".
                statuses.Rows.Add("Weight-Total Cost", "7", "NotFoundValue", "No weight fits");
                string saved = Path.Combine(root, "Calibrations.xlsx");
                SpreadsheetGear.IWorkbook book = SpreadsheetGear.Factory.GetWorkbook();
                // Sheets are named "Calibrations" and "Status", the same names the resave below
                // writes through the form's own methods.
                book.Worksheets["Sheet1"].Name = "Calibrations";
                book.Worksheets["Calibrations"].Cells["A1"].CopyFromDataTable(calibrations, SpreadsheetGear.Data.SetDataFlags.None);
                SpreadsheetGear.IWorksheet status = book.Worksheets.Add();
                status.Name = "Status";
                status.Cells["A1"].CopyFromDataTable(statuses, SpreadsheetGear.Data.SetDataFlags.None);
                book.SaveAs(saved, SpreadsheetGear.FileFormat.Excel8);
                book.Close();

                // Opened again, the saved row 7 is now row "a1"; then saved and opened once more.
                CalibrateFindingsForm opened = new CalibrateFindingsForm();
                // Maps the new row id "a1" to the saved id "7", so the status saved for row 7 is
                // filed under "a1" once loaded.
                opened.AddIdMapEntry("a1", "7");
                opened.FillFromExcelFile(saved);
                string resaved = Path.Combine(root, "Resaved.xlsx");
                book = SpreadsheetGear.Factory.GetWorkbook();
                book.Worksheets["Sheet1"].Name = "Calibrations";
                opened.ToExcelWorksheet(book.Worksheets["Calibrations"].Cells["A1"]);
                status = book.Worksheets.Add();
                status.Name = "Status";
                opened.CalibStatusToExcelWorksheet(status.Cells["A1"]);
                book.SaveAs(resaved, SpreadsheetGear.FileFormat.Excel8);
                book.Close();
                CalibrateFindingsForm reopened = new CalibrateFindingsForm();
                // A second mapping, from "b1" to "a1", so the status has to survive two saves: 7,
                // then a1, then b1.
                reopened.AddIdMapEntry("b1", "a1");
                reopened.FillFromExcelFile(resaved);

                FindingCalibrationContent content = reopened.CalibrationContent("Weight-Total Cost");
                Assert.Equal("Hardware Component", content.CostObjectName);
                Assert.Equal("Weight", content.InputName);
                Assert.Equal("Total Cost", content.TargetName);
                Assert.Equal(0.5, content.Tolerance);
                Assert.Equal(30, content.Iterations);
                // Both the status and its description end up keyed by the latest id, "b1".
                Assert.Equal(GlobalDefinitions.CalibrationStatus.NotFoundValue, content.DataCalibrationStatus["b1"]);
                Assert.Equal("No weight fits", content.DataCalibrationStatusDesc["b1"]);
            }
            finally
            {
                Directory.Delete(root, true);
            }
        }

        [Fact]
        public void FilterConditionsOfAKnowledgeBaseOpenWithTheirPrioritiesOnce()
        {
            // Save writes FilterConditions.xlsx through ToExcelWorksheet; Open reads it back.
            string file = Path.Combine(Path.GetTempPath(), "filter-" + Guid.NewGuid().ToString("N") + ".xls");
            try
            {
                GlobalDefinitions.FilterConditions saved = new GlobalDefinitions.FilterConditions();
                SpreadsheetGear.IWorkbook workbook = SpreadsheetGear.Factory.GetWorkbook();
                SpreadsheetGear.IWorksheet sheet = workbook.Worksheets["Sheet1"];
                sheet.Name = "FilterConditions";
                // Writes a default FilterConditions, including its priority list, starting at A1
                // of a sheet named as Save names it.
                saved.ToExcelWorksheet(sheet.Cells["A1"]);
                workbook.SaveAs(file, SpreadsheetGear.FileFormat.Excel8);
                workbook.Close();

                GlobalDefinitions.FilterConditions opened = new GlobalDefinitions.FilterConditions();
                opened.FromExcelFile(file);

                // The priorities read back equal PriorityNameList exactly, so any entry appearing
                // twice on reading fails this check.
                Assert.Equal(GlobalDefinitions.PriorityNameList, opened.PriorityList);
            }
            finally
            {
                File.Delete(file);
            }
        }

        [Fact]
        public void EquationCoefficientsSavedInAFindingReadBackUnderACommaDecimalCulture()
        {
            GlobalDefinitions.Equation saved = new GlobalDefinitions.Equation { Dependent = "Cost", Type = "Linear", Form = "{coef0} + {coef1}*Weight" };
            saved.Coefficients.AddRange(new[] { 1.5, -0.25 });
            System.Globalization.CultureInfo culture = System.Threading.Thread.CurrentThread.CurrentCulture;
            try
            {
                // de-DE uses a comma as its decimal separator, so 1.5 formatted with the current
                // culture would read "1,5".
                System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
                SpreadsheetGear.IWorksheet sheet = SpreadsheetGear.Factory.GetWorkbook().Worksheets["Sheet1"];
                saved.ToExcelWorksheet(sheet.Cells["A1"]);

                GlobalDefinitions.Equation opened = new GlobalDefinitions.Equation();
                // Reads straight back from the used range of the same in-memory sheet; no file is
                // involved.
                opened.FromExcelWorksheet(sheet.UsedRange);

                Assert.Equal(new[] { 1.5, -0.25 }, opened.Coefficients);
            }
            finally
            {
                // Restores the thread's culture so later tests on the same thread are unaffected.
                System.Threading.Thread.CurrentThread.CurrentCulture = culture;
            }
        }

        [Fact]
        public void GetRowPassesEmptyCellsAndTheNewRow()
        {
            using (DataGridView grid = new DataGridView())
            {
                grid.Columns.Add("Statistics", "Statistics");
                // The first row holds a null cell. The grid also keeps its trailing new row for
                // user input, so GetRow has to step past both.
                grid.Rows.Add(new object[] { null });
                grid.Rows.Add("Mean");

                Assert.Same(grid.Rows[1], GlobalDefinitions.GetRow(grid, "Statistics", "Mean"));
                // A value in no row gives null rather than an exception.
                Assert.Null(GlobalDefinitions.GetRow(grid, "Statistics", "Median"));
            }
        }

        [Fact]
        public void GridStylesReachTheToolkitGridsAndPassOverPlainOnes()
        {
            using (Panel control = new Panel())
            {
                ComponentFactory.Krypton.Toolkit.KryptonDataGridView highlighted = new ComponentFactory.Krypton.Toolkit.KryptonDataGridView { Name = "Statistics" };
                ComponentFactory.Krypton.Toolkit.KryptonDataGridView other = new ComponentFactory.Krypton.Toolkit.KryptonDataGridView { Name = "Coefficients" };
                // Starts as Sheet so the assertion below shows that the call changed this grid.
                other.GridStyles.Style = ComponentFactory.Krypton.Toolkit.DataGridViewStyle.Sheet;
                control.Controls.Add(highlighted);
                control.Controls.Add(other);
                // A plain DataGridView sits beside the toolkit grids; the call completes with it
                // present.
                control.Controls.Add(new DataGridView { Name = "Plain" });

                GlobalDefinitions.SetDataGridViewControlGridStylesInSingleControl(control, highlighted);

                // The grid passed in gets the Sheet style and left-middle header alignment, while
                // the other toolkit grid becomes List.
                Assert.Equal(ComponentFactory.Krypton.Toolkit.DataGridViewStyle.Sheet, highlighted.GridStyles.Style);
                Assert.Equal(DataGridViewContentAlignment.MiddleLeft, highlighted.ColumnHeadersDefaultCellStyle.Alignment);
                Assert.Equal(ComponentFactory.Krypton.Toolkit.DataGridViewStyle.List, other.GridStyles.Style);
            }
        }

        [Fact]
        public void CsvFieldsWithCommasQuotesAndLineBreaksReadBackWhole()
        {
            // Each field needs escaping for a different reason: a comma, embedded quotes, and a
            // line break.
            string[] fields = { "Pump", "big, \"new\"", "two\nlines" };
            string line = string.Join(",", fields.Select(EvroRixFile.Csv.Escape));

            // A second record follows, so the reader must end the first record at the real line
            // end and not at the newline inside the quoted field.
            using (EvroRixFile.CsvReader reader = new EvroRixFile.CsvReader(new MemoryStream(System.Text.Encoding.UTF8.GetBytes(line + "\nnext,row\n"))))
            {
                string[][] rows = reader.RowEnumerator.Cast<string[]>().ToArray();

                Assert.Equal(fields, rows[0]);
                Assert.Equal(new[] { "next", "row" }, rows[1]);
            }
        }

        [Fact]
        public void DistributionStatisticsSkipEmptyCellsAndInterpolateQuartiles()
        {
            DataTable table = new DataTable();
            table.Columns.Add("Cost", typeof(double));
            // DBNull must be skipped, not read as zero. Counted as zero, the minimum would be 0
            // and the mean 2.
            foreach (object value in new object[] { 4.0, DBNull.Value, 1.0, 3.0, 2.0 })
            {
                table.Rows.Add(value);
            }

            DataTable statistics = new DistributionEngine().GenerateDistributionStatisticsTable(table, "Cost");
            // Finds the single row whose "Statistics" cell equals the name and casts its "Data"
            // cell to double; Single throws if the name is missing or repeated.
            Func<string, double> stat = name => (double)statistics.Rows.Cast<DataRow>().Single(r => (string)r["Statistics"] == name)["Data"];

            // The four values sort to 1, 2, 3, 4. The 25% position is 3 × 0.25 = 0.75, giving 1 +
            // 0.75 × (2 − 1) = 1.75. The 75% position is 2.25, giving 3 + 0.25 = 3.25. The mean is
            // 10 / 4 = 2.5.
            Assert.Equal(1, stat("Min"));
            Assert.Equal(4, stat("Max"));
            Assert.Equal(1.75, stat("25%"), 10);
            Assert.Equal(3.25, stat("75%"), 10);
            Assert.Equal(2.5, stat("Mean"), 10);
        }

        [Fact]
        public void StatisticsReadBackFromAFindingsWorkbookAreNumbersAgain()
        {
            DataTable table = new DataTable();
            table.Columns.Add("Power", typeof(double));
            foreach (double value in new[] { 120.0, 150.0, 135.0, 165.0 })
            {
                table.Rows.Add(value);
            }
            FindingContent content = new FindingContent(Guid.NewGuid());
            content.DistributionDataTable = new DistributionEngine().GenerateDistributionStatisticsTable(table, "Power");
            string file = Path.Combine(Path.GetTempPath(), "finding-" + Guid.NewGuid().ToString("N") + ".xls");
            try
            {
                // Finding.ToExcelFile and FindingContent.ToExcelWorksheet's steps for the Distribution
                // range, and FromExcelWorksheet's parser for it: the methods themselves reach
                // ApplicationSpace, which Mono can't load.
                SpreadsheetGear.IWorkbook workbook = SpreadsheetGear.Factory.GetWorkbook();
                SpreadsheetGear.IWorksheet worksheet = workbook.Worksheets.Add();
                worksheet.Name = "FindingContent_1";
                // The statistics table goes in at A2 and gets a defined name. The lookup below
                // expects that name to be "FindingContent_1_Distribution", built from the sheet
                // name and the label.
                worksheet.Cells["A2"].CopyFromDataTable(content.DistributionDataTable, SpreadsheetGear.Data.SetDataFlags.None);
                workbook.Names.Add(GlobalDefinitions.GetDefinedName(worksheet, "Distribution"), GlobalDefinitions.GetDefineNameString(worksheet.Cells["A2"]));
                workbook.SaveAs(file, SpreadsheetGear.FileFormat.Excel8);
                workbook.Close();
                workbook = SpreadsheetGear.Factory.GetWorkbook(file);
                FindingContent opened = new FindingContent(Guid.NewGuid());
                // ParseDistributionTable is private, so it is invoked by reflection on the named
                // range read from the saved file.
                typeof(FindingContent).GetMethod("ParseDistributionTable", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)
                    .Invoke(opened, new object[] { workbook.Names["FindingContent_1_Distribution"].RefersToRange });
                workbook.Close();

                // The parsed "Data" column holds strings, yet GetStatisticValue still returns
                // numbers matching the originals to nine places.
                Assert.Equal(typeof(string), opened.DistributionDataTable.Columns["Data"].DataType);
                foreach (string statistic in new[] { "Min", "Mean", "Standard Deviation" })
                {
                    Assert.Equal(FindingValidationEngine.GetStatisticValue(content.DistributionDataTable, statistic).Value,
                        FindingValidationEngine.GetStatisticValue(opened.DistributionDataTable, statistic).Value, 9);
                }
            }
            finally
            {
                File.Delete(file);
            }
        }

        [Fact]
        public void TimePhasedTotalKeepsItsDecimalsUnderACommaDecimalCulture()
        {
            InputUserValue value = new InputUserValue { Algorithm = "Linear", Total = "1234.5" };
            value.TemporalDataValues.AddRange(new[] { 600.0, 634.5 });
            System.Globalization.CultureInfo culture = System.Threading.Thread.CurrentThread.CurrentCulture;
            try
            {
                System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("de-DE");

                // Algorithm, total and each time-phased value, joined by ';'. Decimals use '.'
                // even under de-DE, and 600.0 prints as "600".
                Assert.Equal("Linear;1234.5;600;634.5", value.GenerateTotalWithTemporalDataString("Number"));
            }
            finally
            {
                System.Threading.Thread.CurrentThread.CurrentCulture = culture;
            }
        }

        [Fact]
        public void CalibrationIterationsTakeNoDecimalPoint()
        {
            using (CalibrateFindingsForm form = new CalibrateFindingsForm())
            {
                System.Reflection.BindingFlags hidden = System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance;
                // The iterations box is a private field, read by reflection.
                System.Windows.Forms.TextBox iterations = (System.Windows.Forms.TextBox)typeof(CalibrateFindingsForm).GetField("textBoxIterations", hidden).GetValue(form);
                System.Windows.Forms.KeyPressEventArgs digit = new System.Windows.Forms.KeyPressEventArgs('3');
                System.Windows.Forms.KeyPressEventArgs point = new System.Windows.Forms.KeyPressEventArgs('.');
                // OnKeyPress is protected, so it is invoked by reflection to raise KeyPress on the
                // box. The form's handler then marks '.' as handled and lets the digit through.
                typeof(System.Windows.Forms.Control).GetMethod("OnKeyPress", hidden).Invoke(iterations, new object[] { digit });
                typeof(System.Windows.Forms.Control).GetMethod("OnKeyPress", hidden).Invoke(iterations, new object[] { point });

                // Run parses the box as an integer.
                Assert.False(digit.Handled);
                Assert.True(point.Handled);
            }
        }

        [Fact]
        public void MultiCurveFitGivesTheDependentValueOfNewIndependentValues()
        {
            DataTable table = new DataTable();
            table.Columns.Add("Weight", typeof(double));
            table.Columns.Add("Power", typeof(double));
            table.Columns.Add("Cost", typeof(double));
            double[,] inputs = { { 1, 1 }, { 2, 5 }, { 3, 2 }, { 4, 7 }, { 6, 3 } };
            for (int i = 0; i < inputs.GetLength(0); i++)
            {
                // Cost is exactly 1.5·Weight − 0.5·Power + 4. Weight and Power don't rise
                // together, so both coefficients can be found.
                table.Rows.Add(inputs[i, 0], inputs[i, 1], 1.5 * inputs[i, 0] - 0.5 * inputs[i, 1] + 4);
            }
            MultiCurveFitEngine engine = new MultiCurveFitEngine();
            engine.Calculate(table, "Cost", new System.Collections.Generic.List<string> { "Weight", "Power" });

            // Lists the independent variables in the order they were passed to Calculate.
            DataTable names = new DataTable();
            names.Columns.Add("Name", typeof(string));
            names.Rows.Add("Weight");
            names.Rows.Add("Power");
            double cost = engine.GetEquationValue(new System.Collections.Generic.Dictionary<string, double> { { "Weight", 2 }, { "Power", 3 } }, names);

            // At Weight 2 and Power 3: 3 − 1.5 + 4 = 5.5. Because the data fit exactly, R² is 1.
            Assert.Equal(5.5, cost, 9);
            Assert.Equal(1, engine.MLRA.RSquared, 9);
        }

        [Fact]
        public void HistogramBucketsCountTheMaximumInTheLastBin()
        {
            DistributionDataLogic data = new DistributionDataLogic { TestYValues = new double[] { 0, 2, 5, 7.5, 10 } };
            data.FindMinMaxValue();
            // With a minimum of 0 and a maximum of 10 over four bins, the width is 2.5.
            double width = data.GetHistogramIntervalWidth(4);

            // Each bin starts at MinValue plus its index times the width.
            int[] counts = Enumerable.Range(0, 4).Select(bin => data.GetDataPointsInBucket(data.MinValue + bin * width, width)).ToArray();

            // Bins are half-open; the last one also takes the maximum.
            Assert.Equal(new[] { 2, 0, 1, 2 }, counts);
        }

        [Fact]
        public void LogNormalFitTakesItsParametersFromTheLogs()
        {
            // The logs of the data are 1 and 3, so μ = 2 and the sample variance is ((1−2)² +
            // (3−2)²) / (2−1) = 2. The median is e^μ = e², and the mode is e^(μ−σ²) = e⁰ = 1.
            PRICELogNormalDistribution logNormal = new PRICELogNormalDistribution(new[] { Math.E, Math.Pow(Math.E, 3) });

            Assert.Equal(Math.Exp(2), logNormal.Median, 9);
            Assert.Equal(1, logNormal.Mode, 9);
        }

        [Theory]
        [InlineData("Weight(Mass;lb;Metric)", "Weight", "Mass", "lb", GlobalDefinitions.Kind.Metric)]
        [InlineData("\"Cost (Currency;$,US,2010)\"", "Cost", "Currency", "$,US,2010", GlobalDefinitions.Kind.Attribute)]
        [InlineData("Size(Length;m;Huge)", "Size", "Length", "m", GlobalDefinitions.Kind.Undefined)]
        [InlineData("Name", "Name", "", "", GlobalDefinitions.Kind.Attribute)]
        public void HeadersSplitIntoNameTypeUnitAndKind(string header, string name, string type, string unit, GlobalDefinitions.Kind kind)
        {
            // The ref outputs start as null and Undefined, so each assertion reflects what
            // ParseHeader assigned.
            string parsedName = null, parsedType = null, parsedUnit = null;
            GlobalDefinitions.Kind parsedKind = GlobalDefinitions.Kind.Undefined;

            Header().ParseHeader(header, ref parsedName, ref parsedType, ref parsedUnit, ref parsedKind);

            Assert.Equal(new object[] { name, type, unit, kind }, new object[] { parsedName, parsedType, parsedUnit, parsedKind });
        }

        [Fact]
        public void HeaderWithFourPartsIsRefused()
        {
            string name = null, type = null, unit = null;
            GlobalDefinitions.Kind kind = GlobalDefinitions.Kind.Undefined;

            // Assert.Throws wants exactly System.Exception, not a subclass.
            Assert.Throws<Exception>(() => Header().ParseHeader("X(Mass;lb;Metric;Extra)", ref name, ref type, ref unit, ref kind));
        }

        // ParseHeader uses no state of the workspace, whose construction needs ApplicationSpace
        // (not loadable under Mono).
        private static Workspace Header()
        {
            // Creates a Workspace without running any constructor, so every field keeps its
            // default value.
            return (Workspace)System.Runtime.Serialization.FormatterServices.GetUninitializedObject(typeof(Workspace));
        }

        [Fact]
        public void ValidationErrorsMakeAFindingInvalidUntilCleared()
        {
            UpdateValidation validation = new UpdateValidation();
            validation.AddError(GlobalDefinitions.UpdateValidationErrorEnum.MissingValue, "Cost has no value");
            validation.AddError(GlobalDefinitions.UpdateValidationErrorEnum.NotEnoughRows, "Too few rows");
            // The same kind and text are added a second time; the message list below still has two
            // lines.
            validation.AddError(GlobalDefinitions.UpdateValidationErrorEnum.MissingValue, "Cost has no value");

            Assert.False(validation.IsValid());
            string[] lines = validation.GetErrorMessages().Split(new[] { Environment.NewLine }, StringSplitOptions.None);
            Assert.Equal(2, lines.Length);
            // The lines come in the order the errors were first added. Only each line's ending is
            // checked, so any prefix is allowed.
            Assert.EndsWith("Cost has no value", lines[0]);
            Assert.EndsWith("Too few rows", lines[1]);
            // Clear removes every error, making the finding valid again.
            validation.Clear();
            Assert.True(validation.IsValid());
        }
    }
}
