using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.Office.Interop.Excel;
using Newtonsoft.Json.Linq;
using TruePlanningXLDAL;
using TruePlanningXLDomain;
using Mid = TPMidShared.Constants;

namespace TruePlanningXLBrain
{
    /// <summary>
    /// The add-in's model: the TruePlanning project, reached through TPMidApp_16_2, and the
    /// active workbook's sheets. The Cost Objects sheet holds one row per cost object of the
    /// project (row 2 on, in project order): its level, name and cost object type under 014's PBS
    /// sheet headers, then a column per selected input or metric, each named in row 1.
    /// </summary>
    public class Brain : IBrain
    {
        /// <summary>The headers of the Cost Objects sheet that Create needs, before the chosen columns.</summary>
        private static readonly string[] PBSHeaders = { Constants.Level, Constants.CostObjectName, Constants.CostObjectDefName };

        private static readonly Dictionary<string, string> Resources = new Dictionary<string, string>
        {
            { "Err_NoProjectOpen", "No TruePlanning project is open. Open or create a project first." },
            { "Err_ProjectFromOlderVersionUseSaveAs", "The project was made by an older version of TruePlanning. Use Save As to save it." },
            { "Err_SetupCalibrationInPreferences", "Calibration is not set up. Choose the calibration inputs and metric first." },
            { "Err_RequiredInputColumnsNotFound", "The Cost Objects sheet lacks a column for the calibration input or metric." },
            { "Err_Calibration_CalibrationInputNotSelected", "No calibration input is selected." },
            { "Err_Calibration_CalibrationMetricNotSelected", "No calibration metric is selected." },
            { "Err_NotEnoughDataToOpenSheet", "No inputs or metrics are selected, so there is no sheet to show the project on." },
        };

        private readonly Application myExcel;
        private readonly IMsgDispenser myMsg;
        private readonly IFileBridge myFiles;
        private readonly IXmlBridge myXml;
        private readonly ILogManager myLog;
        private readonly string myPrefsPath;
        private readonly TPMidClient myTP = new TPMidClient();

        private Preferences myPrefs = new Preferences();
        private string myTPFileName = "";
        private string myOriginalWorkbook;
        private string myCreateDefaults = ";;";
        private string myAPIMessage = "";
        private bool isAPI, excelDirty, projectDirty;
        private CurrentOperation myOperation = CurrentOperation.NONE;
        private readonly Dictionary<string, object[,]> myDirtyCells = new Dictionary<string, object[,]>();
        private readonly HashSet<string> myCalculatorsToRun = new HashSet<string>();

        public Brain(Application excel, IMsgDispenser msg, IFileBridge files, IXmlBridge xml, ILogManager log, string dataFolder)
        {
            myExcel = excel;
            myMsg = msg;
            myFiles = files;
            myXml = xml;
            myLog = log;
            myPrefsPath = Path.Combine(dataFolder, Constants.preferenceFile);
        }

        #region Messages
        public void SendMsg(string msg)
        {
            if (isAPI) myAPIMessage = msg; else myMsg.SendMsg(msg);
        }

        public void SendStatus(string status) => myMsg.SendStatus(status);
        public void LogMsg(string msg) => myLog.Log(msg);

        public void SendErrMsg(string msg, string detail)
        {
            myLog.Log(detail);
            if (isAPI) myAPIMessage = msg; else myMsg.SendErrMsg(msg, detail);
        }

        public string LRS(string strName) => Resources.TryGetValue(strName, out string s) ? s : strName;

        public void SetIsAPI(bool api)
        {
            if (api && !isAPI) myAPIMessage = "";
            isAPI = api;
        }

        public string GetAPIMessage() => myAPIMessage;
        public void SetCurrentOperation(CurrentOperation op) { myOperation = op; }
        #endregion

        #region Preferences
        public void LoadPreferences()
        {
            string xml = myXml.ReadXml(myPrefsPath);
            myPrefs = new Preferences();
            if (xml != null) myPrefs.LoadFromXml(xml);
        }

        public Preferences GetPreferences() => myPrefs;
        public void UpdatePreferences(Preferences prefs) { myPrefs = prefs; }
        public void SavePreferenceData() => myXml.WriteXml(myPrefsPath, myPrefs.GetPreferencesAsXml());
        public bool AnyInputMetricSelected() => myPrefs.AnyInputMetricsSeledted();

