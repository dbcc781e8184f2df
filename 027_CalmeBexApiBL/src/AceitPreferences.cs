/*
 * Keeps a per-user list of cost objects, each holding named activities that hold resources with an
 * abbreviation (used as the unique id) and a formula, and moves that list between an XML file,
 * object grids and Excel workbooks. The constructor loads the XML file into myCODefList, which
 * every public method then reads or changes: AddWorksheetCOsToData adds missing entries from sheet
 * data with generated ids and formulas, UpdateDataFromGUI writes edited ids and formulas back, and
 * SavePreferences rewrites the file. GetUniqueIdDataAsGrid and GetListOfDuplicateUniqueIds turn
 * the list into a five-column grid or a text report, and AllUniqueIdsFound checks sheet rows
 * against it. The file's folder comes from a HKEY_CURRENT_USER registry value under the current
 * key from TPBridgeFactory, so loading and saving hit the same file only while that key is
 * unchanged. The two workbook helpers drive Excel through COM interop and close the workbook and
 * quit Excel in finally blocks.
 */
namespace CalmeBexApiBL
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.IO;
    using System.Text;
    using System.Diagnostics;

    using Excel = Microsoft.Office.Interop.Excel;
    using TPDomain;
    using Microsoft.Office.Interop.Excel;
    using LanviNia;
    using System.Xml.Linq;
    using Microsoft.Win32;

    public class AceitPreferences
    {
        /// <summary>
        /// The preferences file lives at &lt;AppDataPath&gt;\&lt;current
        /// key&gt;\prefDirName\prefFileName; GetPrefFilePath builds the folder part.
        /// </summary>
        private const string prefDirName = "TrueConverter";
        private const string prefFileName = "AceitUniqueIdList.xml";

        /// <summary>
        /// The value named AppDataSupKey is read under CUHive + PRICERegKey + current key; regNoVal
        /// is the sentinel returned when the key or the value is absent.
        /// </summary>
        private const string PRICERegKey = "PRICE Systems\\";
        private const string AppDataSupKey = "AppDataPath";
        private const string regNoVal = "NoVal";
        private const string CUHive = "HKEY_CURRENT_USER\\SOFTWARE\\";

        /// <summary>
        /// XML layout: a root Tag_StartTag holding Tag_CO elements, each with Tag_Act children,
        /// each with Tag_Res children carrying Tag_Abrev and Tag_Formula child elements; every CO,
        /// Act and Res has a Name attribute.
        /// </summary>
        private const string Tag_StartTag = "Aceit_Unique_Ids";
        private const string Tag_CO = "CO";
        private const string Tag_Act = "Act";
        private const string Tag_Res = "Res";
        private const string Tag_Abrev = "Abrev";
        private const string Tag_Formula = "Formula";
        private const string Attr_Name = "Name";

        /// <summary>
        /// Header texts for row 0 of the grid built by GetUniqueIdDataAsGrid, in column order.
        /// </summary>
        private const string COHeader = "Cost Object Definition Name";
        private const string ActHeader = "Activity Definition Name";
        private const string ResHeader = "Resource Definition Name";
        private const string UniqueIdHeader = "Unique Id";
        private const string FormulaHeader = "Formula";

        /// <summary>
        /// Name given to the sheet PushCurrentValuesToExcel writes and the sheet GetCODataFromExcel
        /// looks for.
        /// </summary>
        private const string WSName = "Unique Ids";

        /// <summary>
        /// Filled by SetExcelPath; LaunchExcelForInboundData reads it right after setting it.
        /// </summary>
        private string ExcelPath;

        /// <summary>
        /// In-memory state that every public method reads or edits; not null after the constructor,
        /// and entries are matched by CODefName.
        /// </summary>
        private List<TPCostObjectLeaf> myCODefList;

        /// <summary>
        /// GetStoredPreferences returns null when no file exists, so a first run starts from an
        /// empty list rather than null.
        /// </summary>
        public AceitPreferences()
        {
            this.myCODefList = this.GetStoredPreferences();

            if (this.myCODefList == null)
                this.myCODefList = new List<TPCostObjectLeaf>();
        }

        /// <summary>
        /// Passed for the optional COM arguments of Workbook.Close.
        /// </summary>
        private object missing = Type.Missing;

        /// <summary>
        /// Returns true only if every checked row of data already has a stored resource with
        /// abbreviation and formula data, and returns false at once when nothing is stored, even if
        /// no row would need checking. Columns 1, 2 and 3 are read as CO, activity and resource
        /// over rows 1 to rowCnt-1; colCnt is not read.
        /// </summary>
        public bool AllUniqueIdsFound(object[,] data, int rowCnt, int colCnt)
        {
            bool ok = true;

            if (this.myCODefList.Count() == 0)
                return false;

            Int32 coIndx = 1;
            Int32 actIndx = 2;
            Int32 resIndx = 3;

            List<int> outboundColIndexes = new List<int>() { actIndx, resIndx };

            // Rows with an empty CO cell are skipped, and rows whose activity or resource cell is
            // empty are not checked, so neither can make the result false.
            for (int indx = 1; indx < rowCnt; indx++)
            {
                if (data[indx, coIndx] == null || string.IsNullOrEmpty(data[indx, coIndx].ToString()))
                    continue;

                string coName = data[indx, coIndx].ToString();

                if (this.ArrayHasValsInCols(data, indx, outboundColIndexes))
                {
                    string actName = data[indx, actIndx].ToString();
                    string resName = data[indx, resIndx].ToString();

                    // A match needs the same CODefName and ResouceHasAbrevAndFormulaData true for
                    // this activity and resource; the first row without a match ends the scan.
                    var query = this.myCODefList.Where(z => z.CODefName == coName && z.ResouceHasAbrevAndFormulaData(actName, resName));

                    if (!query.Any())
                    {
                        ok = false;
                        break;
                    }
                }
            }

            return ok;
        }

        /// <summary>
        /// Loads the XML file into a new list, or returns null when the file does not exist. CO
        /// elements are found at any depth via Descendants, while Act and Res are taken only as
        /// direct children. A CO, Act or Res without a Name attribute, or a Res without an Abrev or
        /// Formula child, throws a NullReferenceException, and malformed XML throws from
        /// XDocument.Load.
        /// </summary>
        public List<TPCostObjectLeaf> GetStoredPreferences()
        {
            // With no registry value this path is empty, so the file name is looked up relative to
            // the current directory.
            string prefPath = this.GetPrefFilePath();

            prefPath = Path.Combine(prefPath, AceitPreferences.prefFileName);
            List<TPCostObjectLeaf> coList;
            if (!File.Exists(prefPath))
            {
                coList = null;
            }
            else
            {
                coList = new List<TPCostObjectLeaf>();
                XDocument xdoc = XDocument.Load(prefPath);
                var coNames = from item in xdoc.Descendants(Tag_CO)
                              select item;

                foreach (XElement coName in coNames)
                {
                    TPCostObjectListElement currCOName = new TPCostObjectListElement();
                    currCOName.CODefName = coName.Attribute(Attr_Name).Value;

                    // The CO is added to the list before its activities are read; its activity
                    // list is attached only after all its Act elements are built.
                    TPCostObjectLeaf currCO = new TPCostObjectLeaf(currCOName, null);
                    coList.Add(currCO);

                    var actNames = from actItem in coName.Elements(Tag_Act)
                                   select actItem;

                    List<TPActivity> actList = new List<TPActivity>();
                    foreach (XElement actName in actNames)
                    {
                        string aName = actName.Attribute(Attr_Name).Value;
                        TPActivity currAct = new TPActivity();
                        currAct.Name = aName;

                        actList.Add(currAct);

                        var resList = from resItem in actName.Elements(Tag_Res)
                                      select resItem;

                        foreach (XElement resName in resList)
                        {
                            string resAbrev = resName.Element(Tag_Abrev).Value;
                            string resFormula = resName.Element(Tag_Formula).Value;

                            TPResource currRes = new TPResource();

                            currRes.Name = resName.Attribute(Attr_Name).Value;
                            currRes.Abrev = resAbrev;
                            currRes.Formula = resFormula;

                            // Resources go straight into the activity's myRes list rather than
                            // through AddResource.
                            currAct.myRes.Add(currRes);
                        }
                    }

                    currCO.AddActivityList(actList);
                }
            }
            return coList;
        }

        /// <summary>
        /// Serialises myCODefList into the same element layout GetStoredPreferences reads and
        /// replaces the file. GetActsWithResources yields, per activity, its name plus (name,
        /// abbreviation, formula) tuples, which become the Res Name attribute and its Abrev and
        /// Formula children. An empty list still writes a file holding just the root element.
        /// </summary>
        public void SavePreferences()
        {
            var coList = this.myCODefList;
            XDocument doc = new XDocument(new XDeclaration("1.0", "UTF-8", "yes"));
            XElement root = new XElement(Tag_StartTag);
            doc.Add(root);

            foreach (TPCostObjectLeaf currCO in coList)
            {
                XElement coXML = new XElement(Tag_CO);
                coXML.SetAttributeValue(Attr_Name, currCO.CODefName);

                List<Tuple<string, List<Tuple<string, string, string >>>> coData = currCO.GetActsWithResources();
                foreach (Tuple<string, List<Tuple<string, string, string>>> currAct in coData)
                {
                    XElement actXML = new XElement(Tag_Act);
                    actXML.SetAttributeValue(Attr_Name, currAct.Item1);


                    foreach (Tuple<string, string, string> currResData in currAct.Item2)
                    {
                        XElement resXML = new XElement(Tag_Res);
                        resXML.SetAttributeValue(Attr_Name, currResData.Item1);

                        XElement resAbrevXML = new XElement(Tag_Abrev);
                        resAbrevXML.SetValue(currResData.Item2);
                        resXML.Add(resAbrevXML);

                        XElement resFormulaXML = new XElement(Tag_Formula);
                        resFormulaXML.SetValue(currResData.Item3);
                        resXML.Add(resFormulaXML);

                        actXML.Add(resXML);
                    }
                    coXML.Add(actXML);
                }
                root.Add(coXML);
            }

            string prefPath = this.GetPrefFilePath();
            // With an empty path from GetPrefFilePath, the file is written to the current directory.
            if (!string.IsNullOrEmpty(prefPath) && !Directory.Exists(prefPath))
                Directory.CreateDirectory(prefPath);

            prefPath = Path.Combine(prefPath, AceitPreferences.prefFileName);
            // false means overwrite: an existing file is replaced, not appended to.
            using (StreamWriter w = new StreamWriter(prefPath, false))
            {
                w.Write(doc.ToString());
                w.Flush();
                w.Close();
            }
        }

        /// <summary>
        /// Copies edited abbreviations and formulas from a 0-based five-column grid (CO, activity,
        /// resource, id, formula), the layout GetUniqueIdDataAsGrid produces, onto entries already
        /// in myCODefList. Rows 0 to rowCnt-1 are read; a row missing any of the five values, or
        /// naming a CO, activity or resource that is not stored, changes nothing. Only memory is
        /// changed; SavePreferences must run afterwards to persist the edits.
        /// </summary>
        public void UpdateDataFromGUI(Object[,] data, int rowCnt)
        {
            Int32 coIndx = 0;
            Int32 actIndx = 1;
            Int32 resIndx = 2;
            Int32 abrevIndx = 3;
            Int32 formulaIndx = 4;

            List<int> outboundColIndexes = new List<int>() { actIndx, resIndx, abrevIndx, formulaIndx };

            for (int indx = 0; indx < rowCnt; indx++)
            {
                if (data[indx, coIndx] == null || string.IsNullOrEmpty(data[indx, coIndx].ToString()))
                    continue;

                string coName = data[indx, coIndx].ToString();

                if (this.ArrayHasValsInCols(data, indx, outboundColIndexes))
                {
                    string actName = data[indx, actIndx].ToString();
                    string resName = data[indx, resIndx].ToString();
                    string abrev = data[indx, abrevIndx].ToString();
                    string formula = data[indx, formulaIndx].ToString();

                    // When several stored COs share the name and all contain the activity and
                    // resource, only the first is updated.
                    var query =
                        this.myCODefList.Where(
                            z =>
                            z.CODefName == coName && z.GetTPActivityByName(actName) != null
                            && z.GetTPActivityByName(actName).GetResourceByName(resName) != null);

                    if (query.Any())
                    {
                        TPCostObjectLeaf currCO = query.First();
                        currCO.GetTPActivityByName(actName).GetResourceByName(resName).Abrev = abrev;
                        currCO.GetTPActivityByName(actName).GetResourceByName(resName).Formula = formula;
                    }
                }
            }
        }

        public List<TPCostObjectLeaf> GetCOListFromGridData(Object[,] data, int rowCnt)
        {
            return null;
        }

        /// <summary>
        /// Adds to myCODefList each CO, activity and resource named in a 1-based sheet array
        /// (columns 1 to 3) that is not yet stored with abbreviation and formula data. Rows 1 to
        /// rowCnt-1 are scanned and colCnt is not read. Nothing is written to disk here.
        /// </summary>
        public void AddWorksheetCOsToData(Object[,] data, int rowCnt, int colCnt)
        {
            Int32 coIndx = 1;
            Int32 actIndx = 2;
            Int32 resIndx = 3;
            Int32 lFringeCell = 8;
            List<int> outboundColIndexes = new List<int>() { actIndx, resIndx };

            TPCostObjectLeaf currCO = null;
            TPActivity currAct = null;
            TPResource currRes = null;

            for (int indx = 1; indx < rowCnt; indx++)
            {
                if (data[indx, coIndx] == null || string.IsNullOrEmpty(data[indx, coIndx].ToString()))
                    continue;
                string coName = data[indx, coIndx].ToString();
                if (this.ArrayHasValsInCols(data, indx, outboundColIndexes))
                {
                    string actName = data[indx, actIndx].ToString();
                    string resName = data[indx, resIndx].ToString();


                    // A resource that exists but lacks abbreviation or formula data fails this
                    // test, goes on below, and is then found by GetResourceByName, so it is left
                    // as it is.
                    var query = this.myCODefList.Where(z => z.CODefName == coName && z.ResouceHasAbrevAndFormulaData(actName, resName));
                    if (query.Any())
                        continue; //We already have this CO/Act/Resource

                    // Reuses the first stored CO with this name or creates one, so later rows for
                    // the same CO add to it.
                    query = this.myCODefList.Where(z => z.CODefName == coName);
                    if (!query.Any())
                    {
                        TPCostObjectListElement newCOName = new TPCostObjectListElement();
                        newCOName.CODefName = coName;

                        currCO = new TPCostObjectLeaf(newCOName, null);
                        this.myCODefList.Add(currCO);
                    }
                    else
                    {
                        currCO = query.First();
                    }

                    // See if we have the activity
                    currAct = currCO.GetTPActivityByName(actName);
                    if (currAct == null)
                    {
                        currAct = new TPActivity();
                        currAct.Name = actName;
                        currCO.AddActivity(currAct);
                    }

                    // Now see if we have the resource
                    currRes = currAct.GetResourceByName(resName);
                    if (currRes == null)
                    {
                        // Example: CO "Ship A", activity "Build", resource "Labor Hrs" give the id
                        // "ShipABuildLaborHrs", which is stored as the abbreviation and embedded
                        // in the formula.
                        string uniqueID = this.GetUniqueId(coName, actName, resName);
                        string formula = string.Empty;
                        // A non-null cell in column 8 selects GetFormulaForId, a null one
                        // GetNonLaborFormulaForId; only null is tested, so an empty string still
                        // selects the first.
                        if (data[indx, lFringeCell] != null) //L Fringe% exists
                            formula = this.GetFormulaForId(uniqueID);
                        else
                            formula = this.GetNonLaborFormulaForId(uniqueID);

                        currRes = new TPResource();
                        
                        currRes.Name = resName;
                        currRes.Abrev = uniqueID;
                        currRes.Formula = formula;

                        currAct.AddResource(currRes);
                    }
                }
            }
        }

        /// <summary>
        /// Flattens myCODefList into a 0-based grid with headers in row 0 and returns the array,
        /// its row count and 5. The array is sized from FullChildCount, so each CO's GetDataAsGrid
        /// must return no more rows than that count and no more than five columns, or the copy goes
        /// out of range. Example: two COs with FullChildCount 3 and 2 give a 6 by 5 array.
        /// </summary>
        public Tuple<object[,], int, int> GetUniqueIdDataAsGrid()
        {
            int rows = this.myCODefList.Sum(z => z.FullChildCount());

            rows++;  //for headers

            int colCnt = 5;

            object[,] dataOut = new object[rows, colCnt];
            dataOut[0, 0] = COHeader;
            dataOut[0, 1] = ActHeader;
            dataOut[0, 2] = ResHeader;
            dataOut[0, 3] = UniqueIdHeader;
            dataOut[0, 4] = FormulaHeader;

            int currRow = 1;
            foreach (TPCostObjectLeaf currCO in this.myCODefList)
            {
                Tuple<object[,], int, int> currCOData = currCO.GetDataAsGrid();
                // Rows are appended in list order, so the grid follows the order of myCODefList.
                for (int indx1 = 0; indx1 < currCOData.Item2; indx1++)
                {
                    for (int indx2 = 0; indx2 < currCOData.Item3; indx2++)
                    {
                        dataOut[currRow, indx2] = currCOData.Item1[indx1, indx2];
                    }
                    currRow++;
                }
            }

            var outVal = new Tuple<object[,], int, int>(dataOut, rows, colCnt);
            return outVal;
        }

        /// <summary>
        /// Builds a text report of abbreviations shared by more than one resource across all COs,
        /// or an empty string when none repeats. HashSet.Add returns false for a value already
        /// seen, so an id that occurs n times is added n-1 times to duplicateIds. For each entry,
        /// every CO is asked through GetInfoForDupliateUniqueId for the
        /// CO-&gt;activity-&gt;resource triples carrying that id.
        /// </summary>
        public string GetListOfDuplicateUniqueIds()
        {
            HashSet<string> seenValues = new HashSet<string>();
            List<string> duplicateIds = new List<string>();
            foreach (TPCostObjectLeaf currCO in this.myCODefList)
            {
                List<string> uniqueIdsForCO = currCO.GetUniqueIds();
                foreach (string currID in uniqueIdsForCO)
                    if (!seenValues.Add(currID))
                    {
                        duplicateIds.Add(currID);
                    }
            }

            StringBuilder sb = new StringBuilder();
            foreach (string currID in duplicateIds)
            {
                sb.Append(currID + " is duplicated on the following rows: \n");
                foreach (TPCostObjectLeaf currCO in this.myCODefList)
                {
                    List<Tuple<string, string, string>> coInfo = currCO.GetInfoForDupliateUniqueId(currID);

                    foreach (Tuple<string, string, string> currInfo in coInfo)
                    {
                        sb.Append(currInfo.Item1 + "->" + currInfo.Item2 + "->" + currInfo.Item3 + "\n");
                    }
                }
                sb.Append("\n***********************\n");
            }


            string uniqueIdOut = string.Empty;
            if (sb.Length > 0)
                uniqueIdOut = sb.ToString();

            return uniqueIdOut;
        }

        /// <summary>
        /// Builds &lt;AppDataPath&gt;\&lt;current key&gt;\prefDirName from the AppDataPath registry
        /// value under the current key, or returns an empty string when that value is missing.
        /// Loading and saving both use it, and only SavePreferences creates the directory.
        /// </summary>
        private string GetPrefFilePath()
        {
            string regKey = TPBridgeFactory.GetCurrentRegKey();
            string filePath = string.Empty;
            string regKeyName = PRICERegKey + regKey;
            string libPath = this.GetRegValueCU(regKeyName, AceitPreferences.AppDataSupKey);

            if (libPath != AceitPreferences.regNoVal)
            {
                filePath = libPath;
                filePath = Path.Combine(filePath, regKey);
                filePath = Path.Combine(filePath, AceitPreferences.prefDirName);
            }

            return filePath;
        }

        /// <summary>
        /// Registry.GetValue returns null when the key does not exist and the given default when
        /// the key exists but the value does not; both cases come back as regNoVal, and any other
        /// value via ToString.
        /// </summary>
        private string GetRegValueCU(string keyName, string keyId)
        {
            var fullName = CUHive + keyName;
            var val = Registry.GetValue(fullName, keyId, AceitPreferences.regNoVal);

            return val == null ? AceitPreferences.regNoVal : val.ToString();
        }

        /// <summary>
        /// Saves the workbook as .xlsx (xlOpenXMLWorkbook) under fileName, leaving the access mode
        /// unchanged.
        /// </summary>
        private void SaveExcelFile(string fileName, Excel.Workbook wb)
        {
            wb.SaveAs(fileName, Excel.XlFileFormat.xlOpenXMLWorkbook, Type.Missing, Type.Missing, false, false,
                           Excel.XlSaveAsAccessMode.xlNoChange, Type.Missing, Type.Missing, Type.Missing, Type.Missing,
                        Type.Missing);
        }

        /// <summary>
        /// Writes every CO, activity and resource entry of coData as one five-column row (CO,
        /// activity, resource, abbreviation, formula) into a new workbook, saves it as .xlsx in the
        /// temp folder and returns that path. The first pass only counts rows so the array can be
        /// sized once; the second fills it in the same order.
        /// </summary>
        private string PushCurrentValuesToExcel(List<TPCostObjectLeaf> coData)
        {
            //Order is CO, Act, Resource,  abrev, formula
            //Count entries
            int entryCnt = 0;
            foreach (TPCostObjectLeaf currCO in coData)
            {
                List<Tuple<string, List<Tuple<string,string,string>>>> coVals = currCO.GetActsWithResources();
                foreach (Tuple<string, List<Tuple<string,string,string>>> currAct in coVals)
                {
                    foreach (Tuple<string, string,string> currRes in currAct.Item2)
                    {
                        entryCnt++;
                    }
                }
            }

            object[,] vals = new object[entryCnt, 5];

            int indx = 0;
            foreach (TPCostObjectLeaf currCO in coData)
            {
                var coName = currCO.CODefName;
                List<Tuple<string, List<Tuple<string, string,string>>>> coVals = currCO.GetActsWithResources();
                foreach (Tuple<string, List<Tuple<string,string,string>>> currAct in coVals)
                {
                    var actName = currAct.Item1;
                    foreach (Tuple<string,string,string> currRes in currAct.Item2)
                    {
                        vals[indx, 0] = coName;
                        vals[indx, 1] = actName;
                        vals[indx, 2] = currRes.Item1;
                        vals[indx, 3] = currRes.Item2;
                        vals[indx, 4] = currRes.Item3;
                        indx++;
                    }
                }
            }

            // get the temp file name that we can use

            string returnFileName = string.Empty;
            int cnt = 0;
            //Get a unique name for the temp file
            while (string.IsNullOrEmpty(returnFileName))
            {
                // GetTempFileName creates a uniquely named file; only its base name is kept, given
                // .xlsx in the same folder. After eleven names that already exist as .xlsx files,
                // the loop gives up with an exception.
                string tempFileName = Path.GetTempFileName();
                string fileName = Path.GetFileNameWithoutExtension(tempFileName);
                tempFileName = Path.GetDirectoryName(tempFileName);
                fileName += ".xlsx";
                fileName = Path.Combine(tempFileName, fileName);
                if (!File.Exists(fileName))
                    returnFileName = fileName;
                else
                    cnt++;

                if (cnt > 10)
                    throw new Exception("Unable to create temp Excel file, please contact Fabrikam Support");
            }
            // connection and creation of Excel file
            Application excelApp = new Application();
            Workbook theWB = null;
            try
            {
                theWB = excelApp.Workbooks.Add(XlWBATemplate.xlWBATWorksheet);
                Excel.Worksheet ws = (Worksheet) theWB.Worksheets[1];
                ws.Name = WSName;

                // The range A1 to column E of row entryCnt matches the array exactly, so one
                // Value2 assignment writes all cells.
                Excel.Range start = ws.Cells[1, 1];
                Excel.Range end = ws.Cells[entryCnt, 5];
                var exWSRange = ws.Range[start, end];
                exWSRange.Value2 = vals;
                this.SaveExcelFile(returnFileName, theWB);
            }
            finally
            {
                // Closed without saving because SaveAs already wrote the file; Quit runs even when
                // creating or saving throws.
                if (theWB != null)
                    theWB.Close(false, missing, missing);
                excelApp.Quit();
            }

            return returnFileName;
        }

        /// <summary>
        /// Reads the sheet named WSName back into a CO list, treating rows in order as a hierarchy:
        /// a row with a CO name starts a new CO, a row with only an activity name adds an activity
        /// to the current CO, and a row with resource, abbreviation and formula in columns 3 to 5
        /// adds a resource to the most recent activity. The first non-empty row must name a CO,
        /// since an activity row before it has no activity list to join.
        /// </summary>
        private List<TPCostObjectLeaf> GetCODataFromExcel(string fileName)
        {
            if (!File.Exists(fileName))
                throw new Exception(fileName + " was not found, cannot load saved Unique Ids");

            Application excelApp = new Application();
            Workbook theWB = null;
            try
            {
            // Opened read-only, so the workbook on disk is not changed.
            theWB = excelApp.Workbooks.Open(fileName, false, true,
                missing, missing, missing, missing, missing, missing, true, missing, missing, missing, missing, missing);

            Worksheet ws = null;
            // If several sheets share the name, the last one found is used.
            foreach (Worksheet currWS in theWB.Worksheets)
            {
                if (currWS.Name == AceitPreferences.WSName)
                    ws = currWS;
            }

            if (ws == null)
                throw new Exception("A worksheet named: " + AceitPreferences.WSName + " not found in the Excel file with the saved preferences.");

            int lastRow  = 0;
            int lastCol = 0;

            // Find returns null on an empty sheet, so reading Row or Column throws; that is
            // replaced by an exception with a readable message.
            try
            {
               lastRow = this.GetLastRowBetter(ws);
               lastCol = this.GetLastColBetter(ws);
            }
            catch
            {
                throw new Exception("Worksheet where unique Ids shoudl have been saved was empty");
            }

            Int32 coIndx = 1;
            Int32 actIndx = 2;
            Int32 resIndx = 3;
            Int32 abrevIndx = 4;
            Int32 formulaIndx = 5;

            List<int> outboundColIndexes = new List<int>() { resIndx, abrevIndx, formulaIndx };

            //Read data to object[,]
            Object[,] excelData = ws.Range[ws.Cells[1, 1], ws.Cells[lastRow, lastCol]].Value2 as Object[,];
            List<TPCostObjectLeaf> coOut = new List<TPCostObjectLeaf>();
            List<TPActivity> ActList = null;

            TPCostObjectLeaf currCO = null;
            TPCostObjectListElement currCOName = null;
            TPActivity currAct = null;

            for (int indx = 1; indx <= lastRow; indx++)
            {
                if (excelData[indx, coIndx] != null && !string.IsNullOrEmpty(excelData[indx, coIndx].ToString()))
                {
                    string coName = excelData[indx, coIndx].ToString();
                    // Starting a new CO first flushes the previous one, with its activities, into
                    // coOut.
                    if (currCO != null)
                    {
                        if (ActList != null)
                            currCO.AddActivityList(ActList);
                        coOut.Add(currCO);
                    }
                    currCOName = new TPCostObjectListElement();
                    currCOName.CODefName = coName;
                    currCO = new TPCostObjectLeaf(currCOName, null);
                    ActList = new List<TPActivity>();
                }
                else if (excelData[indx, actIndx] != null && !string.IsNullOrEmpty(excelData[indx, actIndx].ToString()))
                {
                    string actName = excelData[indx, actIndx].ToString();
                    currAct = new TPActivity();
                    currAct.Name = actName;
                    ActList.Add(currAct);
                }
                else
                {
                    if (this.ArrayHasValsInCols(excelData, indx, outboundColIndexes))
                    {
                        var abrevFormTuple = this.GetValsFromArray(excelData, indx, outboundColIndexes);

                        var currRes = new TPResource();  
                        currRes.Name = abrevFormTuple.Item1;
                        currRes.Abrev = abrevFormTuple.Item2;
                        currRes.Formula = abrevFormTuple.Item3;

                        // Resource rows that come before any activity row are dropped.
                        if (currAct != null)
                            currAct.myRes.Add(currRes);
                    }
                }
            }
            //Process Last Entries
            if (currCO != null)
            {
                // The last CO has no following CO row to flush it, so it is added here.
                if (ActList != null)
                    currCO.AddActivityList(ActList);
                coOut.Add(currCO);
            }

            return coOut;
            }
            finally
            {
                if (theWB != null)
                    theWB.Close(false, missing, missing);
                excelApp.Quit();
            }
        }

        /// <summary>
        /// Opens fileName in a new Excel process and blocks the calling thread until that process
        /// exits.
        /// </summary>
        private void LaunchExcelForInboundData(string fileName)
        {
            this.SetExcelPath();

            var h = Process.Start(this.ExcelPath, fileName);
            h.WaitForExit();
        }

        /// <summary>
        /// Finds the Excel executable by starting Excel through COM from its ProgID, reading its
        /// Path property and appending Excel.exe, then quitting that instance. Throws when the
        /// ProgID is not registered.
        /// </summary>
        private void SetExcelPath()
        {
            Type objExcel = Type.GetTypeFromProgID("Excel.Application");
            if (objExcel == null)
                throw new Exception("Excel not installed, TrueExplorer requires Excel to run. Please install Excel before using TrueExplorer.");

            dynamic excelApp;

            excelApp = Activator.CreateInstance(objExcel);
            excelApp.Visible = false;

            this.ExcelPath = excelApp.Path + @"\Excel.exe";

            // Close Excel If Opened Application For Getting Excel Path
            excelApp.Quit();
        }

        /// <summary>
        /// Searching "*" backwards from A1 by rows wraps round to the last cell holding a value or
        /// formula, which gives the last used row.
        /// </summary>
        private int GetLastRowBetter(Worksheet ws)
        {
            Excel.Range start = ws.Cells[1, 1];

            int retRow = ws.Cells.Find(
                "*",
                start,
                XlFindLookIn.xlFormulas,
                XlLookAt.xlPart,
                XlSearchOrder.xlByRows,
                XlSearchDirection.xlPrevious,
                false,
                Type.Missing,
                Type.Missing).Row;

            return retRow;
        }

        /// <summary>
        /// The same search by columns gives the last used column; the row and column can come from
        /// different cells.
        /// </summary>
        private int GetLastColBetter(Worksheet ws)
        {
            Excel.Range start = ws.Cells[1, 1];

            int retCol = ws.Cells.Find(
                "*",
                start,
                XlFindLookIn.xlFormulas,
                XlLookAt.xlPart,
                XlSearchOrder.xlByColumns,
                XlSearchDirection.xlPrevious,
                false,
                Type.Missing,
                Type.Missing).Column;

            return retCol;
        }

        /// <summary>
        /// True only when each listed column of the row holds a value whose text is non-empty; an
        /// empty column list gives true.
        /// </summary>
        private bool ArrayHasValsInCols(Object[,] vals, int row, List<Int32> cols)
        {
            bool ok = true;

            foreach (int col in cols)
            {
                if (vals[row, col] == null || string.IsNullOrEmpty(vals[row,col].ToString()))
                    ok = false;
            }

            return ok;
        }

        /// <summary>
        /// Reads the first three indexes of cols as strings; callers check them with
        /// ArrayHasValsInCols first, since a null cell would throw here.
        /// </summary>
        private Tuple<string, string, string> GetValsFromArray(Object[,] vals, int row, List<Int32> cols)
        {
            var returnVal = new Tuple<string, string, string>(vals[row, cols[0]].ToString(),
                vals[row, cols[1]].ToString(), vals[row, cols[2]].ToString());

            return returnVal;
        }

        /// <summary>
        /// Same row hierarchy as GetCODataFromExcel, but over an in-memory 1-based array, reading
        /// rows 1 to rowCnt-1.
        /// </summary>
        private List<TPCostObjectLeaf> GetTPCOListFromExcelGrid(Object[,] values, int rowCnt)
        {
            Int32 coIndx = 1;
            Int32 actIndx = 2;
            Int32 resIndx = 3;
            Int32 abrevIndx = 4;
            Int32 formulaIndx = 5;

            List<int> outboundColIndexes = new List<int>() { resIndx, abrevIndx, formulaIndx };
            List<TPCostObjectLeaf> coOut = new List<TPCostObjectLeaf>();
            List<TPActivity> ActList = null; 

            TPCostObjectLeaf currCO = null;
            TPActivity currAct = null;

            for (int indx = 1; indx < rowCnt; indx++)
            {

                if (values[indx, coIndx] != null && !String.IsNullOrEmpty(values[indx, coIndx].ToString()))
                {
                    string coName = values[indx, coIndx].ToString();
                    if (currCO != null)
                    {
                        if (ActList != null)
                            currCO.AddActivityList(ActList);
                        
                        coOut.Add(currCO);
                    }
                    TPCostObjectListElement currCOName = new TPCostObjectListElement();
                    currCOName.CODefName = coName;
                    currCO = new TPCostObjectLeaf(currCOName, null);
                    ActList = new List<TPActivity>();
                    
                    continue;
                }
                else if(values[indx, actIndx] != null && !String.IsNullOrEmpty(values[indx, actIndx].ToString()))
                {
                    string actName = values[indx, actIndx].ToString();
                    currAct = new TPActivity();
                    currAct.Name = actName;
                    ActList.Add(currAct);
                }
                else
                {
                    if (this.ArrayHasValsInCols(values, indx, outboundColIndexes))
                    {
                        var abrevFormTuple = this.GetValsFromArray(values, indx, outboundColIndexes);

                        var currRes = new TPResource();
                        currRes.Name = abrevFormTuple.Item1;
                        currRes.Abrev = abrevFormTuple.Item2;
                        currRes.Formula = abrevFormTuple.Item3;

                        if (currAct != null)
                            currAct.myRes.Add(currRes);
                    }
                }
            }

            //Process Last Entries
            if (currCO != null)
            {
                if (ActList != null)
                    currCO.AddActivityList(ActList);
                coOut.Add(currCO);
            }

            return coOut;
        }

        /// <summary>
        /// Joins the three names and removes ordinary spaces only. Different triples can give the
        /// same id, e.g. "A B"+"C"+"D" and "AB"+"C"+"D" both give "ABCD", which
        /// GetListOfDuplicateUniqueIds then reports.
        /// </summary>
        private string GetUniqueId(string coName, string actName, string resName)
        {
            string uid = coName + actName + resName;
            uid = uid.Replace(" ", "");
            return uid;
        }

        /// <summary>
        /// Returns fixed formula text with id inserted four times and the other tokens copied as
        /// written; for id "X1" the text begins "((FYFACT * ( X1 * (1 + LFringe%))".
        /// </summary>
        private string GetFormulaForId(string id)
        {
            var formula = @"((FYFACT * ( " + id + " * (1 + LFringe%)) * (1 + LOvhd% + BOSC% + IT%) ) * (1 + G&A)) + " +
                          @"(FYFACT * (" + id + " * (1 + LFringe%)) * FCCOML%) * (1 + Fee%) + " +
                           @"(FYFACT * (" + id + " * (1 + LFringe%)) * FCCOMMfg%) + " +
                          @"(FYFACT * (" + id + " * (1 + LFringe%)) * (1 + LOvhd%) * (FCCOMG&A%))";

            return formula;
        }

        /// <summary>
        /// Same approach as GetFormulaForId, with id inserted twice.
        /// </summary>
        private string GetNonLaborFormulaForId(string id)
        {
            var formula = @"(FYFACT * (" + id + " * (1 + MOvhd%)) * (1 + G&A)) * (1 + Fee%) + " +
                          @"(FYFACT * (" + id + " * (1 + MOvhd%)) * FCCOMM%)";

            return formula;
        }
    }

}
