/*
 * Turns Excel cost-sheet rows into a cost-estimating project through the TruePlanning COM API.
 * There are two flows: a hardware flow for the active sheet, and a software flow for every
 * qualifying sheet of the active workbook. Each flow validates the input, asks for a save path,
 * and extracts rows into a DataTable held on the instance. It then starts the planning application
 * by CLSID, runs transform-and-load stages in a fixed order, and saves the project. The stages
 * share instance state: the first stage creates the data set, sets TPProject, and (for hardware)
 * records per-row weights and MGA percentages that later stages read. Every stage sends a sparse
 * grid of (row, column, value) triples; each stage reports its own errors and returns false, which
 * stops the chain.
 */
using System.Collections.Generic;
using System.Data;
using Excel = Microsoft.Office.Interop.Excel;
using TpApiType = TruePlanningApi_16_2.Application;
using PrjType = TruePlanningApi_16_2.Project;
using DataType = TruePlanningApi_16_2.DataSet;
using System.Windows.Forms;
using TruePlanningApi_16_2;
using System;

namespace SSDSAddIn
{
    /// <summary>
    /// Holds the state of one project build; an instance is filled step by step by a Handle method
    /// and the private stages it calls in order.
    /// </summary>
    public class ETLManager
    {
        // Instance vars
        TpApiType TPApp { get; set; }

        /// <summary>
        /// First project in TPApp.Projects once the input data set has been created; every later
        /// stage reads its Id as the ProjectToken feature.
        /// </summary>
        PrjType TPProject { get; set; }

        /// <summary>
        /// Header cells of the hardware sheet, read by ExtractData and written as document
        /// properties by TransformAndLoadProperties.
        /// </summary>
        TopLevelData XLTopLevelData { get; set; }

        /// <summary>
        /// One entry per extracted software sheet, in sheet order; TransformAndLoadNotesSoftware
        /// consumes them in that same order.
        /// </summary>
        private List<TopLevelDataSoftware> XLTopLevelDataSoftwareList { get; set; }

        /// <summary>
        /// Data rows from Excel; in the software flow the tables of all extracted sheets are merged
        /// into this one table.
        /// </summary>
        DataTable XLDataTable { get; set; }

        string[,] XLCalculatorInputs { get; set; }

        /// <summary>
        /// First data row and row count of the hardware sheet, as reported by
        /// Utils.ValidDataSheetHardware.
        /// </summary>
        int XLStartRow { get; set; }

        int XLNumRows { get; set; }

        /// <summary>
        /// Start row and row count of each valid software sheet, kept at the same index as that
        /// sheet in the local worksheet list.
        /// </summary>
        List<int> XLStartRowList { get; set; }

        List<int> XLNumRowsList { get; set; }

        /// <summary>
        /// Set by SetIndentureLevelInfo while the indenture dialog runs, and passed to
        /// dataEngine.GetCostObjectInfo for each hardware row.
        /// </summary>
        int levelDepth { get; set; }

        string lowestLevelCostObjectType { get; set; }

        string parentCostObjectType { get; set; }

        /// <summary>
        /// Per-row basic weight and MGA percent. Index 0 to 2 belong to the three fixed rows, so
        /// Excel data row k is stored at k + 3.
        /// </summary>
        double[] OriginalWeights { get; set; }

        double[] OriginalMGAs { get; set; }

        /// <summary>
        /// Set to 4 by both input stages: row 0 is the header row and rows 1 to 3 are the fixed
        /// folder, system and assembly rows.
        /// </summary>
        int FirstPBSRowWithData { get; set; }

        /// <summary>
        /// Equipment type parameters keyed by adjusted WBS number, filled by
        /// Utils.ValidMappingTable and looked up in TransformAndLoadCalcInputs.
        /// </summary>
        SortedDictionary<string, EquipTypeParms> eqMap;

        /// <summary>
        /// Trimmed "WBS NO" text of each hardware data row, in table order, used to build the eqMap
        /// lookup key.
        /// </summary>
        string[] unpaddedWBS;

        DataEngine dataEngine;

        /// <summary>
        /// Starts with no application, project or data. The row lists, the software header list and
        /// the data engine are created empty so that the software flow can append to them.
        /// </summary>
        public ETLManager()
            : base()
        {
            TPApp = null;
            TPProject = null;
            XLTopLevelData = null;
            XLDataTable = null;
            XLCalculatorInputs = null;
            XLStartRow = 0;
            XLNumRows = 0;
            OriginalWeights = null;
            OriginalMGAs = null;
            FirstPBSRowWithData = 0;
            eqMap = null;

            XLStartRowList = new List<int>();
            XLNumRowsList = new List<int>();
            XLTopLevelDataSoftwareList = new List<TopLevelDataSoftware>();
            dataEngine = new DataEngine();
        }
        /// <summary>
        /// Hardware flow. It returns false only when the user cancels or validation fails before
        /// any work starts. Once extraction begins it returns true even if a stage failed, because
        /// failures are reported through message boxes instead.
        /// </summary>
        public bool HandleMakeProject()
        {
            // Header used by the catch block; it is replaced just before throwing when a more
            // specific header applies.
            string thisMessage = "HandleMakeProject Error!";

            try
            {
                if (Globals.ThisAddIn.Application.ActiveWorkbook == null)
                {
                    throw new System.ArgumentNullException("No file is opened!");
                }
                Excel.Worksheet thisWS = Globals.ThisAddIn.Application.ActiveWorkbook.ActiveSheet;

                if (thisWS == null)
                {
                    thisMessage = "Internal Error - HandleMakeProject!";
                    throw new System.ArgumentNullException("Active Sheet was null!");
                }
                int startRow;
                int numRows;
                // Gets the row range of the data block, which ExtractData needs before it can read
                // the table.
                if (!Utils.ValidDataSheetHardware(thisWS, out startRow, out numRows))
                {
                    return false;
                }
                this.XLStartRow = startRow;
                this.XLNumRows = numRows;
                // Fills eqMap as an out argument; a sheet without a valid mapping table ends the
                // flow here.
                if (!Utils.ValidMappingTable(thisWS, out eqMap))
                {
                    return false;
                }

                // The dialog receives this instance so that it can call SetIndentureLevelInfo
                // before it closes.
                IndentureLevels AIbox = new IndentureLevels(this);


                DialogResult mbDialogResult = AIbox.ShowDialog();
                if (mbDialogResult != DialogResult.OK)
                {
                    return false;
                }
                // At this point, the levelDepth, LowestLevelCostObjectType and ParentCostObjectType have been set in this object.



                string thisFilePath = Utils.GetFileNameForSave(thisWS.Name);
                // An empty path means the save dialog was cancelled. Every early return sits
                // before the wait cursor is set, so none of them needs to restore the cursor.
                if (string.IsNullOrEmpty(thisFilePath))
                {
                    return false;
                }

                Cursor.Current = Cursors.WaitCursor;


                bool haveData = ExtractData(thisWS);
                if (haveData)
                {

                    bool projCreated = false;

                    // Instantiate a layout file -  create a project File from scratch
                    this.TPApp = (TpApiType)System.Activator.CreateInstance(
                        System.Runtime.InteropServices.Marshal.GetTypeFromCLSID(new Guid("975FB53E-09B1-46AF-9102-2665275F1BAC")));

                    if (TPApp == null)
                    {
                        thisMessage = "Internal Error - TruePlanner Not Available!";
                        throw new System.ArgumentNullException("TPApp is null!");
                    }
                    // The stage order matters. TransformAndLoadInputs sets TPProject and fills
                    // OriginalWeights and OriginalMGAs, and every later stage reads those fields.
                    // A stage that returns false skips all stages after it, and the project is
                    // then not saved.
                    if (TransformAndLoadInputs())
                    {
                        if (TransformAndLoadCalcInputs())
                        {
                            if (TransformAndLoadUncertainties())
                            {
                                if (TransformAndLoadProperties())
                                {
                                    if (TransformAndLoadNotes())
                                    {
                                        // The project is saved, closed and dropped only after all
                                        // five stages succeed.
                                        this.TPProject.SaveAs(thisFilePath);
                                        this.TPProject.Close();
                                        this.TPProject = null;

                                        Utils.DisplayInfoMessage("The transformation is finished successfully! TruePlanner project created in [" + thisFilePath + "]");
                                        projCreated = true;
                                    }
                                }

                            }
                        }
                    }

                    // An application will terminate when you quit the TruePlanner application.
                    TPApp.CloseApplication();

                    if (!projCreated)
                    {
                        Utils.DisplayErrorMessage("Problem! Project was not created in [" + thisFilePath + "]");
                    }

                }
                else
                {
                    Utils.DisplayErrorMessage("Problem extracting inputs from Excel!");
                }
            }
            catch (Exception ex)
            {
                // Exceptions thrown anywhere in the flow, including the explicit null checks
                // above, end up here with the current header text.
                Utils.DisplayCatchMessage(thisMessage, ex.Message);
            }

            Cursor.Current = Cursors.Default;

            return true;
        }

