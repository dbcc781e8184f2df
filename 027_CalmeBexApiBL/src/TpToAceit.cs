/*
 * Builds rolled-up reports from a cost project file. Worksheet grids come through the project
 * bridge, and the saved project is unzipped to reach its XML, its results workbook and its WBS
 * mapping workbook, which are read through Excel automation. Run loops with the GUI engine until
 * the unique IDs have no duplicates, lets the engine pick a WBS, fills a WbsElement tree with
 * assignments, percentages and yearly cost and hour sums, and saves a Rates sheet and a Results
 * sheet. Other entry points write CSV schedules, BOE documents with chart images, and resource,
 * burden, rate and task files. Lookup keys are parts joined by D, and each flow that chooses a WBS
 * overwrites selectedWbs and wbsNames.
 */
using Ionic.Zip;
using Microsoft.Office.Interop.Excel;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using TPDomain;
using LanviNia;

namespace CalmeBexApiBL
{
    /// <summary>
    /// An instance keeps the WBS names and the choice from its latest flow, so GetWbsNames and
    /// SetSelectedWbs act on whatever the last Run, BuildTskFile or BuildBOEData left behind.
    /// </summary>
    public class TpToAceit
    {
        /// <summary>
        /// Suffixes that end the percentage keys in ParseXML and fill the labor or non-labor part
        /// of the yearly result keys in GetDataFromSheet, so both kinds of key carry the same
        /// words. A Labor resource maps to pctLaborKey, and Material and Other Cost map to
        /// pctNonLaborKey.
        /// </summary>
        private const string pctLaborKey = "PctLabor";
        private const string pctNonLaborKey = "PctNonLabor";
        /// <summary>
        /// Rate type written on labor lines of the rate data file; non-labor lines get the word
        /// Cost instead.
        /// </summary>
        private const string hoursKey = "Hours";

        /// <summary>
        /// Separator placed between the parts of every composite key, and passed to the WbsElement
        /// methods that read those keys. Regex.Split treats it as a pattern, which matches
        /// literally here because it holds no regex metacharacters. A name that contains the same
        /// three characters would add extra parts to a split key.
        /// </summary>
        private const string D = "~!~";

        /// <summary>
        /// One sheet to write. data is a zero-based grid, rowCnt and colCnt set how much of it is
        /// placed from cell A1, and sheetName names the new sheet.
        /// </summary>
        private class ExcelData
        {
            public object[,] data { get; set; }
            public string sheetName { get; set; }
            public int rowCnt { get; set; }
            public int colCnt { get; set; }
        }

        private const string costSheetName = "ResCosts"; //This value is needed to parse the results excel file
        private const string hourSheetName = "ResLaborRequirements"; //This value is needed to parse the results excel file

        /// <summary>
        /// The switch statements compare the type column with these strings exactly and
        /// case-sensitively. Any other text leaves the type part of the key empty, so such rows
        /// land under keys with two separators side by side.
        /// </summary>
        private const string resTypeLabor = "Labor"; //This value is needed to parse the results excel file
        private const string resTypeOC = "Other Cost";//This value is needed to parse the results excel file
        private const string resTypeMat = "Material";//This value is needed to parse the results excel file

        /// <summary>
        /// WBS sheet name chosen through the GUI engine. It holds "NotSet" only between that
        /// assignment and the engine call, and SetSelectedWbs can overwrite it from outside.
        /// </summary>
        private string selectedWbs;

        private CalmeBexGenMsg myMsg;
        /// <summary>
        /// Supplies the user's answers: an edited unique-ID grid, where null means stop, and the
        /// chosen WBS name, where null or empty means stop.
        /// </summary>
        private IGuiEngine myEng;
        /// <summary>
        /// Used only for the BOE chart images and their trend-line equations.
        /// </summary>
        private ISensitivityData mySD;
        /// <summary>
        /// Sheet names of the mapping workbook read last; null until a WBS-choosing flow has run.
        /// </summary>
        private List<string> wbsNames;

        /// <summary>
        /// Receives every status text. Helpers that report through a GenStatus object reach it by
        /// way of GenStatusEventHandler.
        /// </summary>
        public event EventHandler<TpToAceit_SetStatusMsgEventArgs> SetStatusEvent;

        /// <summary>
        /// Passed for every optional COM parameter that should keep Excel's default.
        /// </summary>
        private object missing = System.Type.Missing;

        public TpToAceit(CalmeBexGenMsg inmsg, IGuiEngine inEng, ISensitivityData inSD)
        {
            // The constructor only stores its arguments. No file or Excel work happens until a run
            // or report method is called.
            myMsg = inmsg;
            myEng = inEng;
            mySD = inSD;
        } //end constructor

        public void Run(string tpFileName, string excelOutputFile)
        {
            // The bridge for the current version reads three grids from the project file. The
            // private Run uses the first only for its row count, the second for its column
            // headers, and the third as row, column and value cells.
            ITruePlanningBridge tp = TPBridgeFactory.GetTPBridge(TPBridgeIds.GetCurrentVersion());
            Run(tpFileName, excelOutputFile, tp.GetWorksheetData(tpFileName));
        }

        /// <summary>
        /// Run on the worksheet view that the bridge has read from the project: its rows, columns
        /// and grid.
        /// </summary>
        private void Run(string tpFileName, string excelOutputFile, Tuple<object[,], object[,], object[,]> rawData)
        {
            // Status events raised through this GenStatus by the WbsElement tree are forwarded to
            // SetStatusEvent.
            GenStatus myStatus = new GenStatus();
            myStatus.GenStatEvent += GenStatusEventHandler;                        
            // Builds the Rates grid before any user interaction; its rows are also the input for
            // the unique-ID step below.
            ExcelData wsData = GetWorksheetInfo(rawData);
            AceitPreferences myAP = new AceitPreferences();

            // Each pass re-adds the worksheet cost objects, asks the engine for an edited
            // unique-ID grid, and merges that grid back. The loop ends once
            // GetListOfDuplicateUniqueIds returns an empty string and the preferences have been
            // saved. Otherwise the duplicates are shown and the user is asked again.
            bool bContinueProcessing = true;
            while (bContinueProcessing)
            {
                myAP.AddWorksheetCOsToData(wsData.data, wsData.rowCnt, wsData.colCnt);
                Tuple<object[,], int, int> data = myAP.GetUniqueIdDataAsGrid();
                Tuple<object[,], int, int> newData = myEng.GetUpdatedUniqueIds(data);
                if (newData == null)
                {
                    bContinueProcessing = false;
                    // Returning here ends all of Run, not just the loop. Nothing has been
                    // extracted or written by this method yet.
                    return;
                }
                myAP.UpdateDataFromGUI(newData.Item1, newData.Item2);
                string result = myAP.GetListOfDuplicateUniqueIds();
                if (result.Length == 0)
                {
                    myAP.SavePreferences();
                    bContinueProcessing = false;
                }
                else
                {
                    myEng.DisplayMsg(result);
                }
            }
            
            // The stored preferences, saved just above, supply the Unique ID and Formula values.
            // These are inserted as two new columns of the Rates grid.
            ExcelData outData = AddUniqueIDandFormulasToWSData(wsData, myAP.GetStoredPreferences());
            
            // Unzips the project into a new temp folder. It returns the XML path, the results
            // workbook path, the mapping workbook path and that folder, and it throws when any of
            // the three files is missing.
            Tuple<string, string, string, string> results = ExtractXmlFile(tpFileName);
            string fileName = results.Item1;
            string monthlyResourceResultsFileName = results.Item2;
            string mappingFileName = results.Item3;
            string tempDirName = results.Item4;

            // Without a mapping workbook there is no WBS to roll results into, so the run stops
            // after the temp folder is removed.
            if (!File.Exists(mappingFileName))
            {
                myMsg.DisplayMessage(tpFileName + " does not appear to contain any mapping information. " +
                                     "Only projects that have been mapped to a WBS can be processed.");

                SetStatus("Deleting Temp Files");
                DeleteTempFiles(tempDirName);
                SetStatus("Processing Complete");
                return;
            }
            SetStatus("About to get WBS from Excel");
            // Every sheet of the mapping workbook becomes one Wbs, with its ids from column A and
            // its descriptions from column B, row by row.
            List<Wbs> wbsStuff = GetWbsFromExcel(mappingFileName);

            wbsNames = wbsStuff.Select(n => n.Name).ToList();
            selectedWbs = "NotSet";

            // The engine shows the sheet names and returns the one picked. That name also becomes
            // the header of column 0 of the Results sheet.
            selectedWbs = myEng.GetSelectedWbsName(wbsNames);
            if (string.IsNullOrEmpty(selectedWbs))
            {
                myMsg.DisplayMessage("No Wbs was selected, processing cannot continue");
                return;
            }
            IEnumerable<Wbs> selectedWbsItems = wbsStuff.Where(z => z.Name == selectedWbs);

            SetStatus("Building WBS Tree");
            WbsElement wbsTree = new WbsElement(selectedWbs, myStatus);
            // First throws InvalidOperationException if the returned name matches no sheet. When
            // several sheets share a name after ((A)) is trimmed, only the first of them is used.
            wbsTree.BuildTree(selectedWbsItems.First(), string.Empty, 0, selectedWbs);

            //-------------------------------------------
            Tuple<SortedList<string, double>, SortedList<string, List<string>>, int> xmlData = ParseXML(fileName);
            // resPercents holds summed labor and non-labor percentages for each CO, activity,
            // resource and WBS path. resList maps each WBS path to the CO, activity and resource
            // strings assigned to it.
            SortedList<string, double> resPercents = xmlData.Item1;
            SortedList<string, List<string>> resList = xmlData.Item2;
            int fiscalMonth = xmlData.Item3;
            // ParseXML already throws on a zero fiscal month, so this check only repeats that rule
            // for this caller.
            if(fiscalMonth == 0) throw new Exception("Fiscal Month was not obtained from the XML, cannot continue to process");
            //--------------------------------------------
            SetStatus("Getting Result Data");
            // Both lists are keyed by CO index, CO, activity, resource, labor or non-labor word,
            // and fiscal year. Each value is the sum over every month that falls in that year.
            Tuple<SortedList<string, double>, SortedList<string, double>> resourceDataRes = GetResultsData(monthlyResourceResultsFileName, fiscalMonth);
            SortedList<string, double> allCostData = resourceDataRes.Item1;
            SortedList<string, double> allHoursData = resourceDataRes.Item2;

            // allCols gathers each distinct fiscal year from the last part of every cost and hour
            // key. Years are added in the order first met while the keys are walked in sorted
            // string order, so the year columns need not come out in numeric order. For example,
            // 0~!~Sys~!~Build~!~Eng~!~PctLabor followed by a year number splits into six parts,
            // and that year is added once. A last part that is not an integer is ignored.
            List<int> allCols = new List<int>();
            string[] splits;
            foreach (KeyValuePair<string, double> item in allCostData)
            {
                splits = Regex.Split(item.Key, D);
                int fy = 0;
                if (Int32.TryParse(splits[splits.Length - 1], out fy))
                {
                    if (!allCols.Contains(fy)) allCols.Add(fy);
                }
            }
            // Hours keys add any fiscal year that has hours but no cost.
            foreach (KeyValuePair<string, double> item in allHoursData)
            {
                splits = Regex.Split(item.Key, D);
                int fy = 0;
                if (Int32.TryParse(splits[splits.Length - 1], out fy))
                {
                    if (!allCols.Contains(fy)) allCols.Add(fy);
                }
            }
            SetStatus("Adding Resources");
            // Each of these four calls gets D, so it splits keys exactly as ParseXML and
            // GetDataFromSheet joined them. Cost and hours both receive allCols, so every node
            // works with the same year list.
            wbsTree.AddResources(resList, selectedWbs, D);
            SetStatus("Adding Assignment Percents");
            wbsTree.AddResPercents(resPercents, D);
            SetStatus("Calculating Cost");
            wbsTree.CalcCostResults(allCostData, allCols, D);
            SetStatus("Calculating Hours");
            wbsTree.CalcHoursResults(allHoursData, allCols, D);
            // Row 0 holds the header, filled below, so the count starts at 1: FillData starts
            // writing at row 1.
            int totalRows = 1;
            // GetRowCnt adds the tree's rows onto the header row already counted.
            wbsTree.GetRowCnt(ref totalRows);
            // Three leading columns come before the year columns; only columns 0 and 1 get header
            // text below.
            int keyWordCols = 3; //Name, Total, 
            int totalCols = allCols.Count() + keyWordCols;
            object[,] resultsArray = new object[totalRows, totalCols];
            SetStatus("Filling Data");
            // The tree writes its rows from row 1 down, with year values in the order of allCols.
            wbsTree.FillData(ref resultsArray, 1, allCols);

            resultsArray[0, 0] = selectedWbs;
            resultsArray[0, 1] = "Total";
            // Year headers start after the leading columns. With years A and B in allCols, A goes
            // to column 3 and B to column 4 of a five-column grid.
            for (int i = 0; i < allCols.Count(); i++)
            {
                int col = i + keyWordCols;
                resultsArray[0, col] = allCols[i];
            }


            //now save the file
            SetStatus("Saving data to Excel");
            // The Rates grid with its two added columns is handed over first and the Results grid
            // second; each goes onto its own new sheet.
            ExcelData eData = new ExcelData() { sheetName = "Results", rowCnt = totalRows, colCnt = totalCols, data = resultsArray };
            List<ExcelData> packages = new List<ExcelData>();
            packages.Add(outData);
            packages.Add(eData);
            SaveDataToExcel(excelOutputFile, packages);

            SetStatus("Deleting Temp Files");
            // The temp folder is removed only after everything read from it has been used and the
            // workbook is saved.
            DeleteTempFiles(tempDirName);
            SetStatus("Processing Complete");
            myMsg.DisplayMessage("Processing Complete for: " + excelOutputFile);
        } //end Run

