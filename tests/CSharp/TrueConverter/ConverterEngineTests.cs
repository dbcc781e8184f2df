/*
 * Runs converter engines directly on inputs the tests build: a funds report workbook written with
 * ClosedXML, a chart data grid, and rate rows for the unique-id preferences. TempDir gives each
 * use a fresh folder. Messages hooks the engine's message event so the test can check what it
 * reports. The unique-id test points a per-user registry value at a temp folder, then puts the old
 * value back, or removes it, in its finally block.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using CalmeBexApiBL;
using ClosedXML.Excel;
using LanviNia;
using Microsoft.Win32;
using Xunit;

namespace Program.Tests.TrueConverter
{
    /// <summary>
    /// TrueConverter's engines in 027 as MainViewModel calls them, on workbooks the tests make.
    /// </summary>
    [Collection("TrueConverter")]
    public class ConverterEngineTests
    {
        internal static string TempDir()
        {
            // The "N" format gives 32 hex digits with no hyphens, so each call makes a new folder
            // name.
            string dir = Path.Combine(Path.GetTempPath(), "tc-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        /// <summary>
        /// A contract funds status report: title in A1, header cells, two CLINs from row 15, the
        /// "Total Program" row, and the contract types listed under it.
        /// </summary>
        internal static string MakeFundsReport(string dir, string title)
        {
            // The file name is fixed, so each folder holds at most one report.
            string file = Path.Combine(dir, "cfsr.xlsx");
            using (var wb = new XLWorkbook())
            {
                IXLWorksheet ws = wb.AddWorksheet("CFSR");
                ws.Cell(1, 1).Value = title;
                ws.Cell(4, 1).Value = "N00019-17-C-0001";
                ws.Cell(4, 3).Value = "FY2017";
                ws.Cell(5, 3).Value = "RDT&E";
                ws.Cell(8, 6).Value = new DateTime(2017, 3, 31);
                // The two CLIN rows are 15 and 16, "Total Program" is row 18 after a blank row,
                // and the contract types follow at rows 20 and 21, keyed by CLIN number.
                ws.Cell(15, 1).Value = "0001 Design"; ws.Cell(15, 2).Value = "1319"; ws.Cell(15, 3).Value = 5000; ws.Cell(15, 11).Value = 8000;
                ws.Cell(16, 1).Value = "0002 Support"; ws.Cell(16, 2).Value = "1506"; ws.Cell(16, 3).Value = 2000; ws.Cell(16, 11).Value = 3000;
                ws.Cell(18, 1).Value = "Total Program";
                ws.Cell(20, 1).Value = "0001"; ws.Cell(20, 2).Value = "CPFF";
                ws.Cell(21, 1).Value = "0002"; ws.Cell(21, 2).Value = "FFP";
                wb.SaveAs(file);
            }
            return file;
        }

        internal static List<string> Messages(CalmeBexGenMsg msg)
        {
            var list = new List<string>();
            // The handler must be attached before the engine runs; the returned list fills up as
            // messages arrive, in order.
            msg.DisplayMessageEvent += (s, e) => list.Add(e.Msg);
            return list;
        }

        [Fact]
        public void SECoreEvmSaysSoWhenNoSheetHoldsTheReportTitle()
        {
            string dir = TempDir();
            MakeFundsReport(dir, "Cost Performance Report");
            string outDir = TempDir();
            var msg = new CalmeBexGenMsg();
            List<string> messages = Messages(msg);

            // The output is asked for as Findings.xlsx, but the file written carries a suffix,
            // hence the Findings_*.xlsx search below.
            new SECoreEVM().ProcessEVMFile(Path.Combine(dir, "cfsr.xlsx"), Path.Combine(outDir, "Findings.xlsx"), msg);

            // The message text is matched exactly as the engine writes it.
            Assert.Contains("did not contain a sheet the the expected data", messages[0]);
            // Single fails if there is no output workbook or more than one; an empty cell in row 2
            // means no cost object rows were written.
            using (var wb = new XLWorkbook(Directory.GetFiles(outDir, "Findings_*.xlsx").Single()))
                Assert.True(wb.Worksheet("Cost Objects").Cell(2, 1).IsEmpty());
        }

        /// <summary>
        /// The BOE report's sensitivity chart for a cost object named "R&amp;D Chassis", whose name
        /// is in the chart's title and axis titles.
        /// </summary>
        [Fact]
        public void SensitivityChartIsDrawnForANameWithAnAmpersand()
        {
            string file = Path.Combine(TempDir(), "2_R&D Chassis_Development.jpg");
            object[,] data = { { 4.0, 44000.0 }, { 6.0, 45500.0 }, { 8.0, 47000.0 } };
            // The title and axis titles contain ampersands, and the axis titles also contain line
            // breaks.
            new global::TrueConverter.Engines.SensitvityData().CreateChart(data, file, "2-R&D Chassis-Development", "Manufacturing Complexity\n(R&D Chassis)", "Estimated Cost\n(R&D Chassis)");
            Assert.True(File.Exists(file));
        }

        /// <summary>
        /// The unique-id loop of the ACEIT export (TpToAceit.Run) on the rate rows it reads from the
        /// project: new rows get generated ids, the dialog's edits are taken back, a duplicate id is
        /// reported, and the list is kept in AceitUniqueIdList.xml under the AppDataPath setting.
        /// </summary>
        [Fact]
        public void AceitUniqueIdsAreEditedCheckedForDuplicatesAndKept()
        {
            string appData = TempDir();
            const string key = @"HKEY_CURRENT_USER\SOFTWARE\PRICE Systems\TruePlanning_16_2";
            // GetValue returns null when the value is missing; the old value is kept so it can be
            // restored.
            object before = Registry.GetValue(key, "AppDataPath", null);
            Registry.SetValue(key, "AppDataPath", appData);
            try
            {
                // Row 0 is left empty; rows 1 and 2 hold the definition, activity and resource in
                // columns 1 to 3.
                object[,] rates = new object[3, 9];
                rates[1, 1] = "Hardware Component"; rates[1, 2] = "Design"; rates[1, 3] = "Engineer"; rates[1, 8] = 0.3;
                rates[2, 1] = "Hardware Component"; rates[2, 2] = "Design"; rates[2, 3] = "Travel";
                var prefs = new AceitPreferences();
                prefs.AddWorksheetCOsToData(rates, 3, 9);
                Tuple<object[,], int, int> grid = prefs.GetUniqueIdDataAsGrid();
                Assert.Equal("Unique Id", grid.Item1[0, 3]);

                object[,] edited = grid.Item1;
                // Rows are found by resource name in column 2, starting at 1 to skip the heading
                // row.
                int engineer = Enumerable.Range(1, grid.Item2 - 1).Single(r => "Engineer".Equals(edited[r, 2]));
                int travel = Enumerable.Range(1, grid.Item2 - 1).Single(r => "Travel".Equals(edited[r, 2]));
                // New rows get different generated ids in column 4.
                Assert.NotEqual(edited[engineer, 4], edited[travel, 4]);
                // Both Unique Id cells are given the same value, so the duplicate check must
                // report it.
                edited[engineer, 3] = "HWENG"; edited[travel, 3] = "HWENG";
                prefs.UpdateDataFromGUI(edited, grid.Item2);
                Assert.Contains("HWENG is duplicated", prefs.GetListOfDuplicateUniqueIds());

                edited[travel, 3] = "HWTRV";
                prefs.UpdateDataFromGUI(edited, grid.Item2);
                Assert.Equal(string.Empty, prefs.GetListOfDuplicateUniqueIds());
                // The list is written as XML under the AppDataPath folder set above.
                prefs.SavePreferences();

                Assert.True(File.Exists(Path.Combine(appData, "TruePlanning_16_2", "TrueConverter", "AceitUniqueIdList.xml")));
                // A new instance reads the stored list back, showing it survives outside the first
                // instance.
                var kept = new AceitPreferences().GetStoredPreferences().Single();
                Assert.Equal("Hardware Component", kept.CODefName);
                Assert.Equal(new[] { "HWENG", "HWTRV" }, kept.GetUniqueIds().OrderBy(i => i));
            }
            finally
            {
                // The old value is restored; if there was none, the value this test created is
                // deleted.
                if (before != null) Registry.SetValue(key, "AppDataPath", before);
                else Registry.CurrentUser.OpenSubKey(@"SOFTWARE\PRICE Systems\TruePlanning_16_2", true).DeleteValue("AppDataPath");
            }
        }
    }
}