        /// <summary>
        /// Software flow over every worksheet of the active workbook that
        /// Utils.ValidDataSheetSoftware accepts. Like the hardware flow, it returns false only on
        /// early validation failure or cancel.
        /// </summary>
        public bool HandleMakeProjectSoftware()
        {
            string thisMessage = "HandleMakeProject Error!";

            try
            {
                if (Globals.ThisAddIn.Application.ActiveWorkbook == null)
                {
                    throw new System.ArgumentNullException("No file is opened!");
                }
                // Read only to confirm that a sheet is active; the data itself comes from scanning
                // all sheets below.
                object activeSheet = Globals.ThisAddIn.Application.ActiveWorkbook.ActiveSheet;

                if (activeSheet == null)
                {
                    thisMessage = "Internal Error - HandleMakeProject!";
                    throw new System.ArgumentNullException("Active Sheet was null!");
                }
                int startRow = 0;
                int numRows = 0;

                List<Excel.Worksheet> worksheets = new List<Excel.Worksheet>();

                // Sheets that are not worksheets (for example chart sheets) give null from the
                // cast and are skipped. For each accepted sheet, its start row and row count are
                // appended at the same position as the sheet.
                foreach (object sheet in Globals.ThisAddIn.Application.ActiveWorkbook.Sheets)
                {
                    Excel.Worksheet ws = sheet as Excel.Worksheet;
                    if (ws != null && Utils.ValidDataSheetSoftware(ws, out startRow, out numRows))
                    {
                        worksheets.Add(ws);
                        XLStartRowList.Add(startRow);
                        XLNumRowsList.Add(numRows);
                    }
                }
                if (worksheets.Count == 0)
                { 
                    return false; 
                }


                // The default file name comes from the workbook, not from a sheet, because one
                // project is built from all accepted sheets.
                string thisFilePath = Utils.GetFileNameForSave(Globals.ThisAddIn.Application.ActiveWorkbook.Name);
                if (string.IsNullOrEmpty(thisFilePath))
                {
                    return false;
                }

                Cursor.Current = Cursors.WaitCursor;

                bool haveData = false;
                // A sheet that fails extraction is reported and left out. The build goes on if at
                // least one sheet produced data.
                for (int i1 = 0; i1 < worksheets.Count; i1++)
                {
                    Excel.Worksheet ws = worksheets[i1];
                    if (ExtractDataSoftware(ws, XLStartRowList[i1], XLNumRowsList[i1]))
                    {
                        haveData = true;
                    }
                    else
                    {
                        Utils.DisplayErrorMessage($"Problem extracting inputs from Excel for sheet: {ws.Name}");
                    }
                }
                if (haveData)
                {

                    bool projCreated = false;

                    // Instantiate a layout file -  create a project File from scratch
                    this.TPApp = (TpApiType)System.Activator.CreateInstance(
                        System.Runtime.InteropServices.Marshal.GetTypeFromCLSID(new Guid("975FB53E-09B1-46AF-9102-2665275F1BAC")));

                    if (TPApp == null)
                    {
                        thisMessage = "Internal Error - TruePlanner Not Available!";
                        throw new System.ArgumentNullException("TPApp is null!");
                    }
                    // Three stages run in order; the software flow has no uncertainty or
                    // document-property stage.
                    if (TransformAndLoadInputsSoftware())
                    {
                        if (TransformAndLoadCalcInputsSoftware())
                        {
                                    if (TransformAndLoadNotesSoftware())
                                    {
                                        this.TPProject.SaveAs(thisFilePath);
                                        this.TPProject.Close();
                                        this.TPProject = null;

                                        Utils.DisplayInfoMessage("The transformation is finished successfully! TruePlanner project created in [" + thisFilePath + "]");
                                        projCreated = true;
                                    }
                        } 
                    }

                    // An application will terminate when you quit the TruePlanner application.
                    TPApp.CloseApplication();

                    if (!projCreated)
                    {
                        Utils.DisplayErrorMessage("Problem! Project was not created in [" + thisFilePath + "]");
                    }

                }
            }
            catch (Exception ex)
            {
                Utils.DisplayCatchMessage(thisMessage, ex.Message);
            }

            Cursor.Current = Cursors.Default;

            return true;
        }

        /// <summary>
        /// Called back by the IndentureLevels dialog. It stores the choices that
        /// TransformAndLoadInputs later passes to GetCostObjectInfo.
        /// </summary>
        public void SetIndentureLevelInfo(int level, string lowestType, string parentType)
        {
            levelDepth = level;
            lowestLevelCostObjectType = lowestType;
            parentCostObjectType = parentType;
        }

        /// <summary>
        /// Loads the hardware header data and the data table, then caches each row's trimmed WBS
        /// number. Returns false after showing the error if any read throws.
        /// </summary>
        bool ExtractData(Excel.Worksheet thisWS)
        {
            string thisMessage = "ExtractData Error!";
            bool result = false;

            try
            {
                this.XLTopLevelData = Utils.GetTopLevelData(thisWS);
                this.XLDataTable = Utils.GetExcelTable(thisWS, this.XLStartRow, this.XLNumRows);

                int idx = 0;
                // Sized by XLNumRows, so it relies on the table returned for that range having no
                // more rows than XLNumRows.
                this.unpaddedWBS = new string[this.XLNumRows];
                foreach (DataRow thisDataRow in this.XLDataTable.Rows)
                {
                    string thisCellValue = thisDataRow["WBS NO"].ToString().Trim();
                    this.unpaddedWBS[idx++] = thisCellValue;
                }

                result = true;
            }
            catch (Exception ex)
            {
                Utils.DisplayCatchMessage(thisMessage, ex.Message);
            }
            return result;
        }