        public void SetProjectDataPreferences(bool projectProperties, bool worksheetSets, bool escalations, bool uncertainty, bool attributes, bool notes)
        {
            myPrefs.ProjectProperties = projectProperties;
            myPrefs.WorksheetSets = worksheetSets;
            myPrefs.Escalations = escalations;
            myPrefs.RiskResults = uncertainty;
            myPrefs.Attributes = attributes;
            myPrefs.Notes = notes;
        }

        public List<string> GetCreateProjectDefaultValues() => myCreateDefaults.Split(';').ToList();
        public void SetCreateProjectDefaultValues(string values) { myCreateDefaults = values; }

        public Tuple<List<string>, List<string>, List<string>> GetCreateProjectInfoLists()
        {
            JObject ret = myTP.Send(Mid.CmdGetGlobalEscalations, "");
            return Tuple.Create(Strings(ret, "Countries"), Strings(ret, "Escalations"), Strings(ret, "Years"));
        }
        #endregion

        #region Project
        public bool IsProjectOpen() => !string.IsNullOrEmpty(myTPFileName);

        public bool TestAndNotifyTPProjectOpen()
        {
            if (IsProjectOpen()) return true;
            SendMsg(LRS("Err_NoProjectOpen"));
            return false;
        }

        public string GetTPFileName() => myTPFileName;
        public void SetTPFileName(string fileName) { myTPFileName = fileName; }
        public bool GetProjectDirty() => projectDirty;

        public bool OpenTruePlanningProject(string projectPath)
        {
            if (string.IsNullOrEmpty(projectPath) || !myFiles.FileExists(projectPath))
            {
                SendMsg("No project file at " + projectPath);
                return false;
            }
            myTP.Send(Mid.CmdOpenProject, projectPath);
            myTPFileName = projectPath;
            projectDirty = false;
            return true;
        }

        public void ApiOpenProjectForModelCenter()
        {
            OpenTruePlanningProject(myTPFileName);
        }

        public void CreateTruePlanningProject(string countryName, string escName, string pppYear, bool isMetricDefault, string fileName)
        {
            // Named first, so a failed creation's file is the one the caller removes.
            myTPFileName = fileName;
            object[,] pbs = GetSheetDataByName(Constants.SheetIdCostObject).Data;
            myTP.Send(Mid.CmdCreateproject, string.Join(";", fileName, countryName, escName, pppYear, isMetricDefault), GridMessage(pbs, 0));
            projectDirty = true;
        }

        /// <summary>
        /// Adds the set of that name of the Escalations sheet to TruePlanning's global escalation
        /// sets, with its country and year of economics; the sheet holds its id in row 1, the
        /// headers Name, Country and Year of Economics in row 2 and a set a row below.
        /// </summary>
        public void AddGlobalEscalationSet(string escName, string fileName)
        {
            object[,] sheet = GetSheetDataByName(Constants.SheetIdEscalations).Data;
            List<string> headers = Enumerable.Range(0, sheet.GetLength(1)).Select(c => Convert.ToString(sheet[1, c])).ToList();
            int row = Enumerable.Range(2, sheet.GetLength(0) - 2).First(r => Convert.ToString(sheet[r, headers.IndexOf("Name")]) == escName);
            myTP.Send(Mid.CmdAddGlobalEsc, string.Join(";", escName, sheet[row, headers.IndexOf("Country")], sheet[row, headers.IndexOf("Year of Economics")]));
        }

        public void RemoveGlobalEscalation(string escName) => myTP.Send(Mid.CmdRemoveGlobalEsc, escName);

        public void SaveTruePlanningProject()
        {
            myTP.Send(Mid.CmdSaveProject, "");
            projectDirty = false;
        }

        /// <summary>
        /// Saves the project under the new name, leaving its own file as it is, and goes on with
        /// the new file; false when no name is given.
        /// </summary>
        public bool SaveAsTruePlanningProject(string fileName)
        {
            if (string.IsNullOrEmpty(fileName)) return false;
            myTP.Send(Mid.CmdSaveAsProject, myTPFileName + ";" + fileName);
            return OpenTruePlanningProject(fileName);
        }

