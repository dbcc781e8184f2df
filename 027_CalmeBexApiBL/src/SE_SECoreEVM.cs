/*
 * Collects funds-status data from every .xlsx workbook in the target file's folder and writes it
 * as one flat table to a new, timestamped Excel workbook, driving Excel through COM interop.
 * ProcessEVMFile first stores the message sink in myMsg. GetEVMFileData then opens each workbook
 * read-only, finds the sheet whose A1 reads "CONTRACT FUNDS STATUS REPORT", and turns its header
 * cells and line rows into one SECoreEVMFile holding SECoreEVMLineItem objects.
 * AddEVMDatatoFinding counts all items, fills an object array with a header row plus one row per
 * item, and pastes it into a single sheet in one range assignment. Each stage starts and releases
 * its own Excel instances and reports caught exceptions through myMsg.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using Excel = Microsoft.Office.Interop.Excel;
using LanviNia;

namespace CalmeBexApiBL
{
    public class SECoreEVM : ISECoreEVM
    {
        /// <summary>
        /// Passed for each optional COM argument of Open and Close that is left at Excel's default.
        /// </summary>
        private object missing = Missing.Value;
        /// <summary>
        /// Set by ProcessEVMFile; the private stages write progress and errors through it, so they
        /// rely on ProcessEVMFile running first.
        /// </summary>
        private CalmeBexGenMsg myMsg = null;

        public SECoreEVM()
        {
        }

        /// <summary>
        /// targetFile only names the folder to scan: every .xlsx beside it is read, not just that
        /// file. If reading fails, GetEVMFileData returns null and that null is passed on
        /// unchanged.
        /// </summary>
        public void ProcessEVMFile(string targetFile, string outputFile, CalmeBexGenMsg msg)
        {
            myMsg = msg;

            List<SECoreEVMFile> evmData = GetEVMFileData(targetFile);
            AddEVMDatatoFinding(outputFile, evmData);
        }

        /// <summary>
        /// Indices are 1-based, because Value2 of a multi-cell range returns an array whose bounds
        /// start at 1, so (4, 1) is cell A4. An empty cell comes back as null and is turned into an
        /// empty string, so callers never get null.
        /// </summary>
        private string GetValueFromArray(int row, int col, object[,] values)
        {
            string returnValue = string.Empty;
            if (values[row, col] != null) { returnValue = values[row, col].ToString(); }
            return returnValue;
        }

        /// <summary>
        /// Any text that does not parse, including an empty cell, yields 0, so a blank amount and a
        /// real zero look the same downstream; for example "12.5" gives 12.5 and "n/a" gives 0.
        /// </summary>
        private double GetValueFromArrayAsDouble(int row, int col, object[,] values)
        {
            string stringValue = GetValueFromArray(row, col, values);
            double dubValue = 0;
            if (!double.TryParse(stringValue, out dubValue))
            {
                dubValue = 0;
            }

            return dubValue;
        }

        /// <summary>
        /// A positive number is taken as an OLE Automation date serial, the form Excel uses for
        /// dates in Value2, and rendered in the current culture's short date format; text, zero or
        /// negative values are returned as read.
        /// </summary>
        private string GetvalueFromArrayAsDateString(int row, int col, object[,] values)
        {
            string stringValue = GetValueFromArray(row, col, values);
            double dubValue = GetValueFromArrayAsDouble(row, col, values);

            if(dubValue > 0)
            {
                stringValue = DateTime.FromOADate(dubValue).ToShortDateString();
            }

            return stringValue;
        }

        /// <summary>
        /// Returns one SECoreEVMFile per workbook that has the expected sheet, an empty list when
        /// none do, or null if any exception is raised, which discards files already read.
        /// </summary>
        private List<SECoreEVMFile> GetEVMFileData(string targetFile)
        {
            List<SECoreEVMFile> evmDataList = new List<SECoreEVMFile>();
            Excel.Application xlApp = null;
            Excel.Workbook xlWorkbook = null;

            //Get list of files in entered directory
            var directory = Path.GetDirectoryName(targetFile);
            // Directory.GetFiles is not recursive, so subfolders are ignored.
            var files = Directory.GetFiles(directory);
            List<string> files2Process = new List<string>();

            //Check for valid Excel files. This is done in case there are Lock files for open Excel files.
            foreach(var file in files)
            {
                // The comparison is case-sensitive, so a file ending in .XLSX or .xls is skipped.
                if(Path.GetExtension(file) == ".xlsx")
                {
                    files2Process.Add(file);
                }
            }

            try
            {
                foreach (var file in files2Process)
                {
                    // A separate Excel instance is started and quit for each file.
                    xlApp = new Excel.Application();

                    // If no Excel then abort.
                    if (xlApp == null)
                    {
                        throw new Exception("Excel COM object not found or Excel could not be started");
                    }

                    // The second and third arguments are UpdateLinks false and ReadOnly true, so
                    // links are not refreshed and the workbook is opened read-only.
                    xlWorkbook = xlApp.Workbooks.Open(file, false, true, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing);

                    //Loop through all worksheets and find the one containing the correct data...
                    //This control was built for a specific check but if you need to use it 
                    //for others then this will need to be enhanced
                    Excel.Worksheet sheetWithTargetText = null;
                    // Only the first sheet whose A1 matches exactly is used; later matching sheets
                    // are ignored.
                    foreach (Excel.Worksheet ws in xlWorkbook.Worksheets)
                    {
                        if(ws.Cells[1, 1].value2 == "CONTRACT FUNDS STATUS REPORT")
                        {
                            sheetWithTargetText = ws;
                            break;
                        }
                    }

                    if (sheetWithTargetText != null)
                    {
                        //Load all of the excel data into a 2D object array
                        Excel.Range start = sheetWithTargetText.Cells[1, 1] as Excel.Range;
                        // Only A1:M1000 is read, so rows past 1000 or columns past M are never
                        // seen.
                        Excel.Range end = sheetWithTargetText.Cells[1000, 13] as Excel.Range;
                        Excel.Range range = sheetWithTargetText.Range[start, end];
                        object[,] values = new object[1000, 13];
                        // Value2 replaces the allocated array with Excel's own 1-based array, so
                        // indices below match sheet row and column numbers and the loops may reach
                        // row 1000.
                        values = range.Value2;

                        //Read in the header information
                        SECoreEVMFile finding = new SECoreEVMFile();
                        // Header layout is fixed: contract number in A4, the funding period split
                        // across C4 and C5 and joined with a space, and the report date in F8.
                        finding.ContractNumber = GetValueFromArray(4, 1, values);
                        finding.ContranctFundingDate = GetValueFromArray(4, 3, values) + " " + GetValueFromArray(5, 3, values);
                        finding.CurrentReportDate = GetvalueFromArrayAsDateString(8, 6, values);
                        finding.FileName = Path.GetFileName(file);

                        //Go through the worksheet  and find the end of the data
                        int endRow = 0;
                        // The loop does not stop at the first hit, so the last "Total Program" row
                        // in column A decides endRow; for a match at row 40, endRow is 38. With no
                        // match endRow stays 0 and no line items are read.
                        for (int row = 14; row <= 1000; row++)
                        {
                            if (GetValueFromArray(row, 1, values) == "Total Program")
                            {
                                endRow = row - 2;
                            }
                        }

                        //Read CLINs and funding and amount
                        for (int row = 15; row <= endRow; row++)
                        {
                            // Rows 15 to endRow each become one item, blank rows included; column
                            // C gives funding authorized and column K total requirements, both 0
                            // when not numeric.
                            SECoreEVMLineItem item = new SECoreEVMLineItem();
                            item.LineItem = GetValueFromArray(row, 1, values);
                            item.AppropriationId = GetValueFromArray(row, 2, values);
                            item.FundingAuthorizedToDate = GetValueFromArrayAsDouble(row, 3, values);
                            item.TotalRequirementCost = GetValueFromArrayAsDouble(row, 11, values);
                            finding.AddLineItem(item);
                        }

                        //Go through the file from the bottom up, in case there are multiple CLIN sections and fill in any contract types that are missing
                        for (int row = 1000; row > endRow; row--)
                        {
                            // Walking from row 1000 up to endRow + 1 means a row nearer the top is
                            // applied last, so when several rows match an item, the uppermost one
                            // sets its ContractType.
                            string clin = GetValueFromArray(row, 1, values);
                            if (!string.IsNullOrEmpty(clin))
                            {
                                // Matching is by substring: every item whose LineItem contains
                                // this cell's text gets column B of this row, so a short label
                                // such as "1" matches every item containing that character.
                                var foundList = finding.GetAllItems().Where(z => z.LineItem.Contains(clin));
                                foreach(var item in foundList)
                                {
                                    item.ContractType = GetValueFromArray(row, 2, values);
                                }
                            }
                        }

                        evmDataList.Add(finding);
                    }
                    else
                    {
                        // A workbook without the sheet only produces this message; it is skipped
                        // and the remaining files are still processed.
                        myMsg.DisplayMessage("Selected Excel file did not contain a sheet the the expected data, processing will not continue");
                    }

                    // Cleanup the file resources
                    if (xlWorkbook != null)
                    {
                        // Close with false discards any changes; the references are then released
                        // and nulled so the catch block below does not close them a second time.
                        xlWorkbook.Close(false, missing, missing);
                        if (xlWorkbook != null && Marshal.IsComObject(xlWorkbook))
                        {
                            Marshal.ReleaseComObject(xlWorkbook);
                            Marshal.FinalReleaseComObject(xlWorkbook); ;
                            xlWorkbook = null;
                        }

                    }

                    if (xlApp != null)
                    {
                        // Quit ends this file's Excel instance before the next file starts another
                        // one.
                        xlApp.Quit();
                        if (xlApp != null && Marshal.IsComObject(xlApp))
                        {
                            Marshal.ReleaseComObject(xlApp);
                            Marshal.FinalReleaseComObject(xlApp); ;
                            xlApp = null;
                        }

                    }
                }
            }
            catch(Exception ex)
            {
                // A failure in any file lands here: the exception text is shown, whatever workbook
                // and instance are still open are closed and released, and the whole result
                // becomes null.
                myMsg.DisplayMessage(ex.ToString());

                // Cleanup the file resources
                if (xlWorkbook != null)
                {
                    xlWorkbook.Close(false, missing, missing);
                    if (xlWorkbook != null && Marshal.IsComObject(xlWorkbook))
                    {
                        Marshal.ReleaseComObject(xlWorkbook);
                        Marshal.FinalReleaseComObject(xlWorkbook); ;
                    }

                }

                if (xlApp != null)
                {
                    xlApp.Quit();
                    if (xlApp != null && Marshal.IsComObject(xlApp))
                    {
                        Marshal.ReleaseComObject(xlApp);
                        Marshal.FinalReleaseComObject(xlApp); ;
                    }

                }
                evmDataList = null;
            }
            finally { };

            return evmDataList;
        }

        /// <summary>
        /// Expects a non-null list; writes every line item of every file as one row under a fixed
        /// header.
        /// </summary>
        private void AddEVMDatatoFinding(string outputFile, List<SECoreEVMFile> evmDataList)
        {
            Excel.Application xlApp = null;
            Excel.Workbook xlWorkbook = null;

            try
            {
                xlApp = new Excel.Application();
                // If no Excel then abort.
                if (xlApp == null)
                {
                    throw new Exception("Excel COM object not found or Excel could not be started");
                }

                // Set before Workbooks.Add so the new workbook starts with exactly one sheet,
                // which is then renamed.
                xlApp.SheetsInNewWorkbook = 1;
                xlWorkbook = xlApp.Workbooks.Add(Type.Missing);

                //Change sheet to custom name that is easier to work with
                Excel.Worksheet sheet = xlWorkbook.Worksheets[1] as Excel.Worksheet;
                sheet.Name = "Cost Objects";

                //Calc the size for the array
                int numOfRows = 0;
                foreach (var evmFile in evmDataList)
                {
                    numOfRows += evmFile.GetAllItems().Count();
                }

                //Create header
                object[,] values = new object[numOfRows + 1, 11];
                // The array is 0-based with row 0 for headers, hence numOfRows + 1 rows by 11
                // columns; two files with 3 and 2 items give a 6 by 11 array and the target range
                // A1:K6.
                values[0, 0] = "Name";
                values[0, 1] = "Definition Name";
                values[0, 2] = "Contracting Number (Text;;Attribute)";
                values[0, 3] = "Contact Funding For (Text;;Attribute)";
                values[0, 4] = "Current Report Date (Text;;Attribute)";
                values[0, 5] = "Line Item (Text;;Attribute)";
                values[0, 6] = "Appropriation Identification (Text;;Attribute)";
                values[0, 7] = "Fundting Authorized To Date (Number;;Attribute)";
                values[0, 8] = "Total Requirements (Number;;Attribute)";
                values[0, 9] = "Contract Type (Text;;Attribute)";
                values[0, 10] = "FileName (Text;;Attribute)";

                //Start writing the data
                int row = 1;
                foreach (var evmFile in evmDataList)
                {
                    var items = evmFile.GetAllItems();
                    foreach (var item in items)
                    {
                        // Columns 0 and 5 both hold the line item and column 1 is always "Software
                        // Component"; the file-level fields repeat on every row of that file.
                        values[row, 0] = item.LineItem;
                        values[row, 1] = "Software Component";
                        values[row, 2] = evmFile.ContractNumber;
                        values[row, 3] = evmFile.ContranctFundingDate;
                        values[row, 4] = evmFile.CurrentReportDate;
                        values[row, 5] = item.LineItem;
                        values[row, 6] = item.AppropriationId;
                        values[row, 7] = item.FundingAuthorizedToDate;
                        values[row, 8] = item.TotalRequirementCost;
                        values[row, 9] = item.ContractType;
                        values[row, 10] = evmFile.FileName;
                        row++;
                    }
                }

                Excel.Range start = sheet.Cells[1, 1] as Excel.Range;
                // The range has the same shape as the array, and Excel places element [0,0] in A1
                // even though this array starts at 0.
                Excel.Range end = sheet.Cells[numOfRows + 1, 11] as Excel.Range;
                Excel.Range range = sheet.Range[start, end];
                range.Value2 = values;

                // ToFileTimeUtc gives the current time as a count of 100-nanosecond ticks, used as
                // a numeric suffix so each run writes a new file; report.xlsx becomes
                // report_<ticks>.xlsx in the same folder.
                string convertedDate = DateTime.Now.ToFileTimeUtc().ToString();
                var dir = Path.GetDirectoryName(outputFile);
                var finalOutput = dir + @"\" + Path.GetFileNameWithoutExtension(outputFile) + "_" + convertedDate + ".xlsx";
                // Close with true saves to finalOutput, so the workbook is already closed when the
                // cleanup below runs and is only released, not closed again.
                xlWorkbook.Close(true, finalOutput, missing);
                myMsg.DisplayMessage("Report complete");

                // Cleanup the file resources
                if (xlWorkbook != null)
                {
                    if (xlWorkbook != null && Marshal.IsComObject(xlWorkbook))
                    {
                        Marshal.ReleaseComObject(xlWorkbook);
                        Marshal.FinalReleaseComObject(xlWorkbook); ;
                    }

                }

                if (xlApp != null)
                {
                    xlApp.Quit();
                    if (xlApp != null && Marshal.IsComObject(xlApp))
                    {
                        Marshal.ReleaseComObject(xlApp);
                        Marshal.FinalReleaseComObject(xlApp); ;
                    }

                }
            }
            catch(Exception ex)
            {
                // On failure nothing is saved: the workbook is closed without saving and Excel is
                // quit, with the error shown through myMsg.
                myMsg.DisplayMessage(ex.ToString());

                // Cleanup the file resources
                if (xlWorkbook != null)
                {
                    xlWorkbook.Close(false, missing, missing);
                    if (xlWorkbook != null && Marshal.IsComObject(xlWorkbook))
                    {
                        Marshal.ReleaseComObject(xlWorkbook);
                        Marshal.FinalReleaseComObject(xlWorkbook); ;
                    }

                }

                if (xlApp != null)
                {
                    xlApp.Quit();
                    if (xlApp != null && Marshal.IsComObject(xlApp))
                    {
                        Marshal.ReleaseComObject(xlApp);
                        Marshal.FinalReleaseComObject(xlApp); ;
                    }

                }
            }
            finally { };
        }
    }

    //Holders for data
    public class SECoreEVMFile
    {
        /// <summary>
        /// GetAllItems returns this list itself, not a copy, so GetEVMFileData can set ContractType
        /// on items after adding them.
        /// </summary>
        private List<SECoreEVMLineItem> itemList;
        public string ContractNumber { get; set; }
        public string ContranctFundingDate { get; set; }
        public string CurrentReportDate { get; set; }
        public string FileName { get; set; }

        public SECoreEVMFile()
        {
            itemList = new List<SECoreEVMLineItem>();
        }

        public void AddLineItem(SECoreEVMLineItem item)
        {
            itemList.Add(item);
        }

        public List<SECoreEVMLineItem> GetAllItems()
        {
            return itemList;
        }
    }

    /// <summary>
    /// One row of the source sheet: line item text, appropriation, two amounts, and a contract type
    /// filled in afterwards by the bottom-up pass.
    /// </summary>
    public class SECoreEVMLineItem
    {
        public string LineItem { get; set; }
        public string AppropriationId { get; set; }
        public double FundingAuthorizedToDate { get; set; }
        public double TotalRequirementCost { get; set; }
        public string ContractType { get; set; }

    }
}