        /// <summary>
        /// Adds one top-level entry per sheet. The first sheet's table becomes XLDataTable, and
        /// later sheets are merged into it through DataTable.Merge.
        /// </summary>
        bool ExtractDataSoftware(Excel.Worksheet thisWS, int startRow, int numRows)
        {
            string thisMessage = "ExtractData Error!";
            bool result = false;

            try
            {
                this.XLTopLevelDataSoftwareList.Add(Utils.GetTopLevelDataSoftware(thisWS));
                
                if (XLDataTable == null)
                {
                    this.XLDataTable = Utils.GetExcelTableSoftware(thisWS, startRow, numRows);
                }
                else
                {
                    this.XLDataTable.Merge(Utils.GetExcelTableSoftware(thisWS, startRow, numRows));
                }

                result = true;
            }
            catch (Exception ex)
            {
                Utils.DisplayCatchMessage(thisMessage, ex.Message);
            }
            return result;
        }

        /// <summary>
        /// Builds the main hardware input grid and hands it to CreateDataSet, which is where
        /// TPProject is obtained. It also records OriginalWeights and OriginalMGAs for the
        /// uncertainty and calculator stages.
        /// </summary>
        bool TransformAndLoadInputs()
        {
            string thisMessage = "TransformAndLoadInputs Error!";
            bool result = false;

            try
            {
                // Define the headers for the respective Cost Objects
                List<string> theseHeaders = Constants.GetHeadersForInputs();

                int totalCols = theseHeaders.Count;
                int totalRows = XLDataTable.Rows.Count + 3 + 1;   // Three for three rows at the top
                // The grid has one triple slot per possible cell. For example, 10 data rows and 30
                // headers give 14 × 30 = 420 slots. Slots that are never filled stay null.
                object[,] inputGrid = new object[totalCols * totalRows, 3];
                                                                               
                string thisName = "";
                int pbsRow = 0;
                int idx = 0;
                int gRow = 0;
                
                // Row 0 is a header row: each triple puts a header title at column k, so later
                // column numbers from GetNdxOfHeader refer to these positions.
                foreach (string thisTitle in theseHeaders)
                {
                    inputGrid[gRow, 0] = idx;
                    inputGrid[gRow, 1] = pbsRow++;
                    inputGrid[gRow, 2] = thisTitle;
                    gRow++;
                }

                idx = 1;
                pbsRow = 1;
                int pbsIndentAdder = 0;
                // Three fixed parent rows, at grid rows 1 to 3 with indents 0, 1 and 2 and PBS
                // rows 1 to 3. Each one takes four triples from SetFixedGridValues.
                gRow = SetFixedGridValues(gRow, ref inputGrid, idx++, pbsIndentAdder++, pbsRow++, "End Item HW", "System Folder");
                gRow = SetFixedGridValues(gRow, ref inputGrid, idx++, pbsIndentAdder++, pbsRow++, "System", "System");
                gRow = SetFixedGridValues(gRow, ref inputGrid, idx++, pbsIndentAdder++, pbsRow++, "Assembly", "Assembly");

                this.FirstPBSRowWithData = idx;

                int dataRows = this.XLDataTable.Rows.Count;

                OriginalWeights = new double[dataRows + 3];
                OriginalMGAs = new double[dataRows + 3];
                int wndx = 3;   // account for the overhead rows

                // The first data row's indent level is the reference for the indents that
                // GetCostObjectInfo computes for every row.
                int pbsRowStart = dataEngine.GetIndentLevel(this.XLDataTable.Rows[0]);
                CostObjectInfo costObjInfo;
                foreach (DataRow thisDataRow in this.XLDataTable.Rows)
                {
                    costObjInfo = dataEngine.GetCostObjectInfo(this.XLDataTable, thisDataRow, Constants.BASELEVELINDENT + 1, pbsRowStart, this.levelDepth, this.lowestLevelCostObjectType, this.parentCostObjectType);

                    // The display name is the WBS number and the unit description joined by a
                    // space; a null cell adds nothing before or after that space.
                    thisName = thisDataRow["WBS NO"]?.ToString() + " " + thisDataRow["UNIT DESC"]?.ToString();

                    string weightText = thisDataRow["UNIT WT (BASIC)"].ToString();
                    double thisCValueDouble;
                    // The return value is ignored here, so whatever GetAsDouble leaves in the out
                    // value is stored as the original weight. The same applies to the MGA percent
                    // below.
                    Utils.GetAsDouble(weightText, out thisCValueDouble);
                    OriginalWeights[wndx] = thisCValueDouble;
                    string mgaText = thisDataRow["UNIT WT (%MGA)"].ToString();
                    double mgaValueDouble;
                    Utils.GetAsDouble(mgaText, out mgaValueDouble);
                    OriginalMGAs[wndx] = mgaValueDouble;
                    wndx++;

                    // Every data row gets its structure cells (indent, PBS row, name, cost object
                    // type), but only Hardware Component rows get the numeric inputs below.
                    gRow = SetFixedGridValues(gRow, ref inputGrid, idx, costObjInfo.Indent, pbsRow++, thisName, costObjInfo.CostObjectType);


                    if (costObjInfo.CostObjectType == "Hardware Component")
                    {
                        gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "Weight of Structure", thisCValueDouble.ToString());

                        string thisCValueString = thisDataRow["NO PER SYS"].ToString();
                        double qtyPerNextHigherLevel;
                        if (Utils.GetAsDouble(thisCValueString, out qtyPerNextHigherLevel))
                        {
                            gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "Quantity Per Next Higher Level", qtyPerNextHigherLevel.ToString());
                        }

                        thisCValueString = thisDataRow["NO PRODUCED E"].ToString();
                        double e_noProduced;
                        Utils.GetAsDouble(thisCValueString, out e_noProduced);
                        thisCValueString = thisDataRow["NO PRODUCED TQ"].ToString();
                        double tq_noProduced;
                        Utils.GetAsDouble(thisCValueString, out tq_noProduced);
                        // Prototypes are the sum of the E and TQ counts and are only written when
                        // positive. For example, 2 + 1 gives 3, while 0 + 0 writes nothing.
                        double noProd = e_noProduced + tq_noProduced;
                        if (noProd > 0)
                        {
                            gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "Number of Additional Prototypes", noProd.ToString());
                        }

                        thisCValueString = thisDataRow["NO PRODUCED PQ"].ToString();
                        double pq_noProduced;
                        Utils.GetAsDouble(thisCValueString, out pq_noProduced);
                        thisCValueString = thisDataRow["NO PRODUCED F"].ToString();
                        double f_noProduced;
                        Utils.GetAsDouble(thisCValueString, out f_noProduced);
                        thisCValueString = thisDataRow["NO PRODUCED S"].ToString();
                        double s_noProduced;
                        Utils.GetAsDouble(thisCValueString, out s_noProduced);
                        thisCValueString = thisDataRow["NO PRODUCED R"].ToString();
                        double r_noProduced;
                        Utils.GetAsDouble(thisCValueString, out r_noProduced);
                        thisCValueString = thisDataRow["NO PER SYS"].ToString();
                        double np_noPer;
                        Utils.GetAsDouble(thisCValueString, out np_noPer);
                        // Production units are PQ + F + S + R minus the quantity per system. For
                        // example, 2 + 3 + 1 + 0 − 1 = 5 is written, while a result of 0 or below
                        // is left out.
                        noProd = pq_noProduced + f_noProduced + s_noProduced + r_noProduced - np_noPer;
                        if (noProd > 0)
                        {
                            gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "Number of Additional Production Units", noProd.ToString());
                        }

