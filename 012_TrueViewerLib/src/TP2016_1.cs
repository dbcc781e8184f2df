using System;
using System.IO;
using System.Threading;
using System.Text;
using System.Collections.Generic;
using System.Linq;
using TrueViewerDomain;
#region USING_statements

using TruePlanningApi_16_1;

#endregion

using Newtonsoft.Json;
using LicenseManager;
using System.Data.SQLite;

namespace TrueViewerLib
{
    /// <summary>
    /// All commands share one set of TP fields, so one project is open at a time. A call naming a
    /// different file closes the current project first.
    /// </summary>
    public class TP2016_1 : ITPBridge
    {
        #region ITPBridged_methods
        
        private static CPLicenseManager m_licenseManager = null;

        private Application tpApp = null;
        private Session tpSes = null;
        private Project tpProj = null;
        
        private DataSet tpInpDS = null;
        private DataSet tpMetDS = null;
        private DataSet tpAttrDS = null;
        
        private bool ProjectOpen = false;

        /// <summary>
        /// projName holds the full path as it was passed in; GetProjectFromFile compares it to
        /// decide whether to reopen. SaveProject uses projFileName and projPath.
        /// </summary>
        private string projFileName;
        private string projPath;
        private string projName;

        public TP2016_1()
        {
            ProjectOpen = false;
        }
        
        // Method called only when there is no TP "working" directory.  Basically when the
        // person has never launched TP from the supposed installation location
        public void ConfigureEnvironment()
        {
            // The instance is discarded; constructing it is the only effect, and the tpApp field
            // is left unchanged.
            TruePlanningApi_16_1.Application tpApp = new TruePlanningApi_16_1.Application();

        }

        public bool IsLicensed()
        {
            bool licensed = true;

            try
            {
                // Licensed unless building the manager throws or it reports an error message. The
                // manager sits in a static field shared by every bridge instance and is replaced
                // on each call.
                m_licenseManager = new CPLicenseManager(CPLicenseManager.FRAMEWORK_ENTITY_TYPE_TRUEEXPLORER_M, 1033u);

                // create the manager object...
                if (!String.IsNullOrEmpty(m_licenseManager.GetErrorMessage()))
                {
                    licensed = false;
                }
            }
            catch (Exception e)
            {
                licensed = false;
            }

            return licensed;
        }

        //
        // Method takes a list of projects and produces a single Findings file, from
        // the information in each TP Project. The file is modeled after the TrueExplorer
        // export - Findings to Excel capability
        public TrueViewerDomain.ExcelData GenerateFindingsFile(List<DirFileElement> projects)
        {
            ExcelData eData = new ExcelData();
            
            try
            {

                // Cost object row contents are applied to all row elements.  Example:  
                //   if row 0 and row 2 are in Cost Object "B-2", then their values will
                //   be written to the metric result set for Cost Object "B2" as well.
                List<string> coRows = new List<string>();

                foreach (var projectFile in projects)
                {
                    string tpProjFile = Path.Combine(projectFile.Path, projectFile.FileName);
                    tpProjFile = tpProjFile + projectFile.Extension;

                    // File is opened with Project Input and Metric grids, we
                    // can get the contents of each grid independent of the other.
                    ExcelData data = GetInputDataToExcel(tpProjFile, null);
                    // Input data is null only for an empty path or when the engine yields no grid.
                    // Either way the whole findings run fails.
                    if (data == null)
                        throw new Exception("TP2016_1.GenerateFindingsFile: InputData not found");

                    data.Data[0, 0] = "Level";
                    data.Data[0, 2] = "Name";
                    data.Data[0, 3] = "Definition Name";
                    data.Data[0, 4] = "Start Date (Date;;Input)";

                    // The header writes above overwrite labels set by GetInputDataToExcel. With no
                    // target headers, column 3 was dropped there and its cell labelled "Cost
                    // Object Name"; it now reads "Definition Name". Column 4 is labelled as a
                    // start date whatever header the engine gave it.
                    ExcelData metData = GetMetricDataToExcel(tpProjFile, null);
                    if (data != null)
                        data.AppendEData(metData, 4);


                    ExcelData attData = GetAttributeDataToExcel(tpProjFile, null);
                    if (data != null)
                        data.AppendEData(attData, 4);


                    // Pruning runs only when some rows are selected and row 0 is not one of them.
                    // A selection that includes row 0 keeps the whole project.
                    if (
                        (projectFile.rowsToHighlight != null) &&
                        (projectFile.rowsToHighlight.Count() > 0) &&
                        !projectFile.rowsToHighlight.Contains 
                    (0)
                    )
                    {
                        // selected rows are idented at the same level as cost object level unless
                        // further indented; so if data is a surface item in one scenario, we want to 
                        // capture all the siblings in and below Level 1 for to fully represent the data
                        // in the Scenario
                        List<int> rowsToKeep = new List<int>();
                        // Row 0 is the header row and is always kept.
                        rowsToKeep.Add(0);
                        foreach (int selectedRow in projectFile.rowsToHighlight)
                        {
                            // rowsToHighlight counts data rows from 0, while row 0 of data is the
                            // header, hence the +1.
                            int rowInd = selectedRow + 1;
                            int endRowInd = GetNextParentOrSibling(data, rowInd);
                            for (int i = rowInd; i < endRowInd; i++)
                            {
                                // Subtrees of overlapping selections add each row only once.
                                if (!rowsToKeep.Contains(i))
                                    rowsToKeep.Add(i);
                            }                                
                        }

                        data.PruneRows(rowsToKeep);
                    }

                    // Close only after all three grids are read. Each Get*ToExcel call reopens the
                    // file only when the open path differs, so the three reads share one open,
                    // calculated project. Closing also drops the Application, so the next file
                    // starts with a fresh one.
                    CloseProject();

                    if (data != null)
                    {
                        // place the combined data onto the bottom of the findings grid
                        eData.MergeTwoGrids(data);
                    }
                }

                // Brackets must be stripped before the header typing below. A bracketed value
                // parses as neither a number nor a date, so it would keep its column typed as
                // Text.
                UpdateTemporalValuesWithBrackets(ref eData);

                // Typing runs once on the merged grid, so a column is retyped only when its values
                // from every project parse.
                UpdateFindingsHeadersForNumericalCols(ref eData);

            }
            catch (Exception e)
            {
                // Closing before the rethrow keeps a failed file from staying open for the next
                // command.
                CloseProject();
                throw;
            }

            return eData;
        }

        //
        //  Method takes a target headers array and list of projects, then produces a 
        // single Findings file from the information in each of the Projects.
        //
        public TrueViewerDomain.ExcelData GenerateFindingsFileFromTemplate(
            List<string> providedHeaders, List<DirFileElement> projects
        )
        {
            ExcelData eData = new ExcelData();
            
            try
            {

                // Cost object row contents are applied to all row elements.  Example:  
                //   if row 0 and row 2 are in Cost Object "B-2", then their values will
                //   be written to the metric result set for Cost Object "B2" as well.
                List<string> coRows = new List<string>();

                // The header lists are built once from the template and applied to every project,
                // so each project's grid asks for the same columns.
                string targetInputHeaders = GetInputNamesFromTFHeaders(providedHeaders);
                string targetMetricHeaders = GetMetriNamesFromTFHeaders(providedHeaders);
                string targetAttributeHeaders = GetAttributeNamesFromTFHeaders(providedHeaders);

                foreach (var projectFile in projects)
                {
                    string tpProjFile = Path.Combine(projectFile.Path, projectFile.FileName);
                    tpProjFile = tpProjFile + projectFile.Extension;

                    // File is opened with Project Input and Metric grids, we
                    // can get the contents of each grid independent of the other.
                    ExcelData data = GetInputDataToExcel(tpProjFile, targetInputHeaders);
                    if (data == null)
                        throw new Exception("TP2016_1.GenerateFindingsFile: InputData not found");


                    // Metric and attribute grids are read only when the template names at least
                    // one header of that kind. The input grid is always read.
                    if (targetMetricHeaders.Count() > 0)
                    {
                        ExcelData metData = GetMetricDataToExcel(tpProjFile, targetMetricHeaders);
                        if (data != null)
                            data.AppendEData(metData, 0);
                    }

                    if (targetAttributeHeaders.Count() > 0)
                    {
                        ExcelData attrData = GetAttributeDataToExcel(tpProjFile, targetAttributeHeaders);
                        if (data != null)
                            data.AppendEData(attrData, 0);
                    }


                    if (
                        (projectFile.rowsToHighlight != null) &&
                        (projectFile.rowsToHighlight.Count() > 0) &&
                        !projectFile.rowsToHighlight.Contains(0)
                    )
                    {
                        // selected rows are idented at the same level as cost object level unless
                        // further indented; so if data is a surface item in one scenario, we want to 
                        // capture all the siblings in and below Level 1 for to fully represent the data
                        // in the Scenario
                        List<int> rowsToKeep = new List<int>();
                        rowsToKeep.Add(0);
                        foreach (int selectedRow in projectFile.rowsToHighlight)
                        {
                            int rowInd = selectedRow + 1;
                            int endRowInd = GetNextParentOrSibling(data, rowInd);
                            for (int i = rowInd; i < endRowInd; i++)
                            {
                                if (!rowsToKeep.Contains(i))
                                    rowsToKeep.Add(i);
                            }                                
                        }

                        data.PruneRows(rowsToKeep);
                    }

                    CloseProject();

                    if (data != null)
                    {
                        // place the combined data onto the bottom of the findings grid
                        eData.MergeTwoGrids(data);
                    }
                }

                // Bracketed temporal values are not stripped on this path, so such columns keep
                // their Text type.
                UpdateFindingsHeadersForNumericalCols(ref eData);

            }
            catch (Exception e)
            {
                CloseProject();

                throw;
            }

            return eData;
        }