        public void StopTruePlanning(string wbName)
        {
            myTP.Close();
            myTPFileName = "";
            projectDirty = false;
            myOriginalWorkbook = null;
        }

        /// <summary>
        /// Sends the inputs of the Cost Objects sheet and the values of the Temporal Cost Object
        /// sheet to the project, calculates it and fills the sheets from it again (only the
        /// metrics when the preferences say so).
        /// </summary>
        public void CalculateProject(bool fillExcel, bool isCreate, bool updateClones)
        {
            SendStatus("Updating project");
            List<string> inputs = SelectedNames(TPXLConstants.InputTypeInput);
            ExcelData sheet = GetSheetDataByName(Constants.SheetIdCostObject);
            List<string> headers = Headers(sheet);
            JArray grid = new JArray();
            for (int i = 0; i < inputs.Count; i++)
            {
                int col = headers.IndexOf(inputs[i]);
                for (int r = 1; col >= 0 && r < sheet.RowCnt; r++)
                {
                    if (sheet.Data[r, col] != null && Convert.ToString(sheet.Data[r, col]) != "")
                    {
                        grid.Add(new JArray(r - 1, i, JToken.FromObject(sheet.Data[r, col])));
                    }
                }
            }
            if (grid.Count > 0)
            {
                myTP.Send(Mid.CmdUpdateProject, Subset(inputs), new JObject { ["TupleCnt"] = grid.Count, ["Grid"] = grid });
            }
            // A row of the temporal sheet: the cost object's row in the project, its name, a selected temporal input, then a value a year.
            ExcelData temporals = GetSheetDataByName(Constants.SheetIdTemporalCO);
            List<string> selected = myPrefs.selTemporalInputs.Values.Select(t => t.Name).ToList();
            JArray series = new JArray();
            for (int r = 1; r < temporals.RowCnt; r++)
            {
                List<object> years = Enumerable.Range(3, Math.Max(0, temporals.ColCnt - 3)).Select(c => temporals.Data[r, c]).TakeWhile(v => Convert.ToString(v) != "").ToList();
                if (temporals.Data[r, 0] != null && selected.Contains(Convert.ToString(temporals.Data[r, 2])) && years.Count > 0) series.Add(new JArray(temporals.Data[r, 0], temporals.Data[r, 2], new JArray(years)));
            }
            if (series.Count > 0)
            {
                myTP.Send(Mid.CmdUpdateProjectTemporals, myTPFileName, new JObject { ["Grid"] = series });
            }
            SendStatus("Calculating project");
            myTP.Send(Mid.CmdCalculateProject, myTPFileName);
            projectDirty = true;
            FillExcelFromProject(!myPrefs.OnlyUpdateOutputsOnCalculate);
            excelDirty = false;
            SendStatus("Calculation complete");
        }

        /// <summary>
        /// Runs the calculators marked to run (all selected ones when allCalculators) for each cost
        /// object named in column A of their sheets from row 3 on, with the inputs its row gives,
        /// and shows the inputs they set on the Cost Objects sheet; false when there was none to
        /// run.
        /// </summary>
        public bool RunCalculators(bool allCalculators)
        {
            List<string> calcs = allCalculators ? myPrefs.selCalculators.Values.Select(c => c.FullPath).ToList() : myCalculatorsToRun.ToList();
            if (calcs.Count == 0) return false;
            JArray values = new JArray();
            for (int k = 0; k < calcs.Count; k++)
            {
                ExcelData sheet = GetSheetDataByName(calcs[k].Split('.').Last());
                for (int r = 2; r < sheet.RowCnt; r++)
                    for (int c = 0; c < sheet.ColCnt; c++)
                        if (Convert.ToString(sheet.Data[r, 0]) != "" && Convert.ToString(sheet.Data[r, c]) != "")
                            values.Add(new JArray(k, sheet.Data[r, 0], sheet.Data[1, c], JToken.FromObject(sheet.Data[r, c])));
            }
            myTP.Send(Mid.CmdUpdateCalculatorData, myTPFileName + ";" + string.Join(";", calcs), new JObject { ["Grid"] = values });
            myCalculatorsToRun.Clear();
            projectDirty = true;
            FillExcelFromProject(true);
            return true;
        }