                        thisCValueString = thisDataRow["PCT UNIQUE DESIGN"].ToString();
                        if (Utils.GetAsDouble(thisCValueString, out thisCValueDouble))
                        {
                            // The sheet gives a percent of unique design, and design repeat is its
                            // complement. For example, 30 becomes 70 for both structure and
                            // electronics.
                            thisCValueDouble = 100 - thisCValueDouble;
                            gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "Percent of Design Repeat for Structure", thisCValueDouble.ToString());
                            gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "Percent of Design Repeat for Electronics", thisCValueDouble.ToString());
                        }

                        thisCValueString = thisDataRow["PCT NEW DESIGN"].ToString();
                        if (Utils.GetAsDouble(thisCValueString, out thisCValueDouble))
                        {
                            gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "Percent of New Structure", thisCValueDouble.ToString());
                            gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "Percent of New Electronics", thisCValueDouble.ToString());
                        }

                        thisCValueString = thisDataRow["PCT SUBCON 1ST"].ToString();
                        if (Utils.GetAsDouble(thisCValueString, out thisCValueDouble))
                        {
                            gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "Material Index for Production Manufacturing", thisCValueDouble.ToString());
                            gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "Material Index for Development Manufacturing", thisCValueDouble.ToString());
                        }
                    }
                    // idx moves on for every data row, whatever its type, so grid rows stay
                    // one-to-one with table rows.
                    idx++;
                }

                // The whole grid is sent in one call. The project is then taken from the
                // application's project collection, and TPProject stays null if the collection is
                // empty.
                GridOptions thisGridOptions = TPApp.NewGridOptions("CProjectElementInputDataEngine");
                TPApp.CreateDataSet(thisGridOptions, inputGrid);
                TPProject = null;
                if (TPApp.Projects.Count > 0)
                {
                    TPProject = TPApp.Projects[0];
                }
                result = true;
            }
            catch (Exception ex)
            {
                Utils.DisplayCatchMessage(thisMessage, ex.Message);
            }
            return result;
        }

        /// <summary>
        /// Software version of the input stage. Rows whose first column is empty become Assembly
        /// rows, and all other rows become Software Component rows one indent deeper. No weights
        /// are recorded.
        /// </summary>
        bool TransformAndLoadInputsSoftware()
        {
            string thisMessage = "TransformAndLoadInputs Error!";
            bool result = false;

            try
            {
                // Define the headers for the respective Cost Objects
                List<string> theseHeaders = Constants.GetHeadersForInputsSoftware();

                int totalCols = theseHeaders.Count;
                int totalRows = XLDataTable.Rows.Count + 3 + 1;   // Three for three rows at the top
                object[,] inputGrid = new object[totalCols * totalRows, 3];

                string thisName = "";
                int pbsRow = 0;
                int idx = 0;
                int gRow = 0;

                foreach (string thisTitle in theseHeaders)
                {
                    inputGrid[gRow, 0] = idx;
                    inputGrid[gRow, 1] = pbsRow++;
                    inputGrid[gRow, 2] = thisTitle;
                    gRow++;
                }

                idx = 1;
                pbsRow = 1;
                int pbsIndentAdder = 0;
                // Same three fixed parent rows as the hardware stage, but headed "End Item SW", so
                // data again starts at grid row 4.
                gRow = SetFixedGridValues(gRow, ref inputGrid, idx++, pbsIndentAdder++, pbsRow++, "End Item SW", "System Folder");
                gRow = SetFixedGridValues(gRow, ref inputGrid, idx++, pbsIndentAdder++, pbsRow++, "System", "System");
                gRow = SetFixedGridValues(gRow, ref inputGrid, idx++, pbsIndentAdder++, pbsRow++, "Assembly", "Assembly");


                this.FirstPBSRowWithData = idx;

                int dataRows = this.XLDataTable.Rows.Count;
                int pbsRowReal = 3;

                foreach (DataRow thisDataRow in this.XLDataTable.Rows)
                {
                    CostObjectInfo costObjInfo = new CostObjectInfo();

                    thisName = thisDataRow["CSCI DESCRIPTION"].ToString();


                    // An empty first cell marks a grouping row. The software notes and calculator
                    // stages test the same cell, so this test must stay the same in all three
                    // places to keep their rows aligned.
                    if (thisDataRow[0].ToString() == "")
                    {
                        costObjInfo.Indent = Constants.BASELEVELINDENT + 1;
                        costObjInfo.CostObjectType = "Assembly";
                        gRow = SetFixedGridValues(gRow, ref inputGrid, idx, costObjInfo.Indent, pbsRow++, thisName, costObjInfo.CostObjectType);
                        idx++;
                    }
                    else
                    {
                        costObjInfo.Indent = Constants.BASELEVELINDENT + 2;
                        costObjInfo.CostObjectType = "Software Component";

                        pbsRowReal++;
                        gRow = SetFixedGridValues(gRow, ref inputGrid, idx, costObjInfo.Indent, pbsRow++, thisName, costObjInfo.CostObjectType);
                        if (costObjInfo.CostObjectType == "Software Component")
                        {
                            // Contractor WBS Number
                            gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "Contractor WBS Number", thisDataRow["WBS NO"].ToString());
                            // Item ID
                            gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "Item ID", thisDataRow["ITEM ID"].ToString());
                            // Logical SLOC
                            gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "Logical SLOC", thisDataRow["LOGICAL SLOC"].ToString());
                            // New Size
                            if (Utils.GetAsDouble(thisDataRow["UNIQUE SLOC"].ToString(), out double dbl))
                            {
                                gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "New Size", dbl.ToString());
                            }
                            // Auto generated size
                            if (Utils.GetAsDouble(thisDataRow["AUTO GEN SLOC"].ToString(), out dbl))
                            {
                                gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "Auto Generated Size", dbl.ToString());
                            }
                            // Reused Size
                            if (Utils.GetAsDouble(thisDataRow["UN-MODIFIED SLOC"].ToString(), out dbl))
                            {
                                gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "Reused Size", dbl.ToString());
                            }
                            // Adapted Size
                            Utils.GetAsDouble(thisDataRow["MODIFIED SLOC"].ToString(), out dbl);
                            Utils.GetAsDouble(thisDataRow["DELETED SLOC"].ToString(), out double dbl1);
                            // Adapted size is modified plus deleted lines. For example, 1000
                            // modified and 200 deleted give an adapted size of 1200 and a deleted
                            // size of 200; a zero total writes nothing.
                            dbl = dbl + dbl1;
                            if (dbl != 0)
                            {
                                gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "Adapted Size", dbl.ToString());
                            }
                            // Deleted Size
                            if (dbl1 != 0)
                            {
                                gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "Deleted Size", dbl1.ToString());
                            }
                            // Percent of Design Adapted
                            if (Utils.GetAsDouble(thisDataRow["%RD"].ToString(), out dbl))
                            {
                                gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "Percent of Design Adapted", dbl.ToString());
                            }
                            // Percent of Code Adapted
                            if (Utils.GetAsDouble(thisDataRow["%RI"].ToString(), out dbl))
                            {
                                gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "Percent of Code Adapted", dbl.ToString());
                            }
                            // Percernt of Test Adapted
                            if (Utils.GetAsDouble(thisDataRow["%RT"].ToString(), out dbl))
                            {
                                gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "Percent of Test Adapted", dbl.ToString());
                            }
                            // ESLOC
                            gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "ESLOC", thisDataRow["ESLOC"].ToString());
                            // CSCI TEST
                            gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "Months SDR to CSCI Test", thisDataRow["CSCI TEST"].ToString());
                            // SOURCE OF S/W
                            gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "Source of SW", thisDataRow["SOURCE OF S/W"].ToString());
                            // CONTR
                            gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "CONTR", thisDataRow["CONTR"].ToString());
                            // 2ND TIER
                            gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "2nd Tier", thisDataRow["2ND TIER"].ToString());
                            // 2ND TIER CONTR
                            gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "2nd Tier CONTR", thisDataRow["2ND TIER CONTR"].ToString());

                            // 1st Tier
                            if (thisDataRow["1ST TIER"].ToString() != "")
                            {
                                // Development Service Options
                                gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "Development Service Options", "Both");
                                // Percent Development Outsourced
                                if (Utils.GetAsDouble(thisDataRow["1ST TIER"].ToString(), out dbl))
                                {
                                    gRow = SetGridValue(gRow, ref inputGrid, idx, theseHeaders, "Percent Development Outsourced", dbl.ToString());
                                }
                            }
                        }
                        idx++;
                    }
                }

                GridOptions thisGridOptions = TPApp.NewGridOptions("CProjectElementInputDataEngine");
                TPApp.CreateDataSet(thisGridOptions, inputGrid);
                TPProject = null;
                if (TPApp.Projects.Count > 0)
                {
                    TPProject = TPApp.Projects[0];
                }
                result = true;
            }
            catch (Exception ex)
            {
                Utils.DisplayCatchMessage(thisMessage, ex.Message);
            }
            return result;
        }

        /// <summary>
        /// Writes four document properties into row 0 of the project grid. Column k of the grid
        /// matches the k-th name in the ColumnInfo list: Author, Subject, Title, Comments.
        /// </summary>
        bool TransformAndLoadProperties()
        {
            string thisMessage = "TransformAndLoadProperties Error!";
            bool result = false;

            try
            {
                int rIdx = 0;
                int colMax = 1;
                int maxRows = 4;
                object[,] inputGrid = new object[colMax * maxRows, 3];
                string colInfoList = "Author";


                int thisRow = 0;
                inputGrid[thisRow, 0] = 0;
                inputGrid[thisRow, 1] = rIdx++;
                inputGrid[thisRow, 2] = XLTopLevelData.Preparer;
                // The column list grows alongside the grid rows, so each value's column index
                // (rIdx) lines up with the name added for it.
                colInfoList = colInfoList + ";Subject";

                thisRow++;
                inputGrid[thisRow, 0] = 0;
                inputGrid[thisRow, 1] = rIdx++;
                inputGrid[thisRow, 2] = XLTopLevelData.WbsNo;
                colInfoList = colInfoList + ";Title";

                thisRow++;
                inputGrid[thisRow, 0] = 0;
                inputGrid[thisRow, 1] = rIdx++;
                inputGrid[thisRow, 2] = XLTopLevelData.Subsystem;
                colInfoList = colInfoList + ";Comments";

                thisRow++;
                inputGrid[thisRow, 0] = 0;
                inputGrid[thisRow, 1] = rIdx++;
                // Date and version share the Comments property, separated by a CRLF line break.
                inputGrid[thisRow, 2] = XLTopLevelData.DateCell + "\r\n" + XLTopLevelData.VersionCell;

                // Get the View/Options Grids
                GridOptions gridOptions = TPApp.NewGridOptions("CProjectDataEngine");
                gridOptions.SetFeatureValue("ProjectToken", this.TPProject.Id);
                // List of the columns to return from the DataGridView class
                gridOptions.SetFeatureList("ColumnInfo", colInfoList);


                // Force updates
                TPApp.GetDataSet(gridOptions).SetGrid(0, gridOptions, inputGrid);

                result = true;
            }
            catch (Exception ex)
            {
                Utils.DisplayCatchMessage(thisMessage, ex.Message);
            }
            return result;
        }

        /// <summary>
        /// Sets both weight uncertainties of each row with positive weight and MGA to a percent
        /// method, then writes the MGA value as the pessimistic percent. Both grids use columns 0
        /// and 1, following the two-header ColumnInfo list.
        /// </summary>
        bool TransformAndLoadUncertainties()
        {
            string thisMessage = "TransformAndLoadUncertainties Error!";
            bool result = false;
            List<string> theseHeaders =
                new List<string>()
                {
                    Constants.UNC_Header_WtOfStructure,
                    Constants.UNC_Header_WtOfElectronics
                };
            string colInfoList = string.Join(";", theseHeaders);

            try
            {
                GridOptions gridOptions = TPApp.NewGridOptions("CProjectElementInputDataEngine");
                gridOptions.SetFeatureValue("ProjectToken", this.TPProject.Id);
                gridOptions.SetFeatureValue("GridName", "UncertaintyMethod");
                gridOptions.SetFeatureList("ColumnInfo", colInfoList);

                DataType dataSet = TPApp.GetDataSet(gridOptions);
                int totalCols = theseHeaders.Count;
                // The row count comes from the project's own grid, and each rIdx indexes both that
                // grid and OriginalWeights/OriginalMGAs, whose first three entries are the fixed
                // rows.
                int totalRows = dataSet.GetRowCount(0);
                object[,] inputGrid = new object[totalCols * totalRows, 3];

                int gRow = 0;
                for (int rIdx = 0; rIdx < totalRows; rIdx++)
                {
                    if (OriginalWeights[rIdx] > 0 && OriginalMGAs[rIdx] > 0)
                    {
                        inputGrid[gRow, 0] = rIdx;
                        inputGrid[gRow, 1] = 0;
                        inputGrid[gRow, 2] = "Percent";
                        gRow++;
                        inputGrid[gRow, 0] = rIdx;
                        inputGrid[gRow, 1] = 1;
                        inputGrid[gRow, 2] = "Percent";
                        gRow++;
                    }
                }

                // The method grid is written first; the same options object is then switched to
                // the "Pessimistic" grid by changing only GridName.
                dataSet.SetGrid(0, gridOptions, inputGrid);

                gridOptions.SetFeatureValue("GridName", "Pessimistic");
                DataType dataSet1 = TPApp.GetDataSet(gridOptions);

                totalCols = theseHeaders.Count;
                totalRows = dataSet1.GetRowCount(0);
                object[,] grid1 = new object[totalCols * totalRows, 3];

                gRow = 0;
                for (int rIdx = 0; rIdx < totalRows; rIdx++)
                {
                    if (OriginalWeights[rIdx] > 0)
                    {
                        // For example, a row with weight 12 and MGA 15 gets "Percent" in the first
                        // grid and 15 in both columns here. A row with MGA 0 is left out of both
                        // grids.
                        double nom = OriginalMGAs[rIdx];
                        if (nom > 0)
                        {
                            grid1[gRow, 0] = rIdx;
                            grid1[gRow, 1] = 0;
                            grid1[gRow, 2] = nom;
                            gRow++;

                            grid1[gRow, 0] = rIdx;
                            grid1[gRow, 1] = 1;
                            grid1[gRow, 2] = nom;
                            gRow++;
                        }
                    }
                }

                dataSet1.SetGrid(0, gridOptions, grid1);

                result = true;
            }
            catch (Exception ex)
            {
                Utils.DisplayCatchMessage(thisMessage, ex.Message);
            }
            return result;
        }

        /// <summary>
        /// Writes per-row notes into the notes view of the hardware project. Columns are matched by
        /// header name from the local list, which is also sent as ColumnInfo.
        /// </summary>
        bool TransformAndLoadNotes()
        {
            string thisMessage = "TransformAndLoadNotes";
            bool result = false;
            string tmpCellValue = "";

            try
            {
                List<string> theseHeaders =
                new List<string>()
                {
                    "Indent",
                    "Row",
                    "Name",
                    "Cost Object Name",
                    "Cost Object Notes",
                    "Number of Additional Production Units",
                    "Number of Additional Prototypes",
                    "Percent of New Structure",
                    "Percent of New Electronics",
                    "Percent of Design Repeat for Structure",
                    "Percent of Design Repeat for Electronics"
                };
                string colInfoList = string.Join(";", theseHeaders);

                // Get the View/Options Grids
                GridOptions gridOptions = TPApp.NewGridOptions($"CProjectElementNotesViewEngine");
                gridOptions.SetFeatureValue("ProjectToken", this.TPProject.Id);
                // List of the columns to return from the DataGridView class
                gridOptions.SetFeatureList("ColumnInfo", colInfoList);

                DataType dataSet = TPApp.GetDataSet(gridOptions);
                int totalCols = theseHeaders.Count;
                int totalRows = dataSet.GetRowCount(0);
                object[,] inputGrid = new object[totalCols * totalRows, 3];
                // The first table row is written to grid row 3, and every table row advances rIdx
                // by one, whatever is written for it.
                int rIdx = 3;
                int gRow = 0;
                double wt;
                string name;

                foreach (DataRow thisDataRow in this.XLDataTable.Rows)
                {
                    name = thisDataRow["WBS NO"]?.ToString() + " " + thisDataRow["UNIT DESC"]?.ToString();

                    string weightText = thisDataRow["UNIT WT (BASIC)"].ToString();
                    // The parsed weight is not used below, so every table row gets notes, whatever
                    // its weight.
                    Utils.GetAsDouble(weightText, out wt);

                    {
                        string commentsText = thisDataRow["COMMENTS"].ToString().Trim();
                        string supportText = thisDataRow["SUPPORT DEV PRO DIFFICULTY"].ToString().Trim();
                        string supportText1 = thisDataRow["SUPPORT TESTS PERF"].ToString().Trim();
                        // Comments and two support texts are joined with CRLF line breaks. Empty
                        // parts still leave their separators, so the value is never empty and is
                        // always written.
                        tmpCellValue = commentsText + "\r\n" + supportText + "\r\n" + supportText1;
                        gRow = SetGridValue(gRow, ref inputGrid, rIdx, theseHeaders, "Cost Object Notes", tmpCellValue);

                        supportText = thisDataRow["SUPPORT HARDWARE UNITS"].ToString().Trim();
                        // The same support text is written as the note for both production units
                        // and prototypes; the support texts for new design and unique design
                        // follow the same pattern.
                        gRow = SetGridValue(gRow, ref inputGrid, rIdx, theseHeaders, "Number of Additional Production Units", supportText);
                        gRow = SetGridValue(gRow, ref inputGrid, rIdx, theseHeaders, "Number of Additional Prototypes", supportText);

                        supportText = thisDataRow["SUPPORT PCT NEW DESIGN"].ToString().Trim();
                        gRow = SetGridValue(gRow, ref inputGrid, rIdx, theseHeaders, "Percent of New Structure", supportText);
                        gRow = SetGridValue(gRow, ref inputGrid, rIdx, theseHeaders, "Percent of New Electronics", supportText);

                        supportText = thisDataRow["SUPPORT UNIQUE DESIGN"].ToString().Trim();
                        gRow = SetGridValue(gRow, ref inputGrid, rIdx, theseHeaders, "Percent of Design Repeat for Structure", supportText);
                        gRow = SetGridValue(gRow, ref inputGrid, rIdx, theseHeaders, "Percent of Design Repeat for Electronics", supportText);
                    }

                    rIdx++;
                }

                // Force updates
                dataSet.SetGrid(0, gridOptions, inputGrid);

                result = true;
            }
            catch (Exception ex)
            {
                Utils.DisplayCatchMessage(thisMessage, ex.Message);
            }
            return result;
        }

        /// <summary>
        /// Software notes use two grids. Component rows get comments and the outsourced-percent
        /// note in the six-column grid. Grouping rows get preparer and baseline details in the
        /// five-column grid.
        /// </summary>
        bool TransformAndLoadNotesSoftware()
        {
            string thisMessage = "TransformAndLoadNotes";
            bool result = false;
            string tmpCellValue = "";

            try
            {
                List<string> theseHeaders =
                new List<string>()
                {
                    "Indent",
                    "Row",
                    "Name",
                    "Cost Object Name",
                    "Cost Object Notes",
                    "Percent Development Outsourced"
                };
                string colInfoList = string.Join(";", theseHeaders);

                // Get the View/Options Grids
                GridOptions gridOptions = TPApp.NewGridOptions($"CProjectElementNotesViewEngine");
                gridOptions.SetFeatureValue("ProjectToken", this.TPProject.Id);
                // List of the columns to return from the DataGridView class
                gridOptions.SetFeatureList("ColumnInfo", colInfoList);

                DataType dataSet = TPApp.GetDataSet(gridOptions);
                int totalCols = theseHeaders.Count;
                int totalRows = dataSet.GetRowCount(0);
                object[,] inputGrid = new object[totalCols * totalRows, 3];

                // Get the View/Options Grids
                List<string> newTheseHeaders =
                new List<string>()
                {
                    "Indent",
                    "Row",
                    "Name",
                    "Cost Object Name",
                    "Cost Object Notes"
                };
                colInfoList = string.Join(";", newTheseHeaders);
                GridOptions gridOptions1 = TPApp.NewGridOptions($"CProjectElementNotesViewEngine");
                gridOptions1.SetFeatureValue("ProjectToken", this.TPProject.Id);
                // List of the columns to return from the DataGridView class
                gridOptions1.SetFeatureList("ColumnInfo", colInfoList);


                DataType dataSet1 = TPApp.GetDataSet(gridOptions1);
                int totalCols1 = newTheseHeaders.Count;
                int totalRows1 = dataSet1.GetRowCount(0);
                object[,] inputGrid1 = new object[totalCols1 * totalRows1, 3];

                int rIdx = 3;
                int gRow = 0;
                int gRow1 = 0;
                int currentRowCo = 0;
                foreach (DataRow thisDataRow in this.XLDataTable.Rows)
                {
                    string csciDescription = thisDataRow["CSCI DESCRIPTION"].ToString();

                    if (thisDataRow[0].ToString() == "")
                    {
                        // currentRowCo moves forward once per grouping row. This expects one
                        // grouping row per extracted sheet, in the same order as
                        // XLTopLevelDataSoftwareList was filled.
                        string preparer = XLTopLevelDataSoftwareList[currentRowCo].Preparer.Trim();
                        string phone = XLTopLevelDataSoftwareList[currentRowCo].SecurePhone.Trim();
                        string email = XLTopLevelDataSoftwareList[currentRowCo].Email.Trim();
                        string company = XLTopLevelDataSoftwareList[currentRowCo].Company.Trim();
                        string date = XLTopLevelDataSoftwareList[currentRowCo].Date.Trim();
                        string site = XLTopLevelDataSoftwareList[currentRowCo].Site.Trim();
                        string baselines = XLTopLevelDataSoftwareList[currentRowCo].BaseLineA.Trim();
                        string baselinesB = XLTopLevelDataSoftwareList[currentRowCo].BaseLineB.Trim();
                        string baselinesDatesA = XLTopLevelDataSoftwareList[currentRowCo].BaseLineADate.Trim();
                        string baselinesDatesB = XLTopLevelDataSoftwareList[currentRowCo].BaseLineBDate.Trim();

                        // Builds a labelled, multi-line text block that becomes the note of the
                        // grouping row.
                        tmpCellValue = "Preparer: " + preparer + 
                            "\r\nSecure Phone: " + phone + 
                            "\r\nEmail: " + email + 
                            "\r\nCompany: " + company + 
                            "\r\nDate: " + date + 
                            "\r\nSite: " + site + 
                            "\r\nBaseline A: " + baselines + 
                            "\r\nBaseline B: " + baselinesB +
                            "\r\nBasline A Date: " + baselinesDatesA +
                            "\r\nBaseline B Date: " + baselinesDatesB;
                        gRow1 = SetGridValue(gRow1, ref inputGrid1, rIdx, newTheseHeaders, "Cost Object Notes", tmpCellValue);

                        currentRowCo = currentRowCo + 1;

                    }
                    else
                    {
                        {
                            string commentsText = thisDataRow["COMMENTS"].ToString().Trim();
                            tmpCellValue = commentsText;
                            gRow = SetGridValue(gRow, ref inputGrid, rIdx, theseHeaders, "Cost Object Notes", tmpCellValue);

                            string supportText = thisDataRow["1ST TIER CONTR"].ToString().Trim();
                            gRow = SetGridValue(gRow, ref inputGrid, rIdx, theseHeaders, "Percent Development Outsourced", supportText);
                        }
                    }
                    rIdx++;
                }

                // Force updates
                dataSet.SetGrid(0, gridOptions, inputGrid);
                // Both grids are sent only after the loop; an exception in the loop means neither
                // is written.
                dataSet1.SetGrid(0, gridOptions1, inputGrid1);

                result = true;
            }
            catch (Exception ex)
            {
                Utils.DisplayCatchMessage(thisMessage, ex.Message);
            }
            return result;
        }

        /// <summary>
        /// Adds one (row, column, value) triple at gRow and returns the next free slot. The column
        /// is the header's position in headers. An empty or null value writes nothing and returns
        /// gRow unchanged, so callers can pass optional cells freely.
        /// </summary>
        int SetGridValue(int gRow, ref object[,] grid, int rowNdx, List<string> headers, string colName, string value)
        {
            string thisMessage = "SetGridValue Error!";
            // Empty values are skipped before any lookup, which keeps blank Excel cells out of the
            // grid.
            if (string.IsNullOrEmpty(value))
            {
                return gRow;
            }
            try
            {
                int ndx = Constants.GetNdxOfHeader(colName, headers);

                grid[gRow, 0] = rowNdx;
                grid[gRow, 1] = ndx;
                grid[gRow, 2] = value;
                gRow++;
            }
            catch (Exception ex)
            {
                // A failure is shown to the user and does not throw, and gRow is not advanced, so
                // the caller goes on with the next cell.
                Utils.DisplayCatchMessage(thisMessage, ex.Message);
            }
            return gRow;
        }

        /// <summary>
        /// Writes the four structure cells of one row (columns 0 to 3: indent, PBS row, name, cost
        /// object type) and returns gRow advanced by four. If either name is empty it writes
        /// nothing, but callers still advance their own row index.
        /// </summary>
        int SetFixedGridValues(int gRow, ref object[,] grid, int rowNdx, int pbsIndent, int pbsRow, string pbsName, string coTypeName)
        {
            string thisMessage = "SetFixedGridValues Error!";
            if (string.IsNullOrEmpty(pbsName) || string.IsNullOrEmpty(coTypeName))
            {
                return gRow;
            }
            try
            {
                grid[gRow, 0] = rowNdx;
                grid[gRow, 1] = 0;
                grid[gRow, 2] = pbsIndent;
                gRow++;

                grid[gRow, 0] = rowNdx;
                grid[gRow, 1] = 1;
                grid[gRow, 2] = pbsRow;
                gRow++;

                grid[gRow, 0] = rowNdx;
                grid[gRow, 1] = 2;
                grid[gRow, 2] = pbsName;
                gRow++;

                grid[gRow, 0] = rowNdx;
                grid[gRow, 1] = 3;
                grid[gRow, 2] = coTypeName;
                gRow++;
            }
            catch (Exception ex)
            {
                Utils.DisplayCatchMessage(thisMessage, ex.Message);
            }
            return gRow;
        }

        /// <summary>
        /// Two passes. The first fills the equipment calculator inputs for hardware rows that have
        /// a weight and a mapping entry. The second rewrites the new-design percentages in the main
        /// input data set for rows with positive weight.
        /// </summary>
        bool TransformAndLoadCalcInputs()
        {
            string thisMessage = "TransformAndLoadCalcInputs Error!";
            bool result = false;

            List<string> newTheseHeaders =
                new List<string>
                {
                    "Operating Environment",
                    "Function",
                    "Equipment Type",
                    "Total Weight"
                };

            string newColInfoList = string.Join(";", newTheseHeaders);
            object[,] calcInputGrid = null;

            try
            {
                GridOptions gridOptions = TPApp.NewGridOptions("CProjectElementCalculatorInputDataEngine");
                gridOptions.SetFeatureValue("ProjectToken", this.TPProject.Id);
                gridOptions.SetFeatureValue("CostObjectName", "Hardware Component");
                gridOptions.SetFeatureValue("InputName", "Equipment Type");
                gridOptions.SetFeatureValue("CalculatorName", "EquipCalc");
                gridOptions.SetFeatureList("ColumnInfo", newColInfoList);

                DataType dataSet = TPApp.GetDataSet(gridOptions);
                int totalCols = newTheseHeaders.Count;
                int totalRows = dataSet.GetRowCount(0);
                calcInputGrid = new object[totalCols * totalRows, 3];
                // Table row xlRow sits at project row xlRow + 3, matching the offset of
                // OriginalWeights.
                int pbsRow = 3;   // account for the overhead rows 
                int gRow = 0;
                string szWt;

                string wbsNo;

                for (int xlRow = 0; xlRow < XLNumRows; xlRow++)
                {
                    szWt = OriginalWeights[xlRow + 3].ToString();
                    if (OriginalWeights[xlRow + 3] > 0)
                    {
                        // The cached WBS text is adjusted by the data engine into the key format
                        // of eqMap. Rows with no entry get no calculator cells, but pbsRow still
                        // advances so that later rows keep their alignment.
                        wbsNo = dataEngine.GetAdjustedWBSNo(this.unpaddedWBS[xlRow]);
                        if (eqMap.TryGetValue(wbsNo, out EquipTypeParms eqTypeParms))
                        {

                            gRow = SetGridValue(gRow, ref calcInputGrid, pbsRow, newTheseHeaders, "Operating Environment", eqTypeParms.equipOpEnv);
                            gRow = SetGridValue(gRow, ref calcInputGrid, pbsRow, newTheseHeaders, "Function", eqTypeParms.equipFunction);
                            gRow = SetGridValue(gRow, ref calcInputGrid, pbsRow, newTheseHeaders, "Equipment Type", eqTypeParms.equipType);
                            // The weight is written as the text form of the stored original
                            // weight; only weights above zero reach this point.
                            gRow = SetGridValue(gRow, ref calcInputGrid, pbsRow, newTheseHeaders, "Total Weight", szWt);
                        }
                    }
                    pbsRow++;
                }

                dataSet.SetGrid(0, gridOptions, calcInputGrid);

                result = true;
            }
            catch (Exception ex)
            {
                Utils.DisplayCatchMessage(thisMessage, ex.Message);
            }

            // The second pass only runs if the calculator grid was written without error.
            if (!result)
            {
                return false;
            }

            result = false;
            try
            {
                List<string> theseHeaders = Constants.GetHeadersForInputs();

                int totalCols = theseHeaders.Count;
                // Sizes this grid from the element count of the calculator grid, not from this
                // data set's row count.
                int totalRows = calcInputGrid.Length;
                object[,] inputGrid = new object[totalCols * totalRows, 3];
                string colInfoList = string.Join(";", theseHeaders);

                // Get the View/Options Grids
                GridOptions gridOptions = TPApp.NewGridOptions("CProjectElementInputDataEngine");
                gridOptions.SetFeatureValue("ProjectToken", this.TPProject.Id);
                // List of the columns to return from the DataGridView class
                gridOptions.SetFeatureList("ColumnInfo", colInfoList);

                DataType dataSet = TPApp.GetDataSet(gridOptions);
                int pbsRow = 3;
                int gRow = 0;

                double wt1 = 0.0;

                foreach (DataRow thisDataRow in XLDataTable.Rows)
                {
                    string tmpCellValueStr = thisDataRow["UNIT WT (BASIC)"].ToString();
                    // The discard makes explicit that a failed parse is ignored; the row is then
                    // filtered by whatever weight value the out parameter holds.
                    _ = Utils.GetAsDouble(tmpCellValueStr, out wt1);

                    if (wt1 > 0)
                    {
                        if (Utils.GetAsDouble(thisDataRow["PCT NEW DESIGN"].ToString(), out double d1))
                        {
                            gRow = SetGridValue(gRow, ref inputGrid, pbsRow, theseHeaders, "Percent of New Structure", d1.ToString());
                            gRow = SetGridValue(gRow, ref inputGrid, pbsRow, theseHeaders, "Percent of New Electronics", d1.ToString());
                        }
                    }
                    pbsRow++;
                }

                dataSet.SetGrid(0, gridOptions, inputGrid);

                result = true;
            }
            catch (Exception ex)
            {
                Utils.DisplayCatchMessage(thisMessage, ex.Message);
            }
            return result;
        }

        /// <summary>
        /// Sets the language calculator input for each software component row, using only language
        /// names offered by the application's selection grid.
        /// </summary>
        bool TransformAndLoadCalcInputsSoftware()
        {
            string thisMessage = "TransformAndLoadCalcInputs Error!";
            bool result = false;

            List<string> newTheseHeaders =
                new List<string>
                {
                    "Language"
                };

            string newColInfoList = string.Join(";", newTheseHeaders);
            object[,] calcInputGrid = null;

            try
            {
                GridOptions gridOptions = TPApp.NewGridOptions("CProjectElementCalculatorInputDataEngine");
                gridOptions.SetFeatureValue("ProjectToken", this.TPProject.Id);
                gridOptions.SetFeatureValue("CostObjectName", "Software Component");
                gridOptions.SetFeatureValue("InputName", "Language");
                gridOptions.SetFeatureValue("CalculatorName", "Language");
                gridOptions.SetFeatureList("ColumnInfo", newColInfoList);

                DataType dataSet = TPApp.GetDataSet(gridOptions);
                int totalCols = newTheseHeaders.Count;
                int totalRows = dataSet.GetRowCount(0);
                calcInputGrid = new object[totalCols * totalRows, 3];
                int pbsRow = 3;   // account for the overhead rows 
                int gRow = 0;
                string szWt = "";

                GridOptions gridOptions1 = TPApp.NewGridOptions("CSelectionGridViewBuilder");
                TPApp.GetGridOptions(gridOptions1);
                // Reads the application's selection grid as triples. Every cell whose value is
                // "Language" marks a list entry whose name sits four triples later; the loop skips
                // past that name once it is taken.
                object[,] gridNum = (object[,])TPApp.GetDataSet(gridOptions1).GetGrid(0);
                HashSet<string> langSet = new HashSet<string>();

                for (int i = 0; i < gridNum.GetLength(0); i++)
                {
                    if (gridNum[i, 2].ToString() == "Language")
                    {
                        langSet.Add(gridNum[i + 4, 2].ToString());
                        i = i + 4;
                    }
                }

                // Grouping rows (empty first cell) get no language, but pbsRow advances for every
                // table row so that the grid rows stay aligned with the input stage.
                foreach (DataRow thisDataRow in this.XLDataTable.Rows)
                {
                    if (thisDataRow[0].ToString() != "")
                    {
                        szWt = thisDataRow["SOURCE LANGUAGE"].ToString();
                        // An exact match is written as it is. Otherwise each space-separated token
                        // that is a known language is written as its own cell for that row. For
                        // example, "Ada C" with both names known gives two cells.
                        if (!langSet.Contains(szWt))
                        {
                            foreach (string x in szWt.Split(' '))
                            {
                                if (langSet.Contains(x))
                                {
                                    gRow = SetGridValue(gRow, ref calcInputGrid, pbsRow, newTheseHeaders, "Language", x);
                                }
                            }
                        }
                        else
                        {
                            gRow = SetGridValue(gRow, ref calcInputGrid, pbsRow, newTheseHeaders, "Language", szWt);
                        }
                    }

                    pbsRow++;
                }

                dataSet.SetGrid(0, gridOptions, calcInputGrid);

                result = true;
            }
            catch (Exception ex)
            {
                Utils.DisplayCatchMessage(thisMessage, ex.Message);
            }
            return result;
        }
    }
}