        //
        //  Compute total cost by development, production and sustainment (operation and support)
        //  for each of the given projects.
        public TrueViewerDomain.ExcelData GetCostByPhase(List<DirFileElement> projects)
        {
            ExcelData eData = new ExcelData();

            // One header row plus one row per project. Activities whose type is none of the three
            // phases are left out of every total.
            eData.SetDataSize(projects.Count() + 1, 4);
            eData.SetCell(0, 0, "Cost");
            eData.SetCell(0, 1, "Development");
            eData.SetCell(0, 2, "Production");
            eData.SetCell(0, 3, "Operation and Support");

            int rowCnt = 1;

            foreach (var projectFile in projects)
            {
                tpProj = GetProjectFromFile(projectFile.GetFullPath());

                // The row label is the project's Name, not its file name as in the cost and labour
                // tables.
                eData.SetCell(rowCnt, 0, tpProj.Name);

                double totDev = 0.0;
                double totProd = 0.0;
                double totSust = 0.0;

                foreach (TruePlanningApi_16_1.CostObject cObject in tpProj.CostObjects)
                {
                    foreach (TruePlanningApi_16_1.Activity activity in cObject.Activities)
                    {
                         if (activity.Definition.ActivityType == ActivityTypeEnum.Development)
                            totDev = totDev + Convert.ToDouble(activity.EstimatedCost);
                        else if (activity.Definition.ActivityType == ActivityTypeEnum.Production)
                            totProd = totProd + Convert.ToDouble(activity.EstimatedCost);
                        else if (activity.Definition.ActivityType == ActivityTypeEnum.OperationAndSupport)
                            totSust = totSust + Convert.ToDouble(activity.EstimatedCost);
                    }
                }

                eData.SetCell(rowCnt, 1, totDev);
                eData.SetCell(rowCnt, 2, totProd);
                eData.SetCell(rowCnt, 3, totSust);

                // Closed per project, so each file is opened and calculated afresh.
                CloseProject();

                rowCnt = rowCnt + 1;
            }


            return eData;
        }

        //
        // Returns the estimated cost for each of the given projects 
        public TrueViewerDomain.ExcelData GetProjectEstimatedCost(List<DirFileElement> projects)
        {
            ExcelData eData = new ExcelData();
            try
            {
                string targetMetricHeaders = "Estimated Cost";

                // The table is sized for every project. A project with no metric grid is skipped
                // without advancing rowCnt, so any unused rows stay empty at the bottom.
                eData.SetDataSize(projects.Count() + 1, 2);
                eData.SetCell(0, 0, "Project Name");
                eData.SetCell(0, 1, "Estimated Cost");

                int rowCnt = 1;
                foreach (var projectFile in projects)
                {
                    string tpProjFile = Path.Combine(projectFile.Path, projectFile.FileName);
                    tpProjFile = tpProjFile + projectFile.Extension;

                    ExcelData data = GetMetricDataToExcel(tpProjFile, targetMetricHeaders);
                    if (data != null)
                    {
                        double dataValue = Convert.ToDouble(data.GetCell(1, 0));

                        eData.SetCell(rowCnt, 0, projectFile.FileName);
                        eData.SetCell(rowCnt, 1, dataValue);

                        rowCnt = rowCnt + 1;
                    }

                    CloseProject();
                }
            }
            catch
            {
                CloseProject();

                throw;
            }

            return eData;
        }

        //
        // Returns the labor requirement for each of the given projects 
        public TrueViewerDomain.ExcelData GetProjectLaborRequirement(List<DirFileElement> projects)
        {
            ExcelData eData = new ExcelData();
            try
            {
                string targetMetricHeaders = "Labor Requirement";

                // Same layout and skipping rule as GetProjectEstimatedCost.
                eData.SetDataSize(projects.Count() + 1, 2);
                eData.SetCell(0, 0, "Project Name");
                eData.SetCell(0, 1, "Labor Requirment");

                int rowCnt = 1;
                foreach (var projectFile in projects)
                {
                    string tpProjFile = Path.Combine(projectFile.Path, projectFile.FileName);
                    tpProjFile = tpProjFile + projectFile.Extension;

                    ExcelData data = GetMetricDataToExcel(tpProjFile, targetMetricHeaders);
                    if (data != null)
                    {
                        double dataValue = Convert.ToDouble(data.GetCell(1, 0));

                        eData.SetCell(rowCnt, 0, projectFile.FileName);
                        eData.SetCell(rowCnt, 1, dataValue);

                        rowCnt = rowCnt + 1;
                    }

                    CloseProject();
                }
            }
            catch
            {
                CloseProject();

                throw;
            }

            return eData;
        }

        //
        // Returns Estimated Cost and Labor Requirement for each of the given projects 
        public TrueViewerDomain.ExcelData GetProjectECandLR(List<DirFileElement> projects)
        {
            ExcelData eData = new ExcelData();
            try
            {
                // The two names separated by ";" request both columns. The reads below take column
                // 0 as Estimated Cost and column 1 as Labor Requirement, following the requested
                // order.
                string targetMetricHeaders = "Estimated Cost;Labor Requirement";

                eData.SetDataSize(projects.Count() + 1, 3);
                eData.SetCell(0, 0, "Project Name");
                eData.SetCell(0, 1, "Estimated Cost");
                eData.SetCell(0, 2, "Labor Requirment");

                int rowCnt = 1;
                foreach (var projectFile in projects)
                {
                    // A failure on one project is dropped and its row left empty, so the remaining
                    // projects are still reported. The finally block closes each project either
                    // way.
                    try
                    {
                        string tpProjFile = Path.Combine(projectFile.Path, projectFile.FileName);
                        tpProjFile = tpProjFile + projectFile.Extension;

                        ExcelData data = GetMetricDataToExcel(tpProjFile, targetMetricHeaders);
                        if (data != null)
                        {


                            double ecValue = Convert.ToDouble(data.GetCell(1, 0));
                            double lrValue = Convert.ToDouble(data.GetCell(1, 1));

                            eData.SetCell(rowCnt, 0, projectFile.FileName);
                            eData.SetCell(rowCnt, 1, ecValue);
                            eData.SetCell(rowCnt, 2, lrValue);

                            rowCnt = rowCnt + 1;

                        }
                    }
                    catch (Exception e)
                    {
                        e.ToString();
                    }
                    finally
                    {
                        CloseProject();
                    }
                }
            }
            catch
            {
                CloseProject();

                throw;
            }

            return eData;
        }

        #endregion

        #region ITPBridged_members

        public event EventHandler<TP2016Msg_EventArgs> LogMsgEvent;

        #endregion


        /// <summary>
        /// Public methods
        /// </summary>
        /// <param name="data"></param>
        public string ProcessCommand(string data)
        {
            string dataBack = string.Empty;
            
            try {
                // The incoming text is split into a command name and its data. A missing part
                // stays empty, and an empty command falls through to the error branch.
                List<string> jsonData = JsonTools.ProcessForCmdAndCmdData(data);

                string cmd = string.Empty;
                string cmdData = string.Empty;

                if (jsonData.Count() > 0)
                    cmd = jsonData.First();

                if (jsonData.Count() > 1)
                    cmdData = jsonData[1];

                switch (cmd)
                {
                    case "OpenProject":
                        dataBack = OpenProject(cmdData);
                        break;
                    case "GetInputData":
                        dataBack = GetInputData(cmdData);
                        break;
                    case "GetInputSubset":
                        dataBack = GetInputSubset(cmdData);
                        break;
                    case "UpdateProject":
                        // The update commands get the whole message, not cmdData, because they
                        // parse it again themselves for the tuple count and the grid.
                        dataBack = UpdateProject(data);
                        break;
                    case "GetAllInputHeaders":
                        dataBack = GetAllInputHeaders(cmdData);
                        break;
                    case "SaveProject":
                        dataBack = SaveProject();
                        break;
                    case "GetAllMetricHeaders":
                        dataBack = GetAllMetricHeaders(cmdData);
                        break;
                    case "GetMetricData":
                        dataBack = GetMetricData(cmdData);
                        break;
                    case "GetMetricSubset":
                        dataBack = GetMetricSubset(cmdData);
                        break;
                    case "CmdGetWorksheetSetData":
                        dataBack = GetWorksheetSetData(cmdData);
                        break;
                    case "CmdUpdateWorksheetSetData":
                        dataBack = UpdateWorksheetSetData(data);
                        break;
                    case "CmdGetAttributeData":
                        dataBack = GetAttributeData(cmdData);
                        break;
                    case "CmdUpdateAttributeData":
                        dataBack = UpdateAttributeData(data);
                        break;
                    case "CalculateProject":
                        dataBack = CalculateProject(cmdData);
                        break;
                    default:
                        dataBack = JsonTools.GenerateSimpleJsonCmdString("Error", string.Format("Invalid or no command supplied: {0}",data));
                        break;

                }
            }
            catch (System.Exception ex)
            {
                // Every failure comes back as an "Error" JSON command rather than an exception, so
                // the caller always gets a string.
                dataBack = JsonTools.GenerateSimpleJsonCmdString("Error", ex.ToString());
            }

            return dataBack;
        }

        //
        // A Debug method.  Allows for data that has been dumped from a Project
        // and saved in JSON format, to be loaded in lieu of actually interrogating
        // the TP Project.  This method assume that what is input is a Complete, JSON
        // object with matching single quotes, curly braces and square brackets
        //
        public string GetProjectDataFromFile()
        {
            string data = string.Empty;

            // The whole file is returned as it is; a missing file throws to the caller.
            using (StreamReader sr = new StreamReader(@"c:\a\jsonSample.txt"))
            {
                data = sr.ReadToEnd();
            }

            return data;
        }

        //
        // Project name MUST be full project pathname
        //
        string OpenProject(string pName)
        {
            string retString = string.Empty;

            try
            {
                LogMsg("TP2016.OpenProject - Getting project");
                
                // Every ";" is removed, so a name sent with a trailing separator still opens. A
                // path that itself contains ";" cannot be opened by this command.
                pName = pName.Replace(";", "");
                if (String.IsNullOrEmpty(pName))
                    return "Valid Project Name not provided";

                // Any open project is closed first. That also drops tpApp, so a fresh Application
                // is created below.
                if (tpProj != null && ProjectOpen)
                    CloseProject();

                if (tpApp == null)
                    tpApp = new TruePlanningApi_16_1.Application();

                if (tpProj == null)
                {
                    LogMsg(string.Format("Project {0} found, about to open", pName));

                    // Unlike GetProjectFromFile, the project is not calculated after opening.
                    tpProj = tpApp.OpenProject(pName);
                    ProjectOpen = true;

                    LogMsg(string.Format("Project {0} open", pName));
                    projName = pName;
                    projPath = Path.GetDirectoryName(pName);
                    projFileName = Path.GetFileNameWithoutExtension(pName);
                }

                LogMsg("TP2016.OpenProject - Complete");
            }
            catch (Exception e)
            {
                retString = JsonTools.GenerateSimpleJsonCmdString("Error", e.ToString());
            }

            // Success returns an empty string; only failures return JSON.
            return retString;
        }