        /// <summary>
        /// Checks the calibration preferences against the Cost Objects sheet: an error key, or
        /// which calibration is set up.
        /// </summary>
        public string SheetSetUpForCalibration()
        {
            if (string.IsNullOrEmpty(myPrefs.CalibrationInput_A)) return "Err_Calibration_CalibrationInputNotSelected";
            if (string.IsNullOrEmpty(myPrefs.CalibrationMetric)) return "Err_Calibration_CalibrationMetricNotSelected";
            if (!SheetExistsByID(Constants.SheetIdCostObject)) return "Err_NoCalibrationHeaders";
            ExcelData sheet = GetSheetDataByName(Constants.SheetIdCostObject);
            List<string> headers = Headers(sheet);
            if (!headers.Contains(myPrefs.CalibrationInput_A) || !headers.Contains(myPrefs.CalibrationMetric)
                || (myPrefs.DoubleCalib && !headers.Contains(myPrefs.CalibrationInput_B)))
            {
                return "Err_RequiredInputColumnsNotFound";
            }
            return myPrefs.DoubleCalib ? "DoubleCalibSetupValid" : "BasicCalibSetupValid";
        }

        public void CalibrateBasic(bool worksheetSetsChanged) => Calibrate(false);
        public void CalibrateDouble(bool worksheetSetsChanged) => Calibrate(true);

        private void Calibrate(bool both)
        {
            string data = string.Join(";", myTPFileName, myPrefs.CalibrationCO_A, myPrefs.CalibrationInput_A, myPrefs.CalibrationCO_Metric,
                myPrefs.CalibrationMetric, myPrefs.CalibrationTolerance, myPrefs.CalibrationMaxTries, both ? myPrefs.CalibrationInput_B : "");
            // The targets: the numbers in the sheet's metric column, one a cost object.
            ExcelData sheet = GetSheetDataByName(Constants.SheetIdCostObject);
            int col = Enumerable.Range(0, sheet.ColCnt).First(c => Convert.ToString(sheet.Data[0, c]) == myPrefs.CalibrationMetric);
            JArray targets = new JArray(Enumerable.Range(1, sheet.RowCnt - 1).Where(r => sheet.Data[r, col] is double).Select(r => new JArray(r - 1, 0, sheet.Data[r, col])));
            myTP.Send(Mid.CmdRunCalibrations, data, new JObject { ["TupleCnt"] = targets.Count, ["Grid"] = targets });
            projectDirty = true;
            FillExcelFromProject(true);
        }

        /// <summary>
        /// The calculator input of a cell of a calculator sheet (the calculator's path in B1, its
        /// inputs named in row 2): calculator, input, the cell's value, the input's lookup list's
        /// name (empty when it has none), its description, the entries shown and the values they
        /// give.
        /// </summary>
        public Tuple<string, string, string, string, string, List<string>, List<string>> GetCalculatorInputValues(string sheetName, int row, int col)
        {
            ExcelData sheet = GetSheetDataByName(sheetName);
            bool inGrid = sheet.RowCnt > 1 && col <= sheet.ColCnt;
            string path = inGrid ? Convert.ToString(sheet.Data[0, 1]) : "", input = inGrid ? Convert.ToString(sheet.Data[1, col - 1]) : "";
            List<object[]> rows = Rows(myTP.Send(Mid.CmdGetCalcInputDefinitionData, path)).Where(r => Convert.ToString(r[0]) == input).ToList();
            return Tuple.Create(path.Split('.').Last(), input, Convert.ToString(inGrid && row <= sheet.RowCnt ? sheet.Data[row - 1, col - 1] : null),
                Convert.ToString(rows.Select(r => r[2]).FirstOrDefault()), Convert.ToString(rows.Select(r => r[1]).FirstOrDefault()),
                rows.Where(r => r[3] != null).Select(r => Convert.ToString(r[3])).ToList(), rows.Where(r => r[4] != null).Select(r => Convert.ToString(r[4], System.Globalization.CultureInfo.InvariantCulture)).ToList());
        }
        #endregion