        public void RunProPricer(string tpFileName, string excelOutputFile)
        {
            // Path of the calculated copy saved below. It stays empty until that point, so the
            // finally block deletes only a file this method created.
            string localTempFile = string.Empty;
            try
            {
                ITPData tp = new TPData2016SR2();
                tp.LoadAndCalcProjectFromFile(tpFileName);

                // excelOutputFile only supplies a folder. Every output here has a fixed name
                // inside it and is opened for overwrite, so files from an earlier run in that
                // folder are replaced.
                string dirName = Path.GetDirectoryName(excelOutputFile);
                //first, build the xml resource file
                string xmlFile = Path.Combine(dirName, "resList.xml");
                BuildResourceXMLForPP(tp, xmlFile);

                //now, build the bur file
                string burFileName = Path.Combine(dirName, "burTest.bur");
                // Fifteen years of burden lines are written per pool, and fifteen years of monthly
                // rate columns follow in the rate data file.
                BuildBurdenRateFileForPP(tp, burFileName, 15);

                //now, build the ddr file
                string ddrFileName = Path.Combine(dirName, "ddrTest.ddr");
                // The start date string is split into day, month and year parts in that order, and
                // the escalation walks month by month from it.
                BuildResourceRateDataFile(tp, ddrFileName, 15, "1/1/2016");
                SortedList<string, TPCo> attrData = GetProjectAttributes(tp);

                localTempFile = getTempTPFileName();
                // BuildTskFile unzips this saved copy, not tpFileName, to reach the XML and the
                // workbooks.
                tp.CalcAndSaveAs(localTempFile);
                string tskFileName = Path.Combine(dirName, "tskFile.tsk");
                string resFileName = Path.Combine(dirName, "resData.csv");
                BuildTskFile(attrData, localTempFile, tskFileName, resFileName);
            }
            catch (Exception err)
            {
                // Any failure is shown as a message with its full exception text instead of being
                // thrown to the caller.
                myMsg.DisplayMessage(err.ToString());
            }
            finally
            {
                if (!string.IsNullOrEmpty(localTempFile)) DeleteFile(localTempFile);
            }
        } //end RunProPricer


        public void RunAddAttribute(string tpFileName, string attrName, string attrType, string attrUnit, string attrValue)
        {
            string localTempFile = string.Empty;
            try
            {
                ITPData tp = new TPData2016SR2();
                // All the work happens in CreateAttribute on the original file; errors are shown,
                // not thrown.
                tp.CreateAttribute(tpFileName, attrName, attrType, attrUnit, attrValue);               
            }
            catch (Exception err)
            {
                myMsg.DisplayMessage(err.ToString());
            }
            finally
            {
            }
        } //end RunAddAttribute

        /// <summary>
        /// Any later flow that asks the engine for a WBS replaces this value.
        /// </summary>
        public void SetSelectedWbs(string selectedWbsName)
        {
            selectedWbs = selectedWbsName;
        } //end SetSelectedWbs

        public List<string> GetWbsNames()
        {
            // Returns the list itself, not a copy, so changes made by the caller are seen by this
            // instance.
            return wbsNames;           
        } //end GetWbsNames

        public void GenResoureLoadedReport(string tpFileName, string excelOutputFile)
        {
            ITPData tp = new TPData2016SR2();
            // Activity and resource grid. Each row is a CO row, an activity row or a resource row,
            // told apart by which of columns 2, 4 and 7 is filled first.
            object[,] resTaskData = tp.GetActResData(tpFileName);
            
            int rowCnt = resTaskData.GetLength(0);
            int colCnt = resTaskData.GetLength(1);
            // Every "xlsx" in the path is replaced, not only the extension. report.xlsx becomes
            // report.csv, and a folder whose name contains xlsx changes too.
            string csvFileName = excelOutputFile.ToString().Replace("xlsx", "csv");
            using (System.IO.StreamWriter file = new System.IO.StreamWriter(csvFileName))
            {
                int seqID = 0;
                string currentCO = string.Empty;
                string currentAct = string.Empty;
                string currentRes = string.Empty;
                int currentOutline = -1;
                // The current activity's cost object, outline level and dates, kept for its line.
                string actCO = string.Empty;
                int actOutline = -1;
                string actStart = string.Empty;
                string actEnd = string.Empty;
                // Zero-based grid columns for outline level, CO name, activity name, resource
                // name, and start and end text.
                int colOutline = 0;
                int colCo = 2;
                int colAct = 4;
                int colRes = 7;
                int colStart = 14;
                int colEnd = 15;

                string header = "\"ID\",\"Outline Level\",\"Name\",\"Start\",\"Finish\",\"Resource_Names\",\"Task_Mode\"";
                file.WriteLine(header);

                // Writes the current activity's line with the resources joined under it.
                void WriteActivity()
                {
                    // Reads the enclosing method's variables at call time, so it must run before
                    // currentAct and the act fields are replaced by the next activity. Double
                    // quotes in the name become hyphens so the quoted CSV field stays whole.
                    string fancyActName = string.Format("{0} {1} {2}", seqID, actCO, currentAct);
                    fancyActName = fancyActName.Replace('"', '-');
                    string res = string.Format("\"{0}\",\"{1}\",\"{2}\",\"{3}\",\"{4}\",\"{5}\",\"Manually Scheduled\"", seqID, actOutline, fancyActName, actStart, actEnd, currentRes);
                    file.WriteLine(res);
                    file.Flush();
                }

                //now iterate through the data
                int curRow = 0;
                // Rows are scanned from row 0. A CO row only updates the current CO and outline,
                // an activity row closes the previous activity, and a resource row appends to the
                // current activity's list.
                while (curRow < rowCnt)
                {
                    string val = CO2S(resTaskData, curRow, colCo);
                    if (!string.IsNullOrEmpty(val))
                    {
                        //we have a CO
                        currentCO = val;                     
                        // The activity line uses this outline unchanged, so activities share their
                        // CO's level. A blank or non-integer cell gives 0.
                        currentOutline = CO2I(resTaskData, curRow, colOutline);
                    }
                    else
                    {
                        //we dont have a CO, so check for an act
                        val = CO2S(resTaskData, curRow, colAct);
                        // An activity row. GetJustDate cuts its dates to the text before the first
                        // space, so a date followed by a time keeps only the date.
                        if (!string.IsNullOrEmpty(val))
                        {
                            //we have an activity
                            string tStart = GetJustDate(CO2S(resTaskData, curRow, colStart));
                            string tEnd = GetJustDate(CO2S(resTaskData, curRow, colEnd));
                            //stuff out the previous activity, and reset the current res
                            seqID++;
                            // An activity's line is emitted only when the next activity row or
                            // the end of the grid is reached, so its resource rows have been
                            // joined into currentRes by then.
                            if (!string.IsNullOrEmpty(currentAct))
                            {
                                WriteActivity();
                            }
                            // The new activity takes the CO and outline that are current at its
                            // row. A CO row between it and its resources changes currentCO but not
                            // actCO.
                            currentAct = val;
                            currentRes = string.Empty;
                            actCO = currentCO;
                            actOutline = currentOutline;
                            actStart = tStart;
                            actEnd = tEnd;
                         }
                        else
                        {
                            //we dont have an activity, so look for a res
                            val = CO2S(resTaskData, curRow, colRes);
                            if (!string.IsNullOrEmpty(val))
                            {
                                //we have a RES
                                if (!string.IsNullOrEmpty(currentRes)) currentRes += ",";
                                // Resources are joined with commas and no spaces inside one quoted
                                // field of the line.
                                currentRes += val;
                                
                            }
                        }
                    }
                    curRow++;
                }
                //stuff out the last activity
                if (!string.IsNullOrEmpty(currentAct))
                {
                    // The last activity has no activity row after it, so it is written here after
                    // one more increment.
                    seqID++;
                    WriteActivity();
                }
                file.Flush();
                file.Close();
            }
        } //end GenResoureLoadedReport


        /// <summary>
        /// Variant of GenResoureLoadedReport that also writes a summary line for each cost object.
        /// Lines are buffered per cost object, and each buffer is written when the next cost object
        /// row arrives, the last one at the end.
        /// </summary>
        public void GenResoureLoadedReportFancy(string tpFileName, string excelOutputFile)
        {
            ITPData tp = new TPData2016SR2();
            GenResoureLoadedReportFancy(tp.GetActResData(tpFileName), excelOutputFile);
        }

        /// <summary>
        /// The report from the activity/resource grid read from the project, its header in row 0.
        /// </summary>
        private void GenResoureLoadedReportFancy(object[,] resTaskData, string excelOutputFile)
        {

            int rowCnt = resTaskData.GetLength(0);
            int colCnt = resTaskData.GetLength(1);
            string csvFileName = excelOutputFile.ToString().Replace("xlsx", "csv");
            using (System.IO.StreamWriter file = new System.IO.StreamWriter(csvFileName))
            {
                // IDs start at 1 and grow by one for every CO or activity line, in output order.
                int seqID = 1;
                string currentCO = string.Empty;
                string currentAct = string.Empty;
                string currentRes = string.Empty;
                int currentOutline = -1;
                int parentID = -1;
                int currentParentId = -1;
                int colOutline = 0;
                int colCo = 2;
                int colAct = 4;
                int colRes = 7;
                int colStart = 14;
                int colEnd = 15;
                // If a CO's summary is written before any activity has been seen, it gets today's
                // date for both start and end.
                string actStart = System.DateTime.Now.ToShortDateString();
                string actEnd = System.DateTime.Now.ToShortDateString();
                // Maps an outline level to the ID of the most recent CO at that level; a later CO
                // at the same level replaces the entry.
                SortedList<int, int> seqToHier = new SortedList<int, int>();

                string header = "\"ID\",\"Outline Level\",\"Name\",\"Start\",\"Finish\",\"Resource_Names\",\"Task_Mode\"";
                file.WriteLine(header);

                List<string> lines = new List<string>();
                DateTime minDate = DateTime.MaxValue;
                DateTime maxDate = DateTime.MinValue;
             
                //now iterate through the data; the row past the last closes the last cost object
                for (int curRow = 1; curRow <= rowCnt; curRow++)
                {
                    // The extra pass with curRow equal to rowCnt reads no cell. It closes the open
                    // activity and flushes the last buffered CO, then breaks.
                    string val = curRow < rowCnt ? CO2S(resTaskData, curRow, colCo) : null;
                    // A cost object, an activity or the end closes the activity before it: its
                    // line takes that activity's dates and the resources gathered under it.
                    if (!string.IsNullOrEmpty(currentAct) && (curRow == rowCnt || !string.IsNullOrEmpty(val) || !string.IsNullOrEmpty(CO2S(resTaskData, curRow, colAct))))
                    {
                        string fancyActName = currentAct.Replace('"', '-');
                        // currentOutline here is the CO's outline plus one, so an activity under a
                        // CO at level 2 is written at level 3.
                        lines.Add(string.Format("\"{0}\",\"{1}\",\"{2}\",\"{3}\",\"{4}\",\"{5}\",\"Manually Scheduled\"", seqID, currentOutline, fancyActName, actStart, actEnd, currentRes));
                        seqID++;
                        currentAct = string.Empty;
                    }
                    // A new CO row, or the end of the grid, flushes the lines buffered for the
                    // previous CO.
                    if (!string.IsNullOrEmpty(val) || curRow == rowCnt)
                    {
                        //we have a CO
                        if (lines.Count() > 0)
                        {
                            string fy1 = string.Empty;
                            string fy2 = string.Empty;
                            string parentIdStr = string.Empty;
                            int fatherId = currentParentId - 1;
                            if (seqToHier.ContainsKey(fatherId))
                            {
                                parentIdStr = seqToHier[fatherId].ToString();
                            }

                            // The CO's three-field line becomes a seven-field line marked Auto
                            // Scheduled. Its start, end and resource list are taken from the last
                            // activity read before this flush.
                            string firstAct = lines.First() + ",\"" + actStart + "\",\"" + actEnd + "\",\"" + currentRes + "\",\"Auto Scheduled\"";
                            lines[0] = firstAct;
                            
                            foreach (string l in lines)
                            {
                                file.WriteLine(l);
                            }
                            // Each CO's lines are written together: its summary first, then its
                            // activities in row order.
                            file.Flush();
                            lines.Clear();
                        }
                        if (curRow == rowCnt) break;
                        currentCO = val;
                        // For CO rows the outline comes from column 0; a blank or non-integer cell
                        // gives 0.
                        currentOutline = CO2I(resTaskData, curRow, colOutline);
                        currentParentId = currentOutline;
                        parentID = seqID;
                        seqToHier[currentOutline] = parentID;
                        string res = string.Format("\"{0}\",\"{1}\",\"{2}\"", seqID, currentOutline, currentCO);
                        lines.Add(res);
                        // Raised by one so that the activities that follow nest one level below
                        // this CO.
                        currentOutline++;
                        seqID++;

                    }
                    else
                    {
                        //we dont have a CO, so check for an act
                        val = CO2S(resTaskData, curRow, colAct);
                        if (!string.IsNullOrEmpty(val))
                        {
                            //we have an activity
                            string tStart = GetJustDate(CO2S(resTaskData, curRow, colStart));
                            string tEnd = GetJustDate(CO2S(resTaskData, curRow, colEnd));
                           
                            // Kept for this activity's line, and so the enclosing cost object's
                            // summary line can reuse the latest activity dates.
                            actStart = tStart;
                            actEnd = tEnd;

                            //reset the current res
                            currentAct = val;
                            // A new activity starts an empty resource list. Resource rows after it
                            // append to that list until the next activity or CO row closes it.
                            currentRes = string.Empty;
                        }
                        else
                        {
                            //we dont have an activity, so look for a res
                            val = CO2S(resTaskData, curRow, colRes);
                            if (!string.IsNullOrEmpty(val))
                            {
                                //we have a RES
                                if (!string.IsNullOrEmpty(currentRes)) currentRes += ",";
                                currentRes += val;
                            }
                        }
                    }

                }
                file.Flush();
                file.Close();
            }
        } //end GenResoureLoadedReportFancy

        public void GenBOEReport(string tpFileName, string excelOutputFile)
        {
            // Status from this GenStatus, and from helpers given it, goes out through
            // SetStatusEvent.
            GenStatus myStatus = new GenStatus();
            myStatus.GenStatEvent += GenStatusEventHandler;

            string localTempFile = string.Empty;
            try
            {
                ITPData tp = new TPData2016SR2();
                // The project is loaded and calculated, then saved to a temp copy. BuildBOEData
                // unzips that copy for its XML, results workbook and mapping workbook.
                tp.LoadAndCalcProjectFromFile(tpFileName);
                SortedList<string, TPCo> attrData = GetProjectAttributes(tp);
                
                localTempFile = getTempTPFileName();
                tp.CalcAndSaveAs(localTempFile);

                List<TPBOEAct> BOEData = BuildBOEData(attrData, localTempFile);
                // Input note descriptions are read from the original file and merged by reference
                // into the same activity list before the report is written.
                tp.GetInputNoteDescriptionData(tpFileName, ref BOEData, myStatus);
                WriteBOEReport(BOEData, excelOutputFile, myStatus);
            }
            catch (Exception err)
            {
                myMsg.DisplayMessage(err.ToString());
            }
            finally
            {
                // Only the calculated temp copy is deleted here; the folder extracted from it is
                // removed inside BuildBOEData.
                if (!string.IsNullOrEmpty(localTempFile)) DeleteFile(localTempFile);
            }
        } //end GenBOEReport