        //
        // Returns the data that is in the "Project Input" region of the Project Workbook
        //
        string GetInputData( string pName )
        {
            string data = string.Empty;

            try
            {
                LogMsg("TP2016.GetInputData - Getting project");

                // This message is plain text, not an "Error" JSON command, as in the other
                // readers.
                if (String.IsNullOrEmpty(pName))
                    return "Valid Project Name not provided";

                tpProj = GetProjectFromFile(pName);

                LogMsg("TP2016.GetInputData - Getting DataSet");

                
                string tpEngine = "CProjectElementInputDataEngine";

                TruePlanningApi_16_1.GridOptions tpOpts = tpApp.NewGridOptions(tpEngine);
                tpOpts.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(tpOpts);

                tpInpDS = tpApp.GetDataSet(tpOpts);

                
                LogMsg("TP2016.GetInputData - Processing Data");

                // 
                // To get data from the SelCost datalayer (TP Project):
                //  - divide rows into two sets (metric and input)
                //  - assign a reference number to each row - 'rowNumber;Input')
                //  
                // dataset has:
                // - RowDescriptor - copy column of rows - copy to "Row" header
                // - ColumDescriptor - copy row of headers - replace first two
                //           ColumnDescriptors with Level and Row;Input)
                // - tpInpDataset.GetGrid(0) -> checks for empty on getting json-data

                if (tpInpDS.GetDataGridCount() < 1)
                    return string.Empty;


                // A result with no grid returns an empty string instead of JSON.
                object[,] rowDescriptors = (object[,])(tpInpDS.GetRowDescriptor(0));

                object[,] tpData = (object[,])(tpInpDS.GetGrid(0));

                //
                // values in object arrays are not always Strings, so we need to
                // convert them all so GetJsonForSparseGrid works properly
                ConvertToStrings(ref tpData);

                // The grid is sparse, with one {row, col, value} tuple per filled cell. The tuple
                // count and the project row count (one row descriptor per row) are therefore
                // passed separately.
                int tupleCnt = tpData.GetLength(0);

                // overload the JSON method - parse dataset into JSON
                data = JsonTools.GetJsonForSparseGrid("NoCommand", string.Empty, tpData, tupleCnt, rowDescriptors.GetLength(0));

                
                LogMsg("TP2016.GetProjectData - Complete");

                tpInpDS.ClearData();
                
            }
            catch (Exception e)
            {

                data = JsonTools.GenerateSimpleJsonCmdString("Error", e.ToString());
            }

            return data;
        }

        //
        // Returns the Excel data for the given Project Input data.  Same semantics as
        // GetInputData but returns an ExcelData object, rather than a JSON string.
        //
        ExcelData GetInputDataToExcel(string pName, string targetHeaders)
        {
            ExcelData eData = null;

            try
            {
                LogMsg("TP2016.GetInputData - Getting project");

                if (String.IsNullOrEmpty(pName))
                    return null;

                // Indent-led header list.  WorksheetSet and WorksheetSetName are added.
                bool targetHeadersHasWS = false;
                // Detection is case-insensitive and needs "Worksheet Set" followed by ";".
                if ((!string.IsNullOrEmpty(targetHeaders))
                    && (targetHeaders.ToUpper().Contains("WORKSHEET SET;")))
                    targetHeadersHasWS = true;

                // Template file uses "Worksheet Set" as the Scenario Identifier name
                if (targetHeadersHasWS)
                    targetHeaders = targetHeaders.Replace("Level;Row;Name;Worksheet Set;Definition Name;", "Indent;Row;Name;WorksheetSetName;Cost Object Name;");
                else if (!string.IsNullOrEmpty(targetHeaders))
                    // headers file uses "Worksheet Set" as the Scenario identifier name as well
                    targetHeaders = targetHeaders.Replace("Level;Row;Name;Definition Name;", "Indent;Row;Name;WorksheetSetName;Cost Object Name;");


                // The prefix is rewritten to the names the input engine uses. Example:
                // "Level;Row;Name;Definition Name;Mass" becomes
                // "Indent;Row;Name;WorksheetSetName;Cost Object Name;Mass". The patterns end in
                // ";", so they match only when at least one header follows the prefix.
                tpProj = GetProjectFromFile(pName);

                LogMsg("TP2016.GetInputData - Getting DataSet");

                // This is the data that is D Form 1417, LCC DFs 204_216, and Physical Attributes (RDT&E2017-09, e.g)

                string tpEngine = "CProjectElementInputDataEngine";

                TruePlanningApi_16_1.GridOptions tpOpts = tpApp.NewGridOptions(tpEngine);
                tpOpts.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(tpOpts);

                if ((targetHeaders != null) && (targetHeaders.Length > 0))
                {
                    tpOpts.SetFeatureList("ColumnInfo", targetHeaders);
                }

                tpInpDS = tpApp.GetDataSet(tpOpts);


                LogMsg("TP2016.GetInputData - Processing Data");

                // 
                // To get data from the SelCost datalayer (TP Project):
                //  - divide rows into two sets (metric and input)
                //  - assign a reference number to each row - 'rowNumber (Number;;Input)')
                //  
                // dataset has:
                // - RowDescriptor - copy column of rows - copy to "Row" header
                // - ColumDescriptor - copy row of headers - replace first four
                //           ColumnDescriptors with Level and Row (Number;;Input)
                // - tpInpDataset.GetGrid(0) 

                if (tpInpDS.GetDataGridCount() < 1)
                    return null;


                object[,] rowDescriptors = (object[,])(tpInpDS.GetRowDescriptor(0));

                object[,] colDescriptors = (object[,])(tpInpDS.GetColumnDescriptor(0));

                int colCnt = colDescriptors.GetLength(0);

                for (int ii = 0; ii < colCnt; ii++)
                {
                    // Each engine header gets " (Text;;Input)".
                    // UpdateFindingsHeadersForNumericalCols later swaps "(Text;;" for Number or
                    // Date when the column's values allow it.
                    if (colDescriptors[ii, 0] != null)
                    {
                        string descr = colDescriptors[ii, 0].ToString();
                        descr = descr + " (Text;;Input)";
                        colDescriptors[ii, 0] = descr;
                    }
                }

                object[,] tpData = (object[,])(tpInpDS.GetGrid(0));

                //
                // values in object arrays are not always Strings, so we need to
                // convert them all so GetJsonForSparseGrid works properly
                ConvertToStrings(ref tpData);

                eData = GetExcelDataAndHeadersFromTPData(rowDescriptors, colDescriptors, tpData);

                // Column 3 holds the worksheet set name. It is dropped unless the requested
                // headers asked for it, which shifts every later column left by one.
                if (!targetHeadersHasWS)
                    eData.RemoveColumn(3);

                // The leading columns get fixed labels whatever the engine called them.
                eData.SetCell(0, 0, "Level");
                eData.SetCell(0, 1, "Row (Number;;Input)");
                eData.SetCell(0, 2, "Name");
                if (targetHeadersHasWS)
                {
                    eData.SetCell(0, 3, "Worksheet Set");
                    eData.SetCell(0, 4, "Cost Object Name");
                }
                else
                {
                    eData.SetCell(0, 3, "Cost Object Name");
                }


                LogMsg("TP2016.GetProjectData - Complete");

                tpInpDS.ClearData();
            }
            catch (Exception e)
            {
                LogMsg(e.ToString());
                throw;
            }

            return eData;
        }

        //
        // Gets specific data.  Looks for semi-colon.  Expects Project name
        // to preface semi-colon, and list of column headers to follow.
        //
        string GetInputSubset( string data )
        {
            string retData = string.Empty;

            try
            {
                LogMsg("TP2016.GetInputSubset - Getting project");

                // data must be "projectPath;header1;header2...", split at the first ";". Without a
                // ";", IndexOf gives -1, Substring(0, -1) throws, and an Error reply is returned.
                int indexCmdData = data.IndexOf(";");

                string srcHeaders = data.Substring(indexCmdData + 1);
                string projName = data.Substring(0, indexCmdData);

                if (String.IsNullOrEmpty(projName))
                    return "Valid Project Name not provided";

                tpProj = GetProjectFromFile(projName);

                LogMsg("TP2016.GetInputSubset - setup header subset");

                string tpEngine = "CProjectElementInputDataEngine";

                TruePlanningApi_16_1.GridOptions tpOpts = tpApp.NewGridOptions(tpEngine);
                tpOpts.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(tpOpts);

                tpOpts.SetFeatureList("ColumnInfo", srcHeaders);

                tpInpDS = tpApp.GetDataSet(tpOpts);


                LogMsg("TP2016.GetInputSubset - Getting DataSet");

                tpInpDS = tpApp.GetDataSet(tpOpts);


                LogMsg("TP2016.GetInputSubset - Processing Data");

                // 
                // To get data from the SelCost datalayer (TP Project):
                //  - divide rows into two sets (metric and input)
                //  - assign a reference number to each row - 'rowNumber;Input')
                //  
                // dataset has:
                // - RowDescriptor - copy column of rows - copy to "Row" header
                // - ColumDescriptor - copy row of headers - replace first two
                //           ColumnDescriptors with Level and Row;Input)
                // - tpInpDataset.GetGrid(0) -> checks for empty on getting json-data

                if (tpInpDS.GetDataGridCount() < 1)
                    return string.Empty;

                object[,] rowDescriptors = (object[,])(tpInpDS.GetRowDescriptor(0));

                object[,] tpData = (object[,])(tpInpDS.GetGrid(0));

                //
                // values in object arrays are not always Strings, so we need to
                // convert them all so GetJsonForSparseGrid works properly
                ConvertToStrings(ref tpData);

                int tupleCnt = tpData.GetLength(0);

                // overload the JSON method - parse dataset into JSON
                retData = JsonTools.GetJsonForSparseGrid("NoCommand", string.Empty, tpData, tupleCnt, rowDescriptors.GetLength(0));


                LogMsg("TP2016.GetInputSubset - Complete");

                tpInpDS.ClearData();

            }
            catch (Exception e)
            {
                retData = JsonTools.GenerateSimpleJsonCmdString("Error", e.ToString());
            }

            return retData;
        }