        #region Workbook
        public bool GetExcelDirty() => excelDirty;
        public void SetExcelDirty(bool dirty) { excelDirty = dirty; }
        public string GetOriginalWorkBookName() => myOriginalWorkbook;
        public void SetOriginalWorkbookName(string wbName) { myOriginalWorkbook = wbName; }

        /// <summary>Keeps the last values written to a cell of a calculator or notes sheet.</summary>
        public void SetDirtyDictionary(string sheetName, int row, int col, object[,] values)
        {
            myDirtyCells[sheetName + "!" + row + "," + col] = values;
        }

        /// <summary>The calculator of a changed calculator sheet runs on the next Run Calculators.</summary>
        public void SetCalculatorRunYes(int row, int col, string sheetName, object[,] values)
        {
            myCalculatorsToRun.Add(sheetName);
        }

        /// <summary>A Cost Objects sheet whose first row holds the headers Create needs: level, name and cost object type.</summary>
        public bool ValidPBSSheetExists()
        {
            if (!SheetExistsByID(Constants.SheetIdCostObject)) return false;
            return PBSHeaders.All(Headers(GetSheetDataByName(Constants.SheetIdCostObject)).Contains);
        }

        public bool SheetExistsByID(string sheetId) => GetListOfSheets().Contains(sheetId);

        /// <summary>The used cells of the sheet from A1, 0-based; empty when there is no such sheet.</summary>
        public ExcelData GetSheetDataByName(string sheetName)
        {
            ExcelData ret = new ExcelData();
            Worksheet sheet = FindSheet(sheetName);
            if (sheet == null) return ret;
            Range used = sheet.UsedRange;
            int rows = used.Row + used.Rows.Count - 1, cols = used.Column + used.Columns.Count - 1;
            ret.SetDataSize(rows, cols);
            object value = sheet.get_Range(sheet.Cells[1, 1], sheet.Cells[rows, cols]).Value2;
            if (value is Array block)
            {
                for (int r = 0; r < rows; r++)
                    for (int c = 0; c < cols; c++)
                        ret.Data[r, c] = block.GetValue(r + 1, c + 1);
            }
            else
            {
                ret.Data[0, 0] = value;
            }
            return ret;
        }

        public List<string> GetListOfSheets()
        {
            List<string> names = new List<string>();
            if (myExcel.ActiveWorkbook == null) return names;
            foreach (Worksheet ws in myExcel.ActiveWorkbook.Worksheets) names.Add(ws.Name);
            return names;
        }

        public string GetCurrentSheet() => myExcel.ActiveWorkbook == null ? "" : (string)myExcel.ActiveSheet.Name;
        public void SelectSheetByName(string sheetName) => FindSheet(sheetName)?.Activate();
        public void SelectSheetById(string sheetId) => SelectSheetByName(sheetId);

        public void UpdateCellOnSheet(string sheetName, int row, int col, string value)
        {
            FindSheet(sheetName).Cells[row, col].Value2 = value;
        }

        /// <summary>A Cost Objects sheet headed by Level, Name, Cost Object Type and the selected inputs and metrics.</summary>
        public void CreateCOSheets() => WriteCostObjectHeaders(SelectedNames(null));

        /// <summary>As CreateCOSheets with every input of the project before the selected metrics.</summary>
        public void CreateCOSheetAllInputs()
        {
            List<string> all = GetCatalog(TPXLConstants.InputTypeInput);
            WriteCostObjectHeaders(all.Concat(SelectedNames(TPXLConstants.InputTypeMetric)).ToList());
        }

        /// <summary>
        /// The Temporal Cost Object sheet, when temporal inputs are selected: a row a cost object
        /// and selected temporal input of the project (its row in the project, its name, the
        /// input), then its values, a column a year.
        /// </summary>
        public void CreateTemporalSheets()
        {
            if (myPrefs.selTemporalInputs.Count == 0) return;
            WriteGrid(Constants.SheetIdTemporalCO, myTP.Send(Mid.CmdGetProjectTemporals, Subset(myPrefs.selTemporalInputs.Values.Select(t => t.Name).ToList())));
        }