        /// <summary>
        /// The BOE report's files from its activity data: a chart image for each chart with data,
        /// and one .docx per cost object, in the folder of excelOutputFile.
        /// </summary>
        private void WriteBOEReport(List<TPBOEAct> BOEData, string excelOutputFile, GenStatus myStatus)
        {
            string docDirName = System.IO.Path.GetDirectoryName(excelOutputFile);

            //now build the files -------------------
            List<string> chartFileNames = new List<string>();
            // Progress messages show the chart index against the count of activities, not the
            // count of charts.
            int totalChartCnt = BOEData.Count();
            int chartDex = 0;
            foreach (TPBOEAct item in BOEData) 
            {
                //first do the condition, if there are no charts, skip it
                if (item.ChartInfoList.Count() == 0) continue;
                foreach (ChartData item2 in item.ChartInfoList)
                {
                    // Activities with no charts, and charts whose HasData is zero or less, produce
                    // no image.
                    if (item2.HasData() <= 0) continue;
                    //get the filename -- notice that the file has # and things that are probably not allowed as a file name, 
                    //so scrub them out first using .GetInvalidFileNameChars and GetInvalidPathChars()
                    string invalid = new string(Path.GetInvalidFileNameChars()) + new string(Path.GetInvalidPathChars());

                    // Every character in either invalid list is removed from the chart's file
                    // name; on Windows, for example, a colon disappears. The stripped name is then
                    // joined to the report folder and stored back on the chart item as a full
                    // path.
                    foreach(char c in invalid)
                    {
                        item2.fileName = item2.fileName.Replace(c.ToString(), "");
                    }

                    string fileName = Path.Combine(docDirName, item2.fileName);
                    item2.fileName = fileName;
                    //make sure if the file exists, we delete it first
                    if (System.IO.File.Exists(fileName)) System.IO.File.Delete(fileName);
                    //always add the filename to the list of files created.. that way, when we delete we can use the same list
                    chartFileNames.Add(fileName);
                    // The image is written to the path kept on the chart item. The trend-line
                    // equation from the same points is stored on the item as well.
                    mySD.CreateChart((object[,])item2.DataPoints, fileName, item2.ChartName, item2.XAxisName, item2.YAxisName);
                    myMsg.SetStatus("Creating Image: " + fileName);
                    myStatus.SendStatus(string.Format("Creating Image: {0} {1}/{2}", fileName, chartDex, totalChartCnt));
                    item2.trendLine = mySD.GetTrendLineEquation((object[,])item2.DataPoints, 2);
                    chartDex++;

                }
            }

            //now that we have everything, we simply need to process the COs
            WordBridge wb = new WordBridge();
            // Distinct CO names in first-seen order decide the document numbering. The first name
            // writes 0.docx, the next 1.docx, and so on in the report folder.
            List<string> coNames = BOEData.Select(z => z.COName).Distinct().ToList();

            int cnt = 0;
            int total = coNames.Count();
            //foreach every CO
            foreach (string coName in coNames)
            {
                // Every activity with this CO name, in list order, goes into its document.
                List<TPBOEAct> boeData = BOEData.Where(z => z.COName == coName).ToList();

                //now we have the items we need, we can gen the file
                string fName = cnt.ToString() + ".docx";
                string fileName = Path.Combine(docDirName, fName);
                myMsg.SetStatus("Creating file: " + fileName);
                myStatus.SendStatus(string.Format("Creating file: {0} {1}/{2}", fileName, cnt, total));
                
                wb.CreateBOE(boeData, fileName);
                cnt++;
            }


            myMsg.SetStatus("Processing Complete");
            myStatus.SendStatus("Processing Complete");
        } //end WriteBOEReport

        private Tuple<SortedList<string, double>, SortedList<string, List<string>>, int> ParseXML(string fileName)
        {
            // PCTdata keys end in the WBS path and a labor or non-labor word. WBSlookup maps a WBS
            // path to the CO, activity and resource strings assigned there.
            SortedList<string, double> PCTdata = new SortedList<string, double>();
            SortedList<string, List<string>> WBSlookup = new SortedList<string, List<string>>();

            XDocument doc = XDocument.Load(fileName);
            string fmString = string.Empty;
            int fmInt = 0;
            // Only the first FiscalMonth element anywhere in the document is read. A missing,
            // non-integer or zero value throws.
            XElement fmElement = doc.Descendants("FiscalMonth").FirstOrDefault();
            if (fmElement != null)
            {
                fmString = fmElement.Value;
                if (!int.TryParse(fmString, out fmInt)) fmInt = 0;
            }
            if (fmInt == 0) throw new Exception("The XML did not contain a valid Fiscal Month value");

            // Descendants returns every CostObject at every depth in document order, so nested
            // cost objects are visited as well as top-level ones.
            IEnumerable<XElement> cos = from item in doc.Descendants("CostObject")
                                        select item;

            //the xml files have a cost object that is the "root", so skip that
            //and the first one is the project record
            int coCnt = 0;
            if (cos.Any())
            {
                foreach (XElement co in cos)
                {
                    // coCnt is raised for every CostObject before the Activities check. The first
                    // CostObject in document order is 1, and cost objects without activities still
                    // use up a number.
                    coCnt++;
                    // A CostObject, Activity or Resource without a Name child throws
                    // NullReferenceException when its Value is read.
                    string coName = co.Element("Name").Value;
                    XElement activities = co.Element("Activities");
                    if (activities == null) continue;

                    IEnumerable<XElement> coItems = from item in activities.Elements("Activity")
                                                      select item;

                    int actCnt = 0;
                    if (coItems.Any())
                    {
                        foreach (XElement coItem in coItems)
                        {
                            actCnt++;
                            string actName = coItem.Element("Name").Value;

                            XElement resPools = coItem.Element("ResourcePools");
                            if (resPools == null) continue;

                            IEnumerable<XElement> pools = from item in resPools.Elements("ResourcePool")
                                                          select item;
                            if (pools == null) continue;

                            foreach (XElement pool in pools)
                            {
                                XElement resources = pool.Element("Resources");
                                if (resources == null) continue;

                                // Only the first Resource element of each pool's Resources is
                                // read; further resources in the same pool are not visited.
                                XElement resElem = resources.Element("Resource");
                                if (resElem == null) continue;

                                string resName = resElem.Element("Name").Value;

                                XElement assignments = resElem.Element("MappingAssignments");
                                if (assignments == null) continue;

                                IEnumerable<XElement> maps = from item in assignments.Elements("MappingAssignment")
                                                               select item;
                                int mapCnt = 0;
                                if (maps.Any())
                                {
                                    foreach (XElement map in maps)
                                    {
                                        mapCnt++;
                                        //each map item is a WBS element,                                
                                        XElement wbsElement = map.Element("MappingNodePath");
                                        // Assignments without a MappingNodePath are skipped. Each
                                        // remaining assignment files this resource under its WBS
                                        // path.
                                        if (wbsElement == null) continue;
                                        string wbsItem = wbsElement.Value;
                                        if (!WBSlookup.ContainsKey(wbsItem)) WBSlookup.Add(wbsItem, new List<string>());
                                        // Example: the third CostObject Sys, with activity Build
                                        // and resource Eng, gives 3~!~Sys~!~Build~!~Eng. If it is
                                        // listed twice under the same path, the method throws.
                                        string coInfo = coCnt.ToString() + D + coName + D + actName + D + resName;
                                        if (WBSlookup[wbsItem].Contains(coInfo)) throw new Exception(coInfo + " is a duplicate key... this shouldn't happen");
                                        WBSlookup[wbsItem].Add(coInfo);
                                        // The percentage key is the same string plus the WBS path
                                        // and a trailing D. With path 1.2, the labor entry is
                                        // 3~!~Sys~!~Build~!~Eng~!~1.2~!~PctLabor.
                                        string coKey = string.Format("{0}{1}{2}{3}{4}{5}{6}{7}{8}{9}", coCnt, D, coName, D, actName, D, resName, D, wbsItem, D);
                                        double prctlbr = Convert.ToDouble(map.Element("PercentLabor").Value);
                                        double prctNonLbr = Convert.ToDouble(map.Element("PercentNonLabor").Value);
                                        string pLME = coKey + pctLaborKey;
                                        if (!PCTdata.ContainsKey(pLME)) PCTdata.Add(pLME, prctlbr);
                                        else PCTdata[pLME] += prctlbr;
                                        pLME = coKey + pctNonLaborKey;
                                        if (!PCTdata.ContainsKey(pLME)) PCTdata.Add(pLME, prctNonLbr);
                                        else PCTdata[pLME] += prctNonLbr;
                                    }
                                }

                            }
                        }
                    }
                }
            }
            return new Tuple<SortedList<string, double>, SortedList<string, List<string>>, int>(PCTdata, WBSlookup, fmInt);        
        } //end ParseXML

        private Tuple<SortedList<string, double>, SortedList<string, double>> GetResultsData(string fileName, int fiscalMonth)
        {
            // Starts an Excel instance and reads the cost and hours sheets into yearly sums. The
            // finally block closes the workbook without saving and quits Excel, even when a read
            // throws.
            Application excel = null;
            Workbook excelWorkbook = null;
            SortedList<string, double> costData = null;
            SortedList<string, double> hourData = null;
            try
            {
                excel = new Microsoft.Office.Interop.Excel.Application();
                excelWorkbook = excel.Workbooks.Open(fileName, false, false, missing, missing, missing, true, missing, missing, missing, missing, missing, missing, missing, missing);


                Microsoft.Office.Interop.Excel.Worksheet costSheet = null;
                Microsoft.Office.Interop.Excel.Worksheet hourSheet = null;
                foreach (Microsoft.Office.Interop.Excel.Worksheet ws in excelWorkbook.Worksheets)
                {
                    // Sheets are matched by exact name. The workbook must contain both sheets, or
                    // the method throws, and Excel is still shut down by the finally block.
                    if (ws.Name == costSheetName) costSheet = ws;
                    if (ws.Name == hourSheetName) hourSheet = ws;
                }
                if (costSheet == null) throw new Exception(fileName + " did not contain a sheet with cost values");
                if (hourSheet == null) throw new Exception(fileName + " did not contain a sheet with hours values");

                costData = GetDataFromSheet(costSheet, fiscalMonth);
                hourData = GetDataFromSheet(hourSheet, fiscalMonth);                
            }
            finally
            {
                if (excelWorkbook != null)
                {
                    ((Microsoft.Office.Interop.Excel._Workbook)excelWorkbook).Close(false, missing, missing);
                    // ReleaseComObject and FinalReleaseComObject drop the runtime wrapper's hold
                    // on the workbook after Close; the same is done for the application after
                    // Quit.
                    if (excelWorkbook != null && System.Runtime.InteropServices.Marshal.IsComObject(excelWorkbook))
                    {
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(excelWorkbook);
                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(excelWorkbook);
                    }
                }
                if (excel != null)
                {
                    excel.Quit();
                    if (excel != null && System.Runtime.InteropServices.Marshal.IsComObject(excel))
                    {
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(excel);
                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(excel);
                    }
                }
            }
            return new Tuple<SortedList<string, double>, SortedList<string, double>>(costData, hourData);
        } //end GetResultsData

        /// <summary>
        /// Same open, read and release steps as GetResultsData, but each sheet is summed by
        /// calendar year and month instead of by fiscal year.
        /// </summary>
        private Tuple<SortedList<string, double>, SortedList<string, double>> GetMonthResultsData(string fileName, int fiscalMonth)
        {
            Application excel = null;
            Workbook excelWorkbook = null;
            SortedList<string, double> costData = null;
            SortedList<string, double> hourData = null;
            try
            {
                excel = new Microsoft.Office.Interop.Excel.Application();
                excelWorkbook = excel.Workbooks.Open(fileName, false, false, missing, missing, missing, true, missing, missing, missing, missing, missing, missing, missing, missing);


                Microsoft.Office.Interop.Excel.Worksheet costSheet = null;
                Microsoft.Office.Interop.Excel.Worksheet hourSheet = null;
                foreach (Microsoft.Office.Interop.Excel.Worksheet ws in excelWorkbook.Worksheets)
                {
                    if (ws.Name == costSheetName) costSheet = ws;
                    if (ws.Name == hourSheetName) hourSheet = ws;
                }
                if (costSheet == null) throw new Exception(fileName + " did not contain a sheet with cost values");
                if (hourSheet == null) throw new Exception(fileName + " did not contain a sheet with hours values");

                costData = GetMonthDataFromSheet(costSheet, fiscalMonth);
                hourData = GetMonthDataFromSheet(hourSheet, fiscalMonth);
            }
            finally
            {
                if (excelWorkbook != null)
                {
                    ((Microsoft.Office.Interop.Excel._Workbook)excelWorkbook).Close(false, missing, missing);
                    if (excelWorkbook != null && System.Runtime.InteropServices.Marshal.IsComObject(excelWorkbook))
                    {
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(excelWorkbook);
                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(excelWorkbook);
                    }
                }
                if (excel != null)
                {
                    excel.Quit();
                    if (excel != null && System.Runtime.InteropServices.Marshal.IsComObject(excel))
                    {
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(excel);
                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(excel);
                    }
                }
            }
            return new Tuple<SortedList<string, double>, SortedList<string, double>>(costData, hourData);
        } //end GetMonthResultsData

        /// <summary>
        /// Same workbook handling as GetResultsData, but each sheet becomes a TPCo tree whose
        /// resources carry monthly values.
        /// </summary>
        private Tuple<TPCo, TPCo> GetFancyMonthResultsData(string fileName, int fiscalMonth)
        {
            Application excel = null;
            Workbook excelWorkbook = null;
            TPCo costData = null;
            TPCo hourData = null;
            try
            {
                excel = new Microsoft.Office.Interop.Excel.Application();
                excelWorkbook = excel.Workbooks.Open(fileName, false, false, missing, missing, missing, true, missing, missing, missing, missing, missing, missing, missing, missing);


                Microsoft.Office.Interop.Excel.Worksheet costSheet = null;
                Microsoft.Office.Interop.Excel.Worksheet hourSheet = null;
                foreach (Microsoft.Office.Interop.Excel.Worksheet ws in excelWorkbook.Worksheets)
                {
                    if (ws.Name == costSheetName) costSheet = ws;
                    if (ws.Name == hourSheetName) hourSheet = ws;
                }
                if (costSheet == null) throw new Exception(fileName + " did not contain a sheet with cost values");
                if (hourSheet == null) throw new Exception(fileName + " did not contain a sheet with hours values");

                costData = GetFancyMonthDataFromSheet(costSheet, fiscalMonth);
                hourData = GetFancyMonthDataFromSheet(hourSheet, fiscalMonth);
            }
            finally
            {
                if (excelWorkbook != null)
                {
                    ((Microsoft.Office.Interop.Excel._Workbook)excelWorkbook).Close(false, missing, missing);
                    if (excelWorkbook != null && System.Runtime.InteropServices.Marshal.IsComObject(excelWorkbook))
                    {
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(excelWorkbook);
                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(excelWorkbook);
                    }
                }
                if (excel != null)
                {
                    excel.Quit();
                    if (excel != null && System.Runtime.InteropServices.Marshal.IsComObject(excel))
                    {
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(excel);
                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(excel);
                    }
                }
            }
            return new Tuple<TPCo, TPCo>(costData, hourData);
        } //end GetFancyMonthResultsData