        //
        // Returns data from the "Project Metrics" region of the Project Workbook
        //
        string GetMetricData(string pName)
        {
            string data = string.Empty;

            try
            {
                LogMsg("TP2016.GetMetricData - Getting project");

                if (String.IsNullOrEmpty(pName))
                    return "Valid Project Name not provided";

                tpProj = GetProjectFromFile(pName);

                LogMsg("TP2016.GetMetricData - Getting DataSet");

                string tpEngine = "CProjectElementMetricDataEngine";

                TruePlanningApi_16_1.GridOptions tpOpts = tpApp.NewGridOptions(tpEngine);
                tpOpts.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(tpOpts);

                tpMetDS = tpApp.GetDataSet(tpOpts);


                LogMsg("TP2016.GetMetricData - Processing Data");

                // 
                // To get data from the SelCost datalayer (TP Project):
                //  - divide rows into two sets (metric and input)
                //  - assign a reference number to each row - 'rowNumber;Input')
                //  
                // dataset has:
                // - RowDescriptor - copy column of rows - copy to "Row" header
                // - ColumDescriptor - copy row of headers - replace first two
                //           ColumnDescriptors with Level and Row;Input)
                // - tpInpDataset.GetGrid(0) 

                if (tpMetDS.GetDataGridCount() < 1)
                    return string.Empty;

                object[,] rowDescriptors = (object[,])(tpMetDS.GetRowDescriptor(0));

                object[,] tpData = (object[,])(tpMetDS.GetGrid(0));

                //
                // values in object arrays are not always Strings, so we need to
                // convert them all so GetJsonForSparseGrid works properly
                ConvertToStrings(ref tpData);

                int tupleCnt = tpData.GetLength(0);

                // overload the JSON method - parse dataset into JSON
                data = JsonTools.GetJsonForSparseGrid("NoCommand", string.Empty, tpData, tupleCnt, rowDescriptors.GetLength(0));

                LogMsg("TP2016.GetMetricData - Complete");

                tpMetDS.ClearData();
                
            }
            catch (Exception e)
            {
                data = JsonTools.GenerateSimpleJsonCmdString("Error", e.ToString());
            }

            return data;
        }

        //
        // Returns the Excel data for the given metric output.  Same semantics as
        // GetMetricData but returns an ExcelData object, rather than a JSON string.
        //
        ExcelData GetMetricDataToExcel(string pName, string targetHeaders)
        {
            ExcelData eData = null;

            try
            {
                LogMsg("TP2016.GetMetricDataToExcel - Getting project");

                if (String.IsNullOrEmpty(pName))
                    return null;

                tpProj = GetProjectFromFile(pName);

                LogMsg("TP2016.GetInputData - Getting DataSet");

                string tpEngine = "CProjectElementMetricDataEngine";

                TruePlanningApi_16_1.GridOptions tpOpts = tpApp.NewGridOptions(tpEngine);
                tpOpts.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(tpOpts);

                // With no target headers, every metric column is returned.
                if ((targetHeaders != null) && (targetHeaders.Length > 0))
                {
                    tpOpts.SetFeatureList("ColumnInfo", targetHeaders);
                }


                tpInpDS = tpApp.GetDataSet(tpOpts);


                LogMsg("TP2016.GetMetricDataToExcel - Processing Data");

                // 
                // To get data from the SelCost datalayer (TP Project):
                //  - divide rows into two sets (metric and input)
                //  - assign a reference number to each row - 'rowNumber (Number;;Metric)')
                //  
                // dataset has:
                // - RowDescriptor - copy column of rows - copy to "Row" header
                // - ColumDescriptor - copy row of headers - replace first1 
                //           ColumnDescriptors with Row (Number;;Metric)
                // - tpInpDataset.GetGrid(0) 

                if (tpInpDS.GetDataGridCount() < 1)
                    return null;


                object[,] rowDescriptors = (object[,])(tpInpDS.GetRowDescriptor(0));

                object[,] colDescriptors = (object[,])(tpInpDS.GetColumnDescriptor(0));

                int colCnt = colDescriptors.GetLength(0);

                for (int ii = 0; ii < colCnt; ii++)
                {
                    if (colDescriptors[ii, 0] != null)
                    {
                        string descr = colDescriptors[ii, 0].ToString();

                        // For consistency with other methods that combine metric and input data, 
                        // including CAIG validation, expecting this suffix for input data
                        descr = descr + " (Text;;Metric)";
                        colDescriptors[ii, 0] = descr;
                    }
                }

                object[,] tpData = (object[,])(tpInpDS.GetGrid(0));

                //
                // values in object arrays are not always Strings, so we need to
                // convert them all so GetJsonForSparseGrid works properly
                ConvertToStrings(ref tpData);

                eData = GetExcelDataAndHeadersFromTPData(rowDescriptors, colDescriptors, tpData);

                LogMsg("TP2016.GetMetricDataToExcel - Complete");

                tpInpDS.ClearData();
            }
            catch (Exception e)
            {
                LogMsg(e.ToString());
                throw;
            }

            return eData;
        }

        //
        // Gets specific metric data.  Expects Project name to preface the
        // semi-colon, and list of column headers to follow.
        //
        string GetMetricSubset(string data)
        {
            string retData = string.Empty;

            try
            {
                LogMsg("TP2016.GetMetricSubset - Getting project");

                // Same "projectPath;headers" format as GetInputSubset, with the same failure when
                // no ";" is present.
                int indexCmdData = data.IndexOf(";");
                string srcHeaders = data.Substring(indexCmdData + 1);
                string projName = data.Substring(0, indexCmdData);

                if (String.IsNullOrEmpty(projName))
                    return "Valid Project Name not provided";

                tpProj = GetProjectFromFile(projName);

                LogMsg("TP2016.GetMetricSubset - setup header subset");

                string tpEngine = "CProjectElementMetricDataEngine";

                TruePlanningApi_16_1.GridOptions tpOpts = tpApp.NewGridOptions(tpEngine);
                tpOpts.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(tpOpts);

                tpOpts.SetFeatureList("ColumnInfo", srcHeaders);

                LogMsg("TP2016.GetMetricSubset - Getting DataSet");

                tpMetDS = tpApp.GetDataSet(tpOpts);


                LogMsg("TP2016.GetMetricSubset - Processing Data");

                // 
                // To get data from the SelCost datalayer (TP Project):
                //  - divide rows into two sets (metric and input)
                //  - assign a reference number to each row - 'rowNumber;Input')
                //  
                // dataset has:
                // - RowDescriptor - copy column of rows - copy to "Row" header
                // - ColumDescriptor - copy row of headers - replace first two
                //           ColumnDescriptors with Level and Row;Input)
                // - tpInpDataset.GetGrid(0) -> checks for empty on getting json-data

                if (tpMetDS.GetDataGridCount() < 1)
                    return string.Empty;

                object[,] rowDescriptors = (object[,])(tpMetDS.GetRowDescriptor(0));

                object[,] tpData = (object[,])(tpMetDS.GetGrid(0));

                //
                // values in object arrays are not always Strings, so we need to
                // convert them all so GetJsonForSparseGrid works properly
                ConvertToStrings(ref tpData);

                int tupleCnt = tpData.GetLength(0);

                // overload the JSON method - parse dataset into JSON
                retData = JsonTools.GetJsonForSparseGrid("NoCommand", string.Empty, tpData, tupleCnt, rowDescriptors.GetLength(0));


                LogMsg("TP2016.GetMetricSubset - Complete");

                tpMetDS.ClearData();

            }
            catch (System.Exception e)
            {
                retData = JsonTools.GenerateSimpleJsonCmdString("Error", e.ToString());
            }

            return retData;
        }

        //
        // Writes the data provided into the "Project Input" region of the Project Workbook
        //
        string UpdateProject(string data)
        {
            string jsonBack = string.Empty;

            try
            {
                LogMsg("TP2016.UpdateProject - Start");

                // Writes go to the project that is already open; nothing is opened here. An
                // earlier OpenProject or read command must have opened it.
                if (!ProjectOpen)
                    throw new Exception("Project Not open");

                LogMsg("TP2016.UpdateProject - Getting input list from Json");
                // need to split out the data at json-command "UpdateProject"
                List<string> jsonData = JsonTools.ProcessForCmdAndCmdData(data);

                string cmd = string.Empty;
                string cmdData = string.Empty;

                if (jsonData.Count() > 0)
                    cmd = jsonData.First();

                if (jsonData.Count() > 1)
                    cmdData = jsonData[1];

                // cmdData is "name;columns", and it must contain a ";" or Substring throws. Only
                // the column list after the first ";" is used, naming the input columns the
                // incoming tuples target.
                int indexCmdData = cmdData.IndexOf(";");

                string dataJsonData = cmdData.Substring(indexCmdData + 1);
                string projName = cmdData.Substring(0, indexCmdData);

                LogMsg("TP2016.GetInputSubset - setup header subset");

                string tpEngine = "CProjectElementInputDataEngine";

                TruePlanningApi_16_1.GridOptions tpOpts = tpApp.NewGridOptions(tpEngine);
                tpOpts.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(tpOpts);

                tpOpts.SetFeatureList("ColumnInfo", dataJsonData);

                LogMsg("TP2016.UpdateProject - Getting TP Dataset");

                tpInpDS = tpApp.GetDataSet(tpOpts);


                LogMsg("TP2016.UpdateProject - Getting RowCnt from JSON data");
                // return the tuple count of the items in the input list
                int tupleCnt = JsonTools.GetTupleCntFromJson(data);

                LogMsg(string.Format("TP2016.UpdateProject - {0} tuples",tupleCnt));

                // pass brand new list of grid items to the Json engine for
                // ingest into an object array for Tp.SetGrid()
                LogMsg("TP2016.UpdateProject - Gettong Object array from JSON data");
                object[,] tpData = JsonTools.GetGridFromJson(data, tupleCnt);
                
                //
                // values in object arrays are not always Strings, so we need to
                // convert them all so GetJsonForSparseGrid works properly
                ConvertToStrings(ref tpData);

                // Insert data into engine
                LogMsg("TP2016.UpdateProject - Updating dataset");
                // The grid is written into the open project in memory. Nothing reaches disk until
                // SaveProject.
                tpInpDS.SetGrid(0, tpOpts, tpData);

                LogMsg("TP2016.UpdateProject - Successfully updated dataset");

                jsonBack = JsonTools.GenerateSimpleJsonCmdString("Success", string.Empty);
            } 
            catch (System.Exception e)
            {
                LogMsg(string.Format("TP2016.UpdateProject - error: {0}", e.ToString()));
                jsonBack = JsonTools.GenerateSimpleJsonCmdString("Error", e.ToString());
            }

            return jsonBack;
        }