        /// <summary>
        /// One sheet a selected calculator, named after it, with Calculator and its path in row 1
        /// and Name and its inputs in row 2.
        /// </summary>
        public void CreateCalculatorSheets()
        {
            foreach (CalculatorSelection calc in myPrefs.selCalculators.Values)
            {
                WriteHeaders(calc.Name, new List<string> { Constants.SheetIdCalculator, calc.FullPath });
                List<string> inputs = new[] { Constants.CostObjectName }.Concat(Rows(myTP.Send(Mid.CmdGetCalcInputDefinitionData, calc.FullPath)).Select(r => Convert.ToString(r[0])).Distinct()).ToList();
                Worksheet sheet = FindSheet(calc.Name);
                for (int c = 0; c < inputs.Count; c++) sheet.Cells[2, c + 1].Value2 = inputs[c];
            }
        }

        /// <summary>
        /// Writes the names and the selected inputs (when updateInputs, with the temporal sheet
        /// when there is one) and metrics of each cost object.
        /// </summary>
        public void FillExcelFromProject(bool updateInputs)
        {
            List<string> inputs = SelectedNames(TPXLConstants.InputTypeInput);
            FillCostObjects(n => updateInputs || !inputs.Contains(n));
            if (updateInputs && IsProjectOpen() && SheetExistsByID(Constants.SheetIdTemporalCO)) CreateTemporalSheets();
        }

        /// <summary>
        /// Writes the level, name and type of the cost objects (TruePlanning's Indent, Name and
        /// Cost Object Name) under the sheet's headers of them, and their values of the selected
        /// columns that fill takes.
        /// </summary>
        private void FillCostObjects(Func<string, bool> fill)
        {
            Worksheet sheet = FindSheet(Constants.SheetIdCostObject);
            if (sheet == null || !IsProjectOpen()) return;
            List<string> headers = Headers(GetSheetDataByName(Constants.SheetIdCostObject));
            JObject names = myTP.Send(Mid.CmdGetAttributeData, myTPFileName);
            List<string> attributeColumns = Strings(names, "Headers");
            string[] from = { "Indent", "Name", "Cost Object Name" };
            foreach (JToken t in names["Grid"])
            {
                int i = Array.IndexOf(from, attributeColumns[(int)t[1]]);
                if (i >= 0 && headers.Contains(PBSHeaders[i])) sheet.Cells[(int)t[0] + 2, headers.IndexOf(PBSHeaders[i]) + 1].Value2 = (string)t[2];
            }
            FillColumns(sheet, headers, SelectedNames(TPXLConstants.InputTypeInput).Where(headers.Contains).Where(fill).ToList(), Mid.CmdGetInputSubset);
            FillColumns(sheet, headers, SelectedNames(TPXLConstants.InputTypeMetric).Where(headers.Contains).Where(fill).ToList(), Mid.CmdGetMetricSubset);
            // The Monte Carlo optimizer's columns: a run of the project's uncertainty.
            List<string> mc = SelectedNames(Constants.SheetIdMCOptimizerData).Where(headers.Contains).Where(fill).ToList();
            if (mc.Count == 0) return;
            JObject results = myTP.Send(Mid.CmdGetMCOptimizerData, myTPFileName);
            List<string> columns = Strings(results, "Headers");
            foreach (JToken t in results["Grid"].Where(t => mc.Contains(columns[(int)t[1]])))
            {
                sheet.Cells[(int)t[0] + 2, headers.IndexOf(columns[(int)t[1]]) + 1].Value2 = t[2].ToObject<object>();
            }
        }

        /// <summary>
        /// Adds Level, Name, Cost Object Type and the selected inputs and metrics that the Cost
        /// Objects sheet (made headed by the first three when there is none) lacks right of its
        /// columns, keeping its data, and fills them from the open project.
        /// </summary>
        public void FillExcelFromPreferences()
        {
            if (myExcel.ActiveWorkbook == null) return;
            if (FindSheet(Constants.SheetIdCostObject) == null) WriteCostObjectHeaders(new List<string>());
            List<string> added = AddColumns(FindSheet(Constants.SheetIdCostObject), Headers(GetSheetDataByName(Constants.SheetIdCostObject)), PBSHeaders.Concat(SelectedNames(null)));
            FillCostObjects(added.Contains);
        }

        public void FillPBSSheet() => FillExcelFromProject(false);