        private int GetLastRowBetter(Worksheet ws)
        {
            // A backward search for any value or formula, starting at A1, wraps to the end of the
            // sheet, so the first hit is in the last used row. On an empty sheet Find returns
            // null, and reading Row then throws.
            Microsoft.Office.Interop.Excel.Range start = ws.Cells[1, 1];
            Microsoft.Office.Interop.Excel.Range set = ws.Cells.Find("*", start, XlFindLookIn.xlFormulas, XlLookAt.xlPart, XlSearchOrder.xlByRows, XlSearchDirection.xlPrevious, false);
            int row = set.Row;
            return row;
        } //end GetLastRowBetter

        private int GetLastColBetter(Worksheet ws)
        {
            Microsoft.Office.Interop.Excel.Range start = ws.Cells[1, 1];
            // The same search ordered by columns, so the hit lies in the last used column.
            Microsoft.Office.Interop.Excel.Range set = ws.Cells.Find("*", start, XlFindLookIn.xlFormulas, XlLookAt.xlPart, XlSearchOrder.xlByColumns, XlSearchDirection.xlPrevious, false);
            int row = set.Column;
            return row;
        } //end GetLastColBetter

        private SortedList<string, double> GetDataFromSheet(Microsoft.Office.Interop.Excel.Worksheet costSheet, int fiscalMonth)
        {
            SortedList<string, double> data = new SortedList<string, double>();


            // Both bounds are one-based Excel positions; they become the sizes of the zero-based
            // grid built below.
            int lastRow = GetLastRowBetter(costSheet);
            int lastCol = GetLastColBetter(costSheet);

            List<object[,]> bigData = new List<object[,]>();
            //instead of fighting excel data retreval issues (bug *where only the first 8192 records are returned), I decided to do a couple of things
            //first, batching the data retreival to ~think~ fix the issue
            //2), doing a few more sanity checks when reading the data
            int batchSize = 1000;
            // Rows are read in blocks of 1000. With lastRow 2500 there are two full blocks and a
            // remainder of 500, so three reads cover rows 1 to 1000, 1001 to 2000, and 2001 to
            // 2500.
            int batchCnt = lastRow / batchSize;
            int remainder = 0;
            Math.DivRem(lastRow, batchSize, out remainder);
            if (remainder > 0) batchCnt++;

            for (int i = 0; i < batchCnt; i++)
            {
                int firstRow = i * batchSize + 1;
                int lastRowInBatch = firstRow + batchSize - 1;
                if (lastRowInBatch > lastRow) lastRowInBatch = lastRow;
                Microsoft.Office.Interop.Excel.Range setRowfrom = costSheet.Cells[firstRow, 1];
                Microsoft.Office.Interop.Excel.Range setRowTo = costSheet.Cells[lastRowInBatch, lastCol];
                Microsoft.Office.Interop.Excel.Range set2 = costSheet.Range[setRowfrom, setRowTo];
                object[,] costData = set2.Value2 as object[,];
                bigData.Add(costData);
            }

            //now combine the data into one large object[,] array...
            object[,] rawData = new object[lastRow, lastCol];
            int curRow = 0;
            foreach (object[,] dataItem in bigData)
            {
                int rowCnt = dataItem.GetLength(0);
                int colCnt = dataItem.GetLength(1);
                for (int i = 1; i <= rowCnt; i++)
                {
                    for (int j = 1; j <= colCnt; j++)
                    {
                        int col = j - 1;
                        rawData[curRow, col] = dataItem[i, j];
                    }
                    curRow++;
                }
            }


            // Zero-based roles in this sheet: a CO name in column 1, an activity in column 2, a
            // resource in column 3, its type in column 6, values from column 7 on, and date
            // headers in row 0.
            int resCol = 1;
            int coCol = 2;
            int actCol = 3;
            int typeCol = 6;
            int dataStartCol = 7;

            int dateRow = 0;


            string lastRowResCO = string.Empty;
            string lastRowResAct = string.Empty;
            int co = 0;
            // Row 0 is the header, so the scan starts at grid row 1 and covers every later row.
            for (int row = 1; row < lastRow; row++)
            {
                //check to see if we have a CO
                if (rawData[row, coCol] == null)
                {
                    // A row with column 2 empty starts a new CO when column 1 differs from the
                    // current CO name; co counts those groups from 1.
                    if (rawData[row, resCol].ToString() != lastRowResCO)
                    {
                        lastRowResCO = rawData[row, resCol].ToString();
                        co++;
                        continue;
                    }
                }

                //check for an act
                if (rawData[row, actCol] == null)
                {
                    // A row with column 3 empty, but with column 2 filled and different from the
                    // last activity, starts a new activity.
                    if (rawData[row, coCol] != null && rawData[row, coCol].ToString() != lastRowResAct)
                    {
                        lastRowResAct = rawData[row, coCol].ToString();
                        continue;
                    }
                }

                //now the res
                if (rawData[row, actCol] == null) continue;
                if (string.IsNullOrEmpty(rawData[row, actCol].ToString())) continue;
                string res = rawData[row, actCol].ToString();
                string resType = rawData[row, typeCol].ToString();

                // Labor maps to pctLaborKey, and Material and Other Cost map to pctNonLaborKey, so
                // results use the same words as the two kinds of percentage keys from ParseXML.
                string abrv = string.Empty;
                switch (resType)
                {
                    case resTypeLabor:
                        abrv = pctLaborKey;
                        break;
                    case resTypeMat:
                        abrv = pctNonLaborKey;
                        break;
                    case resTypeOC:
                        abrv = pctNonLaborKey;
                        break;
                }

                for (int i = dataStartCol; i < lastCol; i++)
                {
                    if (rawData[row, i] != null && !string.IsNullOrEmpty(rawData[row, i].ToString()))
                    {
                        //now get the dates and fill the in data
                        DateTime d = DateTime.MinValue;
                        // The column's row-0 header must parse as a date, or the cell is skipped.
                        // Its month and year give the fiscal year.
                        string dateAsSTr = rawData[dateRow, i].ToString();
                        if (!DateTime.TryParse(dateAsSTr, out d)) continue;
                        int curFY = GetFiscalYear(d.Month, d.Year, fiscalMonth);

                        // co is 1 for the first CO group, so the key index starts at 0. Example: a
                        // Labor value in the second group for resource Eng gives
                        // 1~!~CO~!~Act~!~Eng~!~PctLabor~!~FY.
                        int coFixed = co - 1;
                        string key = string.Format("{0}{1}{2}{3}{4}{5}{6}{7}{8}{9}{10}", coFixed, D, lastRowResCO, D, lastRowResAct, D, res, D, abrv, D, curFY);
                        if (!data.ContainsKey(key)) data.Add(key, 0);
                        double val = 0;
                        // The key is created before parsing, so a non-numeric cell still adds a
                        // zero entry. Numeric cells in the same fiscal year add up.
                        if (double.TryParse(rawData[row, i].ToString(), out val)) data[key] += val;

                    }
                }

            }

            return data;
        } //end GetDataFromSheet

        private SortedList<string, double> GetMonthDataFromSheet(Microsoft.Office.Interop.Excel.Worksheet costSheet, int fiscalMonth)
        {
            SortedList<string, double> data = new SortedList<string, double>();


            int lastRow = GetLastRowBetter(costSheet);
            int lastCol = GetLastColBetter(costSheet);

            Microsoft.Office.Interop.Excel.Range setRowfrom = costSheet.Cells[1, 1];
            Microsoft.Office.Interop.Excel.Range setRowTo = costSheet.Cells[lastRow, lastCol];
            Microsoft.Office.Interop.Excel.Range set2 = costSheet.Range[setRowfrom, setRowTo];

            // Reads the whole used range in one Value2 call, which gives a one-based array, so the
            // indexes below are one-based.
            object[,] costData = set2.Value2 as object[,];

            // One-based roles: CO in column 2, activity in 3, resource in 4, type in 7, values
            // from 8 on, dates in row 1. Data rows start at row 2.
            int coCol = 2;
            int actCol = 3;
            int resCol = 4;
            int typeCol = 7;
            int dataStartCol = 8;

            int dateRow = 1;


            string lastRowResCO = string.Empty;
            string lastRowResAct = string.Empty;
            int co = 0;
            for (int row = 2; row <= lastRow; row++)
            {
                //check to see if we have a CO
                if (costData[row, actCol] == null)
                {
                    if (costData[row, coCol].ToString() != lastRowResCO)
                    {
                        lastRowResCO = costData[row, coCol].ToString();
                        co++;
                        continue;
                    }
                }

                //check for an act
                if (costData[row, resCol] == null)
                {
                    if (costData[row, actCol] != null && costData[row, actCol].ToString() != lastRowResAct)
                    {
                        lastRowResAct = costData[row, actCol].ToString();
                        continue;
                    }
                }

                //now the res
                if (costData[row, resCol] == null) continue;
                if (string.IsNullOrEmpty(costData[row, resCol].ToString())) continue;
                string res = costData[row, resCol].ToString();
                string resType = costData[row, typeCol].ToString();

                // Unlike GetDataFromSheet, the type word itself goes into the key. The key ends
                // with the calendar year and the month, and the month is not padded, so March ends
                // the key in ~!~3.
                string abrv = string.Empty;
                switch (resType)
                {
                    case resTypeLabor:
                        abrv = resTypeLabor;
                        break;
                    case resTypeMat:
                        abrv = resTypeMat;
                        break;
                    case resTypeOC:
                        abrv = resTypeOC;
                        break;
                }

                for (int i = dataStartCol; i <= lastCol; i++)
                {
                    if (costData[row, i] != null && !string.IsNullOrEmpty(costData[row, i].ToString()))
                    {
                        //now get the dates and fill the in data
                        DateTime d = DateTime.MinValue;
                        string dateAsSTr = costData[dateRow, i].ToString();
                        if (!DateTime.TryParse(dateAsSTr, out d)) continue;

                        int coFixed = co - 1;
                        string key = string.Format("{0}{1}{2}{3}{4}{5}{6}{7}{8}{9}{10}{11}{12}", coFixed, D, lastRowResCO, D, lastRowResAct, D, res, D, abrv, D, d.Year, D, d.Month);
                        if (!data.ContainsKey(key)) data.Add(key, 0);
                        double val = 0;
                        if (double.TryParse(costData[row, i].ToString(), out val)) data[key] += val;

                    }
                }


            }            

            return data;
        } //end GetMonthDataFromSheet

        private TPCo GetFancyMonthDataFromSheet(Microsoft.Office.Interop.Excel.Worksheet costSheet, int fiscalMonth)
        {
            SortedList<string, double> data = new SortedList<string, double>();

            int lastRow = GetLastRowBetter(costSheet);
            int lastCol = GetLastColBetter(costSheet);

            // GetBigExcelData returns a zero-based grid, so the columns below are zero-based and
            // the dates are in row 0.
            object[,] rawData = GetBigExcelData(lastRow, lastCol, costSheet);

            // Column 0 holds an integer outline level for CO rows; columns 1, 2 and 3 hold the CO,
            // activity and resource names.
            int coUIDcol = 0;
            int coNamecol = 1;
            int actNameCol = 2;
            int nameCol = 3;
            int typeCol = 6;
            int dataStartCol = 7;
            int dateRow = 0;
            string lastRowResCO = string.Empty;
            string lastRowResAct = string.Empty;
            int co = 0;
            // sysLayer holds the latest CO at each outline level. A new CO is added to the kids of
            // the CO one level above, if one exists.
            SortedList<int, TPCo> sysLayer = new SortedList<int, TPCo>();
            TPCo curno = null;
            TPAct curac = null;


            for (int row = 1; row < lastRow; row++)
            {
                //check to see if we have a CO
                if (rawData[row, actNameCol] == null)
                {
                    if (rawData[row, coNamecol].ToString() != lastRowResCO)
                    {
                        int outline = Convert.ToInt32(rawData[row, coUIDcol].ToString());
                        lastRowResCO = rawData[row, coNamecol].ToString();
                        curno = new TPCo() { Name = lastRowResCO, Order = co.ToString()};
                        // Example: outline levels 0, 1, 2 and 1 in turn attach the first level-1
                        // CO to level 0 and the level-2 CO to that level-1 CO. The second level-1
                        // CO also attaches to level 0 and replaces the first one in the table.
                        sysLayer[outline] = curno;
                        if (sysLayer.ContainsKey(outline - 1)) sysLayer[outline - 1].kids.Add(curno);
                        co++;
                        continue;
                    }
                }

                //check for an act
                if (rawData[row, nameCol] == null)
                {
                    if (rawData[row, actNameCol] != null && rawData[row, actNameCol].ToString() != lastRowResAct)
                    {
                        lastRowResAct = rawData[row, actNameCol].ToString();
                        curac = new TPAct() { Name = lastRowResAct };
                        // Activities attach to the CO read most recently, so a CO row must come
                        // before them.
                        curno.myAct.Add(curac);
                        continue;
                    }
                }

                //now the res
                if (rawData[row, nameCol] == null) continue;
                if (string.IsNullOrEmpty(rawData[row, nameCol].ToString())) continue;
                string res = rawData[row, nameCol].ToString();
                string resType = rawData[row, typeCol].ToString();

                string abrv = string.Empty;
                switch (resType)
                {
                    case resTypeLabor:
                        abrv = resTypeLabor;
                        break;
                    case resTypeMat:
                        abrv = resTypeMat;
                        break;
                    case resTypeOC:
                        abrv = resTypeOC;
                        break;
                }

                // Each resource row becomes its own TPRes, even if the same name appears again
                // under the activity.
                TPRes curRes = new TPRes() { Name = res, Type = abrv };
                for (int i = dataStartCol; i < lastCol; i++)
                {
                    if (rawData[row, i] != null && !string.IsNullOrEmpty(rawData[row, i].ToString()))
                    {
                        double dataVal = 0;
                        if (double.TryParse(rawData[row, i].ToString(), out dataVal))
                        {
                            // Only positive numeric values are stored; zero, negative and text
                            // cells leave no month entry.
                            if (dataVal > 0)
                            {
                                //now get the dates and fill the in data
                                DateTime d = DateTime.MinValue;
                                string dateAsSTr = rawData[dateRow, i].ToString();
                                if (!DateTime.TryParse(dateAsSTr, out d)) continue;

                                // Month keys look like "2017~!~03", the month in two digits so
                                // that the keys sort in time order. Values falling in the same
                                // month add up.
                                string myKey = string.Format("{0}{1}{2:00}", d.Year, D, d.Month);
                                if (!curRes.Data.ContainsKey(myKey)) curRes.Data.Add(myKey, 0);
                                curRes.Data[myKey] += dataVal;
                            }
                        }
                    }
                }
                // A resource with no positive value is not added to the activity.
                if (curRes.Data.Count() > 0) curac.myRes.Add(curRes);

            }
            // The tree is returned through the entry with the lowest outline level. With no CO
            // rows, First throws InvalidOperationException.
            return sysLayer.First().Value;
        } //end GetFancyMonthDataFromSheet


