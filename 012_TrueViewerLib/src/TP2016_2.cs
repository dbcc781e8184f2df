/*
 * Bridges text commands and batch report requests to the TruePlanningApi_16_2 automation API,
 * keeping at most one project open at a time in instance fields. ProcessCommand uses JsonTools to
 * split the input into a command and its data, sends it to a private handler, and returns JSON,
 * plain text or an empty string. The Generate and Get batch methods open each listed project file,
 * read its grids into ExcelData tables and merge them. Every read goes through GetProjectFromFile,
 * which reuses the open project when the path matches and otherwise closes it, then opens and
 * calculates the new file. Grids arrive as sparse (row, column, value) tuples that
 * ConvertToStrings flattens and GetExcelDataAndHeadersFromTPData places under a header row.
 * CloseProject resets all shared state and is called after each file in the batch methods.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using TrueViewerDomain;

namespace TrueViewerLib
{
    /// <summary>
    /// Holds one application, session, project and several dataset handles as fields shared by
    /// every method, so all calls on one instance see and change the same open project; the Update
    /// handlers depend on a project opened by an earlier call.
    /// </summary>
    public class TP2016_2 : ITPBridge
    {
        #region Class ITPBridge Implementation

        /// <summary>
        /// Static, so each license check replaces the manager for every instance of this class.
        /// </summary>
        private static LicenseManager.CPLicenseManager m_licenseManager;

        // Open Actual TP 2016.2
        TruePlanningApi_16_2.Application tpApp;
        /// <summary>
        /// Set only by GetProject's login; CloseProject logs it out and clears it.
        /// </summary>
        TruePlanningApi_16_2.Session tpSes;
        /// <summary>
        /// The single open project; read methods overwrite it with GetProjectFromFile's result and
        /// CloseProject sets it to null.
        /// </summary>
        TruePlanningApi_16_2.Project tpProj;
        /// <summary>
        /// Handle shared by the input reads, the metric and attribute Excel reads and the update
        /// handlers; CloseProject clears its data before closing the project.
        /// </summary>
        TruePlanningApi_16_2.DataSet tpInpDS;
        /// <summary>
        /// Metric dataset used by the JSON metric handlers.
        /// </summary>
        TruePlanningApi_16_2.DataSet tpMetDS;
        /// <summary>
        /// Attribute dataset from GetAttributeData; CloseProject clears its data when a project is
        /// open.
        /// </summary>
        TruePlanningApi_16_2.DataSet tpAttrDS;
        /// <summary>
        /// True between a successful open and CloseProject; the update handlers refuse to run while
        /// it is false.
        /// </summary>
        bool ProjectOpen;

        /// <summary>
        /// File name without extension; SaveProject uses it as the export name.
        /// </summary>
        string projFileName;
        /// <summary>
        /// Directory of the open file; SaveProject uses it as the export folder.
        /// </summary>
        string projPath;
        /// <summary>
        /// Full path as passed at open time; GetProjectFromFile compares it, ignoring case, to
        /// decide whether tpProj can be reused.
        /// </summary>
        string projName;

        /// <summary>
        /// Starts with no project open; the API objects are created on first use.
        /// </summary>
        public TP2016_2()
        {
            ProjectOpen = false;
        }

        // Ensure TP60 is running and ready to open projects.
        public void ConfigureEnvironment()
        {
            TruePlanningApi_16_2.Application temFact = new TruePlanningApi_16_2.Application();
        }

        /// <summary>
        /// Returns true unless the license manager reports a non-empty error message or its
        /// construction or query throws, in which case it returns false.
        /// </summary>
        public bool IsLicensed()
        {
            bool status = true;
            try
            {
                // The new manager is stored in the static field before its error message is read.
                m_licenseManager = new LicenseManager.CPLicenseManager(
                        LicenseManager.CPLicenseManager.FRAMEWORK_ENTITY_TYPE_TRUEEXPLORER_M, 1033);
                string errorMessage = m_licenseManager.GetErrorMessage();

                if (!string.IsNullOrEmpty(errorMessage))
                {
                    status = false;
                }
            }
            catch (Exception exc)
            {
                status = false;
                exc.ToString();
            }

            return status;
        }

        /// <summary>
        /// Builds one findings table from all listed projects. For each file it reads every input
        /// column, relabels the leading headers, adds a Source File column, appends metric and
        /// attribute columns, can cut rows down to highlighted subtrees, closes the project and
        /// merges the result. After the loop it strips brackets from array values and retypes
        /// numeric or date headers. Any failure closes the open project and rethrows, so partial
        /// results are lost.
        /// </summary>
        public ExcelData GenerateFindingsFile(List<DirFileElement> projects)
        {
            ExcelData findingsExcelData = new ExcelData();

            try
            {
                foreach (var p in projects)
                {
                    // The extension must carry its own dot: Path "dir", FileName "a" and Extension
                    // ".tpp" give "dir\a.tpp".
                    string project = System.IO.Path.Combine(p.Path, p.FileName);
                    project = project + p.Extension;

                    // Null target headers leave the column list unset, so the dataset's default
                    // input columns come back; the call opens and calculates the file unless it is
                    // already the open project.
                    ExcelData targetExcelData = GetInputDataToExcel(project, null);
                    if (targetExcelData == null)
                    {
                        throw new Exception("TP2016_2.GenerateFindingsFile: InputData not found");
                    }

                    // Relabels header column 3, which GetInputDataToExcel set to Cost Object Name.
                    targetExcelData.Data[0, 3] = "Definition Name";

                    // Set before AddColumn(4), so index 6 counts columns in the grid as
                    // GetInputDataToExcel returned it.
                    targetExcelData.Data[0, 6] = "Start Date (Date;;Input)";
                    targetExcelData.AddColumn(4);

                    targetExcelData.Data[0, 4] = "Source File";
                    // Starts at 1 so the header row keeps its label; every data row gets the same
                    // file name and extension.
                    for (int i = 1; i < targetExcelData.RowCnt; i++)
                    {
                        targetExcelData.Data[i, 4] = p.FileName + p.Extension;
                    }
                    // The path matches projName, so GetProjectFromFile reuses the project opened
                    // for the input read without opening or calculating it again.
                    ExcelData metricData = GetMetricDataToExcel(project, null);
                    if (targetExcelData != null)
                    {
                        targetExcelData.AppendEData(metricData, 4);
                    }
                    // Attribute columns come after the metric columns, also with offset 4.
                    ExcelData attrData = GetAttributeDataToExcel(project, null);
                    if (targetExcelData != null)
                    {
                        targetExcelData.AppendEData(attrData, 4);
                    }
                    // Highlight indexes count data rows from 0, hence the +1 below to step over
                    // the header; a list that contains 0 skips pruning, so every row stays.
                    if (p.rowsToHighlight != null && p.rowsToHighlight.Count() > 0)
                    {
                        if (!p.rowsToHighlight.Contains(0))
                        {
                            // Row 0 is kept so the pruned table keeps its headers.
                            List<int> rowsToKeep = new List<int>();
                            rowsToKeep.Add(0);

                            foreach (var r in p.rowsToHighlight)
                            {
                                var row = r + 1;
                                // Keeps the highlighted row and every deeper row under it, up to
                                // the next row at the same or a higher level. Example: levels 1,
                                // 2, 3, 2 in rows 1 to 4 and highlight 1 (row 2) keep rows 2 and
                                // 3.
                                int nextAvail = GetNextParentOrSibling(targetExcelData, row);
                                for (int rtk = row; rtk < nextAvail; rtk++)
                                {
                                    // Overlapping subtrees add each row once.
                                    if (!rowsToKeep.Contains(rtk))
                                    {
                                        rowsToKeep.Add(rtk);
                                    }
                                }
                            }

                            targetExcelData.PruneRows(rowsToKeep);
                        }
                    }

                    // Closing resets the Application too, so the next file is read in a new
                    // Application.
                    CloseProject();
                    if (targetExcelData != null)
                    {
                        findingsExcelData.MergeTwoGrids(targetExcelData);
                    }
                }

                // Go over findings columns and remove brackets from temporal values.
                UpdateTemporalValuesWithBrackets(ref findingsExcelData);

                // Go over findings columns and update output headers to indicate number values.
                // This is needed because the gets the input values as text.
                UpdateFindingsHeadersForNumericalCols(ref findingsExcelData);
            }
            catch
            {
                // Closes whatever project the failing step left open before rethrowing, so the
                // next call starts without a stale project.
                CloseProject();
                throw;
            }

            return findingsExcelData;
        }

        /// <summary>
        /// Like GenerateFindingsFile, but limited to the columns named in providedHeaders. The
        /// names are split into input, metric and attribute lists by their ";Input)" or ";Metric)"
        /// suffix, and each list is sent as a ColumnInfo subset. Extra columns are appended with
        /// offset 0 and no Source File column is added. At the end only the header retyping runs;
        /// brackets in array values are left in place.
        /// </summary>
        public ExcelData GenerateFindingsFileFromTemplate(List<string> providedHeaders, List<DirFileElement> projects)
        {
            ExcelData findingsExcelData = new ExcelData();

            try
            {
                // The fixed leading names always start this list, so the input request is never
                // empty.
                string inputHeaderString = GetInputNamesFromTFHeaders(providedHeaders);
                string metricHeaderString = GetMetriNamesFromTFHeaders(providedHeaders);
                string attributeHeaderString = GetAttributeNamesFromTFHeaders(providedHeaders);

                foreach (var p in projects)
                {
                    string project = System.IO.Path.Combine(p.Path, p.FileName);
                    project = project + p.Extension;

                    ExcelData targetExcelData = GetInputDataToExcel(project, inputHeaderString);
                    if (targetExcelData == null)
                    {
                        throw new Exception("TP2016_2.GenerateFindingsFile: InputData not found");
                    }

                    // An empty metric list skips the metric read entirely, because an empty subset
                    // would make GetMetricDataToExcel return every metric column.
                    if (metricHeaderString.Count() > 0)
                    {
                        ExcelData metricData = GetMetricDataToExcel(project, metricHeaderString);
                        if (targetExcelData != null)
                        {
                            targetExcelData.AppendEData(metricData, 0);
                        }
                    }
                    if (attributeHeaderString.Count() > 0)
                    {
                        ExcelData attrData = GetAttributeDataToExcel(project, attributeHeaderString);
                        if (targetExcelData != null)
                        {
                            targetExcelData.AppendEData(attrData, 0);
                        }
                    }
                    // Same subtree pruning as in GenerateFindingsFile.
                    if (p.rowsToHighlight != null && p.rowsToHighlight.Count() > 0)
                    {
                        if (!p.rowsToHighlight.Contains(0))
                        {
                            List<int> rowsToKeep = new List<int>();
                            rowsToKeep.Add(0);

                            foreach (var r in p.rowsToHighlight)
                            {
                                var row = r + 1;
                                int nextAvail = GetNextParentOrSibling(targetExcelData, row);
                                for (int rtk = row; rtk < nextAvail; rtk++)
                                {
                                    if (!rowsToKeep.Contains(rtk))
                                    {
                                        rowsToKeep.Add(rtk);
                                    }
                                }
                            }

                            targetExcelData.PruneRows(rowsToKeep);
                        }
                    }

                    CloseProject();
                    if (targetExcelData != null)
                    {
                        findingsExcelData.MergeTwoGrids(targetExcelData);
                    }
                }

                // Go over findings columns and update output headers to indicate number values.
                // This is needed because the gets the input values as text.
                UpdateFindingsHeadersForNumericalCols(ref findingsExcelData);
            }
            catch
            {
                CloseProject();
                throw;
            }

            return findingsExcelData;
        }

        /// <summary>
        /// Produces one row per project with estimated cost summed by activity type: Development,
        /// Production and Operation and Support go to columns 1 to 3, and activities of any other
        /// type are ignored.
        /// </summary>
        public ExcelData GetCostByPhase(List<DirFileElement> projects)
        {
            ExcelData findingsExcelData = new ExcelData();

            // One header row plus one row per project, four columns.
            findingsExcelData.SetDataSize(projects.Count() + 1, 4);

            findingsExcelData.SetCell(0, 0, "Cost");
            findingsExcelData.SetCell(0, 1, "Development");
            findingsExcelData.SetCell(0, 2, "Production");
            findingsExcelData.SetCell(0, 3, "Operation and Support");

            int row = 1;

            foreach (DirFileElement df in projects)
            {
                // Opens and calculates the file unless it is already the open project; the result
                // goes into the shared field so that CloseProject below closes it.
                tpProj = GetProjectFromFile(df.GetFullPath());

                // Column 0 holds the project's own Name, while the other cost tables use the file
                // name.
                findingsExcelData.SetCell(row, 0, tpProj.Name);

                double devCost = 0.0;
                double prodCost = 0.0;
                double OSCost = 0.0;

                foreach(TruePlanningApi_16_2.CostObject co in tpProj.CostObjects)
                {
                    foreach(TruePlanningApi_16_2.Activity act in co.Activities)
                    {
                        if (act.Definition.ActivityType == TruePlanningApi_16_2.ActivityTypeEnum.Development)
                        {
                            devCost += Convert.ToDouble(act.EstimatedCost);
                        }
                        else if (act.Definition.ActivityType == TruePlanningApi_16_2.ActivityTypeEnum.Production)
                        {
                            prodCost += Convert.ToDouble(act.EstimatedCost);
                        }
                        else if (act.Definition.ActivityType == TruePlanningApi_16_2.ActivityTypeEnum.OperationAndSupport)
                        {
                            OSCost += Convert.ToDouble(act.EstimatedCost);
                        }
                    }
                }

                findingsExcelData.SetCell(row, 1, devCost);
                findingsExcelData.SetCell(row, 2, prodCost);
                findingsExcelData.SetCell(row, 3, OSCost);

                // Closed per project so the next file opens in a new Application.
                CloseProject();

                row++;
            }

            return findingsExcelData;
        }

        /// <summary>
        /// Returns a two-column table of file name and Estimated Cost per project. It requests only
        /// that metric and reads row 1, column 0, which is the first data cell under the header
        /// row.
        /// </summary>
        public ExcelData GetProjectEstimatedCost(List<DirFileElement> projects)
        {
            ExcelData findingsExcelData = new ExcelData();

            try
            {

                string targetHeaders = "Estimated Cost";

                // Sized for every project up front, but a row is filled only when a metric table
                // comes back, so trailing rows stay empty when some projects return null.
                findingsExcelData.SetDataSize(projects.Count() + 1, 2);

                findingsExcelData.SetCell(0, 0, "Project Name");
                findingsExcelData.SetCell(0, 1, "Estimated Cost");

                int row = 1;

                foreach (DirFileElement p in projects)
                {
                    string project = Path.Combine(p.Path, p.FileName);
                    project += p.Extension;

                    ExcelData estimatedCost = GetMetricDataToExcel(project, targetHeaders);
                    if (estimatedCost != null)
                    {
                        double cost = Convert.ToDouble(estimatedCost.GetCell(1, 0));
                        findingsExcelData.SetCell(row, 0, p.FileName);
                        findingsExcelData.SetCell(row, 1, cost);
                        // Advances only after a row is written, so filled rows stay contiguous.
                        row++;
                    }
                    CloseProject();

                }
            }
            catch
            {
                CloseProject();
                throw;
            }

            return findingsExcelData;
        }

        /// <summary>
        /// Same flow as GetProjectEstimatedCost, but for the Labor Requirement metric; the column 1
        /// header text is written exactly as given.
        /// </summary>
        public ExcelData GetProjectLaborRequirement(List<DirFileElement> projects)
        {
            ExcelData findingsExcelData = new ExcelData();

            try
            {

                string targetHeaders = "Labor Requirement";

                findingsExcelData.SetDataSize(projects.Count() + 1, 2);

                findingsExcelData.SetCell(0, 0, "Project Name");
                findingsExcelData.SetCell(0, 1, "Labor Requirment");

                int row = 1;

                foreach (DirFileElement p in projects)
                {
                    string project = Path.Combine(p.Path, p.FileName);
                    project += p.Extension;

                    ExcelData laborRequirement = GetMetricDataToExcel(project, targetHeaders);
                    if (laborRequirement != null)
                    {
                        // Holds the labor requirement value from the first data cell, despite the
                        // variable name.
                        double cost = Convert.ToDouble(laborRequirement.GetCell(1, 0));
                        findingsExcelData.SetCell(row, 0, p.FileName);
                        findingsExcelData.SetCell(row, 1, cost);
                        row++;
                    }
                    CloseProject();

                }
            }
            catch
            {
                CloseProject();
                throw;
            }

            return findingsExcelData;
        }

        /// <summary>
        /// Reads Estimated Cost and Labor Requirement in one metric request per project and writes
        /// file name, cost and requirement. Unlike the two single-metric methods, a failure on one
        /// project is swallowed and that project is left out, so the table holds only the projects
        /// that succeeded.
        /// </summary>
        public ExcelData GetProjectECandLR(List<DirFileElement> projects)
        {
            ExcelData findingsExcelData = new ExcelData();

            try
            {

                // Semicolons separate the requested names; below, column 0 is read as cost and
                // column 1 as requirement, matching the order in this list.
                string targetHeaders = "Estimated Cost;Labor Requirement";

                findingsExcelData.SetDataSize(projects.Count() + 1, 3);

                findingsExcelData.SetCell(0, 0, "Project Name");
                findingsExcelData.SetCell(0, 1, "Estimated Cost");
                findingsExcelData.SetCell(0, 2, "Labor Requirment");

                int row = 1;

                foreach (DirFileElement p in projects)
                {
                    try
                    {
                        string project = Path.Combine(p.Path, p.FileName);
                        project += p.Extension;

                        ExcelData laborRequirement = GetMetricDataToExcel(project, targetHeaders);
                        if (laborRequirement != null)
                        {
                            double cost = Convert.ToDouble(laborRequirement.GetCell(1, 0));
                            double req = Convert.ToDouble(laborRequirement.GetCell(1, 1));
                            findingsExcelData.SetCell(row, 0, p.FileName);
                            findingsExcelData.SetCell(row, 1, cost);
                            findingsExcelData.SetCell(row, 2, req);
                            row++;
                        }
                    }
                    catch(Exception exc)
                    {
                        exc.ToString();
                    }
                    finally
                    {
                        // Runs after success or failure, so each project is closed before the next
                        // one opens.
                        CloseProject();
                    }
                }
            }
            catch
            {
                // Reached only by failures outside the per-project try, such as sizing the table
                // or writing the headers.
                CloseProject();
                throw;
            }

            return findingsExcelData;
        }

        /// <summary>
        /// Raised by LogMsg with the message and thread id; with no subscribers, messages go
        /// nowhere.
        /// </summary>
        public event EventHandler<TP2016Msg_EventArgs> LogMsgEvent;

        /// <summary>Processes the command.</summary>
        /// <param name="data">The Command/Command Data from the TrueEditor (Presentation Layer).</param>
        /// <returns>A json formatted string containing the response to the passed command = success or error, list of projects or a list of inputs.  The presentation layer will process the returned string  and display the results appropriately.</returns>
        public string ProcessCommand(string data)
        {
            // Every outcome is returned as a string: handler results pass through unchanged, and
            // exceptions from parsing or from handlers become an Error JSON message instead of
            // propagating.
            string returnMsg = string.Empty;
            try
            {
                // first get the command - this determines what steps we carry out next.
                List<string> cmdList = JsonTools.ProcessForCmdAndCmdData(data);

                string command = string.Empty;
                string cmdData = string.Empty;
                // A missing command leaves it empty and falls to the default case; a missing
                // second element leaves cmdData empty, and each handler then returns its own error
                // text.
                if (cmdList.Count() > 0)
                {
                    command = cmdList.First();
                }
                if (cmdList.Count() > 1)
                {
                    cmdData = cmdList[1];
                }

                switch (command)
                {

                    // this command expects cmdData to be a project file name (and path)
                    // it saves this data in a field for future use.
                    case "OpenProject":
                        {
                            returnMsg = OpenProject(cmdData);
                        }
                        break;

                    case "GetInputData":
                        {
                            returnMsg = GetInputData(cmdData);
                        }
                        break;

                    case "GetInputSubset":
                        {
                            returnMsg = GetInputSubset(cmdData);
                        }
                        break;

                    // this package expects the data in the JSON format.
                    // It parses the output elements and builds a new dataset to update the project.
                    case "UpdateProject":
                        {
                            // Gets the raw data rather than cmdData, because UpdateProject parses
                            // both the command data and the grid tuples from the full JSON.
                            returnMsg = UpdateProject(data);
                        }
                        break;

                    case "GetAllInputHeaders":
                        {
                            returnMsg = GetAllInputHeaders(cmdData);
                        }
                        break;

                    case "SaveProject":
                        {
                            returnMsg = SaveProject();
                        }
                        break;
                    case "GetAllMetricHeaders":
                        {
                            returnMsg = GetAllMetricHeaders(cmdData);
                        }
                        break;
                    case "GetMetricData":
                        {
                            returnMsg = GetMetricData(cmdData);
                        }
                        break;

                    case "GetMetricSubset":
                        {
                            returnMsg = GetMetricSubset(cmdData);
                        }
                        break;

                    case "CmdGetWorksheetSetData":
                        {
                            returnMsg = GetWorksheetSetData(cmdData);
                        }
                        break;

                    case "CmdUpdateWorksheetSetData":
                        {
                            // Also takes the whole JSON, since the tuple count and the grid are
                            // read from it.
                            returnMsg = UpdateWorksheetSetData(data);
                        }
                        break;
                    case "CmdGetAttributeData":
                        {
                            returnMsg = GetAttributeData(cmdData);
                        }
                        break;

                    case "CmdUpdateAttributeData":
                        {
                            // Whole JSON again, for the same reason.
                            returnMsg = UpdateAttributeData(data);
                        }
                        break;

                    case "CalculateProject":
                        {
                            returnMsg = CalculateProject(cmdData);
                        }
                        break;

                    default:
                        // The error text repeats the full input data.
                        returnMsg = JsonTools.GenerateSimpleJsonCmdString("Error", String.Format("Invalid or no command supplied: {0}", data));
                        break;
                }
            }
            catch (Exception exc)
            {
                returnMsg = JsonTools.GenerateSimpleJsonCmdString("Error", exc.ToString());
            }
            return returnMsg;
        }
        #endregion

        #region Implementation
        /// <summary>
        /// Reads the whole file at a fixed local path into one string; if the file does not exist,
        /// the StreamReader constructor throws.
        /// </summary>
        public string GetProjectDataFromFile()
        {
            string rv = String.Empty;
            using (StreamReader sr = new StreamReader(@"c:\a\jsonSample.txt"))
            {
                rv = sr.ReadToEnd();
            }
            return rv;
        }
        #endregion

        #region PRIVATE METHODS

        /// <summary>
        /// OpenProject - this function expects a project name in cmd.  If a project is already open it is
        /// closed first, then the requested project is opened.
        /// </summary>
        /// <param name="pName"></param>
        /// <returns></returns>
        private string OpenProject(string pName)
        {
            // Unlike GetProjectFromFile, it does not calculate the project after opening. Success
            // returns an empty string rather than JSON; failures return Error JSON.
            string returnMsg = string.Empty;
            try
            {
                LogMsg("TP2016.OpenProject - Getting project");

                // Sanity check
                pName = pName.Replace(";", "");
                // Semicolons are already removed, so "a.tpp;" opens "a.tpp" and a value made only
                // of semicolons counts as empty.
                if (string.IsNullOrEmpty(pName))
                {
                    return "Valid Project Name not provided";
                }

                // An open project is closed even when it is the same file, so that file is opened
                // again.
                if (tpProj != null && ProjectOpen)
                {
                    CloseProject();
                }
                if (tpApp == null)
                {
                    tpApp = new TruePlanningApi_16_2.Application();
                }
                if (tpProj == null)
                {
                    LogMsg(String.Format("Project {0} found, about to open", pName));
                    tpProj = tpApp.OpenProject(pName, Type.Missing, Type.Missing);
                    ProjectOpen = true;
                    LogMsg(String.Format("Project {0} open", pName));
                    // The full path is stored so that GetProjectFromFile recognises a later
                    // request for the same file.
                    projName = pName;
                    projPath = System.IO.Path.GetDirectoryName(pName);
                    projFileName = System.IO.Path.GetFileNameWithoutExtension(pName);
                }
                LogMsg("TP2016.OpenProject - Complete");
            }
            catch (Exception exc)
            {
                returnMsg = JsonTools.GenerateSimpleJsonCmdString("Error", exc.ToString());
            }
            return returnMsg;
        }
        /// <summary>
        /// Returns every input tuple of the project as sparse-grid JSON; the row descriptor is used
        /// only for its row count.
        /// </summary>
        private string GetInputData(string pName)
        {
            string returnMsg = string.Empty;
            try
            {
                LogMsg("TP2016.GetInputData - Getting project");

                // Sanity check
                if (string.IsNullOrEmpty(pName))
                {
                    return "Valid Project Name not provided";
                }

                tpProj = GetProjectFromFile(pName);

                LogMsg("TP2016.GetInputData - Getting DataSet");
                string dsName = "CProjectElementInputDataEngine";
                // The options are created for the named dataset, bound to this project by its Id
                // and filled by GetGridOptions before GetDataSet; the read and update methods
                // below repeat this sequence.
                TruePlanningApi_16_2.GridOptions gOptions = tpApp.NewGridOptions(dsName);
                gOptions.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(gOptions);

                tpInpDS = tpApp.GetDataSet(gOptions);



                LogMsg("TP2016.GetInputData - Processing Data");
                // When there is no grid, the caller gets an empty string rather than JSON.
                if (tpInpDS.GetDataGridCount() < 1)
                {
                    return string.Empty;
                }


                object[,] rowHeaders = tpInpDS.GetRowDescriptor(0);
                object[,] values = tpInpDS.GetGrid(0);
                // Turns array-valued cells into bracketed text before serialising.
                ConvertToStrings(ref values);

                int arraySize = values.GetLength(0);


                // arraySize is the tuple count, the first dimension of values, and the last
                // argument is the number of row descriptors.
                returnMsg = JsonTools.GetJsonForSparseGrid("NoCommand", string.Empty, values, arraySize, rowHeaders.GetLength(0));



                LogMsg("TP2016.GetProjectData - Complete");

                tpInpDS.ClearData();

            }
            catch (Exception exc)
            {
                returnMsg = JsonTools.GenerateSimpleJsonCmdString("Error", exc.ToString());
            }
            return returnMsg;
        }
        /// <summary>
        /// Reads the input grid of one project file into an ExcelData table with a header row, each
        /// header tagged "(Text;;Input)". It then overwrites the leading headers with Level, Row,
        /// Name and Cost Object Name, plus Worksheet Set for worksheet-set requests. Returns null
        /// for an empty path or when there is no grid; other failures are logged and rethrown.
        /// </summary>
        private ExcelData GetInputDataToExcel(string pName, string targetHeaders)
        {
            ExcelData returnED = null;
            try
            {
                LogMsg("TP2016.GetInputData - Getting project");

                // Sanity check
                if (string.IsNullOrEmpty(pName))
                {
                    return null;
                }

                bool isWSSet = false;
                // Worksheet-set mode is chosen only when the subset contains "WORKSHEET SET;",
                // which is how GetInputNamesFromTFHeaders writes it.
                if (!string.IsNullOrEmpty(targetHeaders) && targetHeaders.ToUpper().Contains("WORKSHEET SET;"))
                {
                    isWSSet = true;
                }
                if (isWSSet)
                {
                    // Maps the caller's leading names to the dataset's column names. The pattern
                    // ends with a semicolon, so it matches only when at least one more column
                    // follows. Example: "Level;Row;Name;Worksheet Set;Definition Name;Mass"
                    // becomes "Indent;Row;Name;WorksheetSetName;Cost Object Name;Mass".
                    targetHeaders = targetHeaders.Replace($"Level;Row;Name;Worksheet Set;Definition Name;", $"Indent;Row;Name;WorksheetSetName;Cost Object Name;");
                }
                else if (!string.IsNullOrEmpty(targetHeaders))
                {
                    // The non-worksheet case still requests WorksheetSetName, so five leading
                    // columns come back and column 4 is removed further down.
                    targetHeaders = targetHeaders.Replace($"Level;Row;Name;Definition Name;", $"Indent;Row;Name;WorksheetSetName;Cost Object Name;");
                }
                tpProj = GetProjectFromFile(pName);

                LogMsg("TP2016.GetInputData - Getting DataSet");
                string dsName = "CProjectElementInputDataEngine";
                TruePlanningApi_16_2.GridOptions gOptions = tpApp.NewGridOptions(dsName);
                gOptions.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(gOptions);
                // Null or empty headers leave ColumnInfo unset, which requests the dataset's
                // default columns.
                if (targetHeaders != null && targetHeaders.Length > 0)
                {
                    gOptions.SetFeatureList("ColumnInfo", targetHeaders);
                }
                tpInpDS = tpApp.GetDataSet(gOptions);



                LogMsg("TP2016.GetInputData - Processing Data");
                if (tpInpDS.GetDataGridCount() < 1)
                {
                    return null;
                }


                object[,] rowHeaders = tpInpDS.GetRowDescriptor(0);
                object[,] inputColumnHeaders = tpInpDS.GetColumnDescriptor(0);

                int headerSize = inputColumnHeaders.GetLength(0);
                // Null descriptor entries are skipped and stay blank in the header row.
                for (int i1 = 0; i1 < headerSize; i1++)
                {
                    if (inputColumnHeaders[i1, 0] != null)
                    {
                        string header = inputColumnHeaders[i1, 0].ToString();
                        // Example: "Mass" becomes "Mass (Text;;Input)";
                        // UpdateFindingsHeadersForNumericalCols may later change Text to Number or
                        // Date.
                        header = $"{header} (Text;;Input)";
                        inputColumnHeaders[i1, 0] = header;
                    }
                }

                object[,] values = tpInpDS.GetGrid(0);
                ConvertToStrings(ref values);

                returnED = GetExcelDataAndHeadersFromTPData(rowHeaders, inputColumnHeaders, values);
                if (!isWSSet)
                {
                    // Indexes here refer to ExcelData columns after the table is built; this also
                    // runs when targetHeaders is null.
                    returnED.RemoveColumn(4);
                }
                // Both branches write columns 0 to 3, so the leading labels are the same whatever
                // the descriptors contained.
                returnED.SetCell(0, 0, "Level");
                returnED.SetCell(0, 1, "Row (Number;;Input)");
                returnED.SetCell(0, 2, "Name");
                if (isWSSet)
                {
                    returnED.SetCell(0, 3, "Cost Object Name");
                    returnED.SetCell(0, 4, "Worksheet Set");
                }
                else
                {
                    returnED.SetCell(0, 3, "Cost Object Name");
                }


                LogMsg("TP2016.GetProjectData - Complete");

                tpInpDS.ClearData();

            }
            catch (Exception exc)
            {
                LogMsg(exc.ToString());
                throw;
            }
            return returnED;
        }
        /// <summary>
        /// Expects data in the form "path;Header1;Header2": the text before the first semicolon is
        /// the project path and the rest is sent as the ColumnInfo list. Data with no semicolon
        /// makes Substring throw, which comes back as Error JSON.
        /// </summary>
        private string GetInputSubset(string data)
        {
            string returnMsg = string.Empty;
            try
            {
                LogMsg("TP2016.GetInputSubset - Getting project");

                int indexCmdData = data.IndexOf(";");
                string targetHeaders = data.Substring(indexCmdData + 1);
                string pName = data.Substring(0, indexCmdData);

                // Sanity check
                if (string.IsNullOrEmpty(pName))
                {
                    return "Valid Project Name not provided";
                }

                tpProj = GetProjectFromFile(pName);


                LogMsg("TP2016.GetInputSubset - setup header subset");
                string dsName = "CProjectElementInputDataEngine";
                TruePlanningApi_16_2.GridOptions gOptions = tpApp.NewGridOptions(dsName);
                gOptions.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(gOptions);
                gOptions.SetFeatureList("ColumnInfo", targetHeaders);

                tpInpDS = tpApp.GetDataSet(gOptions);


                LogMsg("TP2016.GetInputSubset - Getting DataSet");

                tpInpDS = tpApp.GetDataSet(gOptions);


                LogMsg("TP2016.GetInputSubset - Processing Data");
                if (tpInpDS.GetDataGridCount() < 1)
                {
                    return string.Empty;
                }


                object[,] rowHeaders = tpInpDS.GetRowDescriptor(0);
                object[,] values = tpInpDS.GetGrid(0);
                ConvertToStrings(ref values);

                int arraySize = values.GetLength(0);


                returnMsg = JsonTools.GetJsonForSparseGrid("NoCommand", string.Empty, values, arraySize, rowHeaders.GetLength(0));



                LogMsg("TP2016.GetInputSubset - Complete");

                tpInpDS.ClearData();

            }
            catch (Exception exc)
            {
                returnMsg = JsonTools.GenerateSimpleJsonCmdString("Error", exc.ToString());
            }
            return returnMsg;

        }

        /// <summary>
        /// Metric version of GetInputData: returns all metric tuples as sparse-grid JSON, using
        /// tpMetDS.
        /// </summary>
        private string GetMetricData(string pName)
        {
            string returnMsg = string.Empty;
            try
            {
                LogMsg("TP2016.GetMetricData - Getting project");

                // Sanity check
                if (string.IsNullOrEmpty(pName))
                {
                    return "Valid Project Name not provided";
                }

                tpProj = GetProjectFromFile(pName);

                LogMsg("TP2016.GetMetricData - Getting DataSet");
                string dsName = "CProjectElementMetricDataEngine";
                TruePlanningApi_16_2.GridOptions gOptions = tpApp.NewGridOptions(dsName);
                gOptions.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(gOptions);

                tpMetDS = tpApp.GetDataSet(gOptions);



                LogMsg("TP2016.GetMetricData - Processing Data");
                if (tpMetDS.GetDataGridCount() < 1)
                {
                    return string.Empty;
                }


                object[,] rowHeaders = tpMetDS.GetRowDescriptor(0);
                object[,] values = tpMetDS.GetGrid(0);
                ConvertToStrings(ref values);

                int arraySize = values.GetLength(0);


                returnMsg = JsonTools.GetJsonForSparseGrid("NoCommand", string.Empty, values, arraySize, rowHeaders.GetLength(0));



                LogMsg("TP2016.GetMetricData - Complete");

                tpMetDS.ClearData();

            }
            catch (Exception exc)
            {
                returnMsg = JsonTools.GenerateSimpleJsonCmdString("Error", exc.ToString());
            }
            return returnMsg;

        }
        /// <summary>
        /// Reads the metric grid into an ExcelData table, limited to targetHeaders when given, with
        /// headers tagged "(Text;;Metric)". It stores the dataset in tpInpDS, replacing any input
        /// dataset handle held there. Returns null for an empty path or when there is no grid.
        /// </summary>
        private ExcelData GetMetricDataToExcel(string pName, string targetHeaders)
        {
            ExcelData returnED = null;
            try
            {
                LogMsg("TP2016.GetMetricDataToExcel - Getting project");

                // Sanity check
                if (string.IsNullOrEmpty(pName))
                {
                    return null;
                }

                tpProj = GetProjectFromFile(pName);

                LogMsg("TP2016.GetInputData - Getting DataSet");
                string dsName = "CProjectElementMetricDataEngine";
                TruePlanningApi_16_2.GridOptions gOptions = tpApp.NewGridOptions(dsName);
                gOptions.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(gOptions);
                if (targetHeaders != null && targetHeaders.Length > 0)
                {
                    gOptions.SetFeatureList("ColumnInfo", targetHeaders);
                }
                tpInpDS = tpApp.GetDataSet(gOptions);



                LogMsg("TP2016.GetMetricDataToExcel - Processing Data");
                if (tpInpDS.GetDataGridCount() < 1)
                {
                    return null;
                }


                object[,] rowHeaders = tpInpDS.GetRowDescriptor(0);
                object[,] metricColumnHeaders = tpInpDS.GetColumnDescriptor(0);

                int headerSize = metricColumnHeaders.GetLength(0);
                for (int i1 = 0; i1 < headerSize; i1++)
                {
                    if (metricColumnHeaders[i1, 0] != null)
                    {
                        string header = metricColumnHeaders[i1, 0].ToString();
                        // Example: "Estimated Cost" becomes "Estimated Cost (Text;;Metric)";
                        // GetMetriNamesFromTFHeaders removes this suffix again when a template is
                        // read.
                        header = $"{header} (Text;;Metric)";
                        metricColumnHeaders[i1, 0] = header;
                    }
                }

                object[,] values = tpInpDS.GetGrid(0);
                ConvertToStrings(ref values);

                returnED = GetExcelDataAndHeadersFromTPData(rowHeaders, metricColumnHeaders, values);


                LogMsg("TP2016.GetMetricDataToExcel - Complete");

                tpInpDS.ClearData();

            }
            catch (Exception exc)
            {
                LogMsg(exc.ToString());
                throw;
            }
            return returnED;
        }
        /// <summary>
        /// Same "path;headers" split as GetInputSubset, run against the metric dataset.
        /// </summary>
        private string GetMetricSubset(string data)
        {
            string returnMsg = string.Empty;
            try
            {
                LogMsg("TP2016.GetMetricSubset - Getting project");

                int indexCmdData = data.IndexOf(";");
                string targetHeaders = data.Substring(indexCmdData + 1);
                string pName = data.Substring(0, indexCmdData);

                // Sanity check
                if (string.IsNullOrEmpty(pName))
                {
                    return "Valid Project Name not provided";
                }

                tpProj = GetProjectFromFile(pName);

                LogMsg("TP2016.GetMetricSubset - setup header subset");
                string dsName = "CProjectElementMetricDataEngine";
                TruePlanningApi_16_2.GridOptions gOptions = tpApp.NewGridOptions(dsName);
                gOptions.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(gOptions);
                gOptions.SetFeatureList("ColumnInfo", targetHeaders);

                LogMsg("TP2016.GetMetricSubset - Getting DataSet");
                tpMetDS = tpApp.GetDataSet(gOptions);


                LogMsg("TP2016.GetMetricSubset - Processing Data");
                if (tpMetDS.GetDataGridCount() < 1)
                {
                    return string.Empty;
                }


                object[,] rowHeaders = tpMetDS.GetRowDescriptor(0);
                object[,] values = tpMetDS.GetGrid(0);
                ConvertToStrings(ref values);

                int arraySize = values.GetLength(0);


                returnMsg = JsonTools.GetJsonForSparseGrid("NoCommand", string.Empty, values, arraySize, rowHeaders.GetLength(0));



                LogMsg("TP2016.GetMetricSubset - Complete");

                tpMetDS.ClearData();

            }
            catch (Exception exc)
            {
                returnMsg = JsonTools.GenerateSimpleJsonCmdString("Error", exc.ToString());
            }
            return returnMsg;

        }
        /// <summary>
        /// Writes an edited input grid back to the open project. It splits cmdData like
        /// GetInputSubset to get the ColumnInfo list, reads the tuple count and grid from the full
        /// JSON, turns array cells into bracketed text and passes the grid to SetGrid. The dataset
        /// is bound to tpProj.Id, the currently open project, whatever path cmdData contains.
        /// </summary>
        private string UpdateProject(string data)
        {
            string returnMsg = string.Empty;
            try
            {
                LogMsg("TP2016.UpdateProject - Start");
                // Needs a project opened by an earlier command; otherwise it returns Error JSON.
                if (!ProjectOpen)
                {
                    throw new Exception("Project Not open");
                }
                #region setup grid
                LogMsg("TP2016.UpdateProject - Getting input list from Json");
                List<string> cmdList = JsonTools.ProcessForCmdAndCmdData(data);
                string command = string.Empty;
                string cmdData = string.Empty;
                if (cmdList.Count() > 0)
                {
                    command = cmdList.First();
                }
                if (cmdList.Count() > 1)
                {
                    cmdData = cmdList[1];
                }

                // cmdData has the form "path;headers"; only the headers part is used, to choose
                // the columns.
                int indexCmdData = cmdData.IndexOf(";");
                string targetHeaders = cmdData.Substring(indexCmdData + 1);
                string pName = cmdData.Substring(0, indexCmdData);

                LogMsg("TP2016.GetInputSubset - setup header subset");
                string dsName = "CProjectElementInputDataEngine";
                TruePlanningApi_16_2.GridOptions gOptions = tpApp.NewGridOptions(dsName);
                gOptions.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(gOptions);
                gOptions.SetFeatureList("ColumnInfo", targetHeaders);

                LogMsg("TP2016.UpdateProject - Getting TP Dataset");
                tpInpDS = tpApp.GetDataSet(gOptions);
                #endregion
                #region Get RowCnt from JSON data
                LogMsg("TP2016.UpdateProject - Getting RowCnt from JSON data");
                // The tuple count sets the size of the object array built from the JSON.
                int rowCnt = JsonTools.GetTupleCntFromJson(data);
                LogMsg(String.Format("TP2016.UpdateProject - {0} tuples", rowCnt));
                #endregion
                #region Geting Object array from JSON data
                LogMsg("TP2016.UpdateProject - Gettong Object array from JSON data");
                object[,] values = JsonTools.GetGridFromJson(data, rowCnt);
                ConvertToStrings(ref values);
                #endregion
                #region update this grid
                LogMsg("TP2016.UpdateProject - Updating dataset");
                tpInpDS.SetGrid(0, gOptions, values);
                LogMsg("TP2016.UpdateProject - Successfully updated dataset");
                // Success JSON is produced only after SetGrid returns without throwing.
                returnMsg = JsonTools.GenerateSimpleJsonCmdString("Success", string.Empty);
                #endregion
            }
            catch (Exception exc)
            {
                LogMsg(String.Format("TP2016.UpdateProject - error: {0}", exc.ToString()));
                returnMsg = JsonTools.GenerateSimpleJsonCmdString("Error", exc.ToString());
            }
            return returnMsg;
        }

        /// <summary>
        /// Returns only the input column descriptors as header JSON, after passing them through
        /// ConvertToStrings.
        /// </summary>
        private string GetAllInputHeaders(string pName)
        {
            string returnMsg = string.Empty;
            try
            {
                LogMsg("TP2016.GetAllInputHeaders - Getting project");

                // Sanity check
                if (string.IsNullOrEmpty(pName))
                {
                    return "Valid Project Name not provided";
                }

                tpProj = GetProjectFromFile(pName);

                LogMsg("TP2016.GetAllInputHeaders - Getting DataSet");
                string dsName = "CProjectElementInputDataEngine";
                TruePlanningApi_16_2.GridOptions gOptions = tpApp.NewGridOptions(dsName);
                gOptions.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(gOptions);

                tpInpDS = tpApp.GetDataSet(gOptions);



                LogMsg("TP2016.GetAllInputHeaders - Processing Data");
                if (tpInpDS.GetDataGridCount() < 1)
                {
                    return string.Empty;
                }


                object[,] columnHeaders = tpInpDS.GetColumnDescriptor(0);
                ConvertToStrings(ref columnHeaders);

                int arraySize = columnHeaders.GetLength(0);


                returnMsg = JsonTools.GetJsonForHeaders("NoCommand", string.Empty, columnHeaders, arraySize);



                LogMsg("TP2016.GetAllInputHeaders - Complete");

                tpInpDS.ClearData();

            }
            catch (Exception exc)
            {
                returnMsg = JsonTools.GenerateSimpleJsonCmdString("Error", exc.ToString());
            }
            return returnMsg;
        }
        /// <summary>
        /// Builds an ExcelData from the input column descriptors through GetExcelDataFromTPData;
        /// returns null for an empty path or when there is no grid.
        /// </summary>
        private ExcelData GetAllInputHeadersToExcel(string pName)
        {
            ExcelData returnED = null;
            try
            {
                LogMsg("TP2016.GetAllInputHeaders - Getting project");

                // Sanity check
                if (string.IsNullOrEmpty(pName))
                {
                    return null;
                }

                tpProj = GetProjectFromFile(pName);

                LogMsg("TP2016.GetAllInputHeaders - Getting DataSet");
                string dsName = "CProjectElementInputDataEngine";
                TruePlanningApi_16_2.GridOptions gOptions = tpApp.NewGridOptions(dsName);
                gOptions.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(gOptions);

                tpInpDS = tpApp.GetDataSet(gOptions);



                LogMsg("TP2016.GetAllInputHeaders - Processing Data");
                if (tpInpDS.GetDataGridCount() < 1)
                {
                    return null;
                }


                object[,] columnHeaders = tpInpDS.GetColumnDescriptor(0);
                ConvertToStrings(ref columnHeaders);

                returnED = GetExcelDataFromTPData(columnHeaders);


                LogMsg("TP2016.GetAllInputHeaders - Complete");

                tpInpDS.ClearData();

            }
            catch (Exception exc)
            {
                LogMsg(exc.ToString());
                throw;
            }
            return returnED;
        }

        /// <summary>
        /// Metric version of GetAllInputHeaders; the descriptors go to JSON without
        /// ConvertToStrings.
        /// </summary>
        private string GetAllMetricHeaders(string pName)
        {
            string returnMsg = string.Empty;
            try
            {
                LogMsg("TP2016.GetAllMetricHeaders - Getting project");

                // Sanity check
                if (string.IsNullOrEmpty(pName))
                {
                    return "Valid Project Name not provided";
                }

                tpProj = GetProjectFromFile(pName);

                LogMsg("TP2016.GetAllMetricHeaders - Getting DataSet");
                string dsName = "CProjectElementMetricDataEngine";
                TruePlanningApi_16_2.GridOptions gOptions = tpApp.NewGridOptions(dsName);
                gOptions.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(gOptions);
                tpMetDS = tpApp.GetDataSet(gOptions);



                LogMsg("TP2016.GetAllMetricHeaders - Processing Data");
                if (tpMetDS.GetDataGridCount() < 1)
                {
                    return string.Empty;
                }


                object[,] columnHeaders = tpMetDS.GetColumnDescriptor(0);

                int arraySize = columnHeaders.GetLength(0);


                returnMsg = JsonTools.GetJsonForHeaders("NoCommand", string.Empty, columnHeaders, arraySize);



                LogMsg("TP2016.GetAllMetricHeaders - Complete");

                tpMetDS.ClearData();

            }
            catch (Exception exc)
            {
                returnMsg = JsonTools.GenerateSimpleJsonCmdString("Error", exc.ToString());
            }
            return returnMsg;

        }
        /// <summary>
        /// Finds a project by name through a session logged in to the connection named "(local)",
        /// instead of by file path. An open project with the same Name is reused and a different
        /// one is closed first. Every session project whose Name equals pName is opened and tpProj
        /// ends as the last match; with no match it returns null.
        /// </summary>
        private TruePlanningApi_16_2.Project GetProject(string pName)
        {
            if (tpProj != null && ProjectOpen)
            {
                if (tpProj.Name == pName)
                {
                    LogMsg("Project already open");
                    return tpProj;
                }
                else
                {
                    CloseProject();
                }
            }
            if (tpApp == null)
            {
                tpApp = new TruePlanningApi_16_2.Application();
            }
            if (tpSes == null)
            {
                // Logs in once; the session is kept until CloseProject logs out.
                tpSes = tpApp.Login(tpApp.Connections.ItemByName("(local)"));
            }
            if (tpProj == null)
            {
                foreach (TruePlanningApi_16_2.Project project in tpSes.Projects)
                {
                    if (project.Name == pName)
                    {
                        LogMsg(String.Format("Project {0} found, about to open", pName));
                        tpProj = project;
                        tpProj.Open();
                        ProjectOpen = true;
                        LogMsg(String.Format("Project {0} open", pName));
                    }
                }
            }

            return tpProj;
        }

        /// <summary>
        /// The opener used by every read. It returns tpProj when the requested path equals projName
        /// ignoring case; otherwise it closes the current project, creates an Application if
        /// needed, opens the file and calculates it. Example: opening "A.tpp" and then requesting
        /// "a.TPP" reuses the project without recalculating it.
        /// </summary>
        private TruePlanningApi_16_2.Project GetProjectFromFile(string pName)
        {
            try
            {
                if (tpProj != null && ProjectOpen)
                {
                    if (projName.ToUpper() == pName.ToUpper())
                    {
                        LogMsg("Project already open");
                        return tpProj;
                    }
                    else
                    {
                        CloseProject();
                    }
                }
                if (tpApp == null)
                {
                    LogMsg("Creating new instance of TP.Application");
                    tpApp = new TruePlanningApi_16_2.Application();
                }
                if (tpProj == null)
                {
                    LogMsg(String.Format("Project {0} found, about to open", pName));
                    tpProj = tpApp.OpenProject(pName, Type.Missing, Type.Missing);
                    // Calculation runs once per open, so values read afterwards are computed; a
                    // reused project is not calculated again.
                    tpProj.Calculate();
                    ProjectOpen = true;
                    LogMsg(String.Format("Project {0} open", pName));
                    projName = pName;
                    projPath = System.IO.Path.GetDirectoryName(pName);
                    projFileName = System.IO.Path.GetFileNameWithoutExtension(pName);
                }
            }
            catch (Exception exc)
            {
                // On any failure the whole Application is closed and the project fields are reset
                // before rethrowing, so the next call starts from a new Application.
                LogMsg(exc.ToString());
                if (tpApp != null)
                {
                    LogMsg("Closing TP.Application");
                    tpApp.CloseApplication();
                    tpApp = null;
                    tpProj = null;
                    ProjectOpen = false;
                    LogMsg("Closed TP.Application");
                }
                throw;
            }
            return tpProj;
        }

        /// <summary>
        /// Closes the project if one is open, logs out any session and drops all API references, so
        /// the next open creates a new Application. With nothing open, the guarded calls are
        /// skipped and the fields are still reset.
        /// </summary>
        private void CloseProject()
        {
            if (tpProj != null && ProjectOpen)
            {
                // Dataset data is cleared before tpProj.Close.
                if (tpInpDS != null)
                {
                    tpInpDS.ClearData();
                }
                if (tpMetDS != null)
                {
                    tpMetDS.ClearData();
                }
                if (tpAttrDS != null)
                {
                    tpAttrDS.ClearData();
                }
                tpProj.Close();
            }
            projName = string.Empty;
            projFileName = string.Empty;
            projPath = string.Empty;
            if (tpSes != null)
            {
                tpSes.Logout();
            }
            tpInpDS = null;
            tpMetDS = null;
            tpProj = null;
            tpSes = null;
            tpApp = null;
            ProjectOpen = false;
        }
        /// <summary>
        /// Appends the managed thread id, so "Start" on thread 7 becomes "Start - Thread ID: 7",
        /// and raises LogMsgEvent only when it has subscribers.
        /// </summary>
        void LogMsg(string inMsg)
        {
            string tid = Thread.CurrentThread.ManagedThreadId.ToString();
            string msg = inMsg + " - Thread ID: " + tid;
            if (LogMsgEvent != null)
            {
                LogMsgEvent(this, new TP2016Msg_EventArgs(msg));
            }
        }
        #endregion

        #region Save - CalculateProject
        /// <summary>
        /// Exports the open project under its file name without extension into its directory and
        /// returns Success JSON unless something throws. Needs a project opened through OpenProject
        /// or GetProjectFromFile, since only those set projFileName and projPath.
        /// </summary>
        private string SaveProject()
        {
            string returnMsg = JsonTools.GenerateSimpleJsonCmdString("Success", string.Empty);
            try
            {
                if (tpProj == null || ProjectOpen == false || String.IsNullOrEmpty(projFileName) || String.IsNullOrEmpty(projPath))
                {
                    throw new Exception("Save Project called when project not open");
                }
                // Removes one trailing backslash before Export, so "C:\" becomes "C:"; the empty
                // case has already been rejected above, so the last index exists.
                if (projPath[projPath.Count()-1] == '\\')
                {
                    projPath = projPath.Remove(projPath.Count() - 1);
                }
                tpProj.Export(projFileName, projPath);
            }
            catch (Exception exc)
            {
                returnMsg = JsonTools.GenerateSimpleJsonCmdString("Error", exc.ToString());
            }
            return returnMsg;
        }
        #endregion

        /// <summary>
        /// Reads the worksheet-set dataset for the file and returns sparse-grid JSON that also
        /// carries the column descriptors.
        /// </summary>
        private string GetWorksheetSetData(string pName)
        {
            string returnMsg = string.Empty;
            try
            {
                LogMsg("TP2016.GetWorksheetSetData - Getting project");

                // Sanity check
                if (string.IsNullOrEmpty(pName))
                {
                    return "Valid Project Name not provided";
                }

                tpProj = GetProjectFromFile(pName);

                LogMsg("TP2016.GetWorksheetSetData - Getting DataSet");
                string dsName = "CWorksheetDataViewLogic";
                TruePlanningApi_16_2.GridOptions gOptions = tpApp.NewGridOptions(dsName);
                gOptions.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(gOptions);

                tpInpDS = tpApp.GetDataSet(gOptions);



                LogMsg("TP2016.GetWorksheetSetData - Processing Data");
                if (tpInpDS.GetDataGridCount() < 1)
                {
                    return string.Empty;
                }

                object[,] rowHeaders = tpInpDS.GetRowDescriptor(0);
                object[,] columnHeaders = tpInpDS.GetColumnDescriptor(0);
                object[,] values = tpInpDS.GetGrid(0);
                ConvertToStrings(ref values);

                int arraySize = values.GetLength(0);


                returnMsg = JsonTools.GetJsonForSparseGridWithHeaders("NoCommand", string.Empty, values, arraySize, rowHeaders.GetLength(0), columnHeaders);



                LogMsg("TP2016.GetWorksheetSetData - Complete");

                tpInpDS.ClearData();

            }
            catch (Exception exc)
            {
                returnMsg = JsonTools.GenerateSimpleJsonCmdString("Error", exc.ToString());
            }
            return returnMsg;

        }
        /// <summary>
        /// Writes a worksheet-set grid from the full JSON to the open project; unlike
        /// UpdateProject, it sets no column subset and passes values as parsed, without
        /// ConvertToStrings.
        /// </summary>
        private string UpdateWorksheetSetData(string data)
        {
            string returnMsg = string.Empty;
            try
            {
                LogMsg("TP2016.UpdateWorksheetSetData - Start");
                if (!ProjectOpen)
                {
                    throw new Exception("Project Not open");
                }

                LogMsg("TP2016.UpdateWorksheetSetData - setup grid");
                string dsName = "CWorksheetDataViewLogic";
                TruePlanningApi_16_2.GridOptions gOptions = tpApp.NewGridOptions(dsName);
                gOptions.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(gOptions);
                tpInpDS = tpApp.GetDataSet(gOptions);

                LogMsg("TP2016.UpdateWorksheetSetData - Getting TP Dataset");
                tpInpDS = tpApp.GetDataSet(gOptions);
                #region Get RowCnt from JSON data
                LogMsg("TP2016.UpdateWorksheetSetData - Getting RowCnt from JSON data");
                int rowCnt = JsonTools.GetTupleCntFromJson(data);
                LogMsg(String.Format("TP2016.UpdateWorksheetSetData - {0} tuples", rowCnt));
                #endregion
                #region Geting Object array from JSON data
                LogMsg("TP2016.UpdateWorksheetSetData - Gettong Object array from JSON data");
                object[,] values = JsonTools.GetGridFromJson(data, rowCnt);
                #endregion
                #region update this grid
                LogMsg("TP2016.UpdateWorksheetSetData - Updating dataset");
                tpInpDS.SetGrid(0, gOptions, values);
                LogMsg("TP2016.UpdateWorksheetSetData - Successfully updated dataset");
                returnMsg = JsonTools.GenerateSimpleJsonCmdString("Success", string.Empty);
                #endregion
            }
            catch (Exception exc)
            {
                LogMsg(String.Format("TP2016.UpdateWorksheetSetData - error: {0}", exc.ToString()));
                returnMsg = JsonTools.GenerateSimpleJsonCmdString("Error", exc.ToString());
            }
            return returnMsg;
        }

        /// <summary>
        /// Attribute version of GetWorksheetSetData, stored in tpAttrDS, with the column
        /// descriptors included in the JSON.
        /// </summary>
        private string GetAttributeData(string pName)
        {
            string returnMsg = string.Empty;
            try
            {
                LogMsg("TP2016.GetAttributeData - Getting project");

                // Sanity check
                if (string.IsNullOrEmpty(pName))
                {
                    return "Valid Project Name not provided";
                }

                tpProj = GetProjectFromFile(pName);

                LogMsg("TP2016.GetAttributeData - Getting DataSet");
                string dsName = "CProjectElementAttributeDataEngine";
                TruePlanningApi_16_2.GridOptions gOptions = tpApp.NewGridOptions(dsName);
                gOptions.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(gOptions);

                tpAttrDS = tpApp.GetDataSet(gOptions);



                LogMsg("TP2016.GetAttributeData - Processing Data");
                if (tpAttrDS.GetDataGridCount() < 1)
                {
                    return string.Empty;
                }

                object[,] rowHeaders = tpAttrDS.GetRowDescriptor(0);
                object[,] columnHeaders = tpAttrDS.GetColumnDescriptor(0);
                object[,] values = tpAttrDS.GetGrid(0);
                ConvertToStrings(ref values);

                int arraySize = values.GetLength(0);


                returnMsg = JsonTools.GetJsonForSparseGridWithHeaders("NoCommand", string.Empty, values, arraySize, rowHeaders.GetLength(0), columnHeaders);



                LogMsg("TP2016.GetAttributeData - Complete");

                tpAttrDS.ClearData();

            }
            catch (Exception exc)
            {
                returnMsg = JsonTools.GenerateSimpleJsonCmdString("Error", exc.ToString());
            }
            return returnMsg;

        }
        /// <summary>
        /// Attribute version of GetMetricDataToExcel; headers get a plain "(Text)" suffix with no
        /// source tag.
        /// </summary>
        private ExcelData GetAttributeDataToExcel(string pName, string targetHeaders)
        {
            ExcelData returnED = null;
            try
            {
                LogMsg("TP2016.GetAttributeDataToExcel - Getting project");

                // Sanity check
                if (string.IsNullOrEmpty(pName))
                {
                    return null;
                }

                tpProj = GetProjectFromFile(pName);

                LogMsg("TP2016.GetAttributeDataToExcel - Getting DataSet");
                string dsName = "CProjectElementAttributeDataEngine";
                TruePlanningApi_16_2.GridOptions gOptions = tpApp.NewGridOptions(dsName);
                gOptions.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(gOptions);
                if (targetHeaders != null && targetHeaders.Length > 0)
                {
                    gOptions.SetFeatureList("ColumnInfo", targetHeaders);
                }
                tpInpDS = tpApp.GetDataSet(gOptions);

                LogMsg("TP2016.GetAttributeDataToExcel - Processing Data");
                if (tpInpDS.GetDataGridCount() < 1)
                {
                    return null;
                }


                object[,] rowHeaders = tpInpDS.GetRowDescriptor(0);
                object[,] attrColumnHeaders = tpInpDS.GetColumnDescriptor(0);
                int headerSize = attrColumnHeaders.GetLength(0);
                for (int i1 = 0; i1 < headerSize; i1++)
                {
                    if (attrColumnHeaders[i1, 0] != null)
                    {
                        string header = attrColumnHeaders[i1, 0].ToString();
                        // With no "(Text;;" in it, the header retyping step leaves such a header
                        // unchanged, and GetAttributeNamesFromTFHeaders picks it up because it has
                        // neither ";Metric" nor ";Input)".
                        header = $"{header} (Text)";
                        attrColumnHeaders[i1, 0] = header;
                    }
                }
                object[,] values = tpInpDS.GetGrid(0);
                ConvertToStrings(ref values);

                returnED = GetExcelDataAndHeadersFromTPData(rowHeaders, attrColumnHeaders, values);


                LogMsg("TP2016.GetAttributeDataToExcel - Complete");

                tpInpDS.ClearData();

            }
            catch (Exception exc)
            {
                LogMsg(exc.ToString());
                throw;
            }
            return returnED;

        }

        /// <summary>
        /// Hands the update to UpdateGridGeneric with the attribute dataset name.
        /// </summary>
        private string UpdateAttributeData(string data)
        {
            LogMsg("TP2016.UpdateAttributeData - Start");
            LogMsg("TP2016.UpdateAttributeData - Calling UpdateGridGeneric");
            string returnMsg = UpdateGridGeneric(data, "CProjectElementAttributeDataEngine");
            LogMsg("TP2016.UpdateAttributeData - Complete");
            return returnMsg;
        }


        /// <summary>
        /// Writes a JSON grid to the dataset named by cmd on the open project: it checks
        /// ProjectOpen, builds options bound to tpProj.Id, reads the tuple count and grid from data
        /// and calls SetGrid. Errors are logged and returned as Error JSON.
        /// </summary>
        private string UpdateGridGeneric(string data, string cmd)
        {
            string returnMsg = string.Empty;
            try
            {
                LogMsg("TP2016.UpdateGridGeneric - Start");
                if (!ProjectOpen)
                {
                    throw new Exception("Project Not open");
                }

                LogMsg("TP2016.UpdateGridGeneric - setup grid");
                string dsName = cmd;
                TruePlanningApi_16_2.GridOptions gOptions = tpApp.NewGridOptions(dsName);
                gOptions.SetFeatureValue("ProjectToken", tpProj.Id);
                tpApp.GetGridOptions(gOptions);
                tpInpDS = tpApp.GetDataSet(gOptions);

                LogMsg("TP2016.UpdateGridGeneric - Getting TP Dataset");
                tpInpDS = tpApp.GetDataSet(gOptions);
                #region Get RowCnt from JSON data
                LogMsg("TP2016.UpdateGridGeneric - Getting RowCnt from JSON data");
                int rowCnt = JsonTools.GetTupleCntFromJson(data);
                LogMsg(String.Format("TP2016.UpdateGridGeneric - {0} tuples", rowCnt));
                #endregion
                #region Geting Object array from JSON data
                LogMsg("TP2016.UpdateGridGeneric - Gettong Object array from JSON data");
                object[,] values = JsonTools.GetGridFromJson(data, rowCnt);
                #endregion
                #region update this grid
                LogMsg("TP2016.UpdateGridGeneric - Updating dataset");
                tpInpDS.SetGrid(0, gOptions, values);
                LogMsg("TP2016.UpdateGridGeneric - Successfully updated dataset");
                returnMsg = JsonTools.GenerateSimpleJsonCmdString("Success", string.Empty);
                #endregion
            }
            catch (Exception exc)
            {
                LogMsg(String.Format("TP2016.UpdateGridGeneric - error: {0}", exc.ToString()));
                returnMsg = JsonTools.GenerateSimpleJsonCmdString("Error", exc.ToString());
            }
            return returnMsg;
        }

        /// <summary>
        /// Opens the file if needed, which already calculates a newly opened project, then
        /// calculates again and returns Success JSON with "Calculation Complete".
        /// </summary>
        private string CalculateProject(string pName)
        {
            string returnMsg = string.Empty;
            try
            {
                LogMsg("TP2016.CalculateProject - Getting project");

                // Sanity check
                if (string.IsNullOrEmpty(pName))
                {
                    return "Valid Project Name not provided";
                }

                tpProj = GetProjectFromFile(pName);

                LogMsg("TP2016.CalculateProject - Getting DataSet");

                tpProj.Calculate();

                returnMsg = JsonTools.GenerateSimpleJsonCmdString("Success", "Calculation Complete");

                LogMsg("TP2016.CalculateProject - Complete");

                if (tpInpDS != null)
                {
                    tpInpDS.ClearData();
                }

            }
            catch (Exception exc)
            {
                string errMsg = String.Format("{0}", exc.ToString());
                returnMsg = JsonTools.GenerateSimpleJsonCmdString("Error", errMsg);
            }
            return returnMsg;
        }



        /// <summary>
        /// Writes the first three columns of the first tupleCnt tuples as quoted, comma-separated
        /// lines, overwriting the file; nothing is written when the file does not already exist.
        /// Example: tuple (2, 5, "x") becomes "2","5","x", and a null cell becomes a pair of empty
        /// quotes.
        /// </summary>
        private void DumpDataToGrid(object[,] values, int tupleCnt, string fileName)
        {
            int static_Min_Array_Length = 3;

            if (File.Exists(fileName))
            {
                using (StreamWriter writer = new StreamWriter(fileName, false))
                {
                    for (int rowIndex = 0; rowIndex < tupleCnt; rowIndex++)
                    {
                        StringBuilder cellRow = new StringBuilder();
                        // Only columns 0 to 2 are read, so values needs at least three columns and
                        // tupleCnt rows.
                        for (int colIndex = 0; colIndex < static_Min_Array_Length; colIndex++)
                        {
                            if (cellRow.Length > 0)
                            {
                                cellRow.Append(",");
                            }
                            cellRow.Append("\"");
                            if (values[rowIndex, colIndex] != null)
                            {
                                cellRow.Append(values[rowIndex, colIndex].ToString());
                            }
                            cellRow.Append("\"");
                        }
                        writer.WriteLine(cellRow.ToString());
                        writer.Flush();
                    }
                    writer.Close();
                }
            }
        }
        /// <summary>
        /// A tuple counts only when its row index, column index and value are all non-null.
        /// </summary>
        private bool TupleGood(object[,] values, int row)
        {
            bool rv = false;
            if (values[row, 0] != null && values[row, 1] != null && values[row, 2] != null)
            {
                rv = true;
            }
            return rv;
        }
        /// <summary>
        /// Sets the column count to the largest integer found in column 2; for example, values 3, 7
        /// and "x" give 7. It then creates a one-row table and places tuple 0, if complete, at the
        /// row and column given by its first two entries.
        /// </summary>
        private ExcelData GetExcelDataFromTPData(object[,] values)
        {
            int arraySize = values.GetLength(0);
            int colCnt = 0;
            for (int row = 0; row < arraySize; row++)
            {
                if(values[row, 2] != null)
                {
                    int val = -1;
                    if (Int32.TryParse(values[row,2].ToString(), out val))
                    {
                        if (val > colCnt)
                        {
                            colCnt = val;
                        }
                    }
                }
            }
            int rowCnt = 1;
            ExcelData returnEd = new ExcelData();
            returnEd.SetDataSize(rowCnt, colCnt);
            for (int row = 0; row < rowCnt; row++)
            {
                if (TupleGood(values, row))
                {
                    int tmpRow = Convert.ToInt32(values[row, 0].ToString());
                    int tmpCol = Convert.ToInt32(values[row, 1].ToString());
                    returnEd.SetCell(tmpRow, tmpCol, values[row, 2]);
                }
            }
            return returnEd;

        }
        /// <summary>
        /// Builds a table with one header row plus one row per row descriptor, and one column per
        /// column descriptor. Headers go in row 0; each complete tuple lands one row below its row
        /// index, so (0, 2, "Wing") fills cell (1, 2). Incomplete tuples are skipped and their
        /// cells stay empty.
        /// </summary>
        private ExcelData GetExcelDataAndHeadersFromTPData(object[,] rows, object[,] headers, object[,] values)
        {
            int arraySize = rows.GetLength(0);
            int colCnt = headers.GetLength(0);
            int valCnt = values.GetLength(0);
            int rowCnt = arraySize + 1;
            ExcelData returnEd = new ExcelData();
            returnEd.SetDataSize(rowCnt, colCnt);

            for (int col = 0; col < colCnt; col++)
            {
                if (headers[col,0] != null)
                {
                    returnEd.SetCell(0, col, headers[col,0]);
                }
            }

            for (int row = 0; row < valCnt; row++)
            {
                if (TupleGood(values, row))
                {
                    int tmpRow = Convert.ToInt32(values[row, 0].ToString()) + 1;
                    int tmpCol = Convert.ToInt32(values[row, 1].ToString());
                    returnEd.SetCell(tmpRow, tmpCol, values[row, 2]);
                }
            }
            return returnEd;

        }

        /// <summary>
        /// Removes the brackets that ConvertToStrings put around array values, so "[1,2,3]" becomes
        /// "1,2,3". Only columns with a non-null header are scanned, header row included; a cell
        /// that does not both start with [ and end with ] is left as it is.
        /// </summary>
        private void UpdateTemporalValuesWithBrackets(ref ExcelData inData)
        {
            var data = inData.Data;
            for (int col = 0; col < inData.ColCnt; col++)
            {
                if (data[0, col] != null)
                {
                    for (int row = 0; row < inData.RowCnt; row++)
                    {

                        if (data[row, col] != null)
                        {
                            var rv = data[row, col].ToString();
                            if (rv.StartsWith("[") && rv.EndsWith("]"))
                            {
                                rv = rv.TrimStart('[');
                                rv = rv.TrimEnd(']');
                                data[row, col] = rv;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Rule per column: if every non-null value parses both as a number and as a date, the
        /// header becomes Date when it contains "Date" (case-sensitive) or "YEAR OF" (any case),
        /// otherwise Number; numbers only give Number; dates only give Date; neither leaves it
        /// unchanged. Only the "(Text;;" part is replaced, so "Mass (Text;;Input)" becomes "Mass
        /// (Number;;Input)".
        /// </summary>
        private void UpdateFindingsHeadersForNumericalCols(ref ExcelData inData)
        {
            // This update is done because we get back a text value of numbers from tactical space.  We want to transpose
            // the header to indicate that the value is numeric.
            var data = inData.Data;
            // Columns 0 to 3 are never retyped.
            for (int col = 4; col < inData.ColCnt; col++)
            {
                if (data[0, col] != null)
                {
                    var colHeader = data[0, col].ToString();
                    // A header containing this text is left as Text.
                    if (!colHeader.Contains("Number of System Deployments (Text;;"))
                    {
                        bool numVal = true;
                        bool dateVal = true;
                        // Null cells are ignored, so a column with no values keeps both flags true
                        // and is retyped as Number or Date by its header alone.
                        for (int row = 1; row < inData.RowCnt; row++)
                        {
                            if (data[row, col] != null)
                            {
                                double val = 0;
                                if (!Double.TryParse(data[row, col].ToString(), out val))
                                {
                                    numVal = false;
                                }
                                var dVal = DateTime.MinValue;
                                if (!DateTime.TryParse(data[row, col].ToString(), out dVal))
                                {
                                    dateVal = false;
                                }
                                if (numVal == false && dateVal == false)
                                {
                                    // Once both tests have failed, the rest of the column cannot
                                    // change the outcome, so scanning stops.
                                    break;
                                }
                            }
                        }

                        // Double.TryParse and DateTime.TryParse use the current culture here, so
                        // the result depends on it.
                        if (numVal && dateVal)
                        {
                            if (colHeader.Contains("Date"))
                            {
                                colHeader = colHeader.Replace("(Text;;", "(Date;;");
                                data[0, col] = colHeader;
                            }
                            else if (colHeader.ToUpper().Contains("YEAR OF"))
                            {
                                colHeader = colHeader.Replace("(Text;;", "(Date;;");
                                data[0, col] = colHeader;
                            }
                            else
                            {
                                colHeader = colHeader.Replace("(Text;;", "(Number;;");
                                data[0, col] = colHeader;
                            }
                        }
                        else if (numVal)
                        {
                            colHeader = colHeader.Replace("(Text;;", "(Number;;");
                            data[0, col] = colHeader;
                        }
                        else if (dateVal)
                        {
                            colHeader = colHeader.Replace("(Text;;", "(Date;;");
                            data[0, col] = colHeader;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Builds the input ColumnInfo list from template headers. The fixed leading names come
        /// first, with Worksheet Set added when any header mentions a worksheet set; then comes
        /// every other header containing ";Input)", cut before "(" and trimmed. Example: ["Level",
        /// "Name", "Mass (Number;;Input)", "Cost (Text;;Metric)"] gives "Level;Row;Name;Definition
        /// Name;Mass".
        /// </summary>
        private string GetInputNamesFromTFHeaders(List<string> ph)
        {
            StringBuilder rv = new StringBuilder();
            // These are case-insensitive substring tests over all headers.
            bool hasWSSet = ph.Where(z => z.ToUpper().Contains("WORKSHEETSET")).Any();
            if (!hasWSSet)
            {
                hasWSSet = ph.Where(z => z.ToUpper().Contains("WORKSHEET SET")).Any();
            }
            if (!hasWSSet)
            {
                hasWSSet = ph.Where(z => z.ToUpper().Contains("WORKSHEETSETNAME")).Any();
            }
            if (hasWSSet)
            {
                rv.Append($"Level;Row;Name;Worksheet Set;Definition Name");
            }
            else
            {
                rv.Append($"Level;Row;Name;Definition Name");
            }
            // Whole headers are compared in upper case. These names are already in the fixed
            // prefix, so they are not added twice; "Row (Number;;Input)" is listed because it
            // would otherwise pass the ";Input)" test.
            List<string> NoAddCols = new List<string>() {"LEVEL", "ROW", "NAME", "DEFINITION NAME", "ROW (NUMBER;;INPUT)"};
            if (hasWSSet)
            {
                NoAddCols.Add("WORKSHEET SET");
                NoAddCols.Add("WORKSHEETSET");
                NoAddCols.Add("WORKSHEETSETNAME");
            }
            for (int tc = 0; tc < ph.Count(); tc++)
            {
                if (!string.IsNullOrEmpty(ph[tc]) && !NoAddCols.Contains(ph[tc].ToUpper()) && ph[tc].Contains(";Input)"))
                {
                    string textData = ph[tc];
                    // A header without "(" is added whole.
                    int indx = ph[tc].IndexOf('(');
                    if (indx > -1)
                    {
                        textData = ph[tc].Substring(0, indx);
                        textData = textData.Trim();
                    }
                    if (rv.Length > 0)
                    {
                        rv.Append(";");
                    }
                    rv.Append(textData);
                }
            }
            return rv.ToString();
        }
        /// <summary>
        /// Collects headers containing ";Metric)" and cuts each one just before the character that
        /// precedes "(", so "Estimated Cost (Text;;Metric)" gives "Estimated Cost". The names are
        /// joined with semicolons and no fixed prefix is added.
        /// </summary>
        private string GetMetriNamesFromTFHeaders(List<string> ph)
        {
            List<string> NoAddCols = new List<string>() {"NAME", "COST OBJECT NAME", "WORKSHEET SET", "WORKHSEETSET", "WORKSHEETSETNAME", "LEVEL", "ROW", "DEFINITION NAME", "PHASE SET", "INDENT"};
            StringBuilder rv = new StringBuilder();
            for (int tc = 0; tc < ph.Count(); tc++)
            {
                if (!string.IsNullOrEmpty(ph[tc]) && ph[tc].Contains(";Metric)") && !NoAddCols.Contains(ph[tc].ToUpper()))
                {
                    string textData = ph[tc];
                    int indx = ph[tc].IndexOf('(');
                    if (indx > -1)
                    {
                        // indx - 1 drops the single space that is expected before the bracket.
                        textData = ph[tc].Substring(0, indx -1);
                    }
                    if (rv.Length > 0)
                    {
                        rv.Append(';');
                    }
                    rv.Append(textData);
                }
            }
            return rv.ToString();
        }
        /// <summary>
        /// Collects the remaining headers: those containing neither ";Metric" nor ";Input)" and not
        /// matching a fixed name. They are cut the same way as metric names, so "Owner (Text)"
        /// gives "Owner", while a header with no bracket is kept whole.
        /// </summary>
        private string GetAttributeNamesFromTFHeaders(List<string> ph)
        {
            List<string> NoAddCols = new List<string>() {"NAME", "COST OBJECT NAME", "WORKSHEET SET", "WORKHSEETSET", "WORKSHEETSETNAME", "LEVEL", "ROW", "DEFINITION NAME", "PHASE SET", "INDENT"};
            StringBuilder rv = new StringBuilder();
            for (int tc = 0; tc < ph.Count(); tc++)
            {
                if (!string.IsNullOrEmpty(ph[tc]) && !ph[tc].Contains(";Metric") && !ph[tc].Contains(";Input)") && !NoAddCols.Contains(ph[tc].ToUpper()))
                {
                    string textData = ph[tc];
                    int indx = ph[tc].IndexOf('(');
                    if (indx > -1)
                    {
                        textData = ph[tc].Substring(0, indx -1);
                    }
                    if (rv.Length > 0)
                    {
                        rv.Append(';');
                    }
                    rv.Append(textData);
                }
            }
            return rv.ToString();
        }
        /// <summary>
        /// Returns the exclusive end row of the subtree that starts at startRow, using the integer
        /// level in column 0: it scans down to the first row whose level is at or above the start
        /// level. A null or non-integer level at startRow returns startRow itself, which gives an
        /// empty range.
        /// </summary>
        private int GetNextParentOrSibling(ExcelData eData, int startRow)
        {
            int levelCol = 0;
            int rv = startRow;
            if (eData.Data[startRow, levelCol] == null)
            {
                return rv;
            }

            int curNum = -1;
            if (!Int32.TryParse(eData.Data[startRow, levelCol].ToString(), out curNum))
            {
                return rv;
            }

            int sibling = curNum;
            bool found = false;
            // A null or non-integer level ends the scan without a match.
            for (int row = startRow + 1; row < eData.RowCnt; row++)
            {
                if (eData.Data[row, levelCol] == null)
                {
                    break;
                }
                if (!Int32.TryParse(eData.Data[row, levelCol].ToString(), out curNum))
                {
                    break;
                }
                rv = row;
                if (curNum <= sibling)
                {
                    found = true;
                    break;
                }
            }
            // With no match, the end moves one past the last row examined. If every later row is
            // deeper, the range runs to RowCnt; if the scan stopped at a blank level, that blank
            // row is excluded; a start on the last row returns RowCnt.
            if (!found)
            {
                if (rv < eData.RowCnt)
                {
                    rv++;
                }
            }

            return rv;
        }

        /// <summary>
        /// Walks the value column (index 2) of a tuple grid and turns array values, whose type name
        /// contains "object", into bracketed comma-separated text, so {1, 2, 3} becomes "[1,2,3]"
        /// and an empty array becomes an empty string. Other values are left as they are. Every row
        /// needs a non-null value in column 2, since GetType is called on it.
        /// </summary>
        private void ConvertToStrings(ref object[,] data)
        {
            int rowCnt = data.GetLength(0);
            for (int i1 = 0; i1 < rowCnt; i1++)
            {
                if (data[i1, 2].GetType().ToString().ToLower().Contains("object"))
                {
                    object[] tmpValues = data[i1,2] as object[];
                    int tmpCnt = tmpValues.GetLength(0);
                    if (tmpCnt > 0)
                    {
                        StringBuilder sb = new StringBuilder();
                        sb.Append("[");
                        for (int temporalCnt = 0; temporalCnt < tmpCnt; temporalCnt++)
                        {
                            // A length above 1 means something follows the opening bracket, so
                            // commas go only between elements.
                            if (sb.Length > 1)
                            {
                                sb.Append(",");
                            }
                            sb.Append($"{tmpValues[temporalCnt]}");
                        }
                        sb.Append("]");
                        data[i1, 2] = sb.ToString();
                    }
                    else
                    {
                        data[i1, 2] = string.Empty;
                    }
                }
            }
        }
    }

}