        /// <summary>Every metric of the project on the Cost Objects sheet: in its column, or in a new one right of the sheet's columns.</summary>
        public void FindingsFullLoad()
        {
            Worksheet sheet = FindSheet(Constants.SheetIdCostObject);
            List<string> headers = Headers(GetSheetDataByName(Constants.SheetIdCostObject));
            List<string> metrics = Strings(myTP.Send(Mid.CmdGetAllMetricHeaders, myTPFileName), "Headers");
            AddColumns(sheet, headers, metrics.Except(IdentityColumns));
            foreach (JToken t in myTP.Send(Mid.CmdGetMetricData, myTPFileName)["Grid"].Where(t => !IdentityColumns.Contains(metrics[(int)t[1]])))
            {
                sheet.Cells[(int)t[0] + 2, headers.IndexOf(metrics[(int)t[1]]) + 1].Value2 = t[2].ToObject<object>();
            }
        }

        public void InputDiff() => WriteGrid(Constants.InputDiffSheetName, myTP.Send(Mid.CmdGetInputDiffData, myTPFileName));
        public void GetPivotData() => WriteGrid(Constants.SheetIdPivotTable, myTP.Send(Mid.CmdGetPivotData, myTPFileName));

        /// <summary>The indexes of the selected inputs and metrics that the MC optimizer added.</summary>
        public List<int> FindMCOptimizerColumnsInInpMetData() =>
            myPrefs.selectedImpMet.Values.Select((s, i) => new { s, i }).Where(x => x.s.Type == Constants.SheetIdMCOptimizerData).Select(x => x.i).ToList();

        /// <summary>The input and metric columns followed by the MC optimizer's (its view's columns, which need no project).</summary>
        public List<List<string>> AddMCOptimizerColumnstoInpMetData(List<List<string>> inpMetData)
        {
            List<string> names = Strings(myTP.Send(Mid.CmdGetMCOptimizerData, ""), "Headers");
            return inpMetData.Concat(names.Select(n => new List<string> { n, Constants.SheetIdMCOptimizerData, n })).ToList();
        }

        public void GetDetailedMCResults(int row) =>
            WriteGrid(Constants.SheetIdMCOptimizerData, myTP.Send(Mid.CmdGetMCOptimizerData, myTPFileName + ";" + (row - 2)));

        public List<string> GetCatalog(string type)
        {
            if (type == TPXLConstants.InputTypeTemporal)
            {
                // The catalog's inputs that hold values over time, as the three-part paths the preferences keep.
                return Rows(myTP.Send(Mid.CmdGetCOInputDefinitionData, "")).Where(r => true.Equals(r[2]))
                    .Select(r => string.Join(Constants.Delimiter, TPXLConstants.InputTypeTemporal, TPXLConstants.InputTypeInput, r[1])).Distinct().ToList();
            }
            string command = type == TPXLConstants.InputTypeMetric ? Mid.CmdGetAllMetricHeaders
                : type == TPXLConstants.CalculatorType ? Mid.CmdGetCalcDefData : Mid.CmdGetAllInputHeaders;
            return Strings(myTP.Send(command, myTPFileName), "Headers").Except(IdentityColumns).ToList();
        }

        /// <summary>The columns that start TruePlanning's input and metric views: they name the cost object, they aren't inputs or metrics.</summary>
        private static readonly string[] IdentityColumns = { "Indent", "Row", "Name", "Cost Object Name", "WorksheetSetName" };

        /// <summary>The favourite report for the cost object of that row of the Cost Objects sheet: its headers, then its rows.</summary>
        public object[,] GetReport(string favoriteName, int row)
        {
            JObject answer = myTP.Send(Mid.CmdGetReportData, string.Join(";", myTPFileName, favoriteName, row - 2));
            List<string> headers = Strings(answer, "Headers");
            object[,] ret = new object[((int?)answer["RowCnt"] ?? 0) + 1, headers.Count];
            for (int c = 0; c < headers.Count; c++) ret[0, c] = headers[c];
            foreach (JToken t in answer["Grid"] ?? new JArray())
            {
                ret[(int)t[0] + 1, (int)t[1]] = t[2].ToObject<object>();
            }
            return ret;
        }
        #endregion