        private int GetFiscalYear(int month, int year, int fiscalMonth)
        {
            // A fiscalMonth below 7 and one at or above 7 are handled differently. With
            // fiscalMonth 10, month 11 of year Y gives Y+1 and month 3 gives Y. With fiscalMonth
            // 4, month 5 gives Y and month 2 gives Y-1. The four branches cover every pair, so the
            // start value 0 is never returned.
            int fyScrewYou = 7;
            int rtn = 0;
            //see if the source month is greater than, or equal to, the fiscal month
            if (month >= fiscalMonth && fiscalMonth < fyScrewYou)
            {
                rtn = year;
            }
            else if (month >= fiscalMonth && !(fiscalMonth < fyScrewYou))
            {
                rtn = year + 1;
            }
            else if (month < fiscalMonth && fiscalMonth < fyScrewYou)
            {
                rtn = year - 1;
            }
            else if (month < fiscalMonth && !(fiscalMonth < fyScrewYou))
            {
                rtn = year;
            }
            return rtn;
        } //end GetFiscalYear

        private List<Wbs> GetWbsFromExcel(string fileName)
        {
            Application excel = null;
            Workbook excelWorkbook = null;
            List<Wbs> data = new List<Wbs>();
            try
            {
                excel = new Microsoft.Office.Interop.Excel.Application();
                excelWorkbook = excel.Workbooks.Open(fileName, false, false, missing, missing, missing, true, missing, missing, missing, missing, missing, missing, missing, missing);


                // Worksheets are numbered from 1 and read in workbook order.
                for (int i = 1; i <= excelWorkbook.Worksheets.Count; i++)
                {
                    Wbs newWbsItem = new Wbs();
                    Microsoft.Office.Interop.Excel.Worksheet ws = (Microsoft.Office.Interop.Excel.Worksheet)excelWorkbook.Worksheets[i];
                    // Ids and Desc are both read down to the sheet's last used row, so entry i of
                    // each list comes from the same row.
                    newWbsItem.Ids = GetColumnFromExcelSheet(ws, 1);
                    newWbsItem.Desc = GetColumnFromExcelSheet(ws, 2);
                    newWbsItem.Name = ws.Name;
                    // A name containing ((A)) loses its last five characters, so Main((A)) becomes
                    // Main.
                    if(newWbsItem.Name.Contains("((A))"))
                    {
                        newWbsItem.Name = newWbsItem.Name.Remove(newWbsItem.Name.Length - 5);
                    }
                    data.Add(newWbsItem);
                }
            }
            finally
            {
                if (excelWorkbook != null)
                {
                    ((Microsoft.Office.Interop.Excel._Workbook)excelWorkbook).Close(false, missing, missing);
                    if (excelWorkbook != null && System.Runtime.InteropServices.Marshal.IsComObject(excelWorkbook))
                    {
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(excelWorkbook);
                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(excelWorkbook);
                    }
                }
                if (excel != null)
                {
                    excel.Quit();
                    if (excel != null && System.Runtime.InteropServices.Marshal.IsComObject(excel))
                    {
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(excel);
                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(excel);
                    }
                }
            }
            return data;
        } //end GetWbsFromExcel

        private List<string> GetColumnFromExcelSheet(Microsoft.Office.Interop.Excel.Worksheet ws, int col)
        {
            //do a quick count...
            int lastRow = GetLastRowBetter(ws);
            Microsoft.Office.Interop.Excel.Range setRowfrom = ws.Cells[1, col];
            Microsoft.Office.Interop.Excel.Range setRowTo = ws.Cells[lastRow, col];
            Microsoft.Office.Interop.Excel.Range set2 = ws.Range[setRowfrom, setRowTo];

            object[,] otherNames = set2.Value2 as object[,];

            List<string> theNames = new List<string>();
            // Blank cells become empty strings rather than being skipped, which keeps each list
            // position equal to the sheet row minus one.
            for (int i = 1; i <= lastRow; i++)
            {
                if (otherNames[i, 1] != null)
                {
                    theNames.Add(otherNames[i, 1].ToString());
                }
                else theNames.Add(string.Empty);
            }
            return theNames;
        } //end GetColumnFromExcelSheet

        private void PushDataToCSV(object[,] v, int rowCnt, int colCnt, string fileName)
        {
            // Every cell is wrapped in double quotes, and a null or empty cell gives an empty
            // pair. Each line is flushed as soon as it is written.
            using (System.IO.StreamWriter file = new System.IO.StreamWriter(fileName, false))
            {
                for (int i = 0; i < rowCnt; i++)
                {
                    StringBuilder line = new StringBuilder();
                    for (int j = 0; j < colCnt; j++)
                    {
                        if (line.Length > 0) line.Append(",");
                        line.Append("\"");
                        if (v[i, j] != null && !String.IsNullOrEmpty(v[i, j].ToString())) line.Append(v[i, j].ToString());
                        line.Append("\"");
                    }

                    file.WriteLine(line.ToString());

                    file.Flush();
                }
                file.Close();
            }

        }//end PushDataToCSV

        private void LogMsg(string msg)
        {
        }

        private string getTempTPFileName()
        {
            // GetTempFileName creates a unique .tmp file. The returned path swaps that extension
            // for .tpprj and has no file at it, so CalcAndSaveAs can create one there.
            string rtn = System.IO.Path.GetTempFileName();
            rtn = rtn.Replace(".tmp", ".tpprj");
            //because its really just a file name, delete it...
            System.IO.File.Delete(rtn);
            return rtn;
        } //end getTempTPFileName

        private void DeleteFile(string fileName)
        {
            System.IO.File.Delete(fileName);
        } //end DeleteFile

        private Tuple<string, string, string, string> ExtractXmlFile(string tpFileName)
        {
            //We need to extract the xmlFileName (argument #2) from the TP File
            string fileDirName = "Undefined";
            string whereAreWe = "Undefined";
            string xmlFileName = string.Empty;
            string resFileName = string.Empty;
            string mappingFile = string.Empty;
            string dirName = string.Empty;
            try
            {
                // An empty file name returns four empty strings instead of throwing.
                if (string.IsNullOrEmpty(tpFileName))
                {
                    LogMsg(string.Format("DOM.TPProject.ExtractXmlFile: Emtpy filename cannot process", new object[] { }));
                    return new Tuple<string, string, string, string>(xmlFileName, resFileName, mappingFile, dirName);
                }
                //first make sure that we have a unique directory -- and if not make one
                string tempDirName = System.IO.Path.GetTempFileName();
                string dName = System.IO.Path.GetFileNameWithoutExtension(tempDirName);
                string dpath = System.IO.Path.GetDirectoryName(tempDirName);
                tempDirName = System.IO.Path.Combine(dpath, dName);
                System.IO.File.Delete(tempDirName);
                System.IO.Directory.CreateDirectory(tempDirName);
                fileDirName = tempDirName;
                dirName = tempDirName;
                whereAreWe = "Created directory";

                whereAreWe = "About to delete temp dir: " + tempDirName;

                whereAreWe = "About to extract: " + tpFileName;

                ReadOptions readOptions = new ReadOptions();
                readOptions.StatusMessageWriter = System.Console.Out;

                // The whole archive is unpacked, and the three files are expected at its top level
                // under fixed names.
                using (Ionic.Zip.ZipFile zip = Ionic.Zip.ZipFile.Read(tpFileName, readOptions))
                {
                    zip.ExtractAll(tempDirName);
                }

                //now find the file
                xmlFileName = System.IO.Path.Combine(tempDirName, "XmlProject.xml");
                resFileName = System.IO.Path.Combine(tempDirName, "ResourceResults.xlsx");
                mappingFile = System.IO.Path.Combine(tempDirName, "wbsData.xlsx");
                whereAreWe = "xmlFileName is: " + xmlFileName;
                // Each missing file throws. The catch below builds its log text and then passes
                // the same exception on.
                if (!System.IO.File.Exists(xmlFileName))
                {
                    xmlFileName = string.Empty;
                    throw new Exception(string.Format("Processing cannot be completed. xmlFileName: {0} not found as a file: unzip failed for: {1}. The selected file appears to be malformed.", xmlFileName, tpFileName));
                }
                if (!System.IO.File.Exists(resFileName))
                {
                    resFileName = string.Empty;
                    throw new Exception(string.Format("Processing cannot be completed. The targeted project does not contain result data. Please confirm the project was saved in a caculated state. -- resultsData: {0} not found as a file: unzip failed for: {1}", resFileName, tpFileName));
                }
                if (!System.IO.File.Exists(mappingFile))
                {
                    mappingFile = string.Empty;
                    throw new Exception(string.Format("Processing cannot be completed. The target project does not contain mapping data. -- wbsData: {0} not found as a file: unzip failed for: {1}", mappingFile, tpFileName));
                }
            }
            catch(Exception err)
            {
                // whereAreWe holds the last step reached, so the log text shows how far extraction
                // got. The bare throw keeps the original stack trace.
                string errStr = string.Format("DOM.TPProject.ExtractXmlFile Error -- DirName: {0} -- Last step: {1} -- for Project: {2} -- Err: {3}", fileDirName, whereAreWe, tpFileName, err.ToString());
                LogMsg(errStr);
                throw;
            }
            // On success the caller owns the folder returned in Item4 and deletes it with
            // DeleteTempFiles.
            return new Tuple<string, string, string, string>(xmlFileName, resFileName, mappingFile, dirName);
        } //end ExtractXmlFile

        /// <summary>
        /// Removes a folder tree bottom-up: subfolders first, then this folder's files, then the
        /// emptied folder itself. A read-only file makes FileInfo.Delete throw, which stops the
        /// walk.
        /// </summary>
        private void DeleteTempFiles(string dirName)
        {
            // Process the list of files found in the directory.           
            System.IO.DirectoryInfo di = new System.IO.DirectoryInfo(dirName);
            // Recursively call this method for each subdirectory.
            foreach (System.IO.DirectoryInfo info in di.GetDirectories())
                DeleteTempFiles(info.FullName);

            // Delete all files from the Directory
            foreach (System.IO.FileInfo file in di.GetFiles())
                file.Delete();

            // Delete the empty subdirectory
            System.IO.Directory.Delete(dirName);
        } //end DeleteTempFiles

        /// <summary>
        /// Writes values into a single sheet named Results, from A1 to the cell at row and col,
        /// then saves to targetFile. row and col are counts that set the size of the target range.
        /// </summary>
        private void SaveDataToExcel(string targetFile, object[,] values, int row, int col)
        {
            Microsoft.Office.Interop.Excel.Application excel = null;
            Microsoft.Office.Interop.Excel.Workbook workbook = null;
            bool successful = false;//this is what allows us to just leave the excel file end up in an open 
            try
            {
                excel = new Microsoft.Office.Interop.Excel.Application();
                excel.SheetsInNewWorkbook = 1;
                workbook = excel.Workbooks.Add(Type.Missing);
                Microsoft.Office.Interop.Excel.Worksheet targetWorksheet = (Microsoft.Office.Interop.Excel.Worksheet)workbook.Worksheets[1];
                targetWorksheet.Name = "Results";
                Microsoft.Office.Interop.Excel.Worksheet sheetToSelect = (Microsoft.Office.Interop.Excel.Worksheet)workbook.ActiveSheet;
                Microsoft.Office.Interop.Excel.Range setFirst = sheetToSelect.Cells[1, 1];
                Microsoft.Office.Interop.Excel.Range setLast = sheetToSelect.Cells[row, col];
                Microsoft.Office.Interop.Excel.Range set = sheetToSelect.Range[setFirst, setLast];
                // Assigning a two-dimensional array to Value2 writes the whole range in one COM
                // call.
                set.Value2 = values;
                ((Microsoft.Office.Interop.Excel._Workbook)workbook).Close(true, targetFile, missing);
                // Close with true saves to targetFile. Only after that returns does successful
                // stop the finally block from closing without saving.
                successful = true;
            }
            finally
            {
                if (workbook != null)
                {
                    // If anything failed before the save, the workbook is closed without saving.
                    if (!successful) ((Microsoft.Office.Interop.Excel._Workbook)workbook).Close(false, missing, missing);
                    if (workbook != null && System.Runtime.InteropServices.Marshal.IsComObject(workbook))
                    {
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(workbook);
                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(workbook);
                    }
                }
                if (excel != null)
                {
                    excel.Quit();
                    if (excel != null && System.Runtime.InteropServices.Marshal.IsComObject(excel))
                    {
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(excel);
                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(excel);
                    }
                }
            }

        } //end SaveDataToExcel

        /// <summary>
        /// Like the list form of SaveDataToExcel, but each grid is sent in blocks of 20000 rows, so
        /// no single range assignment is larger than that.
        /// </summary>
        private void SaveBigDataToExcel(string targetFile, List<ExcelData> eData)
        {
            Microsoft.Office.Interop.Excel.Application excel = null;
            Microsoft.Office.Interop.Excel.Workbook workbook = null;
            bool successful = false;//this is what allows us to just leave the excel file end up in an open 
            try
            {
                excel = new Microsoft.Office.Interop.Excel.Application();
                excel.SheetsInNewWorkbook = 1;
                workbook = excel.Workbooks.Add(Type.Missing);
                foreach(ExcelData data in eData)
                {
                    Microsoft.Office.Interop.Excel.Worksheet td = (Microsoft.Office.Interop.Excel.Worksheet)workbook.Worksheets.Add(System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing);
                    td.Name = data.sheetName;
                    Microsoft.Office.Interop.Excel.Worksheet sheetToSelect = (Microsoft.Office.Interop.Excel.Worksheet)td;
                    Microsoft.Office.Interop.Excel.Worksheet currentOut = (Microsoft.Office.Interop.Excel.Worksheet)sheetToSelect;
                    currentOut.Select(Type.Missing);

                    int batch = 20000;
                    int rem = 0;
                    // Example: rowCnt 45000 gives 2 full blocks and a remainder of 5000, so 3
                    // blocks. The last block starts at grid row 40000, holds 5000 rows, and lands
                    // in Excel rows 40001 to 45000.
                    int cnt = Math.DivRem(data.rowCnt, batch, out rem);
                    if (rem > 0) cnt++;

                    for (int i = 0; i < cnt; i++)
                    {
                        int row1 = batch * i;
                        int row2 = batch * (i + 1) - 1;
                        int realBatch = batch;
                        if (row2 >= data.rowCnt)
                        {
                            row2 = data.rowCnt;
                            realBatch = data.rowCnt - row1;
                        }
                        object[,] upData = new object[realBatch, data.colCnt];
                        for (int i2 = 0; i2 < realBatch; i2++)
                        {
                            int row3 = row1 + i2;
                            for (int i3 = 0; i3 < data.colCnt; i3++)
                            {
                                upData[i2, i3] = data.data[row3, i3];
                            }
                        }
                        // Grid row r lands in Excel row r+1, because Excel rows start at 1.
                        int rowx1 = row1 + 1;
                        int rowx2 = row1 + realBatch;
                        Microsoft.Office.Interop.Excel.Range setFirst = currentOut.Cells[rowx1, 1];
                        Microsoft.Office.Interop.Excel.Range setLast = currentOut.Cells[rowx2, data.colCnt];
                        Microsoft.Office.Interop.Excel.Range set = currentOut.Range[setFirst, setLast];
                        set.Value2 = upData;
                    }
                }
                ((Microsoft.Office.Interop.Excel._Workbook)workbook).Close(true, targetFile, missing);
                successful = true;
            }
            finally
            {
                if (workbook != null)
                {
                    if (!successful) ((Microsoft.Office.Interop.Excel._Workbook)workbook).Close(false, missing, missing);
                    if (workbook != null && System.Runtime.InteropServices.Marshal.IsComObject(workbook))
                    {
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(workbook);
                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(workbook);
                    }
                }
                if (excel != null)
                {
                    excel.Quit();
                    if (excel != null && System.Runtime.InteropServices.Marshal.IsComObject(excel))
                    {
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(excel);
                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(excel);
                    }
                }
            }

        } //end SaveBigDataToExcel