        //
        // Returns the headers (column names) from the "Project Input" region of the Project Workbook
        //
        string GetAllInputHeaders(string pName)
        {
            string data = string.Empty;

            try
            {
                LogMsg("TP2016.GetAllInputHeaders - Getting project");

                if (String.IsNullOrEmpty(pName))
                    return "Valid Project Name not provided";

                tpProj = GetProjectFromFile(pName);

                LogMsg("TP2016.GetAllInputHeaders - Getting DataSet");

                // This is the data that is D Form 1417, LCC DFs 204_216, and Physical Attributes (RDT&E2017-09, e.g)

                string tpEngine = "CProjectElementInputDataEngine";

                TruePlanningApi_16_1.GridOptions tpOpts = tpApp.NewGridOptions(tpEngine);
                tpOpts.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(tpOpts);

                tpInpDS = tpApp.GetDataSet(tpOpts);


                LogMsg("TP2016.GetAllInputHeaders - Processing Data");

                // 
                // To get data from the SelCost datalayer (TP Project):
                //  - divide rows into two sets (metric and input)
                //  - assign a reference number to each row - 'rowNumber;Input')
                //  
                // dataset has:
                // - RowDescriptor - copy column of rows - copy to "Row" header
                // - ColumDescriptor - copy row of headers - replace first two
                //           ColumnDescriptors with Level and Row;Input)
                // - tpInpDataset.GetGrid(0) 

                if (tpInpDS.GetDataGridCount() < 1)
                    return string.Empty;

                object[,] colDescriptors = (object[,])(tpInpDS.GetColumnDescriptor(0));

                ConvertToStrings(ref colDescriptors);

                int tupleCnt = colDescriptors.GetLength(0);

                // overload the JSON method - parse dataset into JSON
                data = JsonTools.GetJsonForHeaders("NoCommand", string.Empty, colDescriptors, tupleCnt);

                
                LogMsg("TP2016.GetAllInputHeaders - Complete");

                tpInpDS.ClearData();
            }
            catch (Exception e)
            {
                data = JsonTools.GenerateSimpleJsonCmdString("Error", e.ToString());
            }

            return data;
        }

        //
        // Returns the headers (column names) from the "Input" region of the Project Workbook
        //
        ExcelData GetAllInputHeadersToExcel(string pName)
        {
            ExcelData eData = null;
            
            try
            {
                LogMsg("TP2016.GetAllInputHeaders - Getting project");

                if (String.IsNullOrEmpty(pName))
                    return null;

                tpProj = GetProjectFromFile(pName);

                LogMsg("TP2016.GetAllInputHeaders - Getting DataSet");

                // This is the data that is D Form 1417, LCC DFs 204_216, and Physical Attributes (RDT&E2017-09, e.g)

                string tpEngine = "CProjectElementInputDataEngine";

                TruePlanningApi_16_1.GridOptions tpOpts = tpApp.NewGridOptions(tpEngine);
                tpOpts.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(tpOpts);

                tpInpDS = tpApp.GetDataSet(tpOpts);


                LogMsg("TP2016.GetAllInputHeaders - Processing Data");

                // 
                // To get data from the SelCost datalayer (TP Project):
                //  - divide rows into two sets (metric and input)
                //  - assign a reference number to each row - 'rowNumber;Input')
                //  
                // dataset has:
                // - RowDescriptor - copy column of rows - copy to "Row" header
                // - ColumDescriptor - copy row of headers - replace first two
                //           ColumnDescriptors with Level and Row;Input)
                // - tpInpDataset.GetGrid(0) 

                if (tpInpDS.GetDataGridCount() < 1)
                    return null;

                object[,] colDescriptors = (object[,])(tpInpDS.GetColumnDescriptor(0));

                ConvertToStrings(ref colDescriptors);

                eData = GetExcelDataFromTPData(colDescriptors);


                LogMsg("TP2016.GetAllInputHeaders - Complete");

                tpInpDS.ClearData();
            }
            catch (Exception e)
            {
                LogMsg(e.ToString());
                throw;
            }

            return eData;
        }

        // 
        // Returns the headers (column names) from the "Project Output" region of the Project Workbook
        //
        string GetAllMetricHeaders(string pName)
        {
            string data = string.Empty;

            try
            {
                LogMsg("TP2016.GetAllMetricHeaders - Getting project");

                if (String.IsNullOrEmpty(pName))
                    return "Valid Project Name not provided";

                tpProj = GetProjectFromFile(pName);

                LogMsg("TP2016.GetAllMetricHeaders - Getting DataSet");

                // This is the data that is D Form 1417, LCC DFs 204_216, and Physical Attributes (RDT&E2017-09, e.g)

                string tpEngine = "CProjectElementMetricDataEngine";

                TruePlanningApi_16_1.GridOptions tpOpts = tpApp.NewGridOptions(tpEngine);
                tpOpts.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(tpOpts);

                tpMetDS = tpApp.GetDataSet(tpOpts);


                LogMsg("TP2016.GetAllMetricHeaders - Processing Data");

                // 
                // To get data from the SelCost datalayer (TP Project):
                //  - divide rows into two sets (metric and input)
                //  - assign a reference number to each row - 'rowNumber;Input')
                //  
                // dataset has:
                // - RowDescriptor - copy column of rows - copy to "Row" header
                // - ColumDescriptor - copy row of headers - replace first two
                //           ColumnDescriptors with Level and Row;Input)
                // - tpInpDataset.GetGrid(0) 

                if (tpMetDS.GetDataGridCount() < 1)
                    return string.Empty;

                object[,] colDescriptors = (object[,])(tpMetDS.GetColumnDescriptor(0));

                // Descriptors are sent without ConvertToStrings, unlike GetAllInputHeaders.
                int tupleCnt = colDescriptors.GetLength(0);

                // overload the JSON method - parse dataset into JSON
                data = JsonTools.GetJsonForHeaders("NoCommand", string.Empty, colDescriptors, tupleCnt);

                
                LogMsg("TP2016.GetAllMetricHeaders - Complete");

                tpMetDS.ClearData();
            }
            catch (Exception e)
            {
                data = JsonTools.GenerateSimpleJsonCmdString("Error", e.ToString());
            }

            return data;
        }


        // Internal methods


        //
        // connect to a TP server session 
        TruePlanningApi_16_1.Project GetProject(string pName)
        {
            //
            // the project remains open across commands.  Meaing those first two "if" statements
            // should not be needed, but in case there is a hiccup, leave 'em in.
            if ((tpProj != null) && (ProjectOpen)) {
                // Matches on the project's Name with a case-sensitive compare, unlike the path
                // compare in GetProjectFromFile.
                if (tpProj.Name == pName)
                {
                    LogMsg("Project already open");
                    return tpProj;
                }
                else
                    CloseProject();
            }

            if (tpApp == null)
                tpApp = new TruePlanningApi_16_1.Application();

            // Logs into the connection named "(local)"; the session lasts until CloseProject logs
            // out.
            if (tpSes == null)
                tpSes = tpApp.Login(tpApp.Connections.ItemByName("(local)"));

            if (tpProj == null)
            {
                foreach (TruePlanningApi_16_1.Project p in tpSes.Projects)
                {
                    if (p.Name == pName)
                    {
                        LogMsg(string.Format("Project {0} found, about to open",pName));
                        tpProj = p;
                        tpProj.Open();
                        ProjectOpen = true;
                        LogMsg(string.Format("Project {0} open", pName));
                    }
                }
            }

            // Null when no project in the session has the given name.
            return tpProj;
        }

        //
        // opens the Project from its file
        TruePlanningApi_16_1.Project GetProjectFromFile(string pName)
        {
            try
            {
                //
                // the project remains open across commands.  Meaing those first two "if" statements
                // should not be needed, but in case there is a hiccup, leave 'em in.
                if ((tpProj != null) && (ProjectOpen))
                {
                    // Paths are compared case-insensitively, so "C:\A\X" and "c:\a\x" reuse the
                    // open project. Any other path closes it first.
                    if (projName.ToUpper() == pName.ToUpper())
                    {
                        LogMsg("Project already open");
                        return tpProj;
                    }
                    CloseProject();
                }

                if (tpApp == null)
                {
                    LogMsg("Creating new instance of TP.Application");
                    tpApp = new TruePlanningApi_16_1.Application();
                }

                if (tpProj == null)
                {
                    LogMsg(string.Format("Project {0} found, about to open", pName));

                    tpProj = tpApp.OpenProject(pName);

                    // A fresh open is always calculated, so readers start from computed results.
                    // Reusing the already open project skips this step.
                    tpProj.Calculate();

                    ProjectOpen = true;

                    LogMsg(string.Format("Project {0} open", pName));
                    projName = pName;
                    projPath = Path.GetDirectoryName(pName);
                    projFileName = Path.GetFileNameWithoutExtension(pName);
                }
            }
            catch (Exception e)
            {
                LogMsg(e.ToString());
                // On failure the whole Application is closed before the exception is rethrown.
                if (tpApp != null)
                {
                    LogMsg("Closing TP.Application");
                    tpApp.CloseApplication();
                    tpApp = null;
                    tpProj = null;
                    LogMsg("Closed TP.Application");
                }
                throw;
            }

            return tpProj;
        }

        //
        // closes the project and performs a logout on the TP session
        void CloseProject()
        {

            // Data is cleared and the project closed only when it is marked open. The resets below
            // run every time, so calling this twice is harmless.
            if ((tpProj != null) && (ProjectOpen))
            {
                if (tpInpDS != null)
                    tpInpDS.ClearData();

                if (tpMetDS != null)
                    tpMetDS.ClearData();

                if (tpAttrDS != null)
                    tpAttrDS.ClearData();

                tpProj.Close();
                
            }

            projName = string.Empty;
            projFileName = string.Empty;
            projPath = string.Empty;

            if (tpSes != null)
            {
                // A session exists only after GetProject logged in; file-based opens never set
                // tpSes.
                tpSes.Logout();
            }

            tpInpDS = null;
            tpMetDS = null;

            tpProj = null;
            tpSes = null;

            // With tpApp dropped, the next open creates a new Application instance.
            tpApp = null;

            ProjectOpen = false;

        }
        
        // Logging to the returned browser;
        // Utils
        void LogMsg(string inMsg)
        {
            var curThreadId = Thread.CurrentThread.ManagedThreadId;

            // The thread id is appended so that messages from interleaved calls can be told apart.
            string logMsg = inMsg + " - Thread ID: " + curThreadId; 
            
            // Messages are dropped when no handler is attached.
            if (LogMsgEvent != null)
            {
                LogMsgEvent(this, new TP2016Msg_EventArgs(logMsg));
            }
        }

