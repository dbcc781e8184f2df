/*
 * Builds a cost report for one project and saves it as an Excel workbook. GetReportData loads and
 * calculates the project through ITPData and closes it, then turns the cost object tree into rows
 * of strings: a resource-by-activity table, two blank rows, then one row per PBS node.
 * ProcessExcelData starts Excel over COM, and its overload writes every row in one block to a
 * single sheet and saves under a timestamped name. If any step fails, the outer ProcessExcelData
 * closes the workbook and quits Excel before rethrowing.
 */
using System;
using Excel = Microsoft.Office.Interop.Excel;
using System.Reflection;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using LanviNia;
using TPDomain;
using System.Data;
using System.Linq;
using System.IO;

namespace CalmeBexApiBL
{
    public class SMReport : ISMReport
    {
        /// <summary>
        /// Passed for the optional COM arguments of Workbook.Close.
        /// </summary>
        private object missing = Missing.Value;
        /// <summary>
        /// Set only by the constructor and never null-checked; it receives both the success message
        /// and the text of any exception.
        /// </summary>
        private CalmeBexGenMsg myMsg = null;

        public SMReport(CalmeBexGenMsg inMsg)
        {
            myMsg = inMsg;
        }

        public void ProduceSpaceMissionReport(string outFileName, string projectName, string ownerName)
        {
            // The project and its session are closed inside GetReportData, so Excel is only
            // started once all rows exist.
            string newFileName = ProcessExcelData(GetReportData(projectName, ownerName), outFileName);
            myMsg.DisplayMessage(string.Format("Project: {0} processed. Report saved in: {1}", projectName, newFileName));
        }

        /// <summary>
        /// The report's rows from the project: the resource table, two empty rows, then the
        /// product breakdown table.
        /// </summary>
        private List<List<string>> GetReportData(string projectName, string ownerName)
        {
            ITPData tpData = GetCurrentTPVersion();
            // These calls must run in this order: load and calculate, read the project, build the
            // node tree, fill activities for the fiscal year, then close. topNode is still used
            // after the close by the two Build methods.
            tpData.LoadAndCalcProject(projectName, ownerName);
            TPProject prj = tpData.GetProjectData();
            TPCostObjectNode topNode = prj.GetNodesFromProject(tpData);
            tpData.FillActivityList(topNode, Convert.ToInt32(prj.FiscalYear));
            tpData.CloseProject();
            tpData.CloseSessionAndApp();
            List<List<string>> eData = new List<List<string>>();
            BuildSpaceSystemResourceData(topNode, ref eData);
            eData.Add(new List<string>());
            eData.Add(new List<string>());
            BuildSMPbs(topNode, ref eData);
            return eData;
        }

        public DataTable GetProjectList()
        {
            // Each call gets a new ITPData instance from GetCurrentTPVersion.
            ITPData tpData = GetCurrentTPVersion();
            DataTable projTable = tpData.GetProjectList();
            return projTable;
        }

        private string ProcessExcelData(List<List<string>> eData, string fileName)
        {
            Excel.Application excelApp = null;
            Excel.Workbook xlWorkBook = null;
            string newFile = string.Empty;
            try
            {
                // Creates the COM class from its CLSID and casts it to Excel.Application.
                excelApp = (Excel.Application)Activator.CreateInstance(Marshal.GetTypeFromCLSID(new Guid("00024500-0000-0000-C000-000000000046")));
                if (excelApp == null) throw new Exception("Excel COM object not found or Excel could not be started");
                newFile = ProcessExcelData(excelApp, eData, fileName, ref xlWorkBook);
            }
            catch (Exception ex)
            {
                myMsg.DisplayMessage(ex.ToString());
                // xlWorkBook is set through ref as soon as Workbooks.Add returns, so a failure
                // after that closes it without saving.
                if (xlWorkBook != null)
                {
                    xlWorkBook.Close(false, missing, missing);
                    if (xlWorkBook != null && Marshal.IsComObject(xlWorkBook))
                    {
                        Marshal.ReleaseComObject(xlWorkBook);
                        Marshal.FinalReleaseComObject(xlWorkBook);
                    }
                }
                if (excelApp != null)
                {
                    excelApp.Quit();
                    if (excelApp != null && Marshal.IsComObject(excelApp))
                    {
                        Marshal.ReleaseComObject(excelApp);
                        Marshal.FinalReleaseComObject(excelApp);
                    }
                }
                // Rethrows with the stack intact, so ProduceSpaceMissionReport never shows its
                // success message after a failure.
                throw;
            }
            return newFile;
        }