        /// <summary>
        /// Each package becomes a new sheet named from sheetName and written from A1 in one
        /// assignment. The workbook's one default sheet remains, and the file is saved to
        /// targetFile.
        /// </summary>
        private void SaveDataToExcel(string targetFile, List<ExcelData> eData)
        {
            Microsoft.Office.Interop.Excel.Application excel = null;
            Microsoft.Office.Interop.Excel.Workbook workbook = null;
            bool successful = false;//this is what allows us to just leave the excel file end up in an open 
            try
            {
                excel = new Microsoft.Office.Interop.Excel.Application();
                excel.SheetsInNewWorkbook = 1;
                workbook = excel.Workbooks.Add(Type.Missing);
                foreach (ExcelData data in eData)
                {
                    // Worksheets.Add with no position arguments inserts the new sheet before the
                    // active sheet, so the last package ends up as the first tab.
                    Microsoft.Office.Interop.Excel.Worksheet td = (Microsoft.Office.Interop.Excel.Worksheet)workbook.Worksheets.Add(System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing);
                    td.Name = data.sheetName;
                    Microsoft.Office.Interop.Excel.Worksheet sheetToSelect = (Microsoft.Office.Interop.Excel.Worksheet)td;
                    Microsoft.Office.Interop.Excel.Range setFirst = sheetToSelect.Cells[1, 1];
                    Microsoft.Office.Interop.Excel.Range setLast = sheetToSelect.Cells[data.rowCnt, data.colCnt];
                    Microsoft.Office.Interop.Excel.Range set = sheetToSelect.Range[setFirst, setLast];
                    set.Value2 = data.data;
                }
                ((Microsoft.Office.Interop.Excel._Workbook)workbook).Close(true, targetFile, missing);
                successful = true;
            }
            finally
            {
                if (workbook != null)
                {
                    if (!successful) ((Microsoft.Office.Interop.Excel._Workbook)workbook).Close(false, missing, missing);
                    if (workbook != null && System.Runtime.InteropServices.Marshal.IsComObject(workbook))
                    {
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(workbook);
                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(workbook);
                    }
                }
                if (excel != null)
                {
                    excel.Quit();
                    if (excel != null && System.Runtime.InteropServices.Marshal.IsComObject(excel))
                    {
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(excel);
                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(excel);
                    }
                }
            }

        } //end SaveDataToExcel

        private void SetStatus(string msg)
        {
            // Without a subscriber the message is dropped.
            if (SetStatusEvent != null)
            {
                SetStatusEvent(this, new TpToAceit_SetStatusMsgEventArgs(msg));

            }
        }

        private void GenStatusEventHandler(object sender, GenStat_SetStatuEventArgs e)
        {
            SetStatus(e.Msg);
        } //end GenStatusEventHandler

        private ExcelData GetWorksheetInfo(Tuple<object[,], object[,], object[,]> rawData)
        {
            object[,] labRates = rawData.Item1;
            object[,] nonLabRates = rawData.Item2;
            object[,] rateBridge = rawData.Item3;
            // Item3 rows are row, column and value triples that place rates into the grid. Item1
            // supplies only its row count, and Item2 supplies only its first-column headers.
            int rateCnt = rateBridge.GetLength(0);
            // One extra row holds the headers, and one extra column makes room for Hourly Rate at
            // index 8.
            int outRow = labRates.GetLength(0);
            outRow++;

            int outCol = nonLabRates.GetLength(0);
            outCol++;

            object[,] outData = new object[outRow, outCol];

            // Headers at index 8 and above move right by one, so column 8 is free. With 25
            // headers, header 24 goes to column 25, the last column of a grid 26 wide.
            for (int i = 0; i < outCol - 1; i++)
            {
                int colNum = i;
                if (i > 7) colNum = i + 1;
                outData[0, colNum] = nonLabRates[i, 0];
            }
            outData[0, 8] = "Hourly Rate";


            for (int i = 0; i < rateCnt; i++)
            {
                int row0 = Convert.ToInt32(rateBridge[i, 0]);
                int col0 = Convert.ToInt32(rateBridge[i, 1]);
                // Rate cells shift the same way, and their row moves down one past the header, so
                // a triple 0, 9, v lands at row 1, column 10.
                if (col0 > 7) col0++;
                string rate = rateBridge[i, 2].ToString();
                int currow = row0 + 1;
                outData[currow, col0] = rate;
            }

            //tp 2016 changed the underlying raw data for labor rates
            //instead of having an overall rate for year, it rather shows both the overall rate and 
            //the monthly rate, which is what was used previously. We need to calc
            //and enter the hourly rate from the YearRate / MonthRate, and place it 
            //into the Hourly rate column

            int monthCol = 6;
            int unitCol = 7;
            int yearRateCol = 15;
            int tgtCol = 8;

            // Fills Hourly Rate for each data row with columns 6 and 7 filled. When column 7
            // contains /Year and column 15 is above zero, it is column 6 divided by column 15
            // rounded to two places; for example, 1200 and 16 give 75. Other units copy column 6
            // unchanged.
            for (int i = 1; i < outRow; i++)
            {
                if (outData[i, monthCol] != null && !string.IsNullOrEmpty(outData[i, monthCol].ToString()))
                {
                    if (outData[i, unitCol] != null && !string.IsNullOrEmpty(outData[i, unitCol].ToString()))
                    {
                        string unitString = outData[i, unitCol].ToString();
                        if (unitString.Contains("/Year"))
                        {
                            if (outData[i, yearRateCol] != null && !string.IsNullOrEmpty(outData[i, yearRateCol].ToString()))
                            {
                                double monthRate = Convert.ToDouble(outData[i, monthCol]);
                                double yearRate = Convert.ToDouble(outData[i, yearRateCol]);
                                if (yearRate > 0)
                                {
                                    double calcdVal = monthRate / yearRate;
                                    outData[i, tgtCol] = Math.Round(calcdVal, 2);
                                }
                            }
                        }
                        else
                        {
                            outData[i, tgtCol] = outData[i, monthCol];
                        }
                    }
                }
            }

            // Columns are removed from the highest index down, so each removal leaves the indexes
            // still to be removed where they were. The grid must be at least 25 columns wide for
            // index 24 to exist.
            List<int> colsToRemove = new List<int>() { 24, 23, 20, 19, 18, 17, 16, 5, 4 };
            foreach (int colRem in colsToRemove)
            {
                Tuple<object[,], int, int> newData = RemoveColumn(outData, outRow, outCol, colRem);
                outData = newData.Item1;
                outRow = newData.Item2;
                outCol = newData.Item3;
            }

            ExcelData rtn = new ExcelData() { sheetName = "Rates", rowCnt = outRow, colCnt = outCol, data = outData };

            return rtn;
        } //end GetWorksheetInfo

        private Tuple<object[,], int, int> RemoveColumn(object[,] v, int rowCnt, int colCnt, int colToRemove)
        {
            // Columns to the right of the removed one move left by one: removing column 2 of five
            // maps columns 0, 1, 3 and 4 to 0, 1, 2 and 3.
            int newCol = colCnt - 1;
            object[,] newData = new object[rowCnt, newCol];
            for (int i = 0; i < rowCnt; i++)
            {
                for (int ii = 0; ii < colCnt; ii++)
                {
                    if (ii == colToRemove)
                    {
                        continue;
                    }
                    else
                    {
                        int targetcol = ii;
                        if (targetcol > colToRemove) targetcol--;
                        newData[i, targetcol] = v[i, ii];
                    }
                }
            }
            Tuple<object[,], int, int> retV = new Tuple<object[,], int, int>(newData, rowCnt, newCol);

            return retV;
        } //end RemoveColumn

        private ExcelData AddUniqueIDandFormulasToWSData(ExcelData wsData, List<TPCostObjectLeaf> coList)
        {
            //some pre-processing needs to be done. We need to add two new columns for
            // unique ID and the formula that will be used to calc the value
            //also need to adjust the column list for the rows so things slide over appropriately

            int newRowCnt = wsData.rowCnt;
            int newColCnt = wsData.colCnt + 2; //the 2 new cols for unique id and formula
            object[,] newData = new object[newRowCnt, newColCnt];
            // Columns 0 to 3 keep their place and every later column moves right by two, leaving
            // columns 4 and 5 for Unique ID and Formula. For example, original column 4 becomes
            // column 6.
            for (int i = 0; i < wsData.colCnt; i++)
            {
                int col = i;
                if (i > 3) col = i + 2;
                newData[0, col] = wsData.data[0, i];
            }
            newData[0, 4] = "Unique ID";
            newData[0, 5] = "Formula";
            for(int i = 1; i < newRowCnt; i++)
            {
                for (int j = 0; j < wsData.colCnt; j++)
                {
                    int col = j;
                    if (j > 3) col = j + 2;
                    newData[i, col] = wsData.data[i, j];
                }
                // Rows without a resource in column 3 keep the two new cells empty.
                if (newData[i, 3] == null || string.IsNullOrEmpty(newData[i, 3].ToString())) continue;
                //this is the worksheet co/act/res
                string workSheetCO = newData[i, 1].ToString();
                string workSheetAct = newData[i, 2].ToString();
                string wordSheetRes = newData[i, 3].ToString();
                // The first leaf whose CODefName equals column 1, and which has unique-ID and
                // formula data for this activity and resource, fills both cells. With no match
                // they stay empty.
                var found = from z in coList
                            where z.CODefName == workSheetCO
                            where z.ResouceHasAbrevAndFormulaData(workSheetAct, wordSheetRes)
                            select z;
                if (found.Any())
                {
                    TPCostObjectLeaf myCo = found.First();
                    Tuple<string, string> values = myCo.GetUniqueIdAndFormula(workSheetAct, wordSheetRes);
                    newData[i, 4] = values.Item1;
                    newData[i, 5] = values.Item2;
                }
            }
            ExcelData rtn = new ExcelData() { data = newData, rowCnt = newRowCnt, colCnt = newColCnt, sheetName = wsData.sheetName };
            return rtn;
        } //end AddUniqueIDandFormulasToWSData

        private void SaveGridDataAsCsv(object[,] data, string fileName)
        {
            int rowCnt = data.GetLength(0);
            int colCnt = data.GetLength(1);
            using (System.IO.StreamWriter file = new System.IO.StreamWriter(fileName, false))
            {
                for (int rCnt = 0; rCnt < rowCnt; rCnt++)
                {
                    StringBuilder line = new StringBuilder();
                    // Each line starts with its zero-based row number in quotes, followed by every
                    // cell in quotes. The stream is flushed every 1000 rows and again at the end.
                    line.Append(string.Format("\"{0}\"", rCnt));
                    for (int cCnt = 0; cCnt < colCnt; cCnt++)
                    {
                        if (line.Length > 0) line.Append(",");
                        line.Append("\"");
                        if (data[rCnt, cCnt] != null && !String.IsNullOrEmpty(data[rCnt, cCnt].ToString())) line.Append(data[rCnt, cCnt].ToString());
                        line.Append("\"");
                    }
                    file.WriteLine(line.ToString());
                    int testCol = rCnt % 1000;
                    if (testCol == 0) file.Flush();
                }

                file.Flush();
                file.Close();
            }
        } //end SaveGridDataAsCsv

        private void SaveListToFile(string fileName, List<string> data)
        {
            // Overwrites the file with one item per line, in list order.
            using (System.IO.StreamWriter file = new System.IO.StreamWriter(fileName, false))
            {
                foreach(string item in data) file.WriteLine(item);

                file.Flush();
                file.Close();
            }
        } //end SaveListToFile
        //--------------------------------

        private List<TPCo> ParseXMLDeux(string fileName)
        {
            SortedList<string, double> PCTdata = new SortedList<string, double>();
            SortedList<string, List<string>> WBSlookup = new SortedList<string, List<string>>();

            XDocument doc = XDocument.Load(fileName);

            IEnumerable<XElement> cos = from item in doc.Descendants("CostObject")
                                        select item;

            // A document with no CostObject element gives null, not an empty list.
            if (!cos.Any()) return null;

            TPCostObjectList temp = new TPCostObjectList();
            // A synthetic System Folder entry with order 0 and indent -1 goes first, above the
            // project, and the tree below is built from it.
            TPCostObjectListElement sysFolderCO = new TPCostObjectListElement();

            sysFolderCO.COCustName = "System Folder";
            sysFolderCO.CODefName = "System Folder";
            sysFolderCO.COIntName = "System Folder";
            sysFolderCO.Id = Guid.NewGuid();
            sysFolderCO.Order = 0;
            sysFolderCO.Indent = -1;
            temp.coList.Add(sysFolderCO);

            //add the main record here
            XElement root = cos.First();
            TPCostObjectListElement rootTemp = new TPCostObjectListElement();
            rootTemp.COCustName = root.Element("Name").Value;
            rootTemp.CODefName = root.Element("DefinitionName").Value;
            rootTemp.Id = new Guid(root.Element("UID").Value);
            rootTemp.COIntName = rootTemp.CODefName;
            rootTemp.Order = 1;
            rootTemp.Indent = 0;
            temp.coList.Add(rootTemp);

            XElement IterateThis = cos.First().Element("CostObjects");
            // Only the project's direct CostObjects child is walked, with numbering continuing
            // from 2 at indent 1.
            AddChildCOsFromXml(IterateThis, 2, 1, ref temp);

            //now we have all of the cos from XML, build the tree
            temp.AssignParentness();

            // Parent links are assigned over the flat ordered list first; then the node tree is
            // built from the System Folder entry.
            TPCostObjectNode mainCO = new TPCostObjectNode(temp.coList.First(), null, false);
            mainCO.BuildTree(temp, false);

            List<TPCo> data = new List<TPCo>();
            SortedList<int, int> stuff = new SortedList<int, int>();
            mainCO.GetParentSystemCO(ref data, ref stuff);
            return data;
        } //end ParseXMLDeux

