using Microsoft.Office.Interop.Excel;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace CalmeBexApiBL
{
    /// <summary>
    /// Turns one report workbook into the summary and calibration workbooks; GetSrrData is the only
    /// public method and every other member is private.
    /// </summary>
    public class SrrDataBridge : ISrrData
    {
        /// <summary>
        /// Passed as the optional COM arguments that should keep Excel's default, as in the Open
        /// and Close calls on the source workbook.
        /// </summary>
        private object missing = Type.Missing;
        /// <summary>
        /// Set by GetSrrData before any reading starts; GetHourDataDetailed uses it to report
        /// missing hours values, so that method depends on GetSrrData having run first.
        /// </summary>
        private LanviNia.CalmeBexGenMsg myMsg = null;

        /// <summary>
        /// Runs the whole conversion for one report file: targetExcelFile is opened read-only, the
        /// folder of outputFileName is handed to the bridge, and TPVersion picks the bridge. Errors
        /// are not rethrown; they are shown through msgGen, and the Excel objects that are open at
        /// that point are closed.
        /// </summary>
        public void GetSrrData(LanviNia.CalmeBexGenMsg msgGen, string targetExcelFile
            , string outputFileName, string TPVersion)
        {
            // must do this or you cannot copy from excel.
            // may need this around the whole thing
            MessageFilter.Register();
            // Kept in the field so helpers further down the call chain, such as
            // GetHourDataDetailed, can display warnings without taking msgGen as a parameter.
            myMsg = msgGen;

            Microsoft.Office.Interop.Excel.Application xlApp = null;
            Microsoft.Office.Interop.Excel.Workbook targetSRR = null;
            try
            {
                xlApp = new Microsoft.Office.Interop.Excel.Application();
                if (xlApp == null)
                {
                    throw new Exception("Excel COM object not found or Excel could not be started");
                }

                // The second and third arguments are UpdateLinks false and ReadOnly true, so
                // external links are not refreshed and the source is opened read-only; each later
                // Close on it passes false, so nothing is saved back.
                targetSRR = xlApp.Workbooks.Open(targetExcelFile, false, true, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing);

                // File name without folder or extension, e.g. Build7.xlsx gives Build7; it is
                // passed to the bridge together with the output folder.
                string workbookName = System.IO.Path.GetFileNameWithoutExtension(targetExcelFile);

                // Capabilities must exist before GetCrossCapabilityData2 runs, since it adds
                // attributes only to capabilities already in the dictionary; an empty dictionary
                // receives none.
                SortedDictionary<string, Capability> capData = GetCapabilitiesData2(targetSRR);
                GetCrossCapabilityData2(ref capData, targetSRR);

                // GetCapabilitiesData2 reselects whatever sheet was active before it ran, so
                // "Build Report" is selected here; GetHourDataDetailed reads its cell block from
                // the active sheet and relies on this selection.
                foreach (Worksheet rws in targetSRR.Sheets)
                {
                    if (rws.Name == "Build Report")
                        rws.Select(Type.Missing);
                }

                List<SrrTPActivity> devAct, maintAct, crossAct;
                // All three lists start null and are created inside GetHourData through its ref
                // parameters.
                devAct = maintAct = crossAct = null;
                GetHourData(targetSRR, ref devAct, ref maintAct, ref crossAct);
                // Needs the activity trees filled by GetHourData and the "Percent of Total Build
                // (Number)" attribute that each capability received from GetCrossCapabilityData2.
                CalculateResourceTimeValues(ref capData, devAct, maintAct, crossAct);
                // Fills the four total line-count attributes from each capability's language rows.
                CalculateTotalCodeCounts(ref capData);


                string outputFolder = System.IO.Path.GetDirectoryName(outputFileName);
                // Created here and handed to the bridge with the capabilities; calData is filled
                // only from the bridge's return value.
                ISrrCailbrationEngine calEngine = new SrrCalibrationEngine();
                SortedDictionary<string, List<CalibrationAttemptData>> calData = null;

                // Reads the "Configuration" sheet into object name, attribute name and value; a
                // missing sheet throws, and the catch below reports it.
                SortedDictionary<string, SortedDictionary<string, object>> configLogData = GetConfigurationData(targetSRR);

                // TPBridgeFactory chooses the ITruePlanningBridge implementation from the
                // TPVersion string.
                ITruePlanningBridge myBridge = TPBridgeFactory.GetTPBridge(TPVersion);
                // capData is passed by ref, and WriteSrrWorkbooks builds the table from its state
                // after this call.
                calData = myBridge.CreateTPProjectForCap(outputFolder, workbookName, ref capData, configLogData,
                                                            calEngine, devAct);
                // xlApp and targetSRR go by ref because WriteSrrWorkbooks closes the source itself
                // and replaces both with each new Excel instance it starts, so the catch block
                // below always sees the instance that is current when a failure happens.
                WriteSrrWorkbooks(capData, devAct, maintAct, crossAct, calData, outputFileName, ref xlApp, ref targetSRR);
                MessageFilter.Revoke();
            }

            catch (Exception e)
            {
                // The full exception text, stack trace included, is shown by default; messages
                // that mention "Build Report", such as the ones thrown when that sheet is missing,
                // are shown on their own.
                string userMsg = e.ToString();
                if (e.Message.Contains("Build Report"))
                    userMsg = e.Message;
                msgGen.DisplayMessage(userMsg);
                // This may be the source workbook or a result workbook that WriteSrrWorkbooks
                // handed back through its ref parameter.
                if (targetSRR != null)
                {
                    // Closed without saving, then the COM references are released so the Excel
                    // process is not held open by this code.
                    targetSRR.Close(false, missing, missing);
                    if (targetSRR != null && System.Runtime.InteropServices.Marshal.IsComObject(targetSRR))
                    {
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(targetSRR);
                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(targetSRR);
                    }
                }
                if (xlApp != null)
                {
                    // Quit is called while the reference is still live, and only then is the
                    // reference released.
                    xlApp.Quit();
                    if (xlApp != null && System.Runtime.InteropServices.Marshal.IsComObject(xlApp))
                    {
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(xlApp);
                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(xlApp);
                    }
                }

            }
            finally
            {
                // Runs on every path, success or failure, to undo the Register call at the top.
                MessageFilter.Revoke();
            }
        }

        /// <summary>
        /// GetSrrData's steps after the project is made: the summary table from the capabilities
        /// and activities, the source closed, then the summary workbook ("Cost Objects") saved at
        /// outputFileName and the calibration workbook ("Calibration Results") beside it, each in
        /// an Excel instance of its own, handed back through xlApp and targetSRR so that a failure
        /// can close them.
        /// </summary>
        private void WriteSrrWorkbooks(SortedDictionary<string, Capability> capData, List<SrrTPActivity> devAct, List<SrrTPActivity> maintAct, List<SrrTPActivity> crossAct,
            SortedDictionary<string, List<CalibrationAttemptData>> calData, string outputFileName, ref Microsoft.Office.Interop.Excel.Application xlApp, ref Workbook targetSRR)
        {
            // Construct TP Evrorix
            SortedDictionary<int, string> TFHeaders = GetEvroRixHeaders();
            // Language columns go directly after the 33 fixed headers, five per distinct language,
            // and the activity columns follow them.
            AddLanguagesToEvroRixHeaders(ref TFHeaders, capData);
            AddActivitiesToHeaders(ref TFHeaders, devAct, maintAct, crossAct);

            List<List<object>> workingData = new List<List<object>>();
            foreach (KeyValuePair<string, Capability> kvp in capData)
            {
                // Each capability's values come from GetCapDataList given the full header map;
                // rows follow the dictionary's key order, so capabilities appear sorted by name.
                List<object> tmpData = kvp.Value.GetCapDataList(TFHeaders);
                workingData.Add(tmpData);
            }

            // Zero-based array with one header row plus one row per capability, e.g. 4
            // capabilities and 63 headers give 5 by 63; Value2 places index [0,0] in A1.
            object[,] output = new object[capData.Count() + 1, TFHeaders.Count()];
            int i = 0;
            foreach (KeyValuePair<int, string> kvp in TFHeaders)
            {
                // Headers are written in ascending key order of the SortedDictionary, which is
                // also the column order.
                output[0, i] = kvp.Value;
                i++;
            }
            int j = 1;
            foreach (List<object> data in workingData)
            {
                i = 0;
                foreach (object d in data)
                {
                    // A null value leaves its slot null, so that cell stays empty in the sheet.
                    if (d != null)
                    {
                        output[j, i] = d;
                    }
                    i++;
                }
                j++;
            }

            // The source workbook is closed here, once everything needed from it is held in
            // capData, the three activity lists and calData.
            if (targetSRR != null)
            {
                targetSRR.Close(false, missing, missing);
                if (targetSRR != null && System.Runtime.InteropServices.Marshal.IsComObject(targetSRR))
                {
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(targetSRR);
                    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(targetSRR);
                }
            }
            if (xlApp != null)
            {
                xlApp.Quit();
                if (xlApp != null && System.Runtime.InteropServices.Marshal.IsComObject(xlApp))
                {
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(xlApp);
                    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(xlApp);
                }
            }

            // A new Excel instance is started for the summary; since the parameters are ref, the
            // caller's variables now point at it.
            xlApp = new Microsoft.Office.Interop.Excel.Application();
            if (xlApp == null)
            {
                throw new Exception("Excel COM object not found or Excel could not be started");
            }
            // Makes Workbooks.Add create a single sheet, so Worksheets[1] is the only sheet to
            // rename and fill.
            xlApp.SheetsInNewWorkbook = 1;
            targetSRR = xlApp.Workbooks.Add(Type.Missing);
            Worksheet ws = targetSRR.Worksheets[1];

            ws.Name = "Cost Objects";
            // The new workbook's only sheet is also its active sheet, so ws and myActiveSheet
            // refer to the same sheet.
            Worksheet myActiveSheet = targetSRR.ActiveSheet;
            Range csRange1 = myActiveSheet.Cells[1, 1];
            Range csRange2 = myActiveSheet.Cells[myActiveSheet.Rows.Count, myActiveSheet.Columns.Count];
            Range modifyRange = myActiveSheet.Range[csRange1, csRange2];
            modifyRange.Clear();

            csRange1 = myActiveSheet.Cells[1, 1];
            // Target range sized exactly to the output array: capData.Count()+1 rows and one
            // column per header.
            csRange2 = myActiveSheet.Cells[capData.Count() + 1, TFHeaders.Count()];
            modifyRange = myActiveSheet.Range[csRange1, csRange2];
            modifyRange.Value2 = output;
            modifyRange.Columns.AutoFit();

            // Close(true, outputFileName) saves the workbook under that name as part of closing
            // it.
            targetSRR.Close(true, outputFileName);
            if (targetSRR != null && System.Runtime.InteropServices.Marshal.IsComObject(targetSRR))
            {
                System.Runtime.InteropServices.Marshal.ReleaseComObject(targetSRR);
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(targetSRR);
            }
            if (xlApp != null)
            {
                // The summary instance is shut down before a separate instance is started for the
                // calibration workbook.
                xlApp.Quit();
                if (xlApp != null && System.Runtime.InteropServices.Marshal.IsComObject(xlApp))
                {
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(xlApp);
                    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(xlApp);
                }
            }

            // Print out Calibration Data to file                

            xlApp = new Microsoft.Office.Interop.Excel.Application();
            if (xlApp == null)
            {
                throw new Exception("Excel COM object not found or Excel could not be started");
            }
            // Same one-sheet setup as the summary workbook.
            xlApp.SheetsInNewWorkbook = 1;
            targetSRR = xlApp.Workbooks.Add(Type.Missing);
            ws = targetSRR.Worksheets[1];

            ws.Name = "Calibration Results";
            myActiveSheet = targetSRR.ActiveSheet;
            csRange1 = myActiveSheet.Cells[1, 1];
            csRange2 = myActiveSheet.Cells[myActiveSheet.Rows.Count, myActiveSheet.Columns.Count];
            modifyRange = myActiveSheet.Range[csRange1, csRange2];
            modifyRange.Clear();

            // One banner row plus one row per calibration attempt across all capabilities, e.g.
            // attempt lists of 3 and 2 give 6 rows.
            int rows = 0;
            foreach (KeyValuePair<string, List<CalibrationAttemptData>> calDetails in calData)
            {
                rows += calDetails.Value.Count();
            }
            rows += 1;
            // Fill in banner
            List<string> bannerData = CalibrationAttemptData.GetHeaders();
            // The column count comes from the banner, so every GetAllValues list has to fit in
            // that many columns.
            int cols = bannerData.Count();
            // cwk indexes rows and rwk indexes columns of fileData.
            int cwk = 0;
            int rwk = 0;
            object[,] fileData = new object[rows, cols];
            foreach (string cell in bannerData)
                fileData[cwk, rwk++] = cell;
            cwk++;
            // Attempts are written grouped by capability key in sorted order, and in list order
            // within each group.
            foreach (KeyValuePair<string, List<CalibrationAttemptData>> calDetails in calData)
            {
                foreach (CalibrationAttemptData details in calDetails.Value)
                {
                    rwk = 0;
                    List<string> outputVals = details.GetAllValues();
                    foreach (string val in outputVals)
                    {
                        fileData[cwk, rwk++] = val;
                    }
                    cwk++;
                }
            }

            csRange1 = myActiveSheet.Cells[1, 1];
            csRange2 = myActiveSheet.Cells[rows, cols];
            modifyRange = myActiveSheet.Range[csRange1, csRange2];
            modifyRange.Value2 = fileData;
            modifyRange.Columns.AutoFit();
            
            // Replace changes every ".xlsx" in the path, e.g. Summary.xlsx becomes
            // Summary_Calibration.xlsx; a name without ".xlsx" comes back unchanged.
            string newCalFileName = outputFileName.Replace(".xlsx", "_Calibration.xlsx");
            // Saves the calibration workbook under the derived name while closing it.
            targetSRR.Close(true, newCalFileName);
            if (targetSRR != null && System.Runtime.InteropServices.Marshal.IsComObject(targetSRR))
            {
                System.Runtime.InteropServices.Marshal.ReleaseComObject(targetSRR);
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(targetSRR);
            }
            if (xlApp != null)
            {
                // The calibration instance is quit and released the same way as the summary
                // instance.
                xlApp.Quit();
                if (xlApp != null && System.Runtime.InteropServices.Marshal.IsComObject(xlApp))
                {
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(xlApp);
                    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(xlApp);
                }
            }
        }

        #region Experimental/Not Implemented Methods

        /// <summary>
        /// For each entry, reads the cell named by the reference in its value and passes one line
        /// to WriteToFile: the key, the reference with line breaks removed and an apostrophe before
        /// it, and the cell's text, each in double quotes and separated by commas.
        /// </summary>
        private void WriteOutValues(Workbook wb, SortedDictionary<string, string> data)
        {
            foreach (KeyValuePair<string, string> kvp in data)
            {
                string nameVal1 = GetWorksheetFromNameValue(kvp.Value);

                string cellRange1 = GetRangeFromNameValue(kvp.Value);
                Worksheet ws = wb.ActiveSheet;
                // Another sheet is selected only when the reference names one that differs from
                // the active sheet; an empty sheet name keeps the active sheet.
                if (nameVal1 != string.Empty && nameVal1 != ws.Name)
                {
                    foreach (Worksheet rws in wb.Worksheets)
                    {
                        if (rws.Name == nameVal1)
                            rws.Select(Type.Missing);
                    }
                }
                Range rng1 = ws.Range[cellRange1, Type.Missing];
                // Cells that do not hold text, numbers included, give null from the 'as string'
                // cast and are written as empty text.
                string val1 = rng1.Value2 as string;
                if (val1 == null)
                    val1 = string.Empty;
                val1.Replace(Environment.NewLine, "");
                val1 = val1.Replace("\n", "");
                WriteToFile(string.Format("\"{0}\",\"'{1}\",\"{2}\"", kvp.Key, kvp.Value.Replace(Environment.NewLine, ""), val1));
            }
        }

        private void WriteToFile(string msg)
        {
        }

        /// <summary>
        /// Sheet part of a reference, e.g. "'='Build Report'!$K$6" splits into "'='Build Report'"
        /// and "$K$6", and removing the quotes and '=' gives "Build Report". A string without
        /// exactly one '!' gives an empty name.
        /// </summary>
        private string GetWorksheetFromNameValue(string inVal)
        {
            string retVal = string.Empty;
            string[] valParts = inVal.Split('!');
            if (valParts.Length == 2)
                retVal = valParts[0];
            retVal = retVal.Replace("'", "");
            retVal = retVal.Replace("=", "");
            return retVal;
        }

        /// <summary>
        /// Cell part of a reference, e.g. "$K$6" from the example above; with no '!' the whole
        /// string is returned, and with more than one '!' only the part before the first '!' is
        /// returned.
        /// </summary>
        private string GetRangeFromNameValue(string inVal)
        {
            string retVal = string.Empty;
            string[] valParts = inVal.Split('!');
            if (valParts.Length == 2)
                retVal = valParts[1];
            else
                retVal = valParts[0];
            return retVal;
        }

        /// <summary>
        /// Multiplier applied to each unmodified code count read in GetCapabilitiesData2; at 1.0
        /// the count is kept as read.
        /// </summary>
        private const double UnModPctConst = 1.0;

        private string GetCellName(string cellName)
        {
            return cellName;
        }

        /// <summary>
        /// Reads the capability table on "Build Report" into capabilities keyed by name, with one
        /// ProgLang per data row. The table is located by its labels: it starts at the SECTION2.5.1
        /// label cell, ends one row above the totals label, and extends right to the column of the
        /// SECTION2.5.14 label.
        /// </summary>
        private SortedDictionary<string, Capability> GetCapabilitiesData2(Workbook wb)
        {
            Worksheet origSheet = wb.ActiveSheet;
            Worksheet ws = null;
            foreach (Worksheet rws in wb.Sheets)
            {
                if (rws.Name == "Build Report")
                    ws = rws;
            }
            if (ws == null)
                throw new Exception("Build Report sheet not found in Excel file");
            ws.Select(Type.Missing);
            List<string> targets = GenerateCleanTargetCellContent();

            SortedDictionary<string, Range> targetRanges = FindRangeForValues(targets, "Build Report", wb);
            SortedDictionary<string, Capability> capNames = new SortedDictionary<string, Capability>();

            // If either of these labels is missing, the dictionary indexer throws
            // KeyNotFoundException; the totals label below has its own message instead.
            Range cellSta = targetRanges["SECTION2.5.1CapabilityRequirementName"];
            Range cellEnd = targetRanges["SECTION2.5.14PercentofTotalLabor(Build)"];
            // Either spelling of the totals label is accepted, and the spelling listed first in
            // GenerateCleanTargetCellContent is tried first.
            Range cellEnd2 = null;
            // Typo in TP display?
            if (targetRanges.ContainsKey("TotalCountsforallCapabilitiesDeliveredintheBuild"))
            {
                cellEnd2 = targetRanges["TotalCountsforallCapabilitiesDeliveredintheBuild"];
            }
            else if (targetRanges.ContainsKey("TotalCountsforallCapabilitesDeliveredintheBuild"))
            {
                cellEnd2 = targetRanges["TotalCountsforallCapabilitesDeliveredintheBuild"];
            }
            else
            {
                throw new Exception("Cell with following contnet: TotalCountsforallCapabilitesDeliveredintheBuild - not found in target SRR file");
            }
            int sRow = cellSta.Row;
            int sCol = cellSta.Column;
            // The last data row is the row just above the totals label, e.g. a start row of 20 and
            // a totals row of 31 give rows 20 to 30, which is 11 rows including the label row.
            int eRow = cellEnd2.Row - 1;
            int eCol = cellEnd.Column;


            int rows = eRow - sRow + 1;
            int cols = eCol - sCol + 1;

            Range outRng = ws.Cells[sRow, sCol] as Range;
            Range outRng2 = ws.Cells[eRow, eCol] as Range;
            Range rng = ws.Range[outRng, outRng2];

            object[,] outVals = new object[rows, cols];
            // Value2 of a multi-cell range returns a new 1-based array that replaces the one
            // allocated above, so every index below starts at 1.
            outVals = rng.Value2;

            // Keeps the block columns whose label-row cell is not empty. Labels in merged cells
            // leave empty cells beside them, so data columns are addressed by their position in
            // this list, e.g. labels in block columns 1, 3 and 4 give validCols 1, 3, 4. At least
            // 14 labelled columns are needed, or validCols[13] is out of range.
            List<int> validCols = new List<int>();
            for (int i = 1; i <= cols; i++)
            {
                if (outVals[1, i] != null)
                    validCols.Add(i);
            }
            // Row 1 of the block is the label row, so data starts at row 2.
            for (int i = 2; i <= rows; i++)
            {
                string capVal = string.Empty;
                int j = 0;
                // Rows with no capability name are skipped, including blank rows inside the table.
                if (outVals[i, validCols[j]] == null)
                    continue;
                else
                    capVal = outVals[i, validCols[j]].ToString();
                // Line breaks and outer spaces are removed, so a name written across lines groups
                // with the other rows that carry it.
                capVal = capVal.Replace("\n", "");
                capVal = capVal.Trim();
                int curRow = i - 1 + sRow;

                // A row that repeats a name adds another language to the existing capability
                // instead of creating a new one.
                if (!capNames.Keys.Contains(capVal))
                {
                    Capability capZero = new Capability();
                    capZero.Name = capVal;
                    capNames.Add(capVal, capZero);
                }
                Capability curCap = capNames[capVal];

                // Each row becomes one language entry; j is a position in validCols, where 0 is
                // the name column and 1 to 13 are the SECTION2.5.2 to 2.5.14 columns in label
                // order.
                ProgLang pro = new ProgLang();
                pro.Name = capVal;
                j = 1;
                if (outVals[i, validCols[j]] != null)
                    pro.StdCapName = outVals[i, validCols[j]].ToString();
                j = 2;
                if (outVals[i, validCols[j]] != null)
                    pro.LanguageName = outVals[i, validCols[j]].ToString();
                j = 3;
                if (outVals[i, validCols[j]] != null)
                    pro.PctAutoGenerated = Convert.ToDouble(outVals[i, validCols[j]]);
                j = 4;
                if (outVals[i, validCols[j]] != null)
                    pro.NewCode = Convert.ToDouble(outVals[i, validCols[j]]);
                j = 5;
                if (outVals[i, validCols[j]] != null)
                    pro.DeletedCode = Convert.ToDouble(outVals[i, validCols[j]]);
                j = 6;
                if (outVals[i, validCols[j]] != null)
                    pro.ModifiedCode = Convert.ToDouble(outVals[i, validCols[j]]);
                j = 7;
                if (outVals[i, validCols[j]] != null)
                {
                    pro.UnmodifiedCode = Convert.ToDouble(outVals[i, validCols[j]]);
                    pro.UnmodifiedCode = pro.UnmodifiedCode * UnModPctConst;
                }
                j = 8;
                if (outVals[i, validCols[j]] != null)
                    pro.AppType = outVals[i, validCols[j]].ToString();
                j = 9;
                if (outVals[i, validCols[j]] != null)
                    pro.EstPctTotalEffort = Convert.ToDouble(outVals[i, validCols[j]]);
                j = 10;
                if (outVals[i, validCols[j]] != null)
                    pro.TotalLaborHoursPerSizeUnit = Convert.ToDouble(outVals[i, validCols[j]]);
                j = 11;
                if (outVals[i, validCols[j]] != null)
                    pro.SizeUnitsThisCap = Convert.ToDouble(outVals[i, validCols[j]]);
                j = 12;
                if (outVals[i, validCols[j]] != null)
                    pro.TotalLaborHoursThisCap = Convert.ToDouble(outVals[i, validCols[j]]);
                j = 13;
                if (outVals[i, validCols[j]] != null)
                    pro.PctTotalLabor = Convert.ToDouble(outVals[i, validCols[j]]);

                curCap.langs.Add(pro);
            }

            // Both calls run once per capability, after all of its rows have been added to langs.
            foreach (KeyValuePair<string, Capability> kvp in capNames)
            {
                kvp.Value.SetNameAndStdCapNameFromLangs();
                kvp.Value.SetPctOfTotalBuild();
            }
            // Reselects the sheet that was active on entry, so the caller's selection is
            // unchanged.
            origSheet.Select(Type.Missing);
            return capNames;
        }

        /// <summary>
        /// Value2 returns dates as serial numbers, so a numeric value becomes a short date string
        /// in the current culture. Text that does not parse as a number gives an empty string, and
        /// a number outside the OLE Automation date range makes FromOADate throw.
        /// </summary>
        private string GetDateFromExcelDate(object val)
        {
            double myVal = 0.0;
            string date = string.Empty;
            if (double.TryParse(val.ToString(), out myVal))
            {
                // excel whole valid numbers = number of days since 01/01/1900, so convert it.
                date = DateTime.FromOADate(myVal).ToShortDateString();
            }
            return date;
        }


        /// <summary>
        /// Reads each report-wide attribute once and adds it to every capability, so all
        /// capabilities carry the same program, build and date values.
        /// </summary>
        private void GetCrossCapabilityData2(ref SortedDictionary<string, Capability> capNames, Workbook wb)
        {
            List<List<string>> crossCapabilitiesData = GetCrossCapabilityDataValues();
            foreach (List<string> retrieveCell in crossCapabilitiesData)
            {
                string targetPart = retrieveCell[1];
                object cellVal = null;
                // Values containing '=' are sheet references and are read from the workbook; any
                // other value, including an empty string, is stored as given.
                if (targetPart.Contains('='))
                    cellVal = GetSingleCellValueByCellName(targetPart, wb);
                else
                    cellVal = retrieveCell[1];

                // For labels containing "(Date)", the serial number is turned into date text; a
                // null cell stays null.
                if (retrieveCell[0].Contains("(Date)"))
                {
                    if (cellVal != null)
                    {
                        cellVal = GetDateFromExcelDate(cellVal);
                    }
                }

                // using capAttribues for output only now.. no use for custom cross cap elements.
                CapabilityAttribute tmpAtt = new CapabilityAttribute { Name = retrieveCell[0], Value = cellVal };
                foreach (KeyValuePair<string, Capability> kvp in capNames)
                {
                    // Each capability gets its own CapabilityAttribute object built from tmpAtt's
                    // name and value, not tmpAtt itself.
                    CapabilityAttribute att = new CapabilityAttribute(tmpAtt.Name, tmpAtt.Value);
                    kvp.Value.CapAttributes.Add(att);
                }

            }
        }

        /// <summary>
        /// Row number from an absolute reference, e.g. "$K$6" splits into "", "K", "6" and gives 6.
        /// An unparseable row gives 0, and a string with fewer than two '$' throws
        /// IndexOutOfRangeException.
        /// </summary>
        private int GetRowFromRangeId(string rangeId)
        {
            string[] parts = rangeId.Split('$');

            int val = 0;
            int.TryParse(parts[2], out val);
            return val;
        }

        /// <summary>
        /// Row difference between two absolute references, e.g. "$A$3" and "$A$10" give 7; a row
        /// that fails to parse counts as 0.
        /// </summary>
        private int GetRowCntBetweenNames(string cellNameOne, string cellNameTwo)
        {
            string[] parts = cellNameOne.Split('$');
            string[] parts2 = cellNameTwo.Split('$');
            int val = 0;
            int val2 = 0;
            int.TryParse(parts[2], out val);
            int.TryParse(parts2[2], out val2);
            return val2 - val;
        }

        /// <summary>
        /// Reads one cell from a reference such as "'='Global Inputs'!$L$7". The named sheet is
        /// selected if it is not already active, and the original sheet is reselected afterwards.
        /// Value2 gives numbers and dates as double, text as string, and null for an empty cell.
        /// </summary>
        private object GetSingleCellValueByCellName(string rangeName, Workbook wb)
        {
            string targetSheetName = GetWorksheetFromNameValue(rangeName);
            Worksheet origSheet = wb.ActiveSheet;
            Worksheet targetSheet = null;
            if (origSheet.Name == targetSheetName)
            {
                targetSheet = origSheet;
            }
            else
            {
                foreach (Worksheet ws in wb.Sheets)
                {
                    if (ws.Name == targetSheetName)
                    {
                        targetSheet = ws;
                        targetSheet.Select(Type.Missing);
                    }
                }
            }
            string targetCell = GetRangeFromNameValue(rangeName);
            // A reference without '!' yields an empty sheet name, which matches no sheet, so it
            // throws here.
            if (targetSheet == null)
                throw new Exception("Cell name referenced sheet not found in workbook");
            object retVal = null;
            Range rng = targetSheet.Range[targetCell, Type.Missing];
            if (rng != null)
                retVal = rng.Value2;
            origSheet.Select(Type.Missing);
            return retVal;
        }

        private object GetSingleCellValueByRange(string rangeName, Workbook wb)
        {
            return GetSingleCellValueByCellName(rangeName, wb);
        }

        /// <summary>
        /// Fixed columns of the summary sheet, keyed 1 to 33; key order is column order, and the
        /// two Add methods below continue numbering from the highest key.
        /// </summary>
        private SortedDictionary<int, string> GetEvroRixHeaders()
        {
            SortedDictionary<int, string> outVal = new SortedDictionary<int, string>();

            outVal.Add(1, "Name");
            outVal.Add(2, "Standardized Capability Name (Text)");
            outVal.Add(3, "Program Name (Text)");
            outVal.Add(4, "Source Reference (Text)");
            outVal.Add(5, "Authorizing Contract Vehicle (Text)");
            outVal.Add(6, "Development Organization (Text)");
            outVal.Add(7, "Release Number (Text)");
            outVal.Add(8, "Build Number (Text)");
            outVal.Add(9, "Report As of Date (Date)");
            outVal.Add(10, "Build Start Date (Date)");
            outVal.Add(11, "Build End Date (Date)");
            outVal.Add(12, "Capability Application Type (Text)");
            outVal.Add(13, "Percent of Total Build (Number)");
            outVal.Add(14, "CMMI Level (Text)");
            outVal.Add(15, "Integrated Product Team Use (Text)");
            outVal.Add(16, "Operating Specification (Text)");
            outVal.Add(17, "Design Code and Test Tools (Text)");
            outVal.Add(18, "MultiSite Development Input (Text)");
            outVal.Add(19, "Software Pattern Type (Text)");
            outVal.Add(20, "Software Effort Type (Text)");
            outVal.Add(21, "Development Team Complexity (Text)");
            outVal.Add(22, "Calibrated Team Capability (Number)");
            outVal.Add(23, "Calibrated Organizational Productivity (Number)");
            outVal.Add(24, "Calibrated Functional Complexity (Number)");
            outVal.Add(25, "Calibrated External Complexity (Number)");
            outVal.Add(26, "Total Effort for Build (Hours) (Number)");
            outVal.Add(27, "Total Development Effort (Hours) (Number)");
            outVal.Add(28, "Total Maintenance Effort (Hours) (Number)");
            outVal.Add(29, "Total Cross Project Effort (Hours) (Number)");
            outVal.Add(30, "Total New Lines of Code (Number)");
            outVal.Add(31, "Total Deleted Lines of Code (Number)");
            outVal.Add(32, "Total Modified Lines of Code (Number)");
            outVal.Add(33, "Total Unmodified Lines of Code (Number)");
            return outVal;
        }

        /// <summary>
        /// Adds five columns for each distinct non-null language name across all capabilities,
        /// sorted by the SortedSet's default comparer, e.g. languages C# and Java give keys 34 to
        /// 38 for C# and 39 to 43 for Java.
        /// </summary>
        private void AddLanguagesToEvroRixHeaders(ref SortedDictionary<int, string> TFHeaders, SortedDictionary<string, Capability> capData)
        {
            SortedSet<string> langSet = new SortedSet<string>();
            int curIndex;
            foreach (KeyValuePair<string, Capability> kvp in capData)
            {
                foreach (ProgLang lang in kvp.Value.langs)
                {
                    if (!langSet.Contains(lang.LanguageName))
                    {
                        if (lang.LanguageName != null)
                            langSet.Add(lang.LanguageName);
                    }
                }
            }
            // Numbering continues from the current highest key, which is 33 when this runs right
            // after GetEvroRixHeaders.
            curIndex = TFHeaders.Keys.Max();

            foreach (string lang in langSet)
            {
                curIndex++;
                TFHeaders.Add(curIndex, lang + " New Code (Number)");
                curIndex++;
                TFHeaders.Add(curIndex, lang + " Deleted Code (Number)");
                curIndex++;
                TFHeaders.Add(curIndex, lang + " Modified Code (Number)");
                curIndex++;
                TFHeaders.Add(curIndex, lang + " Unmodified Code (Number)");
                curIndex++;
                TFHeaders.Add(curIndex, lang + " Calibrated Functional Complexity (Number)");
            }
        }

        /// <summary>
        /// Adds one column per activity, development first, then maintenance, then cross-project.
        /// The name suffix is the same one CalculateResourceTimeValues gives the matching
        /// capability attributes. With the 20 activities listed in the three target tables and a
        /// header map that ends at 43, keys 44 to 63 are used.
        /// </summary>
        private void AddActivitiesToHeaders(ref SortedDictionary<int, string> TFHeaders,
            List<SrrTPActivity> dev, List<SrrTPActivity> maint, List<SrrTPActivity> cross)
        {
            int curIndex = TFHeaders.Keys.Max();
            foreach (SrrTPActivity act in dev)
            {
                curIndex++;
                TFHeaders.Add(curIndex, act.Name + " (Hours;Hours;Attribute)");
            }
            foreach (SrrTPActivity act in maint)
            {
                curIndex++;
                TFHeaders.Add(curIndex, act.Name + " (Hours;Hours;Attribute)");
            }
            foreach (SrrTPActivity act in cross)
            {
                curIndex++;
                TFHeaders.Add(curIndex, act.Name + " (Hours;Hours;Attribute)");
            }
        }

        private List<string> GenerateCleanTargetCellContent()
        {
            // Labels in the form FindRangeForValues compares, with spaces and line breaks removed,
            // e.g. a cell holding "SECTION 2.5.1\nCapability Requirement Name" matches the first
            // entry.
            List<string> retVal = new List<string>();
            retVal.Add("SECTION2.5.1CapabilityRequirementName");
            retVal.Add("SECTION2.5.2StandardizedCapabilityName");
            retVal.Add("SECTION2.5.3Language");
            retVal.Add("SECTION2.5.4%AutoGenerated");
            retVal.Add("SECTION2.5.5NewCode");
            retVal.Add("SECTION2.5.6DeletedCode");
            retVal.Add("SECTION2.5.7ModifiedCode");
            retVal.Add("SECTION2.5.8UnmodifiedCode");
            retVal.Add("SECTION2.5.9ApplicationType");
            retVal.Add("SECTION2.5.10Estimated%ofTotalEffort(Build)");
            retVal.Add("SECTION2.5.11TotalLaborHoursperSizeUnit");
            retVal.Add("SECTION2.5.12SizeUnitsthisCapability");
            retVal.Add("SECTION2.5.13TotalLaborHoursthisCapability");
            retVal.Add("SECTION2.5.14PercentofTotalLabor(Build)");
            retVal.Add("TotalCountsforallCapabilitiesDeliveredintheBuild");
            // Typo in SRR Report??
            retVal.Add("TotalCountsforallCapabilitesDeliveredintheBuild");
            return retVal;
        }

        // Expects cleaned up data
        private SortedDictionary<string, Range> FindRangeForValues(List<string> targets, string sheetName, Workbook wb)
        {
            // Scans the sheet row by row, left to right, and maps each target label to the first
            // cell whose text, with spaces and line breaks removed, equals it. Targets that are
            // not found are left out of the result, so callers check for them or index directly.
            // The named sheet is selected during the scan, and the sheet that was active before is
            // reselected afterwards.
            Worksheet origSheet = wb.ActiveSheet;
            Worksheet targetSheet = null;
            foreach (Worksheet ws in wb.Sheets)
            {
                if (ws.Name == sheetName)
                    targetSheet = ws;
            }
            if (targetSheet == null)
                throw new Exception("Build Report sheet not found in Excel file");
            targetSheet.Select(Type.Missing);

            // The block is sized by UsedRange's row and column counts and read from A1.
            Range usedRange = targetSheet.UsedRange;
            int rows = usedRange.Rows.Count;
            int cols = usedRange.Columns.Count;
            object[,] values = new object[rows, cols];
            Range outRng = targetSheet.Cells[1, 1] as Range;
            Range outRng2 = targetSheet.Cells[rows, cols] as Range;
            Range rng = targetSheet.Range[outRng, outRng2];
            values = rng.Value2;

            SortedDictionary<string, Range> retValues = new SortedDictionary<string, Range>();
            for (int i = 1; i <= rows; i++)
            {
                for (int j = 1; j <= cols; j++)
                {
                    if (values[i, j] != null)
                    {
                        string valClean = values[i, j].ToString();
                        valClean = valClean.Replace("\n", "");
                        valClean = valClean.Replace(" ", "");
                        if (targets.Contains(valClean) == true)
                        {
                            // The first match wins and later repeats of a label are ignored;
                            // GetHourData depends on this for the column labels its three reads
                            // share.
                            if (!retValues.Keys.Contains(valClean))
                            {
                                Range trashCan = targetSheet.Cells[i, j] as Range;
                                retValues.Add(valClean, trashCan);
                            }
                        }


                    }
                }
            }
            origSheet.Select(Type.Missing);

            return retValues;
        }

        /// <summary>
        /// The names in the first position are the same strings as headers 3 to 33 in
        /// GetEvroRixHeaders. They are also the names GetValueByAttribute and
        /// SetValueByAttribute are called with. Values containing '=' are sheet references, and
        /// list order sets the order of CapAttributes.
        /// </summary>
        private List<List<string>> GetCrossCapabilityDataValues()
        {
            List<List<string>> retVal = new List<List<string>>();

            // References point into both "Build Report" and "Global Inputs", so both sheets must
            // exist or GetSingleCellValueByCellName throws.
            retVal.Add(new List<string>() { "Program Name (Text)", "'='Build Report'!$K$6" });
            retVal.Add(new List<string>() { "Source Reference (Text)", "Example Office SRR" });
            retVal.Add(new List<string>() { "Authorizing Contract Vehicle (Text)", "'='Build Report'!$M$8" });
            retVal.Add(new List<string>() { "Development Organization (Text)", "'='Build Report'!$L$9" });
            retVal.Add(new List<string>() { "Release Number (Text)", "'='Global Inputs'!$L$7" });
            retVal.Add(new List<string>() { "Build Number (Text)", "'='Build Report'!$I$7" });
            retVal.Add(new List<string>() { "Report As of Date (Date)", "'='Build Report'!$AX$6" });
            retVal.Add(new List<string>() { "Build Start Date (Date)", "'='Build Report'!$AX$7" });
            retVal.Add(new List<string>() { "Build End Date (Date)", "'='Build Report'!$AX$8" });
            retVal.Add(new List<string>() { "Capability Application Type (Text)", string.Empty });
            retVal.Add(new List<string>() { "Percent of Total Build (Number)", string.Empty });
            retVal.Add(new List<string>() { "CMMI Level (Text)", "'='Global Inputs'!$K$10" });
            retVal.Add(new List<string>() { "Integrated Product Team Use (Text)", "'='Global Inputs'!$AM$10" });
            retVal.Add(new List<string>() { "Operating Specification (Text)", "'='Global Inputs'!$A$12" });
            retVal.Add(new List<string>() { "Design Code and Test Tools (Text)", "'='Global Inputs'!$W$12" });
            retVal.Add(new List<string>() { "MultiSite Development Input (Text)", "'='Global Inputs'!$AH$12" });
            // Entries without '=' are fixed text that is copied to every capability as it stands.
            retVal.Add(new List<string>() { "Software Pattern Type (Text)", "Model-View-Controller" });
            retVal.Add(new List<string>() { "Software Effort Type (Text)", "New Development" });
            retVal.Add(new List<string>() { "Development Team Complexity (Text)", string.Empty });
            retVal.Add(new List<string>() { "Calibrated Team Capability (Number)", string.Empty });
            retVal.Add(new List<string>() { "Calibrated Organizational Productivity (Number)", string.Empty });
            retVal.Add(new List<string>() { "Calibrated Functional Complexity (Number)", string.Empty });
            retVal.Add(new List<string>() { "Calibrated External Complexity (Number)", string.Empty });
            retVal.Add(new List<string>() { "Total Effort for Build (Hours) (Number)", string.Empty });
            retVal.Add(new List<string>() { "Total Development Effort (Hours) (Number)", string.Empty });
            retVal.Add(new List<string>() { "Total Maintenance Effort (Hours) (Number)", string.Empty });
            retVal.Add(new List<string>() { "Total Cross Project Effort (Hours) (Number)", string.Empty });
            retVal.Add(new List<string>() { "Total New Lines of Code (Number)", string.Empty });
            retVal.Add(new List<string>() { "Total Deleted Lines of Code (Number)", string.Empty });
            retVal.Add(new List<string>() { "Total Modified Lines of Code (Number)", string.Empty });
            retVal.Add(new List<string>() { "Total Unmodified Lines of Code (Number)", string.Empty });

            return retVal;
        }

        /// <summary>
        /// Fills three activity lists, each read from the rows between its own section label and
        /// the next one. All three reads use the same column labels, and FindRangeForValues keeps
        /// only the first occurrence of each label, so every block is read from the columns where
        /// those first occurrences sit.
        /// </summary>
        private void GetHourData(Workbook wb, ref List<SrrTPActivity> devActs, ref List<SrrTPActivity> maintActs, ref List<SrrTPActivity> crossActs)
        {            
            // The activity and resource structure is built first; GetHourDataDetailed then fills
            // its resources in place.
            devActs = FillSrrTPActsFromData(GetDevActivityTargets());
            GetHourDataDetailed(wb, "DEVELOPMENTRESOURCEEFFORT&CAPABILITY-SECTION2.3.2"
                    , "MAINTENANCERESOURCES-SECTION2.3.3"
                    , "SOFTWAREACTIVITY", "Section2.3.2.4ResourceCapability"
                    , new List<string>() { "SOFTWAREACTIVITY", "Section2.3.2.1Hours", "Section2.3.2.2TotalFTE's", "Section2.3.2.3Duration(days)", "Section2.3.2.4ResourceCapability" }
                    , ref devActs);

            maintActs = FillSrrTPActsFromData(GetMaintActivityTargets());
            GetHourDataDetailed(wb, "MAINTENANCERESOURCES-SECTION2.3.3"
                    , "CROSSPROJECTRESOURCES-SECTION2.3.4"
                    , "SOFTWAREACTIVITY", "Section2.3.2.4ResourceCapability"
                    , new List<string>() { "SOFTWAREACTIVITY", "Section2.3.2.1Hours", "Section2.3.2.2TotalFTE's", "Section2.3.2.3Duration(days)", "Section2.3.2.4ResourceCapability" }
                    , ref maintActs);
                       
            crossActs = FillSrrTPActsFromData(GetCrossActivityTargets());
            // The cross-project block ends at the requirements reporting section label.
            GetHourDataDetailed(wb, "CROSSPROJECTRESOURCES-SECTION2.3.4", "Section2.4REQUIREMENTSREPORTING"
               , "SOFTWAREACTIVITY", "Section2.3.2.4ResourceCapability"
               , new List<string>() { "SOFTWAREACTIVITY", "Section2.3.2.1Hours", "Section2.3.2.2TotalFTE's", "Section2.3.2.3Duration(days)", "Section2.3.2.4ResourceCapability" }
               , ref crossActs);
        }

        /// <summary>
        /// Walks the block between the start and end labels using its first column. A row naming an
        /// activity makes that activity current, and a row naming one of that activity's resources
        /// makes that resource current. Any other row becomes an SrrResource under the current
        /// resource with four values. A data row that comes before any activity or resource throws,
        /// giving its position in the block.
        /// </summary>
        private void GetHourDataDetailed(Workbook wb, string startRowCell, string endRowCell, 
                string startColCell, string endColCell, List<string> dataColHeaders,ref List<SrrTPActivity> actData)
        {
            // act setup
            List<string> targets = new List<string>() { startRowCell, endRowCell, startColCell, endRowCell };
            foreach (string dch in dataColHeaders)
                targets.Add(dch);

            // Every target must be found, otherwise the run stops with the first missing label in
            // the message.
            SortedDictionary <string,Range> targetRanges = FindRangeForValues(targets, "Build Report", wb);
            foreach (string st in targets)
            {
                if (!targetRanges.Keys.Contains(st))
                    throw new Exception("Cells to define hours missing from file for: " + st);
            }

            int sRow = targetRanges[startRowCell].Row;
            int sCol = targetRanges[startColCell].Column;
            int eRow = targetRanges[endRowCell].Row;
            int eCol = targetRanges[endColCell].Column;

            // The active sheet is used here: GetSrrData selects "Build Report" before GetHourData,
            // and FindRangeForValues reselects it after its scan.
            Worksheet actSheet = wb.ActiveSheet;
            Range outRng = actSheet.Cells[sRow, sCol] as Range;
            Range outRng2 = actSheet.Cells[eRow, eCol] as Range;
            Range rng = actSheet.Range[outRng, outRng2];

            // Both ends are inclusive, e.g. a start row of 40 and an end row of 70 give 31 rows.
            int rows = eRow - sRow + 1;
            int cols = eCol - sCol + 1;
            object[,] values = new object[rows,cols];
            values = rng.Value2;

            // Each attribute maps to the sheet column of its label; SortedDictionary enumeration
            // adds them to a resource in the key order Duration, FTEs, Hours, ResCap.
            SortedDictionary<string, int> resType = new SortedDictionary<string, int>();
            resType.Add("Hours", targetRanges[dataColHeaders[1]].Column);
            resType.Add("FTEs", targetRanges[dataColHeaders[2]].Column);
            resType.Add("Duration", targetRanges[dataColHeaders[3]].Column);
            resType.Add("ResCap", targetRanges[dataColHeaders[4]].Column);

            List<SrrTPActivity> retAct = new List<SrrTPActivity>();

            SrrTPActivity currAct = null;
            SrrTPResource currRes = null;
            for (int i=1;i<=rows;i++)
            {
                // Blank rows, single-space rows, repeated column-title rows and the end-label row
                // carry no data and are skipped; the title comparisons ignore case.
                if (values[i, 1] == null)
                    continue;
                if (values[i, 1].ToString() == " " ||values[i,1].ToString()== string.Empty)
                {
                    continue;
                }
                string currCheck = values[i, 1].ToString();
                if (string.Compare(currCheck, "software activity", true) == 0)
                    continue;
                if (string.Compare(currCheck, "resource name", true) == 0)
                    continue;
                if (string.Compare(GetExcelCleanString(currCheck),endRowCell, true) == 0)
                    continue;

                


                string valClean = GetExcelCleanString(currCheck);

                // check to see if t is an activity
                IEnumerable<SrrTPActivity> activities = actData.Where(q => q.GetExcelFormOfName() == valClean);
                if (activities.Count() > 0)
                {
                    // staying on one cost object makes this problematic as the 'Total' activity is not itemized, could do differently
                    currAct = activities.First();
                    // A new activity clears the current resource, so each resource row has to
                    // follow its own activity.
                    currRes = null;
                    continue;
                }

                if (currAct==null)
                {
                    throw new Exception(string.Format("Row: {0} contains an SRR resource: {1}, but no matching TP Activity"
                        ,i,currCheck));
                }

                // check to see if it is a resource
                SrrTPResource tRes = currAct.GetResByExcelCleanName(valClean);
                if (tRes != null)
                {
                    currRes = tRes;
                    continue;
                }

                if (currRes == null)
                {
                    throw new Exception(string.Format("Row: {0} contains an SRR resource: {1}, but no matching TP Resource"
                        , i, currCheck));
                }
                // Any other row is a data row, and its raw text, line breaks and spaces included,
                // becomes the name.
                SrrResource item = new SrrResource();
                item.Name = currCheck;
                foreach (KeyValuePair<string, int> attKvp in resType)
                {
                    SrrResourceAttribute retItem = new SrrResourceAttribute();
                    retItem.Key = attKvp.Key;
                    // Converts the sheet column to the block's 1-based column, e.g. sCol 2 and an
                    // Hours label in column 10 give block column 9.
                    retItem.Value = values[i, attKvp.Value - sCol + 1];
                    if (retItem.Value == null)
                    {
                        // A missing value is reported through myMsg and stored as 0.0, so the
                        // totals are still computed without it.
                        myMsg.DisplayMessage(string.Format("Hours data for: TPAct: {0}  TPRes: {1} SRR Res: {2}  Type: {3} is missing"
                            ,currAct.Name,currRes.Name,item.Name,retItem.Key));
                        retItem.Value = 0.0;
                    }
                    item.myAttrs.Add(retItem);
                }
                currRes.myRes.Add(item);
            }
        }

        /// <summary>
        /// Builds one activity per key in the dictionary's sorted key order, each with empty
        /// resources named in list order; these names decide which rows GetHourDataDetailed
        /// accepts.
        /// </summary>
        private List<SrrTPActivity> FillSrrTPActsFromData(SortedDictionary<string, List<string>> data)
        {
            List<SrrTPActivity> retData = new List<SrrTPActivity>();
            foreach (KeyValuePair<string, List<string>> kvp in data)
            {
                SrrTPActivity act = new SrrTPActivity();
                act.Name = kvp.Key;
                foreach (string value in kvp.Value)
                {
                    SrrTPResource res = new SrrTPResource();
                    res.Name = value;
                    act.myRes.Add(res);
                }
                retData.Add(act);
            }
            return retData;
        }

        /// <summary>
        /// Development activities and the resource headings expected under each of them.
        /// </summary>
        private SortedDictionary<string, List<string>> GetDevActivityTargets()
        {
            SortedDictionary<string, List<string>> data = new SortedDictionary<string, List<string>>();
            data.Add("SOFTWARE REQUIREMENTS ANALYSIS", new List<string>() { "SOFTWARE ENGINEERING (Total)" });
            data.Add("EVALUATION AND SELECTION", new List<string>() { "SOFTWARE ENGINEERING", "PROGRAMMER" });
            data.Add("CONFIGURATION AND TAILORING", new List<string>() { "SOFTWARE ENGINEERING", "PROGRAMMER" });
            data.Add("SOFTWARE DESIGN", new List<string>() { "SOFTWARE ENGINEERING", "PROGRAMMER" });
            data.Add("CODE AND UNIT TEST", new List<string>() { "SOFTWARE ENGINEERING", "PROGRAMMER" });
            data.Add("SOFTWARE INTEGRATION AND TEST - Capabilities", new List<string>() { "SOFTWARE ENGINEERING", "PROGRAMMER", "TEST ENGINEERING" });
            data.Add("SOFTWARE INTEGRATION AND TEST - System", new List<string>() { "SOFTWARE ENGINEERING", "PROGRAMMER", "TEST ENGINEERING" });
            data.Add("SOFTWARE INTEGRATION AND TEST - External Handover", new List<string>() { "SOFTWARE ENGINEERING", "PROGRAMMER", "TEST ENGINEERING" });
            data.Add("SOFTWARE QUALIFICATION AND TEST - Capabilities", new List<string>() { "SOFTWARE ENGINEERING", "PROGRAMMER", "TEST ENGINEERING" });
            data.Add("SOFTWARE QUALIFICATION AND TEST - Release", new List<string>() { "SOFTWARE ENGINEERING", "PROGRAMMER", "TEST ENGINEERING" });
            data.Add("SOFTWARE DEPLOYMENT", new List<string>() { "SOFTWARE ENGINEERING", "PROGRAMMER", "TEST ENGINEERING" });

            return data;
        }

        /// <summary>
        /// Maintenance activities and the resource headings expected under each of them.
        /// </summary>
        private SortedDictionary<string, List<string>> GetMaintActivityTargets()
        {
            SortedDictionary<string, List<string>> data = new SortedDictionary<string, List<string>>();
            data.Add("SOFTWARE MAINTENANCE ", new List<string>() { "SOFTWARE ENGINEERING", "PROGRAMMER", "TEST ENGINEERING" });
            data.Add("SOFTWARE ADAPTATION", new List<string>() { "SOFTWARE ENGINEERING", "PROGRAMMER", "TEST ENGINEERING" });

            return data;
        }

        /// <summary>
        /// Two spellings of project management and control are listed, so either heading on the
        /// sheet matches; each becomes its own activity and its own header column.
        /// </summary>
        private SortedDictionary<string, List<string>> GetCrossActivityTargets()
        {
            SortedDictionary<string, List<string>> data = new SortedDictionary<string, List<string>>();
            data.Add("PROJECT INITIATION AND PLANNING", new List<string>() { "SYSTEM ENGINEERING", "PROJECT MANAGEMENT", "QUALITY ASSURANCE", "CONFIGURATION MANAGER", "TECHNICAL WRITER" });
            data.Add("PROJECT MANAGEMENT AND CONTROL", new List<string>() { "SYSTEM ENGINEERING", "PROJECT MANAGEMENT" });
            data.Add("PRJECT MANAGEMENT AND CONTROL", new List<string>() { "SYSTEM ENGINEERING", "PROJECT MANAGEMENT" });
            data.Add("QUALITY ASSURANCE MANAGEMENT", new List<string>() { "SYSTEM ENGINEERING", "QUALITY ASSURANCE", "PROJECT  MANAGER", "SUPPORT ENGINEERING" });
            data.Add("CONFIGURATION MANAGEMENT", new List<string>() { "SYSTEM ENGINEERING", "QUALITY ASSURANCE", "PROJECT MANAGER", "SUPPORT ENGINEERING" });
            data.Add("VENDOR MANAGEMENT", new List<string>() { "SYSTEM ENGINEERING", "SUPPORT ENGINEERING", "PROJECT MANAGER" });
            data.Add("DOCUMENTATION", new List<string>() { "SYSTEM ENGINEERING", "SUPPORT ENGINEERING", "TECHNICAL WRITER" });

            return data;
        }

        /// <summary>
        /// Removes only "\n" and spaces, e.g. "CODE AND\nUNIT TEST" becomes "CODEANDUNITTEST";
        /// carriage returns and tabs stay.
        /// </summary>
        private static string GetExcelCleanString(string inStr)
        {
            string retVal = inStr.Replace("\n", "");
            retVal = retVal.Replace(" ", "");
            return retVal;
        }

        /// <summary>
        /// Gives each capability its share of the reported hours by multiplying the group totals by
        /// its "Percent of Total Build (Number)" value, used as a plain multiplier. E.g. a value of
        /// 0.25 with 4000 development, 1000 maintenance and 1000 cross-project hours gives 6000 ×
        /// 0.25 = 1500 total, then 1000, 250 and 250.
        /// </summary>
        private void CalculateResourceTimeValues(ref SortedDictionary<string, Capability> caps, List<SrrTPActivity> devActs, List<SrrTPActivity> maintActs, List<SrrTPActivity> crossActs)
        {
            // total up each resource
            // list to calculate times and FTEs as this is a ratio and may need to be recalculated
            double totDevHours = 0.0;
            double totDevDura = 0.0;
            double totDevFte = 0.0;
            foreach (SrrTPActivity act in devActs)
            {
                totDevHours += act.GetAttributeTotals("Hours");
                totDevDura += act.GetAttributeTotals("Duration");
                totDevFte += act.GetAttributeTotals("FTEs");
            }
            double totMaintHours = 0;
            double totMaintDura = 0;
            double totMaintFte = 0;
            foreach (SrrTPActivity act in maintActs)
            {
                totMaintHours += act.GetAttributeTotals("Hours");
                totMaintDura += act.GetAttributeTotals("Duration");
                totMaintFte += act.GetAttributeTotals("FTEs");
            }
            double totCrossHours = 0;
            double totCrossDura = 0;
            double totCrossFte = 0;
            foreach (SrrTPActivity act in crossActs)
            {
                totCrossHours += act.GetAttributeTotals("Hours");
                totCrossDura += act.GetAttributeTotals("Duration");
                totCrossFte += act.GetAttributeTotals("FTEs");
            }
            // going to keep building total from what is in the file, may 
            // choose to build out total effort and total calendar time and derive FTEs instead.
            double totCompositeHours = totDevHours + totMaintHours + totCrossHours;
            double totCompositeDura = totDevDura + totMaintDura + totCrossDura;
            double totCompositeFte = totDevFte + totMaintFte + totCrossFte;

            foreach (KeyValuePair<string, Capability> cap in caps)
            {
                // metrics based on percent of total cost of the build
                double prop = Convert.ToDouble(cap.Value.GetValueByAttribute("Percent of Total Build (Number)"));
                double numb = prop * totCompositeHours;
                cap.Value.SetValueByAttribute("Total Effort for Build (Hours) (Number)", numb);
                numb = prop * totDevHours;
                cap.Value.SetValueByAttribute("Total Development Effort (Hours) (Number)", numb);
                numb = prop * totMaintHours;
                cap.Value.SetValueByAttribute("Total Maintenance Effort (Hours) (Number)", numb);
                numb = prop * totCrossHours;
                cap.Value.SetValueByAttribute("Total Cross Project Effort (Hours) (Number)", numb);
            }


            // add the activities to capabilities, they will be truly counted once at the end of the run (should be)
            foreach (SrrTPActivity act in devActs)
            {
                string actName = act.Name;
                // Each activity's hours are split the same way and appended as a new attribute
                // whose name matches the column added by AddActivitiesToHeaders.
                double attVal = act.GetAttributeTotals("Hours");
                foreach (KeyValuePair<string, Capability> cap in caps)
                {
                    double prop = Convert.ToDouble(cap.Value.GetValueByAttribute("Percent of Total Build (Number)"));
                    double numb = prop * attVal;

                    CapabilityAttribute att = new CapabilityAttribute { Name = act.Name + " (Hours;Hours;Attribute)", Value = numb };
                    cap.Value.CapAttributes.Add(att);
                }
            }
            foreach (SrrTPActivity act in maintActs)
            {
                string actName = act.Name;
                double attVal = act.GetAttributeTotals("Hours");
                foreach (KeyValuePair<string, Capability> cap in caps)
                {
                    double prop = Convert.ToDouble(cap.Value.GetValueByAttribute("Percent of Total Build (Number)"));
                    double numb = prop * attVal;
                    CapabilityAttribute att = new CapabilityAttribute { Name = act.Name + " (Hours;Hours;Attribute)", Value = numb };
                    cap.Value.CapAttributes.Add(att);
                }
            }
            foreach (SrrTPActivity act in crossActs)
            {
                string actName = act.Name;
                double attVal = act.GetAttributeTotals("Hours");
                foreach (KeyValuePair<string, Capability> cap in caps)
                {
                    double prop = Convert.ToDouble(cap.Value.GetValueByAttribute("Percent of Total Build (Number)"));
                    double numb = prop * attVal;
                    CapabilityAttribute att = new CapabilityAttribute { Name = act.Name + " (Hours;Hours;Attribute)", Value = numb };
                    cap.Value.CapAttributes.Add(att);
                }
            }
        }

        /// <summary>
        /// Has to run after GetCapabilitiesData2 has filled each capability's langs; the four
        /// totals from GetLangCounts are stored under attribute names that GetCrossCapabilityData2
        /// added.
        /// </summary>
        private void CalculateTotalCodeCounts(ref SortedDictionary<string, Capability> caps)
        {
            foreach (KeyValuePair<string, Capability> cap in caps)
            {
                double newVal = 0.0;
                double delVal = 0.0;
                double modVal = 0.0;
                double unmVal = 0.0;
                cap.Value.GetLangCounts(out newVal, out delVal, out modVal, out unmVal);
                cap.Value.SetValueByAttribute("Total New Lines of Code (Number)", newVal);
                cap.Value.SetValueByAttribute("Total Deleted Lines of Code (Number)", delVal);
                cap.Value.SetValueByAttribute("Total Modified Lines of Code (Number)", modVal);
                cap.Value.SetValueByAttribute("Total Unmodified Lines of Code (Number)", unmVal);
            }
        }

        #endregion Experimental/Not Implemented Methods

        #region Configuration Data Sheet Methods

        /// <summary>
        /// Reads columns A to C of the "Configuration" sheet, down to the last used row, as object
        /// name, attribute name and value. A hidden sheet is made visible so it can be selected,
        /// and the finally block restores its visibility and reselects the sheet that was active
        /// before, even when reading throws.
        /// </summary>
        private SortedDictionary<string, SortedDictionary<string, object>> GetConfigurationData(Workbook wb)
        {
            Worksheet origSheet = wb.ActiveSheet;
            Worksheet targetSheet = null;
            XlSheetVisibility origVisibility = XlSheetVisibility.xlSheetVisible;
            bool changedVisible = false;
            try
            {
                SortedDictionary<string, SortedDictionary<string, object>> retData = new SortedDictionary<string, SortedDictionary<string, object>>();
                foreach (Worksheet ws in wb.Worksheets)
                {
                    // The loop breaks only after unhiding a hidden sheet; a visible sheet is kept
                    // and the loop continues.
                    if (ws.Name == "Configuration")
                    {
                        targetSheet = ws;
                        if (targetSheet.Visible != XlSheetVisibility.xlSheetVisible)
                        {
                            origVisibility = targetSheet.Visible;
                            targetSheet.Visible = XlSheetVisibility.xlSheetVisible;
                            changedVisible = true;
                            break;
                        }
                    }
                }
                if (targetSheet == null)
                    throw new Exception("Configuration worksheet not found");
                targetSheet.Select(Type.Missing);

                // A sheet with no content makes LastRowUsed throw before any range is read.
                int eRow = LastRowUsed(targetSheet);
                int sCol = 3;

                Range outRng = targetSheet.Cells[1, 1] as Range;
                Range outRng2 = targetSheet.Cells[eRow, sCol] as Range;
                Range rng = targetSheet.Range[outRng, outRng2];
                // The cast is needed because Value2 is typed object; A1 to C of the last row is
                // always at least three cells, so the result is an array.
                object[,] values = (object[,])rng.Value2;

                // object values 1 based. All buckets being dropped in one bucket and only appended data
                // no duplicates, etc across worksheets.
                for (int i = 1; i <= eRow; i++)
                {
                    // Rows missing any of the three columns are skipped.
                    if (values[i, 1] == null || values[i, 2] == null)
                        continue;
                    if (values[i, 3] == null)
                        continue;
                    // The values are typed object, so the GetStr(object) overload is chosen, and
                    // numbers are formatted in the current culture.
                    string objName = GetStr(values[i, 1]);
                    string attName = GetStr(values[i, 2]);
                    string attVal = GetStr(values[i, 3]);
                    if (!retData.ContainsKey(objName))
                        retData.Add(objName, new SortedDictionary<string, object>());
                    // For a repeated object and attribute pair the first row's value is kept, e.g.
                    // two rows setting the same pair to 5 and 8 keep 5.
                    if (!retData[objName].ContainsKey(attName))
                        retData[objName].Add(attName, attVal);
                }

                return retData;
            }
            finally
            {
                // Visibility is restored only when this call changed it.
                if (targetSheet != null && changedVisible == true)
                    targetSheet.Visible = origVisibility;
                origSheet.Select(Type.Missing);
            }
        }

        /// <summary>
        /// Searches backwards from A1 for any cell with content, which wraps round to the bottom of
        /// the sheet, so the first hit lies in the last row that holds a formula or value. On a
        /// sheet with no content, Find returns null and reading Row throws NullReferenceException.
        /// </summary>
        private int LastRowUsed(Worksheet ws)
        {
            //  excel/msoffice problem https://support.microsoft.com/en-us/kb/247413
            // xlPrevious should get the last non empty row (maybe). 
            int rowCount = 0;
            Range sRange = ws.Cells[1, 1] as Range;
            rowCount = ws.Cells.Find("*", sRange, XlFindLookIn.xlFormulas, XlLookAt.xlPart, XlSearchOrder.xlByRows, XlSearchDirection.xlPrevious, false, false, Type.Missing).Row;
            // the last cell of the last used row

            // if this resource was actually used this will show up, even if it was used, later cleared, etc.
            return rowCount;
        }

        /// <summary>
        /// These overloads turn a cell value or number into text; the one that runs is chosen at
        /// compile time from the argument's static type.
        /// </summary>
        private string GetStr(string val)
        {
            return val;
        }

        private string GetStr(int val)
        {
            return val.ToString();
        }

        private string GetStr(double val)
        {
            return val.ToString();
        }

        /// <summary>
        /// Throws NullReferenceException on null, which GetConfigurationData avoids by skipping
        /// rows with null cells.
        /// </summary>
        private string GetStr(object val)
        {
            return val.ToString();
        }

        #endregion Configuration Data Sheet Methods
    }
}