        /// <summary>
        /// Saves the project using its project-name
        /// </summary>
        /// <returns></returns>
        string SaveProject()
        {
            string retCmd = JsonTools.GenerateSimpleJsonCmdString("Success", string.Empty);

            try
            {
                // These checks also keep projPath.Last() below from throwing on an empty path.
                if ((tpProj == null) || (!ProjectOpen) ||
                    string.IsNullOrEmpty(projFileName) ||
                    string.IsNullOrEmpty(projPath))
                    throw new Exception("Save Project called when project not open");

                // TP can't deal with path names that end in "\"
                if (projPath.Last() == @"\"[0])
                    projPath = projPath.Remove(projPath.Count() - 1);

                // Export takes the file name without extension and the directory separately.
                // Example: a project opened from a drive root gets "C:\" from GetDirectoryName,
                // and the step above trims it to "C:".
                tpProj.Export(projFileName, projPath);
            }
            catch (System.Exception e)
            {
                retCmd = JsonTools.GenerateSimpleJsonCmdString("Error", e.ToString());
            }

            return retCmd;
        }

        //
        // Returns the Worksheet Set data of the Project
        //
        string GetWorksheetSetData(string pName)
        {
            string data = string.Empty;

            try
            {
                LogMsg("TP2016.GetWorksheetSetData - Getting project");

                if (String.IsNullOrEmpty(pName))
                    return "Valid Project Name not provided";

                tpProj = GetProjectFromFile(pName);

                LogMsg("TP2016.GetWorksheetSetData - Getting DataSet");

                // This is the data that is D Form 1417, LCC DFs 204_216, and Physical Attributes (RDT&E2017-09, e.g)

                string tpEngine = "CWorksheetDataViewLogic";

                TruePlanningApi_16_1.GridOptions tpOpts = tpApp.NewGridOptions(tpEngine);
                tpOpts.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(tpOpts);

                tpInpDS = tpApp.GetDataSet(tpOpts);

                LogMsg("TP2016.GetWorksheetSetData - Processing Data");

                // 
                // To get data from the SelCost datalayer (TP Project):
                //  - divide rows into two sets (metric and input)
                //  - assign a reference number to each row - 'rowNumber;Input')
                //  
                // dataset has:
                // - RowDescriptor - copy column of rows - copy to "Row" header
                // - ColumDescriptor - copy row of headers - replace first two
                //           ColumnDescriptors with Level and Row;Input)
                // - tpInpDataset.GetGrid(0) -> checks for empty on getting json-data

                if (tpInpDS.GetDataGridCount() < 1)
                    return string.Empty;


                object[,] rowDescriptors = (object[,])(tpInpDS.GetRowDescriptor(0));

                object[,] colDescriptors = (object[,])(tpInpDS.GetColumnDescriptor(0));

                object[,] tpData = (object[,])(tpInpDS.GetGrid(0));

                //
                // values in object arrays are not always Strings, so we need to
                // convert them all so GetJsonForSparseGrid works properly
                ConvertToStrings(ref tpData);

                // Unlike the input and metric readers, the column headers are sent along with the
                // tuples.
                int tupleCnt = tpData.GetLength(0);

                // overload the JSON method - parse dataset into JSON
                data = JsonTools.GetJsonForSparseGridWithHeaders("NoCommand", string.Empty, tpData, tupleCnt, rowDescriptors.GetLength(0), colDescriptors);

                LogMsg("TP2016.GetWorksheetSetData - Complete");

                tpInpDS.ClearData();
            }
            catch (Exception e)
            {
                data = JsonTools.GenerateSimpleJsonCmdString("Error", e.ToString());
            }

            return data;
        }

        //
        // Writes the data provided into the Worksheet Set grid of the Project
        //
        string UpdateWorksheetSetData(string data)
        {
            string jsonBack = string.Empty;

            try
            {
                LogMsg("TP2016.UpdateWorksheetSetData - Start");

                if (!ProjectOpen)
                    throw new Exception("Project Not open");

                LogMsg("TP2016.UpdateWorksheetSetData - setup grid");

                string tpEngine = "CWorksheetDataViewLogic";

                TruePlanningApi_16_1.GridOptions tpOpts = tpApp.NewGridOptions(tpEngine);
                tpOpts.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(tpOpts);

                tpInpDS = tpApp.GetDataSet(tpOpts);

                LogMsg("TP2016.UpdateWorksheetSetData - Getting TP Dataset");


                tpInpDS = tpApp.GetDataSet(tpOpts);


                LogMsg("TP2016.UpdateWorksheetSetData - Getting RowCnt from JSON data");
                // return the tuple count of the items in the input list
                int tupleCnt = JsonTools.GetTupleCntFromJson(data);

                LogMsg(string.Format("TP2016.UpdateWorksheetSetData - {0} tuples", tupleCnt));

                // pass brand new list of grid items to the Json engine for
                // ingest into an object array for Tp.SetGrid()
                LogMsg("TP2016.UpdateWorksheetSetData - Gettong Object array from JSON data");
                // Values go in without ConvertToStrings, unlike UpdateProject.
                object[,] tpData = JsonTools.GetGridFromJson(data, tupleCnt);

                // Insert data into engine
                LogMsg("TP2016.UpdateWorksheetSetData - Updating dataset");
                tpInpDS.SetGrid(0, tpOpts, tpData);
                
                LogMsg("TP2016.UpdateWorksheetSetData - Successfully updated dataset");
                jsonBack = JsonTools.GenerateSimpleJsonCmdString("Success", string.Empty);
                
            }
            catch (System.Exception e)
            {
                LogMsg(string.Format("TP2016.UpdateWorksheetSetData - error: {0}", e.ToString()));
                jsonBack = JsonTools.GenerateSimpleJsonCmdString("Error", e.ToString());
            }

            return jsonBack;
        }

        //
        // Get Attribute data for Scenario
        //
        string GetAttributeData(string pName)
        {
            string data = string.Empty;

            try
            {
                LogMsg("TP2016.GetAttributeData - Getting project");

                if (String.IsNullOrEmpty(pName))
                    return "Valid Project Name not provided";

                tpProj = GetProjectFromFile(pName);

                LogMsg("TP2016.GetAttributeData - Getting DataSet");

                // This is the data that is D Form 1417, LCC DFs 204_216, and Physical Attributes (RDT&E2017-09, e.g)

                string tpEngine = "CProjectElementAttributeDataEngine";

                TruePlanningApi_16_1.GridOptions tpOpts = tpApp.NewGridOptions(tpEngine);
                tpOpts.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(tpOpts);

                tpAttrDS = tpApp.GetDataSet(tpOpts);

                LogMsg("TP2016.GetAttributeData - Processing Data");

                // 
                // To get data from the SelCost datalayer (TP Project):
                //  - divide rows into two sets (metric and input)
                //  - assign a reference number to each row - 'rowNumber;Input')
                //  
                // dataset has:
                // - RowDescriptor - copy column of rows - copy to "Row" header
                // - ColumDescriptor - copy row of headers - replace first two
                //           ColumnDescriptors with Level and Row;Input)
                // - tpInpDataset.GetGrid(0) -> checks for empty on getting json-data

                if (tpAttrDS.GetDataGridCount() < 1)
                    return string.Empty;

                object[,] rowDescriptors = (object[,])(tpAttrDS.GetRowDescriptor(0));

                object[,] colDescriptors = (object[,])(tpAttrDS.GetColumnDescriptor(0));

                object[,] tpData = (object[,])(tpAttrDS.GetGrid(0));

                //
                // values in object arrays are not always Strings, so we need to
                // convert them all so GetJsonForSparseGrid works properly
                ConvertToStrings(ref tpData);

                int tupleCnt = tpData.GetLength(0);

                // overload the JSON method - parse dataset into JSON
                data = JsonTools.GetJsonForSparseGridWithHeaders("NoCommand", string.Empty, tpData, tupleCnt, rowDescriptors.GetLength(0), colDescriptors);

                LogMsg("TP2016.GetAttributeData - Complete");

                tpAttrDS.ClearData();
            }
            catch (Exception e)
            {
                data = JsonTools.GenerateSimpleJsonCmdString("Error", e.ToString());
            }

            return data;
        }

        //
        // Returns the Excel data for the given Project Attribute data.  Same semantics as
        // GetAttributeData but returns an ExcelData object, rather than a JSON string.
        //
        ExcelData GetAttributeDataToExcel(string pName, string targetHeaders)
        {
            ExcelData eData = null;

            try
            {
                LogMsg("TP2016.GetAttributeDataToExcel - Getting project");

                if (String.IsNullOrEmpty(pName))
                    return null;

                tpProj = GetProjectFromFile(pName);

                LogMsg("TP2016.GetAttributeDataToExcel - Getting DataSet");

                // This is the data that is D Form 1417, LCC DFs 204_216, and Physical Attributes (RDT&E2017-09, e.g)

                string tpEngine = "CProjectElementAttributeDataEngine";

                TruePlanningApi_16_1.GridOptions tpOpts = tpApp.NewGridOptions(tpEngine);
                tpOpts.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(tpOpts);

                if ((targetHeaders != null) && (targetHeaders.Length > 0))
                {
                    tpOpts.SetFeatureList("ColumnInfo", targetHeaders);
                }

                tpInpDS = tpApp.GetDataSet(tpOpts);

                LogMsg("TP2016.GetAttributeDataToExcel - Processing Data");

                // 
                // To get data from the SelCost datalayer (TP Project):
                //  - divide rows into two sets (metric and input)
                //  - assign a reference number to each row - 'rowNumber (Number;;Input)')
                //  
                // dataset has:
                // - RowDescriptor - copy column of rows - copy to "Row" header
                // - ColumDescriptor - copy row of headers - replace first four
                //           ColumnDescriptors with Level and Row (Number;;Input)
                // - tpInpDataset.GetGrid(0) 

                if (tpInpDS.GetDataGridCount() < 1)
                    return null;


                object[,] rowDescriptors = (object[,])(tpInpDS.GetRowDescriptor(0));

                object[,] colDescriptors = (object[,])(tpInpDS.GetColumnDescriptor(0));

                int colCnt = colDescriptors.GetLength(0);

                for (int ii = 0; ii < colCnt; ii++)
                {
                    if (colDescriptors[ii, 0] != null)
                    {
                        string descr = colDescriptors[ii, 0].ToString();
                        // This suffix has no ";;", so the later "(Text;;" replacement never
                        // retypes attribute columns.
                        descr = descr + " (Text)";
                        colDescriptors[ii, 0] = descr;
                    }
                }

                object[,] tpData = (object[,])(tpInpDS.GetGrid(0));

                //
                // values in object arrays are not always Strings, so we need to
                // convert them all so GetJsonForSparseGrid works properly
                ConvertToStrings(ref tpData);

                eData = GetExcelDataAndHeadersFromTPData(rowDescriptors, colDescriptors, tpData);

                LogMsg("TP2016.GetAttributeDataToExcel - Complete");

                tpInpDS.ClearData();
            }
            catch (Exception e)
            {
                LogMsg(e.ToString());
                throw;
            }

            return eData;
        }

        //
        // Writes the data provided into the "Project Attributes" region of the Project Workbook
        //
        string UpdateAttributeData(string data)
        {
            LogMsg("TP2016.UpdateAttributeData - Start");

            LogMsg("TP2016.UpdateAttributeData - Calling UpdateGridGeneric");
            // Attribute writes share the generic path; only the engine name differs.
            string retVal = UpdateGridGeneric(data, "CProjectElementAttributeDataEngine");

            LogMsg("TP2016.UpdateAttributeData - Complete");

            return retVal;
        }

        //
        // Writes the data provided into the given TP Project Grid
        //
        string UpdateGridGeneric(string data, string cmd)
        {
            string jsonBack = string.Empty;

            try
            {
                LogMsg("TP2016.UpdateGridGeneric - Start");

                if (!ProjectOpen)
                    throw new Exception("Project Not open");

                LogMsg("TP2016.UpdateGridGeneric - setup grid");

                // cmd is a TP grid engine name, not a command name.
                string tpEngine = cmd;

                TruePlanningApi_16_1.GridOptions tpOpts = tpApp.NewGridOptions(tpEngine);
                tpOpts.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(tpOpts);

                tpInpDS = tpApp.GetDataSet(tpOpts);

                LogMsg("TP2016.UpdateGridGeneric - Getting TP Dataset");

                tpInpDS = tpApp.GetDataSet(tpOpts);


                LogMsg("TP2016.UpdateGridGeneric - Getting RowCnt from JSON data");
                // return the tuple count of the items in the input list
                int tupleCnt = JsonTools.GetTupleCntFromJson(data);

                LogMsg(string.Format("TP2016.UpdateGridGeneric - {0} tuples", tupleCnt));

                // pass brand new list of grid items to the Json engine for
                // ingest into an object array for Tp.SetGrid()
                LogMsg("TP2016.UpdateGridGeneric - Gettong Object array from JSON data");
                object[,] tpData = JsonTools.GetGridFromJson(data, tupleCnt);
                
                // Insert data into engine
                LogMsg("TP2016.UpdateGridGeneric - Updating dataset");
                tpInpDS.SetGrid(0, tpOpts, tpData);
                
                LogMsg("TP2016.UpdateGridGeneric - Successfully updated dataset");

                jsonBack = JsonTools.GenerateSimpleJsonCmdString("Success", string.Empty);
            }
            catch (System.Exception e)
            {
                LogMsg(string.Format("TP2016.UpdateGridGeneric - error: {0}", e.ToString()));
                jsonBack = JsonTools.GenerateSimpleJsonCmdString("Error", e.ToString());
            }

            return jsonBack;
        }

        string CalculateProject(string pName)
        {
            string retValue = string.Empty;

            try
            {
                LogMsg("TP2016.CalculateProject - Getting project");

                if (String.IsNullOrEmpty(pName))
                    return "Valid Project Name not provided";

                // GetProjectFromFile already calculates on a fresh open. This call matters when
                // the project was already open and has been edited since.
                tpProj = GetProjectFromFile(pName);

                LogMsg("TP2016.CalculateProject - Getting DataSet");
                
                // The reply is "Success" once Calculate returns; any exception becomes an Error
                // reply.
                tpProj.Calculate();

                retValue = JsonTools.GenerateSimpleJsonCmdString("Success", "Calculation Complete");

                LogMsg("TP2016.CalculateProject - Complete");

                if (tpInpDS != null)
                    tpInpDS.ClearData();
            }
            catch (Exception e)
            {
                string errorMsg = string.Format("{0}",e.ToString());
                retValue = JsonTools.GenerateSimpleJsonCmdString("Error", errorMsg);
                
            }

            return retValue;
        }


        void DumpDataToGrid(object[,] values, int tupleCnt, string fileName)
        {
            // Writes only when the file already exists, and overwrites its contents.
            if (File.Exists(fileName))
            {
                using (StreamWriter sw = new StreamWriter(fileName, false))
                {
                    for (int ii = 0; ii < tupleCnt; ii++)
                    {
                        StringBuilder sb = new StringBuilder();
                        // Only the first three columns are written, each quoted, and a null cell
                        // gives "". Example: {3, 5, "x"} becomes "3","5","x".
                        for (int jj = 0; jj < 3; jj++)
                        {
                            if (sb.Length > 0)
                                sb.Append(",");
                            sb.Append("\"");
                            if (values[ii, jj] != null)
                                sb.Append(values[ii, jj].ToString());
                            sb.Append("\"");
                        }
                        sw.WriteLine(sb.ToString());
                        sw.Flush();
                    }
                    sw.Close();
                }
            }
        }

        //
        // A tuple is good when its row, column and value are all present
        //
        bool TupleGood(object[,] values, int row)
        {
            bool good = false;

            // A tuple is usable only when row, column and value are all non-null.
            if ((values[row, 0] != null) && (values[row, 1] != null) && (values[row, 2] != null))
                good = true;

            return good;
        }

        //
        // This method takes the data, in the form of an object array containing
        // {Row;Col;Data} for each data item as input. As output it produces an ExcelData
        // object, stuffing each object into its appropriate cell.
        //
        ExcelData GetExcelDataFromTPData(object[,] values)
        {
            int cnt = values.GetLength(0);

            int maxRow = 0;
            for (int ii = 0; ii < cnt; ii++)
            {
                if (values[ii, 2] != null)
                {
                    int tRow = -1;

                    if (int.TryParse(values[ii, 2].ToString(), out tRow))
                    {
                        if (tRow > maxRow)
                            maxRow = tRow;
                    }
                }
            }

            int numRows = 1;
            ExcelData retData = new ExcelData();

            retData.SetDataSize(numRows, maxRow);
            

            for (int ii = 0; ii < numRows; ii++)
            {
                if (TupleGood(values, ii))
                {
                    int row = Convert.ToInt32(values[ii, 0].ToString());
                    int col = Convert.ToInt32(values[ii, 1].ToString());

                    retData.SetCell(row, col, values[ii, 2]);
                }
            }

            return retData;
        }

        //
        // This method takes the data in the form of an object array containing
        // {Row;Col;Data} and the headers, and produces an ExcelData object as
        // output, stuffing each data item into its appropriate cell.  The headers
        // are placed above each column in the first row.
        //
        ExcelData GetExcelDataAndHeadersFromTPData(object[,] rows, object[,] headers, object[,] values)
        {
            int rowCnt = rows.GetLength(0);
            int colCnt = headers.GetLength(0);
            int valCnt = values.GetLength(0);

            // One extra row holds the headers.
            int numRows = rowCnt + 1;

            ExcelData retData = new ExcelData();
            retData.SetDataSize(numRows, colCnt);

            for (int ii = 0; ii < colCnt; ii++)
            {
                if (headers[ii,0] != null)
                { 
                    retData.SetCell(0, ii, headers[ii,0]);
                }
            }

            for (int ii = 0; ii < valCnt; ii++)
            {
                // Incomplete tuples are skipped and their cells stay empty.
                if (TupleGood(values, ii))
                {
                    int row = Convert.ToInt32(values[ii, 0].ToString());
                    // Tuple row 0 is the first data row; adding one places it below the header.
                    // Example: the tuple {0, 2, "5"} lands in cell (1, 2). Column indexes are used
                    // as given, so header column ii and tuple column ii line up.
                    row = row + 1;

                    int col = Convert.ToInt32(values[ii, 1].ToString());

                    retData.SetCell(row, col, values[ii, 2]);
                }
            }

            return retData;
        }

        //
        // Temporal columns will have values placed into column cells that have [] around
        // them in TP file- Example: 2022-01-10 11:30:29:156 (Project Time in this case not
        // local time).  Here we look for leading and trailing brackets and simply trim them
        // off.  Also, it needs to be called LAST because it messes with the headers too.  The
        // value will not be recognized as a Date if it has the brackets.
        //
        void UpdateTemporalValuesWithBrackets(ref ExcelData inData)
        {
            object[,] tData = inData.Data;

            for (int cc = 0; cc < inData.ColCnt; cc++)
            {
                // Only columns with a header are scanned, and the header row itself is included in
                // the scan.
                if (tData[0, cc] != null)
                {
                    for (int rr = 0; rr < inData.RowCnt; rr++)
                    {
                        if (tData[rr, cc] != null)
                        {
                            string txt = tData[rr, cc].ToString();
                            if (txt.StartsWith("[") && txt.EndsWith("]"))
                            {
                                // TrimStart and TrimEnd remove every leading '[' and every
                                // trailing ']', so "[[5]]" becomes "5".
                                txt = txt.TrimStart('[');
                                txt = txt.TrimEnd(']');

                                tData[rr, cc] = txt;

                            }
                        }
                    }
                }
            }
        }



        // We want to update the headers in our grid, for fields of interest, to reflect the
        // data they contain in the container (Date, Number, Text).
        void UpdateFindingsHeadersForNumericalCols(ref ExcelData inData)
        {
            object[,] tData = inData.Data;

            // Scanning starts at column 4, past the level, row, name and definition columns of the
            // findings grid.
            for (int cc = 4; cc < inData.ColCnt; cc++)
            {
                if (tData[0, cc] != null)
                {
                    string txt = tData[0, cc].ToString();

                    // This column stays Text even when all its values are numeric.
                    if (!txt.Contains("Number of System Deployments (Text;;"))
                    {
                        Boolean allNumeric = true;
                        Boolean allTemporal = true;
                        for (int rr = 1; rr < inData.RowCnt; rr++)
                        {
                            // Empty cells count against neither type, so a column with no values
                            // passes both tests.
                            if (tData[rr, cc] != null)
                            {
                                Double ddd = 0.0;
                                // Both parses use the current culture, so the same values can be
                                // typed differently under other regional settings.
                                if (!Double.TryParse(tData[rr, cc].ToString(), out ddd))
                                    allNumeric = false;

                                DateTime dt = DateTime.MinValue;
                                if (!DateTime.TryParse(tData[rr, cc].ToString(), out dt))
                                    allTemporal = false;

                                if (!allNumeric && !allTemporal)
                                    break;
                            }
                        }

                        // When every value passes both parses, the header decides: a header
                        // containing "Date" or "year of" (any case) gives Date, anything else
                        // gives Number.
                        if (allNumeric && allTemporal)
                        {
                            if (txt.Contains("Date"))
                            {
                                // Only headers containing "(Text;;" change; any other header text
                                // is left as it is.
                                txt = txt.Replace("(Text;;", "(Date;;");
                                tData[0, cc] = txt;
                            }
                            else if (txt.ToUpper().Contains("YEAR OF"))
                            {
                                txt = txt.Replace("(Text;;", "(Date;;");
                                tData[0, cc] = txt;
                            }
                            else
                            {
                                txt = txt.Replace("(Text;;", "(Number;;");
                                tData[0, cc] = txt;
                            }
                        }
                        else if (allNumeric)
                        {
                            txt = txt.Replace("(Text;;", "(Number;;");
                            tData[0, cc] = txt;
                        }
                        else if (allTemporal)
                        {
                            txt = txt.Replace("(Text;;", "(Date;;");
                            tData[0, cc] = txt;
                        }
                    }
                }
            }
        }

        //
        // When retrieving data from the input tab of the TP file, the headers provided will
        // not include "WorksheetSet" as the indenting item.  Instead of that we provide the tag
        // "WorksheetSetName" so that JSON data will match values
        //
        string GetInputNamesFromTFHeaders(List<string> ph)
        {
            StringBuilder sb = new StringBuilder();
            
            // A header that mentions a worksheet set, in any case and with or without the space,
            // marks the list as coming from a template. That adds "Worksheet Set" to the fixed
            // prefix and to the ignored names.
            bool isTemplateDoc = ph.Where(v => v.ToUpper().Contains("WORKSHEETSET")).Any();
            if (!isTemplateDoc)
                isTemplateDoc = ph.Where(v => v.ToUpper().Contains("WORKSHEET SET")).Any();
            if (!isTemplateDoc)
                isTemplateDoc = ph.Where(v => v.ToUpper().Contains("WORKSHEETSETNAME")).Any();
                

            if (isTemplateDoc)
                // Now that we aer dealing with multi-level indenting we need only look at "Level"
                // the "Level" field generated from TP is the indentation level.
                // We add the "WorksheetSet" field back in as it is required for processing
                // the JSON object, but it should mean exactly the same as StructureLevel
                sb.Append("Level;Row;Name;Worksheet Set;Definition Name");
            else
                // Be sure to include the worksheetSetName so that when the TP grid
                // is built, they will match up and thus allow the match-up with the header.
                // The "Project" name is really the COst object name - not level orrworksheet set.
                sb.Append("Level;Row;Name;Definition Name");

            // Matching is on the whole header, uppercased. "ROW (NUMBER;;INPUT)" is listed because
            // it carries ";Input)" and would otherwise be requested as a column.
            List<string> ignoreHeaders = new List<string> { "LEVEL", "ROW", "NAME", "DEFINITION NAME", "ROW (NUMBER;;INPUT)",  };
            if (isTemplateDoc)
            {
                // Template file uses "Worksheet Set" as the Identifier name
                ignoreHeaders.Add("WORKSHEET SET");
                ignoreHeaders.Add("WORKSHEETSET");
                ignoreHeaders.Add("WORKSHEETSETNAME");
            }

            for (int ii = 0; ii < ph.Count(); ii++)
            {
                if (!string.IsNullOrEmpty(ph[ii]) && !ignoreHeaders.Contains(ph[ii].ToUpper()))
                {
                    if (ph[ii].Contains(";Input)")) {

                        string hLabel = ph[ii];

                        // The label stops before the first "(" and is trimmed. Example: ["Level",
                        // "Name", "Mass (Number;;Input)", "Cost (Number;;Metric)"] gives
                        // "Level;Row;Name;Definition Name;Mass".
                        int index = ph[ii].IndexOf('(');
                        if (index > -1)
                        {
                            hLabel = ph[ii].Substring(0, index);
                            hLabel = hLabel.Trim();
                        }
                        

                        if (sb.Length > 0)
                            sb.Append(";");
                        sb.Append(hLabel);
                    }
                }
            }

            return sb.ToString();
        }

        //
        // When retrieving data from the output tab of the TP file, the headers provided will
        // include "WorksheetSet" because the backward compatibility.
        //
        string GetMetriNamesFromTFHeaders(List<string> ph)
        {
            List<string> ignoreHeaders = new List<string> { "NAME", "COST OBJECT NAME", "WORKSHEET SET", "WORKHSEETSET", "WORKSHEETSETNAME", "LEVEL", "ROW", "DEFINITION NAME", "PHASE SET", "INDENT" };

            StringBuilder sb = new StringBuilder();

            for (int ii = 0; ii < ph.Count(); ii++)
            {
                // Only headers tagged ";Metric)" are taken.
                if (!string.IsNullOrEmpty(ph[ii]) && 
                    ph[ii].Contains(";Metric)") &&
                    !ignoreHeaders.Contains(ph[ii].ToUpper()))
                {
                    string hLabel = ph[ii];

                    int index = ph[ii].IndexOf('(');
                    if (index > -1)
                    {
                        // index - 1 drops the character just before "(", which is the space in
                        // "Cost (Text;;Metric)", giving "Cost". The label is not trimmed
                        // otherwise.
                        hLabel = ph[ii].Substring(0, index - 1);
                    }

                    if (sb.Length > 0)
                        sb.Append(";");
                    sb.Append(hLabel);
                }
            }

            return sb.ToString();
        }

        //
        // TP Attributes are are numeric or text values that are mot metric... its a Hodge Podge
        // and we have to figure out what side of the wall they are stacked on.
        //
        string GetAttributeNamesFromTFHeaders(List<string> ph)
        {
            List<string> ignoreHeaders = new List<string> { "NAME", "COST OBJECT NAME", "WORKSHEET SET", "WORKHSEETSET", "WORKSHEETSETNAME", "LEVEL", "ROW", "DEFINITION NAME", "PHASE SET", "INDENT" };

            StringBuilder sb = new StringBuilder();

            for (int ii = 0; ii < ph.Count(); ii++)
            {
                // Attributes are whatever carries neither the metric nor the input tag. Example:
                // "Weight (Text)" gives "Weight".
                if (!string.IsNullOrEmpty(ph[ii]) && 
                     !ph[ii].Contains(";Metric") && 
                     !ph[ii].Contains(";Input)") &&
                     !ignoreHeaders.Contains(ph[ii].ToUpper()))
                {
                    string hLabel = ph[ii];

                    int index = ph[ii].IndexOf('(');
                    if (index > -1)
                    {
                        hLabel = ph[ii].Substring(0, index - 1);
                    }

                    if (sb.Length > 0)
                        sb.Append(";");
                    sb.Append(hLabel);
                }
            }

            return sb.ToString();
        }

        //
        // The given row number must exist somewhere within the rows in the 'ExcrelData' object.
        // The search continues until the next "similar" row is encountered.  'Similar' row is defined as
        // having been idented to the same level at the given row or further.  This is done because some 
        // rows are indented beyond the row level they belong to.
        //
        int GetNextParentOrSibling(ExcelData eData, int startRow)
        {
            // Column 0 holds the indent level. The method returns the first row after startRow
            // whose level is the same as or shallower than startRow's, which is the exclusive end
            // of startRow's subtree. Example: with levels 2, 3, 3, 2 at rows 5 to 8 and startRow
            // 5, it returns 8, so rows 5 to 7 are kept.
            int col = 0;

            // If the start row has no level, or its level is not an integer, startRow itself is
            // returned. The caller's loop (i = start; i < end) then keeps nothing for that
            // selection.
            int row = startRow;

            // The level we are going to look for is in the data passed in
            if (eData.Data[startRow, col] == null)
            {
                // this case should never happen - level should exist
                return row;
            }

            int testRow = -1;
            // pull the Level out of the cell
            if (!int.TryParse(eData.Data[startRow, col].ToString(), out testRow))
            {
                // this case should never happen - Level is supposed to be an INT
                return row;
            }

            bool found = false;
            int compareRow = testRow;

            row = startRow;

            for (int ii = startRow + 1; ii < eData.RowCnt; ii++)
            {

                // A null level marks the end of this project's rows in the merged grid, so the
                // search stops there.
                if (eData.Data[ii, col] == null)
                {
                    // end of row data - This can looks like when a new Project
                    // file is processed
                    break;
                }
                // pull the Level out of the cell
                if (!int.TryParse(eData.Data[ii, col].ToString(), out testRow))
                {
                    // unlikely to happen -- colItion cell should have Int value - break out
                    break;
                }
                else
                { 
                    row = ii;
                    // A row at the same or a shallower level ends the subtree; deeper rows belong
                    // to it.
                    if (testRow <= compareRow)
                    {
                        found = true;
                        break;
                    }                         
                }
            }

            // When no ending row is found, row holds the last row examined. Adding one makes the
            // caller's exclusive bound include that row.
            if (!found)
            { 
                // if we never found another parent or sibling, include all rows to the
                // end of the available grid data
                // Example:  the only data requested is System Design Life in project1, which takes up no rows
                row++;
            }

            return row;
        }
        
        /// <summary>
        /// the object can be passed back as a string if it is an object[]
        /// </summary>
        void ConvertToStrings(ref object[,] data)
        {
            // Flattens array-valued cells in the value column (index 2) of a {row, col, value}
            // tuple grid into one bracketed, comma-joined string. The rows are changed in place,
            // so the JSON and Excel writers only ever see plain values.
            int rowCnt = data.GetLength(0);

            // we only care about data in column 3 - the values
            for (int row = 0; row < rowCnt; row++)
            {
                // Only cells whose runtime type name contains "object" are rewritten; an object[]
                // reports as System.Object[], while strings and numbers pass through unchanged.
                // GetType is called on column 2 directly, so every row must hold a non-null value
                // there.
                if (data[row, 2].GetType().ToString().ToLower().Contains("object"))
                {
                    // convert it into a string
                    object[] sourceCell = data[row, 2] as object[];

                    int srcObjLen = sourceCell.GetLength(0);

                    // An empty array becomes an empty string, not "[]".
                    if (srcObjLen > 0)
                    {
                        StringBuilder sb = new StringBuilder();
                        sb.Append("[");
                        for (int end = 0; end < srcObjLen; end++)
                        {
                            // After the opening bracket the builder has length 1, so a comma goes
                            // only before the second and later elements. Example: {1, 2, 3}
                            // becomes "[1,2,3]".
                            if (sb.Length > 1)
                                sb.Append(",");

                            sb.Append(sourceCell[end]);
                        }
                        sb.Append("]");

                        data[row, 2] = sb.ToString();
                    }
                    else
                    { 
                        // convert it to an empty string
                        data[row, 2] = string.Empty;
                    }

                }
            }
        }

    }

}