        /// <summary>
        /// ProcessExcelData's steps in the Excel application it started: the workbook it adds is
        /// handed back through xlWorkBook, so that a failure can close it.
        /// </summary>
        private string ProcessExcelData(Excel.Application excelApp, List<List<string>> eData, string fileName, ref Excel.Workbook xlWorkBook)
        {
            string newFile;
            // With one sheet per new workbook, the sheet renamed below is also the ActiveSheet
            // that receives the data.
            excelApp.SheetsInNewWorkbook = 1;
            xlWorkBook = excelApp.Workbooks.Add(Type.Missing);
            Excel.Worksheet xlWorkSheet1 = xlWorkBook.Worksheets[1] as Excel.Worksheet;
            xlWorkSheet1.Name = "Cost Objects";
            Excel.Worksheet xlWorkSheet = xlWorkBook.ActiveSheet as Excel.Worksheet;
            Excel.Range oCel = xlWorkSheet.Cells[1, 1] as Excel.Range;
            Excel.Range oCel1 = xlWorkSheet.Cells[xlWorkSheet.Rows.Count, xlWorkSheet.Columns.Count] as Excel.Range;
            Excel.Range oRng = xlWorkSheet.get_Range(oCel, oCel1);
            // Clears the whole sheet, from A1 to the last row and column.
            oRng.Clear();
            // colCount is the longest row; rows of 6, 0, 0 and 7 cells give 7.
            int colCount = 0;
            foreach (List<string> detail in eData)
            {
                if (detail.Count() > colCount) colCount = detail.Count();
            }
            // eData always has at least three rows here: the header and the two blank separator
            // rows added by GetReportData.
            int r1 = eData.Count();
            int c1 = colCount;
            // A rectangular array lets the whole block be written with one Value2 assignment
            // instead of one COM call per cell.
            object[,] data = new object[r1, c1];
            for (int i = 0; i < r1; i++)
            {
                int x = 0;
                while (x < eData[i].Count)
                {
                    data[i, x] = eData[i][x];
                    x += 1;
                }
                int y = 0;
                // Pads short rows with empty strings; a 5-cell row with c1 = 7 fills indices 5 and
                // 6.
                while (y < c1 - eData[i].Count())
                {
                    data[i, eData[i].Count + y] = string.Empty;
                    y += 1;
                }
            }
            oCel = xlWorkSheet.Cells[1, 1] as Excel.Range;
            oCel1 = xlWorkSheet.Cells[r1, c1] as Excel.Range;
            oRng = xlWorkSheet.get_Range(oCel, oCel1);
            oRng.Value2 = data;
            oRng.Columns.AutoFit();
            // The file-time value (100-nanosecond ticks, UTC) makes each saved name distinct, e.g.
            // C:\r\out.xlsx becomes C:\r\out_<ticks>.xlsx. The extension is always .xlsx, whatever
            // fileName had.
            string timeStamp = DateTime.Now.ToFileTimeUtc().ToString();
            string fPath = Path.GetDirectoryName(fileName);
            newFile = fPath + @"\" + Path.GetFileNameWithoutExtension(fileName) + "_" + timeStamp + ".xlsx";
            // Closing with true and a file name saves the workbook to newFile.
            xlWorkBook.Close(true, newFile, missing);
            // Releases the COM references so the Excel process can exit after Quit.
            if (xlWorkBook != null && Marshal.IsComObject(xlWorkBook))
            {
                Marshal.ReleaseComObject(xlWorkBook);
                Marshal.FinalReleaseComObject(xlWorkBook);
            }
            if (excelApp != null)
            {
                excelApp.Quit();
                if (excelApp != null && Marshal.IsComObject(excelApp))
                {
                    Marshal.ReleaseComObject(excelApp);
                    Marshal.FinalReleaseComObject(excelApp);
                }
            }
            return newFile;
        }