        /// <summary>
        /// Numbers cost objects depth-first: each gets the next order before its children do, and
        /// the next free order is returned. Starting at 2, A with children B and C followed by
        /// sibling D gives A 2, B 3, C 4 and D 5, and returns 6. A and D sit at this indent, B and
        /// C one deeper.
        /// </summary>
        private int AddChildCOsFromXml(XElement inCO, int nextOrder, int indent, ref TPCostObjectList coList)
        {
            int rtnOrder = nextOrder;

            IEnumerable<XElement> coItems = inCO.Elements("CostObject");
            foreach (XElement coItem in coItems)
            {
                string coName = coItem.Element("Name").Value;
                string defName = coItem.Element("DefinitionName").Value;
                string uid = coItem.Element("UID").Value;

                TPCostObjectListElement curObj = new TPCostObjectListElement();
                curObj.COCustName = coName;
                curObj.CODefName = defName;
                curObj.COIntName = defName;
                // A UID not in Guid format throws here.
                curObj.Id = new Guid(uid);
                curObj.Indent = indent;
                curObj.Order = rtnOrder;
                rtnOrder++;
                coList.coList.Add(curObj);
                //now look for children
                int newIndent = indent + 1;
                XElement childCos = coItem.Element("CostObjects");
                if (childCos != null)
                    rtnOrder = AddChildCOsFromXml(childCos, rtnOrder, newIndent, ref coList);

            }

            return rtnOrder;
        } //end AddChildCOsFromXml

        private void BuildResourceXMLForPP(ITPData tp, string xmlFileName)
        {
            object[,] data = tp.GetWorksheetDataDumpFast();

            SortedList<string, string> resources = new SortedList<string, string>();

            // Joins column 0 and column 3 into one resource name, so Sys and Eng give Sys_Eng.
            string fName = "_";

            int rowCnt = data.GetLength(0);

            //default should be 0, which is the col 0 col
            int resCol = 0;
            //default should be 3, which is the act
            int actCol = 3;
            //default should be 6, which is the labor rate
            int laborRateCol = 6;

            // Only rows after the header with a non-empty column 3 count. The first row for a name
            // decides its type: Labor when column 6 has a value, Material otherwise.
            for (int rCnt = 1; rCnt < rowCnt; rCnt++)
            {
                if (data[rCnt, actCol] != null && !string.IsNullOrEmpty(data[rCnt, actCol].ToString()))
                {
                    //found an activity, record the co and res data
                    string res = data[rCnt, resCol].ToString();
                    string act = data[rCnt, actCol].ToString();
                    string resName = res + fName + act;
                    if (!resources.Keys.Contains(resName))
                    {
                        string lor = resTypeLabor;
                        if (data[rCnt, laborRateCol] == null || string.IsNullOrEmpty(data[rCnt, laborRateCol].ToString())) lor = resTypeMat;
                        //this is a new resource, save out this res
                        resources.Add(resName, lor);
                    }
                }
            }
            //now print out the file
            using (System.IO.StreamWriter file = new System.IO.StreamWriter(xmlFileName, false))
            {
                file.WriteLine("<ExportData Version=\"9\">");
                file.WriteLine("<GlobalLibrary>");
                file.WriteLine("<Library>");
                file.WriteLine("<Resources>");
                foreach (KeyValuePair<string, string> item in resources)
                {
                    // Names are XML-escaped because they go inside attribute values. The sorted
                    // list writes the resources in name order.
                    string name = System.Security.SecurityElement.Escape(item.Key);
                    string line = "<Resource Name=\"" + name + "\"><GeneralInfo Description=\"" + name + "\" ResType=\"" + item.Value + "\"/></Resource>";
                    file.WriteLine(line);
                }

                file.WriteLine("</Resources>");
                file.WriteLine("</Library>");
                file.WriteLine("</GlobalLibrary>");
                file.WriteLine("</ExportData>");
                file.Flush();
                file.Close();
            }
        } //end BuildResourceXMLForPP

        private void BuildBurdenRateFileForPP(ITPData tp, string burFileName, int yearCnt)
        {
            object[,] data = tp.GetWorksheetDataDumpFast();

            SortedList<string, List<string>> burPools = new SortedList<string, List<string>>();

            int rowCnt = data.GetLength(0);

            // Zero-based columns of the worksheet dump used here: CO in 0, activity in 3, a
            // slash-separated value in 8, and rate columns 10 to 13 and 20.
            int coCol = 0;
            int actCol = 3;
            int codeCol = 8;
            int fringeCol = 10;
            int inflationCol = 11;
            int admCol = 12;
            int discCol = 13;
            int gaCol = 20;


            for (int rCnt = 1; rCnt < rowCnt; rCnt++)
            {
                //get the act and guard against not having it
                if (data[rCnt, actCol] == null || string.IsNullOrEmpty(data[rCnt, actCol].ToString())) continue;
                //get the co
                string co = data[rCnt, coCol].ToString();
                string burdenPool = co + "_BurdenPool";
                // One pool per CO: only the first row with an activity for a CO supplies its
                // rates.
                if (burPools.Keys.Contains(burdenPool)) continue;
                //create and fill the item....
                burPools.Add(burdenPool, new List<string>());
                
                
                string burdenPoolName = burdenPool;
                string burdenPoolRuleDesc = data[rCnt, codeCol].ToString();
                double fringeRate = CO2D(data, rCnt, fringeCol);
                double inflationRate = CO2D(data, rCnt, inflationCol);
                double admRate = CO2D(data, rCnt, admCol);
                double discRate = CO2D(data, rCnt, discCol);
                double gaRate = CO2D(data, rCnt, gaCol);
                string[] fixDate = burdenPoolRuleDesc.Split('/');
                // The third slash-separated part of column 8 must be an integer, and it is the
                // first year written for the pool. Fewer than three parts throws.
                int year = Convert.ToInt32(fixDate[2]);

                // Rates given as whole numbers become fractions: fringe, adm, disc and ga when
                // above 2, and inflation when above 1. So 35 becomes 0.35 and an inflation of 3
                // becomes 0.03, while 0.9 stays 0.9. The prof rate is always 0.67 times the fringe
                // rate.
                if(fringeRate > 2) fringeRate = fringeRate / 100;
                if (inflationRate > 1) inflationRate = inflationRate / 100;
                if (admRate > 2) admRate = admRate / 100;
                if (discRate > 2) discRate = discRate / 100;
                if (gaRate > 2) gaRate = gaRate / 100;
                double profRate = fringeRate * .67;


                
                // yearCnt lines per pool, for consecutive years from that first year; with yearCnt
                // 15 and start year Y, the last line is for Y+14.
                for(int i = 0; i < yearCnt; i++)
                {
                    int newYear = year + i;
                    // Field order is pool, pool name, column 8 text, year, prof, fringe, ga,
                    // inflation and adm.
                    string realLine = string.Format("{0},{1},{2},{3},{4},{5},{6},{7},{8}", 
                        burdenPool, burdenPoolName, burdenPoolRuleDesc, newYear, profRate,fringeRate,gaRate,inflationRate,admRate);
                    burPools[burdenPool].Add(realLine);
                }

            }

            using (System.IO.StreamWriter file = new System.IO.StreamWriter(burFileName, false))
            {
                // Pools are written in sorted name order, and each pool's years in ascending
                // order.
                foreach (KeyValuePair<string, List<string>> item in burPools)
                {
                    foreach(string item2 in item.Value)
                        file.WriteLine(item2);                    
                }
                file.Flush();
                file.Close();
            }
        } //end BuildBurdenRateFileForPP

        private void BuildResourceRateDataFile(ITPData tp, string drrFileName, int yearCnt, string startDate)
        {
            object[,] actItems = tp.GetWorksheetDataDumpFast();
            object[,] escData = tp.GetEscalationDataFast();
            SortedList<string, string> outLines = new SortedList<string, string>();
            
            // startDate is split on slashes and read as day, month and year in that order. A
            // string without three integer parts, or with parts outside date ranges, throws.
            string[] splitDate = startDate.Split('/');
            DateTime theStartDate = new DateTime(Convert.ToInt32(splitDate[2]), Convert.ToInt32(splitDate[1]), Convert.ToInt32(splitDate[0]));


            string fName = "_";

            int totalItemRows = actItems.GetLength(0);
            
            int coCol = 0;
            // Zero-based worksheet dump columns: CO in 0, resource in 3, hour rate in 6, the value
            // copied after it in 8, and the escalation name in 22.
            int resCol = 3;
            int hourRateCol = 6;
            int yearRateCol = 8;
            int usdHoursCol = 22;

            for (int rCnt = 1; rCnt < totalItemRows; rCnt++)
            {
                if (actItems[rCnt, resCol] == null || string.IsNullOrEmpty(actItems[rCnt, resCol].ToString())) continue;


                string co = actItems[rCnt, coCol].ToString();
                string res = actItems[rCnt, resCol].ToString();              
                string resId = co + fName + res;
                string burPool = co + "_BurdenPool";
                string escName = CO2S(actItems, rCnt, usdHoursCol);
                
                // Only the first row for each CO and resource pair is written; later rows for the
                // same pair are skipped.
                if (!outLines.Keys.Contains(resId))
                {
                    string resType = resTypeLabor;
                    string rateType = hoursKey;
                    string result = string.Empty;
                    string hourRate = string.Empty;
                    
                    // A row with no hour rate becomes a Material line with rate type Cost and
                    // empty rate fields.
                    if (actItems[rCnt, hourRateCol] == null || string.IsNullOrEmpty(actItems[rCnt, hourRateCol].ToString()))
                    {
                        resType = resTypeMat;
                        rateType = "Cost";
                    }
                    else
                    {
                        hourRate = actItems[rCnt, hourRateCol].ToString();
                        result = actItems[rCnt, yearRateCol].ToString();
                    }
                    double hourRateDbl = 0d;
                    if (double.TryParse(hourRate, out hourRateDbl))
                    {
                        // An hour rate above 1000 is divided by 1824, so 182400 becomes 100;
                        // smaller values are kept.
                        if (hourRateDbl > 1000d) hourRateDbl = hourRateDbl / 1824d;
                        hourRate = hourRateDbl.ToString();
                    }
                        

                    // Fixed part of the line: id, type, id, two empty fields, burden pool, rate
                    // type, hour rate, column 8 value and start date.
                    string outLine = resId + "," + resType + "," + resId + ",,," + burPool + "," + rateType + "," + hourRate + "," + result + "," + startDate;
                    //now add the escalated data
                    int colCnt = yearCnt * 12; //12 cols per year
                    string userVal = string.Empty;
                    if (resType == resTypeLabor) userVal = hourRate;
                    DateTime curDate = new DateTime(theStartDate.Year, theStartDate.Month, theStartDate.Day);
                    // One field per month for yearCnt times 12 months. Labor lines get the hour
                    // rate escalated to that month's calendar year, and Material lines get empty
                    // fields. With yearCnt 15 that makes 180 fields.
                    for (int j = 0; j < colCnt; j++)
                    {

                        double numVal = 0d;
                        if (double.TryParse(userVal, out numVal))
                        {
                            // Escalation counts whole calendar years from the start year, so every
                            // month in the start year keeps the plain rate.
                            numVal = GetEscalatedCost(escData, escName, theStartDate.Year, curDate.Year, numVal);
                            outLine += string.Format(",{0}", numVal);
                        }
                        else
                        {
                            outLine += "," + userVal;
                        }
                        curDate = curDate.AddMonths(1);
                    }
                    //now done, save out the line...
                    outLines.Add(resId, outLine);

                }
            }

            //now write the file
            using (System.IO.StreamWriter file = new System.IO.StreamWriter(drrFileName, false))
            {
                // Lines come out sorted by resource id, not in worksheet order.
                foreach (KeyValuePair<string, string> item in outLines)
                {
                    file.WriteLine(item.Value);
                }
            }
        } //end BuildResourceRateDataFile

        private double GetEscalatedCost(object[,] escData, string escName, int startYear, int year, double value)
        {
            double rtn = value;

            //we're going to look over the escData object array
            int escRowCnt = escData.GetLength(0);
            int escColCnt = escData.GetLength(1);
            int labColKey = 0; //we need to check the colKey to see if there is a match with the input escalation name
            int labRow = 0; //we need to get the yearName and the inflation rates

            int labNameRow = -1;
            // Finds the first row whose column 0 equals escName. With no such row, the value is
            // returned unchanged.
            for (int i = 0; i < escRowCnt; i++)
            {                
                string name = CO2S(escData, i, labColKey);
                if (name == escName)
                {
                    labNameRow = i;
                    break;
                }
            }

            if (labNameRow < 0) return rtn;

            //now, get the years/rates
            int beginCol = 5; //theoretically it starts at the "0" year, which is a special case we need to
            //deal with, we actually just skip the year, because you simply apply the inflation rate from
            //the next year...

            //now get the rates
            for (int i = beginCol; i < escColCnt; i++)
            {
                // Row 0 holds years from column 5 on. Every such header must be an integer, since
                // Convert.ToInt32 throws on blank or text.
                string yr = CO2S(escData, labRow, i);
                int aYear = Convert.ToInt32(yr);
                // Rates compound for each year after startYear up to and including year. With
                // rates 0.02 and 0.03 for years S+1 and S+2, year S+2 and value 100, the result is
                // 100 × 1.02 × 1.03 = 105.06. A rate cell that does not parse is skipped.
                if (aYear > startYear && aYear <= year)
                {                 
                    double usrRate = 1;
                    if (double.TryParse(CO2S(escData, labNameRow, i), out usrRate))
                    {
                        rtn = rtn * (1 + usrRate);
                    }
                }
            }

            return rtn;
        } //end GetEscalatedCost