        #region Helpers
        private Worksheet FindSheet(string name)
        {
            if (myExcel.ActiveWorkbook == null) return null;
            foreach (Worksheet ws in myExcel.ActiveWorkbook.Worksheets)
            {
                if (ws.Name == name) return ws;
            }
            return null;
        }

        /// <summary>The names of the selected inputs and metrics of that type (all when null), in their order.</summary>
        private List<string> SelectedNames(string type) =>
            myPrefs.selectedImpMet.Values.Where(s => type == null || s.Type == type).Select(s => s.Name).ToList();

        private string Subset(List<string> names) => myTPFileName + ";" + string.Join(";", names);

        private void WriteCostObjectHeaders(List<string> names)
        {
            WriteHeaders(Constants.SheetIdCostObject, PBSHeaders.Concat(names).ToList());
        }

        /// <summary>Empties the sheet (made when missing) and writes the headers into row 1.</summary>
        private void WriteHeaders(string sheetName, List<string> headers)
        {
            Worksheet sheet = FindSheet(sheetName);
            if (sheet == null)
            {
                sheet = (Worksheet)myExcel.ActiveWorkbook.Worksheets.Add();
                sheet.Name = sheetName;
            }
            sheet.Cells.ClearContents();
            for (int c = 0; c < headers.Count; c++)
            {
                sheet.Cells[1, c + 1].Value2 = headers[c];
            }
        }

        /// <summary>Writes the names that the headers lack right of the last header, adding them to the headers; the names written.</summary>
        private static List<string> AddColumns(Worksheet sheet, List<string> headers, IEnumerable<string> names)
        {
            List<string> added = names.Where(n => !headers.Contains(n)).Distinct().ToList();
            int last = headers.FindLastIndex(h => h != "");
            headers.RemoveRange(last + 1, headers.Count - last - 1);
            foreach (string name in added)
            {
                headers.Add(name);
                sheet.Cells[1, headers.Count].Value2 = name;
            }
            return added;
        }

        private static List<string> Headers(ExcelData sheet) => Enumerable.Range(0, sheet.ColCnt).Select(c => Convert.ToString(sheet.Data[0, c])).ToList();

        private void FillColumns(Worksheet sheet, List<string> headers, List<string> names, string command)
        {
            if (names.Count == 0) return;
            foreach (JToken t in myTP.Send(command, Subset(names))["Grid"])
            {
                sheet.Cells[(int)t[0] + 2, headers.IndexOf(names[(int)t[1]]) + 1].Value2 = t[2].ToObject<object>();
            }
        }

        /// <summary>A sheet (emptied first) holding an answer's headers in row 1 and its grid below.</summary>
        private void WriteGrid(string sheetName, JObject answer)
        {
            WriteHeaders(sheetName, Strings(answer, "Headers"));
            Worksheet sheet = FindSheet(sheetName);
            foreach (JToken t in answer["Grid"] ?? new JArray())
            {
                sheet.Cells[(int)t[0] + 2, (int)t[1] + 1].Value2 = t[2].ToObject<object>();
            }
        }

        private static JObject GridMessage(object[,] grid, int firstRow)
        {
            JArray tuples = new JArray();
            for (int r = firstRow; r < grid.GetLength(0); r++)
                for (int c = 0; c < grid.GetLength(1); c++)
                    if (grid[r, c] != null) tuples.Add(new JArray(r, c, JToken.FromObject(grid[r, c])));
            return new JObject { ["RowCnt"] = grid.GetLength(0), ["TupleCnt"] = tuples.Count, ["Grid"] = tuples };
        }

        /// <summary>The rows of a grid answer, a cell an entry (null where the grid has none).</summary>
        private static List<object[]> Rows(JObject answer)
        {
            List<object[]> rows = Enumerable.Range(0, (int)answer["RowCnt"]).Select(r => new object[answer["Headers"].Count()]).ToList();
            foreach (JToken t in answer["Grid"]) rows[(int)t[0]][(int)t[1]] = t[2].ToObject<object>();
            return rows;
        }

        private static List<string> Strings(JObject msg, string name) =>
            msg[name] == null ? new List<string>() : msg[name].Values<string>().ToList();
        #endregion
    }
}