        /// <summary>
        /// Writes the header row and one row per resource. Example with maxIndent 2 and activities
        /// A and B: header ["","","Mass","A","B","Total Cost"], resource row
        /// ["R1","","","10","5","15"]. The name plus maxIndent blanks fills the same cells as the
        /// header's blanks plus "Mass".
        /// </summary>
        private void BuildSpaceSystemResourceData(TPDomain.TPCostObjectNode topNode, ref List<List<string>> eData)
        {

            SortedDictionary<int, Guid> tlCOnodes = new SortedDictionary<int, Guid>();
            topNode.GetListOfCostObjectsOfType("Space System", ref tlCOnodes);
            if (tlCOnodes.Count() < 1) throw new Exception("No Space System Cost Objects found");
            // Only the Space System cost object with the smallest key supplies the activity and
            // resource lists.
            List<string> actList = topNode.GetActivityListFromCO(tlCOnodes[tlCOnodes.Keys.First()]);
            List<string> topResourceList = new List<string>();
            foreach (string thisActivity in actList)
            {
                List<string> actResList = topNode.GetResourceListByActivityFromCO(thisActivity, tlCOnodes[tlCOnodes.Keys.First()]);
                foreach (string thisRes in actResList)
                {
                    // Keeps each resource once, in first-seen order.
                    if (!topResourceList.Contains(thisRes)) topResourceList.Add(thisRes);
                }
            }
            int maxIndent = 0;
            topNode.GetMaxIndentOfPbs(ref maxIndent);
            // Keyed by a running counter so the rows come out in first-seen order rather than
            // sorted by name.
            SortedDictionary<int, SMReportTopRes> topResourceData = new SortedDictionary<int, SMReportTopRes>();
            int order = 1;
            foreach (string topRes in topResourceList)
            {
                SMReportTopRes thisData = new SMReportTopRes();
                thisData.Name = topRes;
                foreach (string thisAct in actList)
                {
                    double thisCost = 0.0;
                    topNode.GetTotalCostForResourceOfActivity(thisAct, topRes, ref thisCost);
                    // SortedDictionary.Add throws ArgumentException if actList holds the same
                    // activity name twice.
                    thisData.actData.Add(thisAct, thisCost);
                }
                topResourceData.Add(order, thisData);
                order += 1;
            }
            List<string> headerLine = new List<string>();
            for (int i = 0; i < maxIndent; i++)
            {
                headerLine.Add("");
            }
            headerLine.Add("Mass");
            foreach (string thisActHdr in actList)
            {
                headerLine.Add(thisActHdr);
            }
            headerLine.Add("Total Cost");
            eData.Add(headerLine);
            foreach (var thisRes in topResourceData)
            {
                List<string> dataLine = new List<string>();
                dataLine.Add(thisRes.Value.Name);
                for (int i = 0; i < maxIndent; i++) dataLine.Add("");
                double resTotal = 0.0;
                foreach (string thisAct in actList)
                {
                    if (thisRes.Value.actData.Keys.Contains(thisAct))
                    {
                        string thisVal = thisRes.Value.actData[thisAct].ToString();
                        dataLine.Add(thisVal);
                        double numVal = 0.0;
                        // The cost goes through ToString and back; a value that fails to parse
                        // adds 0 to resTotal.
                        if (!double.TryParse(thisVal, out numVal)) numVal = 0.0;
                        resTotal += numVal;
                    }
                    else
                    {
                        dataLine.Add("");
                    }
                }
                dataLine.Add(resTotal.ToString());
                eData.Add(dataLine);
            }
        }

        /// <summary>
        /// Adds one row per PBS map entry, skipping the node with Order 1. The name sits at index
        /// Indent-1 and blanks follow up to index maxIndent-1, so the weight always lands at index
        /// maxIndent, under "Mass". With maxIndent 3 and Indent 2 the row starts ["", name, "",
        /// weight, ...]. Cost columns follow actList, then their sum.
        /// </summary>
        private void BuildSMPbs(TPDomain.TPCostObjectNode topNode, ref List<List<string>> eData)
        {
            int maxIndent = 0;
            topNode.GetMaxIndentOfPbs(ref maxIndent);
            SortedDictionary<int, Guid> tlCOnodes = new SortedDictionary<int, Guid>();
            topNode.GetListOfCostObjectsOfType("Space System", ref tlCOnodes);
            if (tlCOnodes.Count() < 1) throw new Exception("No Space System Cost Objects found");
            List<string> actList = topNode.GetActivityListFromCO(tlCOnodes[tlCOnodes.Keys.First()]);

            SortedDictionary<int, Guid> pbsMap = new SortedDictionary<int, Guid>();
            topNode.GetPbsMap(ref pbsMap);
            foreach (var thisNode in pbsMap)
            {
                TPCostObjectBase tCO = topNode.GetChildByOrder(thisNode.Key);
                // The node with Order 1 gets no row.
                if (tCO.Order == 1) continue;
                List<string> dataLine = new List<string>();
                for (int i = 0; i < tCO.Indent-1; i++)
                {
                    dataLine.Add(string.Empty);
                }
                dataLine.Add(tCO.COCustName);
                for (int i = tCO.Indent+1; i <= maxIndent;i++)
                {
                    dataLine.Add(string.Empty);
                }
                // The metric is added as returned, as text, in the column under "Mass".
                dataLine.Add(tCO.GetMetricValue("Total Weight"));
                double totalVal = 0.0;
                foreach (string thisAct in actList)
                {
                    double thisCost = 0.0;
                    tCO.GetTotalCostForActivityByName(thisAct, ref thisCost);
                    totalVal += thisCost;
                    dataLine.Add(thisCost.ToString());
                }
                dataLine.Add(totalVal.ToString());
                eData.Add(dataLine);
            }
        }

        #region PrivateMethods
        /// <summary>
        /// Every ITPData in this class comes from here, always a new TPData2014SR2.
        /// </summary>
        private TPDomain.ITPData GetCurrentTPVersion()
        {
            return new TPData2014SR2();
        }
        #endregion
    }
}