        private void BuildTskFile(SortedList<string, TPCo> attrData, string tpFileName, string tskFileName, string resFileName)
        {
            // Repeats the extraction, WBS choice and tree steps of Run for the project copy in
            // tpFileName, but with monthly results, and then writes the task file and the resource
            // file.
            GenStatus myStatus = new GenStatus();
            myStatus.GenStatEvent += GenStatusEventHandler;
            Tuple<string, string, string, string> results = ExtractXmlFile(tpFileName);
            string fileName = results.Item1;
            string monthlyResourceResultsFileName = results.Item2;
            string mappingFileName = results.Item3;
            string tempDirName = results.Item4;
            SetStatus("About to get WBS from Excel");
            List<Wbs> wbsStuff = GetWbsFromExcel(mappingFileName);

            wbsNames = wbsStuff.Select(n => n.Name).ToList();
            selectedWbs = "NotSet";

            selectedWbs = myEng.GetSelectedWbsName(wbsNames);
            if (string.IsNullOrEmpty(selectedWbs))
            {
                myMsg.DisplayMessage("No Wbs was selected, processing cannot continue");
                return;
            }
            IEnumerable<Wbs> selectedWbsItems = wbsStuff.Where(z => z.Name == selectedWbs);

            SetStatus("Building WBS Tree");
            WbsElement wbsTree = new WbsElement(selectedWbs, myStatus);
            wbsTree.BuildTree(selectedWbsItems.First(), string.Empty, 0, selectedWbs);
            List<TPCo> attrToAssign = null;
            //-------------------------------------------
            Tuple<SortedList<string, double>, SortedList<string, List<string>>, int> xmlData = ParseXML(fileName);
            SortedList<string, double> resPercents = xmlData.Item1;
            SortedList<string, List<string>> resList = xmlData.Item2;
            int fiscalMonth = xmlData.Item3;
            if (fiscalMonth == 0) throw new Exception("Fiscal Month was not obtained from the XML, cannot continue to process");
            //--------------------------------------------
            SetStatus("Getting Result Data");

            // Results come back as TPCo trees with monthly values instead of key lists.
            Tuple<TPCo, TPCo> resourceDataRes = GetFancyMonthResultsData(monthlyResourceResultsFileName, fiscalMonth);
            TPCo allCostData = resourceDataRes.Item1;
            TPCo allHoursData = resourceDataRes.Item2;
            List<string> allCols = new List<string>();
            //get all months in alphabetical order
            allCostData.GetUniqueMonthsList(ref allCols);
            allHoursData.GetUniqueMonthsList(ref allCols);
            //want to build this off the WBS tree, not the Resource List....
            SetStatus("Adding Resources");
            wbsTree.AddResources(resList, selectedWbs, D);
            SetStatus("Adding Assignment Percents");
            wbsTree.AddResPercents(resPercents, D);
            SetStatus("Calculating Cost");
            // Cost and hours both receive allCols, which keeps the month columns the same for
            // every node.
            wbsTree.CalcFancyMonthCostResults(allCostData, allCols, D);
            SetStatus("Calculating Hours");
            wbsTree.CalcFancyMonthHoursResults(allHoursData, allCols, D);
            int totalRows = 0;
            wbsTree.GetRowCntWithValues(ref totalRows);
            int keyWordCols = 3; //Name, CO Name, Activity Name
            int totalCols = allCols.Count() + keyWordCols;
            object[,] resultsArray = new object[totalRows, totalCols];
            SetStatus("Filling Data");
            wbsTree.FillMonthData(ref resultsArray, 0, allCols);

            resultsArray[0, 0] = selectedWbs;
            resultsArray[0, 1] = "Total";
            for (int i = 0; i < allCols.Count(); i++)
            {
                int col = i + keyWordCols;
                resultsArray[0, col] = allCols[i];
            }

            SortedList<string, List<string>> tskToRes = new SortedList<string, List<string>>();
            List<string> tsk = new List<string>();
            int seqID = 1;

            // seqID starts at 1 and is passed by reference. The same tskToRes list goes through
            // this task pass before it is handed to the resource pass below.
            wbsTree.GetProPricerTaskData(attrData, "001_BurdenPool", attrToAssign, ref tsk, ref seqID, ref tskToRes);
            SaveListToFile(tskFileName, tsk);
            
            //now save to file --- the resData comes from the calc'd data
            List<string> resData = new List<string>();
            // Runs after the task pass, with the same tskToRes and attrData.
            wbsTree.BuildProPricerTaskToResInfo(attrData, tskToRes, ref resData);
            SaveListToFile(resFileName, resData);


            SetStatus("Deleting Temp Files");
            // The folder extracted from the project copy is removed here; the copy itself is
            // deleted by the caller.
            DeleteTempFiles(tempDirName);
            SetStatus("Processing Complete");
        } //end BuildTskFile

        /// <summary>
        /// Reads rows 1 to lastRow and columns 1 to lastCol in blocks of 1000 rows, and returns
        /// them as one zero-based grid of lastRow by lastCol. With lastRow 1000 the remainder is 0
        /// and there is a single block; with lastRow 1001 there are two, the second one row long.
        /// </summary>
        private object[,] GetBigExcelData(int lastRow, int lastCol, Microsoft.Office.Interop.Excel.Worksheet costSheet)
        {
            List<object[,]> bigData = new List<object[,]>();
            //instead of fighting excel data retreval issues (bug *where only the first 8192 records are returned), I decided to do a couple of things
            //first, batching the data retreival to ~think~ fix the issue
            //2), doing a few more sanity checks when reading the data
            int batchSize = 1000;
            int batchCnt = lastRow / batchSize;
            int remainder = 0;
            Math.DivRem(lastRow, batchSize, out remainder);
            if (remainder > 0) batchCnt++;

            for (int i = 0; i < batchCnt; i++)
            {
                int firstRow = i * batchSize + 1;
                int lastRowInBatch = firstRow + batchSize - 1;
                if (lastRowInBatch > lastRow) lastRowInBatch = lastRow;
                Microsoft.Office.Interop.Excel.Range setRowfrom = costSheet.Cells[firstRow, 1];
                Microsoft.Office.Interop.Excel.Range setRowTo = costSheet.Cells[lastRowInBatch, lastCol];
                Microsoft.Office.Interop.Excel.Range set2 = costSheet.Range[setRowfrom, setRowTo];
                object[,] costData = set2.Value2 as object[,];
                bigData.Add(costData);
            }

            //now combine the data into one large object[,] array...
            object[,] rawData = new object[lastRow, lastCol];
            int curRow = 0;
            foreach (object[,] dataItem in bigData)
            {
                int rowCnt = dataItem.GetLength(0);
                int colCnt = dataItem.GetLength(1);
                for (int i = 1; i <= rowCnt; i++)
                {
                    for (int j = 1; j <= colCnt; j++)
                    {
                        int col = j - 1;
                        rawData[curRow, col] = dataItem[i, j];
                    }
                    curRow++;
                }
            }
            return rawData;
        } //end GetBigExcelData

        //these methods are just pass throughs that I made because of the lesser need to want to create a wb class since they would
        //be just one liner calls
        private string CO2S(object[,] d, int row, int col)
        {
            // Null cells and cells whose text is empty both give an empty string, so callers need
            // only one test.
            string rtn = string.Empty;
            if (d[row, col] != null && !string.IsNullOrEmpty(d[row, col].ToString())) rtn = d[row, col].ToString();
            return rtn;
        } //end CO2S

        private double CO2D(object[,] d, int row, int col)
        {
            // A missing or non-numeric cell gives 0; parsing uses the current culture.
            double rtn = 0;
            string val = string.Empty;
            if (d[row, col] != null && !string.IsNullOrEmpty(d[row, col].ToString()))
            {
                val = d[row, col].ToString();
                if (!double.TryParse(val, out rtn)) rtn = 0;
            }
            return rtn;
        } //end CO2D

        private int CO2I(object[,] d, int row, int col)
        {
            // A missing or non-integer cell gives 0, so a decimal such as 2.5 also gives 0.
            int rtn = 0;
            string val = string.Empty;
            if (d[row, col] != null && !string.IsNullOrEmpty(d[row, col].ToString()))
            {
                val = d[row, col].ToString();
                if (!int.TryParse(val, out rtn)) rtn = 0;
            }
            return rtn;
        } //end CO2I

        private double CS2D(string str)
        {
            // Text that does not parse gives 0.
            double rtn = 0;
            if (!double.TryParse(str, out rtn))
            {
                rtn = 0;
            }
            return rtn;
        } //end CS2D

        private DateTime CS2DT(string str, DateTime defaultVal)
        {
            // Reads month, day and year in that order, and returns defaultVal if any of the three
            // parts is not an integer. Text such as 3/4, whose first two parts are integers,
            // throws IndexOutOfRangeException when the third part is read. Parts outside date
            // ranges make the DateTime constructor throw.
            string[] split = str.Split('/');
            int i = 0;
            DateTime rtn = defaultVal;
            if (Int32.TryParse(split[0], out i) && Int32.TryParse(split[1], out i) && Int32.TryParse(split[2], out i))
                rtn = new DateTime(Convert.ToInt32(split[2]), Convert.ToInt32(split[0]), Convert.ToInt32(split[1]));

            return rtn;
        } //end CS2DT

        private string GetJustDate(string inD)
        {
            // Returns the text before the first space, or the whole value when it has no space.
            string[] splits = Regex.Split(inD, " ");
            return splits[0];
        } //end GetJustDate

        private SortedList<string, TPCo>GetProjectAttributes(ITPData tp)
        {
            object[,] data = tp.GetAttributeData();
            SortedList<string, TPCo> rtn = new SortedList<string, TPCo>();
            int rowCnt = data.GetLength(0);
            int colCnt = data.GetLength(1);
            // Attribute columns run from index 4 to the last, each named by its row-0 header.
            int ItemCnt = colCnt-4;
            int col0 = 1;
            int col1 = 2;
            int headerRow = 0;
            for (int i = 1; i < rowCnt; i++)
            {
                // Rows missing the index in column 1 or the name in column 2 are skipped.
                if (string.IsNullOrEmpty(CO2S(data, i, col0)) || string.IsNullOrEmpty(CO2S(data, i, col1))) continue;
                // The one-based index in column 1 becomes zero-based, so 3 with name Sys gives key
                // 2~!~Sys and order 2. A non-integer index throws, and so does a repeated key.
                int iDex = Convert.ToInt32(CO2S(data, i, col0));
                iDex--;
                string mapKey = string.Format("{0}~!~{1}", iDex, data[i, col1]);
                if (rtn.ContainsKey(mapKey)) throw new Exception("Duplicate key: " + mapKey + " in Attribute data");
                TPCo newCO = new TPCo() { Order = iDex.ToString(), Name = CO2S(data, i, col1) };
                SortedList<string, string> existingData = new SortedList<string, string>();
                for (int ii = 0; ii < ItemCnt; ii++)
                {
                    int realCol = ii + 4;
                    if (string.IsNullOrEmpty(CO2S(data, i, realCol))) continue;
                    if (string.IsNullOrEmpty(CO2S(data, headerRow, realCol))) continue;
                    // Header names must be distinct among the filled cells of a row, since
                    // SortedList.Add throws on a repeated key.
                    existingData.Add(CO2S(data, headerRow, realCol), CO2S(data, i, realCol));
                }
                newCO.SetAttributes(existingData);
                rtn.Add(mapKey, newCO);
            }

            return rtn;
        } //end GetProjectAttributes

        private List<TPBOEAct> BuildBOEData(SortedList<string, TPCo> attrData, string tpFileName)
        {
            // Same extraction, WBS choice, XML parse and monthly result steps as BuildTskFile, but
            // ending in a list of BOE activities instead of task files.
            GenStatus myStatus = new GenStatus();
            myStatus.GenStatEvent += GenStatusEventHandler;
            Tuple<string, string, string, string> results = ExtractXmlFile(tpFileName);
            string fileName = results.Item1;
            string monthlyResourceResultsFileName = results.Item2;
            string mappingFileName = results.Item3;
            string tempDirName = results.Item4;
            SetStatus("About to get WBS from Excel");
            List<Wbs> wbsStuff = GetWbsFromExcel(mappingFileName);

            wbsNames = wbsStuff.Select(n => n.Name).ToList();
            selectedWbs = "NotSet";

            selectedWbs = myEng.GetSelectedWbsName(wbsNames);
            if (string.IsNullOrEmpty(selectedWbs))
            {
                myMsg.DisplayMessage("No Wbs was selected, processing cannot continue");
                // Returns null when no WBS is chosen.
                return null;
            }
            IEnumerable<Wbs> selectedWbsItems = wbsStuff.Where(z => z.Name == selectedWbs);

            SetStatus("Building WBS Tree");
            WbsElement wbsTree = new WbsElement(selectedWbs, myStatus);
            wbsTree.BuildTree(selectedWbsItems.First(), string.Empty, 0, selectedWbs);
            //-------------------------------------------
            Tuple<SortedList<string, double>, SortedList<string, List<string>>, int> xmlData = ParseXML(fileName);
            SortedList<string, double> resPercents = xmlData.Item1;
            SortedList<string, List<string>> resList = xmlData.Item2;
            int fiscalMonth = xmlData.Item3;
            if (fiscalMonth == 0) throw new Exception("Fiscal Month was not obtained from the XML, cannot continue to process");
            //--------------------------------------------
            SetStatus("Getting Result Data");

            Tuple<TPCo, TPCo> resourceDataRes = GetFancyMonthResultsData(monthlyResourceResultsFileName, fiscalMonth);
            TPCo allCostData = resourceDataRes.Item1;
            TPCo allHoursData = resourceDataRes.Item2;
            List<string> allCols = new List<string>();
            //get all months in alphabetical order
            allCostData.GetUniqueMonthsList(ref allCols);
            allHoursData.GetUniqueMonthsList(ref allCols);
            //want to build this off the WBS tree, not the Resource List....
            SetStatus("Adding Resources");
            wbsTree.AddResources(resList, selectedWbs, D);
            SetStatus("Adding Assignment Percents");
            wbsTree.AddResPercents(resPercents, D);
            SetStatus("Calculating Cost");
            wbsTree.CalcFancyMonthCostResults(allCostData, allCols, D);
            SetStatus("Calculating Hours");
            wbsTree.CalcFancyMonthHoursResults(allHoursData, allCols, D);
            int totalRows = 0;
            wbsTree.GetRowCntWithValues(ref totalRows);
            int keyWordCols = 3; //Name, CO Name, Activity Name
            int totalCols = allCols.Count() + keyWordCols;
            // One extra row is allocated for the header, and FillMonthData writes from row 1 under
            // it.
            object[,] resultsArray = new object[totalRows + 1, totalCols];
            SetStatus("Filling Data");
            wbsTree.FillMonthData(ref resultsArray, 1, allCols);

            resultsArray[0, 0] = selectedWbs;
            resultsArray[0, 1] = "Total";
            for (int i = 0; i < allCols.Count(); i++)
            {
                int col = i + keyWordCols;
                resultsArray[0, col] = allCols[i];
            }

            List<TPBOEAct> boeData = new List<TPBOEAct>();
            // The activity list is built from the tree after the costs and hours are in place,
            // with attrData passed in.
            wbsTree.GetBoeActivityData(attrData, ref boeData);

            SetStatus("Deleting Temp Files");
            // The extracted folder is removed before returning; the calculated copy itself is
            // deleted by GenBOEReport.
            DeleteTempFiles(tempDirName);
            SetStatus("File processing step complete - Starting Getting Input data");

            return boeData;

        } //end BuildBOEData
    }
}
