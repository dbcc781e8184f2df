/*
 * Connects to a TruePlanning COM application and copies one project's cost objects, activities,
 * resources, inputs and metrics into PBSTreeList and GCOTree structures. The fields _tpApp, _tpSes
 * and _tpProj hold the state that every method shares. A caller starts the application with
 * OpenTruePlanning or OpenTruePlanningNoSession, opens a project with OpenProject or
 * OpenProjectFromFile, reads from it, then calls CloseProject and CloseTruePlanning.
 * FillPbsTreeList reads the project either straight from the SQL Server tables, when a UseDB.txt
 * marker file exists and a test query succeeds, or by walking the COM object model. The SQL path
 * needs SetConnectionName and SetLog to have run first, because GetConnectionString looks the
 * connection up by name and writes to log without a null check.
 */
#region Using Directives

using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using DataSet = System.Data.DataSet;
using Utility = EMViewerLib.Domain.Utility;
using System.Data.SqlClient;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using System.Threading;

using LaunchPadUtility;
using LicenseManager;
using TruePlanningApi_16_0;
using EMViewerLib.Domain;

#endregion

namespace EMViewerLib.DAL
{
    /// <summary>
    /// Holds one application, one login session and at most one open project at a time. Every
    /// reader works on whichever project was opened last.
    /// </summary>
    public class TP2016Bridge : ITruePlanningBridge
    {
        /// <summary>
        /// Created by OpenTruePlanning or OpenTruePlanningNoSession and set to null by
        /// CloseTruePlanning. GetConnectionString also reads its Connections collection.
        /// </summary>
        private TruePlanningApi_16_0.IApplication _tpApp;
        /// <summary>
        /// Null when there are no connections, when login fails with an "Unable to connect" error,
        /// or after OpenTruePlanningNoSession. OpenProject and GetProjectList quietly do nothing
        /// while it is null.
        /// </summary>
        private TruePlanningApi_16_0.Session _tpSes;
        /// <summary>
        /// Set by OpenProject or OpenProjectFromFile and cleared by CloseProject. Most readers use
        /// it without a null check, so a project must be open before they are called.
        /// </summary>
        private TruePlanningApi_16_0.Project _tpProj;
        /// <summary>
        /// Name of the entry in _tpApp.Connections that GetConnectionString uses to build the SQL
        /// connection string. It is only set through SetConnectionName.
        /// </summary>
        private string ConnectionName;

        /// <summary>
        /// Stays null until SetLog runs. LogMsg checks for null, but FillPbsTreeList, CanConnectDB
        /// and GetConnectionString call AddMessage on it directly.
        /// </summary>
        private IEMVLog log;
        /// <summary>
        /// Handed to every PBSTreeAct that either fill path builds.
        /// </summary>
        private IStringMapper myStringMapper;
        /// <summary>
        /// Static, so all bridge instances share it. Each call to IsTPLicensed replaces it.
        /// </summary>
        private static CPLicenseManager m_licenseManager;

        /// <summary>
        /// Takes the string mapper from the factory's current mapper when the caller does not
        /// supply one.
        /// </summary>
        public TP2016Bridge()
        {
            myStringMapper = StringMapperFactory.GetCurrentMapper();
        }

        /// <summary>
        /// Uses the caller's mapper for every activity this bridge creates.
        /// </summary>
        public TP2016Bridge(IStringMapper sm)
        {
            myStringMapper = sm;
        }

        /// <summary>
        /// Must run before the SQL fill path and CanConnectDB, because they write to the log
        /// directly.
        /// </summary>
        public void SetLog(IEMVLog inLog)
        {
            log = inLog;
        }

        /// <summary>
        /// Creates the COM application from its class id and logs in with the first configured
        /// connection. Afterwards _tpSes is either a live session or null.
        /// </summary>
        public void OpenTruePlanning()
        {
            // Start TruePlanning

            _tpApp = (TruePlanningApi_16_0.Application)Activator.CreateInstance(Marshal.GetTypeFromCLSID(new Guid("A193BE8F-6B11-4F5D-BF86-9F220AB9805A")));
            // With no connections there is nothing to log in to, so the session stays null and
            // GetProjectList later returns an empty list.
            if (_tpApp.Connections.Count > 0)
            {
                try
                {
                    // Only the connection at index 0 is tried, whatever ConnectionName holds.
                    _tpSes = _tpApp.Login(_tpApp.Connections[0]);
                }
                catch (System.Exception ex)
                {
                    // The failure is recognised only by its message text. A connection failure
                    // becomes a logged null session, and every other exception reaches the caller.
                    if (ex.Message.Contains("Unable to connect"))
                    {
                        _tpSes = null;
                        LogMsg(string.Format("TP2016_0Bridge: TP Login Error: {0}", ex.ToString()), "Normal");
                    }
                    else
                    {
                        throw;
                    }
                }
            }
            else
                _tpSes = null;
        }

        /// <summary>
        /// Starts the application without logging in. This is enough for OpenProjectFromFile, which
        /// needs only _tpApp, but OpenProject and GetProjectList will do nothing afterwards.
        /// </summary>
        public void OpenTruePlanningNoSession()
        {
            // Start TruePlanning
            _tpApp = (TruePlanningApi_16_0.Application)Activator.CreateInstance(Marshal.GetTypeFromCLSID(new Guid("A193BE8F-6B11-4F5D-BF86-9F220AB9805A")));
            _tpSes = null;
        }

        /// <summary>
        /// Finds the session project whose name and owner both match, opens it and calculates it.
        /// It throws if that project is locked.
        /// </summary>
        public void OpenProject(TPProjectDetails td)
        {
            // Without a session the call returns with no error and _tpProj keeps its earlier
            // value.
            if (_tpSes == null)
                return;

            // Open selected project
            var projInfo = (from q in _tpSes.Projects.Cast<Project>()
                            where q.Name == td.Name && q.OwnerName == td.Owner
                            select q);

            // A match count of zero or more than one also returns silently and leaves any earlier
            // _tpProj in place.
            if (projInfo.Count() == 1)
            {
                // _tpProj is assigned before the lock check, so a locked project stays referenced
                // even though the call throws.
                _tpProj = projInfo.First();
                if (!_tpProj.LockState)
                {
                    try
                    {
                        _tpProj.Open();
                    }
                    catch (System.Exception ex)
                    {
                        // An error whose message mentions "NoneType" is replaced by a message
                        // asking the user to restart. All other open failures are rethrown
                        // unchanged.
                        if (ex.Message.Contains("NoneType"))
                        {
                            throw new Exception("Please restart TrueMapper: an error occured connecting to TruePlanning via the API.");
                        }
                        else
                        {
                            throw;
                        }
                    }
                    // The project is calculated straight after Open and before any of its data is
                    // read.
                    _tpProj.Calculate();
                }
                else
                {
                    throw new System.Exception("Project Locked");
                }
            }
        }

        /// <summary>
        /// Opens a project file through the application, without a session. It returns silently
        /// when the application has not been started.
        /// </summary>
        public void OpenProjectFromFile(TPProjectDetails td)
        {
            if (_tpApp == null)
                return;

            try
            {
                // Type.Missing fills the two optional COM arguments with their defaults.
                _tpProj = _tpApp.OpenProject(td.FileName, Type.Missing, Type.Missing);
            }
            catch (System.Exception ex)
            {
                // Uses the same "NoneType" translation as OpenProject.
                if (ex.Message.Contains("NoneType"))
                {
                    throw new Exception("Please restart TrueMapper: an error occured connecting to TruePlanning via the API.");
                }
                else
                {
                    throw;
                }
            }

            // Calculates the project as soon as it is loaded, as OpenProject does.
            _tpProj.Calculate();
        }

        /// <summary>
        /// Adds one child to gcoNode for each distinct cost object definition name, in
        /// definition-name order. Each child carries the activities and resources of the first cost
        /// object seen with that definition. For example, two cost objects of definition "Hardware"
        /// and one of "Software" give two children, and the second Hardware object's activities are
        /// not merged in.
        /// </summary>
        public void FillGlobalCOTree(ref GCOTreeCostObject gcoNode)
        {
            // Used as a set of definition names already added. The value is never read.
            Dictionary<string, string> myDefList = new Dictionary<string, string>();

            foreach (CostObject cost in _tpProj.CostObjects.Cast<CostObject>().OrderBy(x=>x.Definition.Name))
            {
                // The system folder object does not become a child. Its name and internal name
                // label the root node gcoNode instead.
                if (cost.Definition.InternalName == "System Folder")
                {
                    gcoNode.Name = cost.Name;
                    gcoNode.InternalName = cost.Definition.InternalName;
                    continue;
                }
                // A later cost object with a definition name already seen is skipped whole,
                // including its activities.
                if (myDefList.Keys.Contains(cost.Definition.Name))
                {
                    continue;   // if it already exists, continue
                }
                myDefList.Add(cost.Definition.Name, cost.Definition.Name);
                GCOTreeCostObject newCO = new GCOTreeCostObject();
                newCO.Name = cost.Definition.Name;
                newCO.InternalName = cost.Definition.InternalName;
                foreach (Activity act in cost.Activities)
                {
                    GCOTreeActivity newAct = new GCOTreeActivity();
                    newAct.Name = act.Definition.Name;
                    newAct.InternalName = act.Definition.InternalName;
                    foreach (Resource res in act.Resources)
                    {
                        GCOTreeResource newRes = new GCOTreeResource();
                        newRes.Name = res.Definition.Name;
                        newRes.InternalName = res.Definition.InternalName;
                        // Labor, Material and OtherCost map to their tree counterparts. Any other
                        // resource type becomes Undefined.
                        if (res.Definition.ResourceType == ResourceTypes.Labor)
                            newRes.Type = GCOTreeResource.ResourceType.Labor;
                        else if(res.Definition.ResourceType == ResourceTypes.Material)
                            newRes.Type = GCOTreeResource.ResourceType.Material;
                        else if (res.Definition.ResourceType == ResourceTypes.OtherCost)
                            newRes.Type = GCOTreeResource.ResourceType.Other;
                        else
                            newRes.Type = GCOTreeResource.ResourceType.Undefined;
                        newAct.AddResource(newRes);
                    }
                    newCO.AddActivity(newAct);
                }
                gcoNode.AddChild(newCO);
            }
        }

        /// <summary>
        /// Needs an open project. With _tpProj null, the Close call throws a
        /// NullReferenceException.
        /// </summary>
        public void CloseProject()
        {
            _tpProj.Close();
            _tpProj = null;
        }

        /// <summary>
        /// Logs out only when a session exists, then drops the references to the session and the
        /// application. _tpProj is left as it is.
        /// </summary>
        public void CloseTruePlanning()
        {
            if (_tpSes != null) 
                _tpSes.Logout();
            _tpSes = null;
            _tpApp = null;
        }

        /// <summary>
        /// Looks the cost object up by the Guid's default string form, lowercase with hyphens, and
        /// returns its name. Lookup errors reach the caller unchanged.
        /// </summary>
        public string GetCOName(Guid Id)
        {
            CostObject foundCO = null;

            try
            {
                foundCO = _tpProj.CostObjects.ItemById(Id.ToString());
            }
            catch
            {
                throw;
            }

            return foundCO.Name;
        }

        /// <summary>
        /// Uses the same id lookup as GetCOName but returns the cost object's Note.
        /// </summary>
        public string GetNoteInfoFromCO(Guid Id)
        {
            CostObject foundCO = _tpProj.CostObjects.ItemById(Id.ToString());
            return foundCO.Note;
        }

        /// <summary>
        /// Returns an empty string when no project is open.
        /// </summary>
        public string GetOpenProjectName()
        {
            string projName = string.Empty;
            if (_tpProj != null)
                projName = _tpProj.Name;

            return projName;
        }

        /// <summary>
        /// Returns Guid.Empty when no project is open. Otherwise it parses the project's string Id
        /// into a Guid.
        /// </summary>
        public Guid GetOpenProjectdId()
        {
            Guid projId = Guid.Empty;
            if (_tpProj != null)
                projId = new Guid(_tpProj.Id);

            return projId;
        }

        /// <summary>
        /// appPath is the folder searched for the UseDB.txt marker. When the database is reachable
        /// the SQL tables are read, and otherwise the COM object model is walked. Both paths append
        /// to pbsTreeList.coList.
        /// </summary>
        public void FillPbsTreeList(ref PBSTreeList pbsTreeList, string appPath, LifeCylcleList lcList)
        {
            if (CanConnectDB(appPath))
            {
                log.AddMessage("TP2016Bridge.FillPbsTreeList: using DB");
                FillPbsTreeListFromDB(ref pbsTreeList, lcList);
            }       
            else
            {
                log.AddMessage("TP2016Bridge.FillPbsTreeList: Not using DB");
                FillPbsTreeListOrig(ref pbsTreeList, lcList);
            }
        }

        /// <summary>
        /// Gives the currency symbol of the open project's country, or an empty string when no
        /// project is open.
        /// </summary>
        public string GetOpenProjectCurrencySymbol()
        {
            string curSym = string.Empty;
            if (_tpProj != null)
            {
                curSym = _tpProj.Country.CurrencySymbol;
            }
            return curSym;
        }

        /// <summary>
        /// Does nothing when no project is open.
        /// </summary>
        public void CalculateOpenProject()
        {
            if (_tpProj != null)
            {
                _tpProj.Calculate();
            }
        }

        /// <summary>
        /// Lists every project visible to the session, sorted by name. The list is empty unless
        /// both the application and the session exist.
        /// </summary>
        public List<TPProjectDetails> GetProjectList(string TPVersion)
        {
            List<TPProjectDetails> prjList = new List<TPProjectDetails>();

            if (_tpApp != null && _tpSes != null)
            {
                IEnumerable<Project> projects = (from q in _tpSes.Projects.Cast<Project>().OrderBy(z => z.Name)
                                                 select q);
                foreach (Project p in projects)
                {
                    TPProjectDetails prj = new TPProjectDetails();
                    prj.Name = p.Name;
                    prj.Owner = p.OwnerName;
                    string curSym = p.Country.CurrencySymbol;
                    // The cost is rounded to a whole number and shown with group separators after
                    // the symbol. Math.Round rounds halves to even, so a symbol "$" and a cost of
                    // 1234567.5 give "$1,234,568", while 2.5 gives "$2". Separators follow the
                    // current culture.
                    prj.EstimatedCost = String.Format("{0}{1:N0}", curSym, (Math.Round(p.EstimatedCost)));
                    // A LastModified value before year 1900 is shown as "--" instead of a date.
                    if(Convert.ToDateTime(p.LastModified).Year < 1900)
                        prj.Calculated = "--";
                    else
                        prj.Calculated = Convert.ToDateTime(p.LastModified).ToShortDateString();
                    // The caller's version string is copied unchanged onto every entry.
                    prj.TPVersion = TPVersion;
                    prjList.Add(prj);
                }
            }

            return prjList;
        }

        /// <summary>
        /// Returns an empty string before the application is started. Otherwise it gives the name
        /// at index 0, the same connection OpenTruePlanning logs in with.
        /// </summary>
        public string GetFirstConnectionName()
        {
            string conName = string.Empty;
            if (_tpApp != null)
            {
                conName = _tpApp.Connections[0].Name;
            }
            return conName;
        }

        /// <summary>
        /// Builds the tree from five SQL result sets. It steps through the cost object rows in
        /// COOrder. For each new cost object id it attaches that object's inputs and metrics. For
        /// each tree row it adds the object's activity and resource rows, in activity order and
        /// then resource order. Each resource's cost and labor hours are sums of its
        /// colon-separated period values, and these sums roll up into activity totals.
        /// </summary>
        public void FillPbsTreeListFromDB(ref PBSTreeList pbsTreeList, LifeCylcleList lcList)
        {

            // This project value is copied onto every resource's FiscalMonth.
            int fy = _tpProj.FiscalYear;

            // All five queries fill this one DataSet, each under its own table name, and the
            // lookups below filter those in-memory tables.
            DataSet ds = new DataSet();
            GetCOTreeData(ref ds);
            GetCOData(ref ds);
            GetResourcePeriodData(ref ds);
            GetInputData(ref ds);
            GetMetricData(ref ds);
            DataTable dtCOTree = ds.Tables["coTreeData"];
            DataTable dtData = ds.Tables["coData"];
            DataTable dtRP = ds.Tables["resourcePeriodData"];
            DataTable dtInput = ds.Tables["inputData"];
            DataTable dtMetric = ds.Tables["metricData"];
            // A project with no resource rows at all is reported as not calculated, whether or not
            // it has been calculated.
            if (dtRP.Rows.Count < 1)
                throw new Exception("Project not calculated");

            // Distinct on an anonymous type compares every listed field by value. Joined rows that
            // repeat the same values collapse into one, while rows differing in any field stay
            // separate.
            var coTreeData = (from cod in dtCOTree.AsEnumerable().OrderBy(cod => cod.Field<int>("COOrder"))
                              select new
                              {
                                  Id = cod.Field<Guid>("CostObjectId"),
                                  COName = cod.Field<string>("COName"),
                                  CODefName = cod.Field<string>("CODefName"),
                                  COIntName = cod.Field<string>("COIntName"),
                                  COOrder = cod.Field<int>("COOrder"),
                                  Indent = cod.Field<int>("COIndent"),
                                  EstCost = cod.Field<double>("EstCost")
                              }).Distinct();

            // The query result is never null, so only the empty case applies. It returns and
            // leaves pbsTreeList unchanged.
            if (coTreeData == null || coTreeData.Count() < 1)
                return;

            // Starts at 1 and rises only when a finished cost object is added, so cost objects are
            // numbered 1, 2, 3 in COOrder sequence.
            int myOrder = 1;
            // prevCOId and prevActId hold the last id seen. A change of id marks where a new cost
            // object or activity starts in the sorted rows.
            Guid prevCOId = Guid.Empty;
            Guid prevActId = Guid.Empty;
            Guid prevResId = Guid.Empty;
            PBSTreeCO curCO = null;
            PBSTreeAct curAct = null;
            PBSTreeResource curRes = null;
            List<PBSTreeAct> acts = null;
            double actEstCost = 0;      // total activity cost
            double actLCost = 0;        // total activity labor cost
            double actLhrs = 0;         // total activity labor hours
            double resEstCost = 0;      // total resource cost
            double resEstCostL = 0;     // total resource labor cost
            double resLLHrs = 0;        // total resource labor hours


            foreach (var coTree in coTreeData)
            {

                // A different id means the previous cost object is complete. Its activities are
                // attached and it is added before the new object is built.
                if (prevCOId != coTree.Id)
                {
                    // assign current list of activities to current CO
                    if (curCO != null)
                    {
                        curCO.SetActList(acts);
                        pbsTreeList.coList.Add(curCO);
                        myOrder++;
                    }
                    prevCOId = coTree.Id;
                    curCO = new PBSTreeCO(log);
                    curCO.Id = coTree.Id;
                    curCO.Name = coTree.COName;
                    curCO.DefinitionName = coTree.CODefName;
                    curCO.InternalName = coTree.COIntName;
                    curCO.Indent = coTree.Indent;
                    curCO.Order = myOrder;
                    // A fresh activity list for the new cost object. Activities from the rows
                    // below are added to it until the id changes again.
                    acts = new List<PBSTreeAct>();
                    // get co inputs
                    var coInputs = (from cod2 in dtInput.AsEnumerable().Where(cod2 => cod2.Field<Guid>("COId") == curCO.Id).OrderBy(cod2 => cod2.Field<int>("DisplayOrder"))
                                    select new
                                    {
                                        Name = cod2.Field<string>("Name"),
                                        Id = cod2.Field<Guid>("Id"),
                                        Note = cod2.Field<string>("Notes"),
                                        Value = cod2.Field<string>("Value"),
                                        Units = cod2.Field<string>("Units"),
                                        DataType = cod2.Field<string>("DataType")
                                    });
                    List<PBSTreeInput> tempInputList = new List<PBSTreeInput>();
                    foreach (var ci in coInputs)
                    {
                        PBSTreeInput tempInput = new PBSTreeInput();
                        tempInput.Id = ci.Id;
                        // Classifies the input from its data-type short name. Any name containing
                        // "Currency" counts as currency, and names containing HOUR or DAY count as
                        // hours.
                        tempInput.IsCurrencyType = IsInputCurrency(ci.DataType);
                        tempInput.IsHoursType = IsInputHoursBased(ci.DataType);
                        tempInput.Name = ci.Name;
                        // The query returns only the definition string Name, so it fills Name,
                        // DefinitionName and InternalName alike. The life-cycle lookup therefore
                        // matches on that name.
                        tempInput.DefinitionName = ci.Name;
                        tempInput.InternalName = ci.Name;
                        tempInput.Note = ci.Note;
                        tempInput.Value = ci.Value;
                        tempInput.Unit = ci.Units;
                        // Keyed by the cost object's internal name, which is the definition's
                        // ShortName, together with the input's name.
                        tempInput.IsLifeCycle = lcList.IsInputLifeCycle(curCO.InternalName, tempInput.InternalName);

                        tempInputList.Add(tempInput);
                    }
                    curCO.SetInputsList(tempInputList);
                    // get co metrics
                    var coMetrics = (from cod3 in dtMetric.AsEnumerable().Where(cod3 => cod3.Field<Guid>("COId") == curCO.Id).OrderBy(cod3 => cod3.Field<int>("DisplayOrder"))
                                     select new
                                     {
                                         Name = cod3.Field<string>("Name"),
                                         Id = cod3.Field<Guid>("Id"),
                                         Value = cod3.Field<string>("Value"),
                                         Units = cod3.Field<string>("Units"),
                                         DataType = cod3.Field<string>("DataType")
                                     });
                    List<PBSTreeMetric> tempMetricList = new List<PBSTreeMetric>();
                    foreach (var cm in coMetrics)
                    {
                        PBSTreeMetric tempMetric = new PBSTreeMetric();
                        tempMetric.Id = cm.Id;
                        tempMetric.IsCurrencyType = IsInputCurrency(cm.DataType);
                        tempMetric.IsHoursType = IsInputHoursBased(cm.DataType);
                        tempMetric.Name = cm.Name;
                        tempMetric.DefinitionName = cm.Name;
                        tempMetric.InternalName = cm.Name;
                        tempMetric.Value = cm.Value;
                        tempMetric.Unit = cm.Units;
                        tempMetric.IsLifeCycle = lcList.IsMetricLifeCycle(curCO.InternalName, tempMetric.InternalName);

                        tempMetricList.Add(tempMetric);
                    }
                    curCO.SetMetrics(tempMetricList);
                }



                // Runs for every tree row, not only when a new cost object starts. Rows sort by
                // ActOrder and then ResOrder, so each activity's resources are adjacent. Distinct
                // drops duplicate joined rows.
                var coData = (from cod in dtData.AsEnumerable().Where(cod => cod.Field<Guid>("CostObjectId") == curCO.Id).OrderBy(cod => cod.Field<int>("ActOrder")).ThenBy(cod => cod.Field<int>("ResOrder"))
                              select new
                              {
                                  // The query aliases this column as ActId. DataRow lookup by name
                                  // falls back to a case-insensitive match, so "Actid" resolves.
                                  Actid = cod.Field<Guid>("Actid"),
                                  ActName = cod.Field<string>("ActName"),
                                  ActDefName = cod.Field<string>("ActDefName"),
                                  ActIntName = cod.Field<string>("ActIntName"),
                                  ActType = cod.Field<string>("ActType"),
                                  ActOrder = cod.Field<int>("ActOrder"),
                                  ActSD = cod.Field<DateTime?>("ActSD"),
                                  ActED = cod.Field<DateTime?>("ActED"),
                                  ResId = cod.Field<Guid>("ResId"),
                                  ResName = cod.Field<string>("ResName"),
                                  ResDefName = cod.Field<string>("ResDefName"),
                                  ResIntName = cod.Field<string>("ResIntName"),
                                  ResOrder = cod.Field<int>("ResOrder"),
                                  ResType = cod.Field<string>("ResType")
                              }
                 ).Distinct();
                foreach (var cod in coData)
                {
                    // A new activity id closes the previous activity, and its running totals are
                    // written before they are reset. prevActId carries over between cost objects,
                    // so the last activity of one object is closed at the first row of the next.
                    if (prevActId != cod.Actid)
                    {
                        if (curAct != null)
                        {
                            curAct.EstimatedCost = actEstCost;
                            curAct.EstimatedCostLabor = actLCost;
                            curAct.LaborRequirement = actLhrs;
                        }
                        //reset act data
                        actEstCost = 0;
                        actLCost = 0;
                        actLhrs = 0;

                        // Every activity gets the bridge's string mapper and log, and its ParentId
                        // points to the current cost object.
                        curAct = new PBSTreeAct(myStringMapper, log);
                        curAct.Id = cod.Actid;
                        curAct.Name = cod.ActName;
                        curAct.DefinitionName = cod.ActDefName;
                        curAct.InternalName = cod.ActIntName;
                        curAct.Order = cod.ActOrder;
                        curAct.ParentId = curCO.Id;
                        curAct.TypeStr = cod.ActType;
                        prevActId = cod.Actid;
                        acts.Add(curAct);
                    }

                    // Each joined row yields one resource under the current activity.
                    curRes = new PBSTreeResource(log);
                    curRes.Id = cod.ResId;
                    curRes.Name = cod.ResName;
                    curRes.DefinitionName = cod.ResDefName;
                    curRes.InternalName = cod.ResIntName;
                    // The resource takes its start date from its activity's calculated start, or
                    // DateTime.MinValue when the column is null.
                    if (cod.ActSD.HasValue)
                        curRes.StartDate = Convert.ToDateTime(cod.ActSD);
                    else
                        curRes.StartDate = DateTime.MinValue;
                    bool isResLabor = false;
                    // Only the exact text "Labor" counts as labor. For labor resources the cost
                    // also feeds the labor totals, and the hours are kept.
                    if (cod.ResType == "Labor")
                        isResLabor = true;

                    // Selects the period strings for this resource. If several rows match, all of
                    // their periods are appended to the same lists and sums.
                    var resPeriodData = dtRP.AsEnumerable().Where(rpd => rpd.Field<Guid>("ResourceId") == cod.ResId).Select(x => new { ResECStr = x.Field<string>("ResEC"), ResLRStr = x.Field<string>("ResLR") });

                    resEstCost = 0;
                    resEstCostL = 0;    // res labor cost
                    resLLHrs = 0;       // labor labor hrs
                    List<double> LRCMonths = new List<double>();
                    List<double> LRRMonths = new List<double>();
                    List<String> ResECStrings = new List<String>();
                    List<String> ResLRStrings = new List<String>();
                    // A fixed en-US culture with decimal point, thousands and currency symbol
                    // allowed makes "1,234.50" parse as 1234.5 under any thread culture. Leading
                    // signs and spaces are not allowed, so "-5" or " 5" fails to parse and counts
                    // as 0.
                    NumberStyles resNumberStyles = NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowCurrencySymbol;
                    CultureInfo usCulture = CultureInfo.CreateSpecificCulture("en-US");

                    foreach (var curRpd in resPeriodData)
                    {
                        try
                        {
                            // Splits each stored string on colons, one value per period. For a
                            // labor resource, ResEC "100:200" and ResLR "4:8" give a cost of 300,
                            // labor cost of 300, 12 hours, cost months [100, 200] and labor months
                            // [4, 8].
                            ResECStrings = Regex.Split(curRpd.ResECStr, ":").ToList();
                            ResLRStrings = Regex.Split(curRpd.ResLRStr, ":").ToList();

                            if (ResECStrings.Count > 0 && ResLRStrings.Count > 0)
                            {
                                // The loop covers the cost periods and reads the same index from
                                // the requirement periods. The requirement string must therefore
                                // have at least as many periods, or the indexing throws.
                                for (int j = 0; j < ResECStrings.Count; j++)
                                {
                                    double currECMonth = 0;
                                    // A period that fails to parse adds 0 but still takes its
                                    // place in the month list, so later months keep their
                                    // positions.
                                    if (!double.TryParse(ResECStrings[j], resNumberStyles, usCulture, out currECMonth))
                                    {
                                        currECMonth = 0;
                                    }
                                    double currLRMonth = 0;
                                    if (!double.TryParse(ResLRStrings[j], resNumberStyles, usCulture, out currLRMonth))
                                    {
                                        currLRMonth = 0;
                                    }

                                    resEstCost += currECMonth;
                                    LRCMonths.Add(currECMonth);
                                    // Non-labor resources add to the cost only. Their labor-month
                                    // list stays empty and their hours stay 0.
                                    if (isResLabor)
                                    {
                                        resEstCostL += currECMonth;
                                        resLLHrs += currLRMonth;
                                        LRRMonths.Add(currLRMonth);
                                    }
                                }
                            }
                        }
                        catch(Exception ex)
                        {
                            string errMsg = ex.Message;
                            throw;
                        }
                    }

                    // LaborRequirement is set only for labor resources. Other types keep the
                    // resource's default.
                    curRes.EstimatedCost = resEstCost;
                    if (isResLabor)
                        curRes.LaborRequirement = resLLHrs;
                    curRes.FillEstimatedCostMonths(LRCMonths);
                    curRes.FillLaborRateMonths(LRRMonths);
                    // Uses the string mapping, in which "Other Cost" must include the space.
                    curRes.SetResourceType(GetPbsTreeResourceType(cod.ResType));
                    curRes.FiscalMonth = fy;

                    // Adds the resource to the current activity and rolls its cost, labor cost and
                    // hours into that activity's running totals.
                    curAct.myRes.Add(curRes);
                    actEstCost += resEstCost;
                    actLCost += resEstCostL;
                    actLhrs += resLLHrs;
                }

            }

            // assign the totals of the last activity
            if (curAct != null)
            {
                curAct.EstimatedCost = actEstCost;
                curAct.EstimatedCostLabor = actLCost;
                curAct.LaborRequirement = actLhrs;
            }

            // add the last CO
            if(acts != null && curCO != null)
            { 
                curCO.SetActList(acts);
                pbsTreeList.coList.Add(curCO);
            }

        }

        /// <summary>
        /// Loads one row per cost object in the named project that belongs to the named owner. It
        /// includes tree order, indent, the project estimate and the definition name for the
        /// thread's language.
        /// </summary>
        public void GetCOTreeData(ref DataSet ds)
        {
            // Cost Object Tree data
            string query1 = @"  SELECT co.CostObjectId, 
       co.Name as COName, 
       cod.ShortName as COIntName,
      tk.TreeKeyOrder as COOrder,
      tk.Indent as COIndent,
      p.EstimatedCost as EstCost, 
       cods.Name as CODefName
  FROM Projects p, 
      Users u, 
      CostObjects co, 
      TreeKey tk, 
       CostObjectDefinitions cod, 
       CostObjectDefinitionStrings cods
 WHERE p.Name = @ProjectName
   AND p.Owner = u.UserId
   AND u.UserName = @Owner 
  AND co.ProjectId = p.ProjectId
  AND co.CostObjectId = tk.CostObjectId
  AND co.CostObjectDefinitionId = cod.CostObjectDefinitionId 
   AND co.CostObjectDefinitionId = cods.CostObjectDefinitionId 
   AND cods.LanguageCode = @langCode ";

            // Supplies the value for the LanguageCode filter on the definition strings.
            string lcid = GetLCID();
            string connectStr = GetConnectionString();
            SqlConnection myConnection = new SqlConnection(connectStr);
            SqlCommand myCommand = new SqlCommand(query1, myConnection);
            myCommand.Parameters.AddWithValue("@ProjectName", _tpProj.Name);
            myCommand.Parameters.AddWithValue("@Owner", _tpProj.OwnerName);
            myCommand.Parameters.AddWithValue("@langCode", lcid);
            SqlDataAdapter da = new SqlDataAdapter();
            da.SelectCommand = myCommand;
            da.TableMappings.Add("Table", "coTreeData");
            // Fill opens the closed connection itself and closes it again. The rows land in a
            // table named "coTreeData".
            da.Fill(ds);
        }

        /// <summary>
        /// Loads one row per resource, joined to its activity, cost object, definitions and type
        /// names. This is the data that FillPbsTreeListFromDB groups into activities and resources.
        /// </summary>
        public void GetCOData(ref DataSet ds)
        {
            // Both definition-string tables are filtered by this one language code.
            string lcid = GetLCID();
            // Cost Object data
            string query1 = @"  SELECT co.CostObjectId, 
       co.Name as COName, 
       cod.ShortName as COIntName,
      a.ActivityId as ActId,
      a.Name as ActName,
      ad.ShortName as ActIntName,
      ads.Name as ActDefName, 
      at.Value as ActType,
      aad.TreeOrder as ActOrder,
      a.CalculatedStartDate ActSD,
      a.CalculatedEndDate as ActED,
      r.ResourceId as ResId,
      r.Name as ResName, 
      rpd.ShortName as ResIntName, 
      rpds.Name as ResDefName, 
      rpad.TreeOrder as ResOrder, 
      rt.Value as ResType,
      tk.TreeKeyOrder as COOrder,
      tk.Indent as COIndent
FROM Projects p, 
      Users u, 
      CostObjects co, 
      Activities a, 
      Resources r, 
      ActivityDefinitions ad, 
      ActivityAssignmentDefinitions aad, 
      ActivityDefinitionStrings ads, 
      ActivityTypes at, 
      ResourcePoolDefinitions rpd, 
      ResourcePoolAssignmentDefinitions rpad, 
      ResourcePoolDefinitionStrings rpds, 
      ResourceTypes rt,
      TreeKey tk,  
      CostObjectDefinitions cod
WHERE p.Name = @ProjectName 
  AND p.Owner = u.UserId
  AND u.UserName = @Owner
  AND co.ProjectId = p.ProjectId
  AND co.CostObjectId = a.CostObjectId
  AND co.CostObjectId = tk.CostObjectId
  AND co.CostObjectDefinitionId = cod.CostObjectDefinitionId
  AND a.ActivityId = r.ActivityId
  AND a.ActivityAssignmentDefinitionId = aad.ActivityAssignmentDefinitionId 
  AND ad.ActivityDefinitionId = aad.ActivityDefinitionId
  AND ad.ActivityDefinitionId = ads.ActivityDefinitionId
  AND ads.LanguageCode = @langCode1 
  AND ad.Type = at.Id
  AND r.ResourcePoolAssignmentDefinitionId = rpad.ResourcePoolAssignmentDefinitionId
  AND rpd.ResourcePoolDefinitionId = rpad.ResourcePoolDefinitionId
  AND rpd.ResourcePoolDefinitionId = rpds.ResourcePoolDefinitionId 
  AND rpds.LanguageCode = @langCode2 
  AND rpd.Type = rt.Id";

            string connectStr = GetConnectionString();
            SqlConnection myConnection = new SqlConnection(connectStr);
            SqlCommand myCommand = new SqlCommand(query1, myConnection);
            myCommand.Parameters.AddWithValue("@ProjectName", _tpProj.Name);
            myCommand.Parameters.AddWithValue("@Owner", _tpProj.OwnerName);
            myCommand.Parameters.AddWithValue("@langCode1", lcid);
            // The same language value is bound twice because the query names the two filters
            // separately.
            myCommand.Parameters.AddWithValue("@langCode2", lcid);
            SqlDataAdapter da = new SqlDataAdapter();
            da.SelectCommand = myCommand;
            da.TableMappings.Add("Table", "coData");
            da.Fill(ds);

        }

        /// <summary>
        /// Loads the raw colon-separated cost and requirement period strings for every resource in
        /// the project. No language filter is needed.
        /// </summary>
        public void GetResourcePeriodData(ref DataSet ds)
        {
            // Resource data

            string query1 = @"SELECT r.ResourceId, 
      r.EstimatedCostPeriodData as ResEC, 
      r.RequirementsPeriodData as ResLR
FROM Projects p, 
      Users u, 
      CostObjects co, 
      Activities a, 
      Resources r
WHERE p.Name = @ProjectName 
  AND p.Owner = u.UserId
  AND u.UserName = @Owner 
  AND co.ProjectId = p.ProjectId
  AND co.CostObjectId = a.CostObjectId
  AND a.ActivityId = r.ActivityId";

            string connectStr = GetConnectionString();
            SqlConnection myConnection = new SqlConnection(connectStr);
            SqlCommand myCommand = new SqlCommand(query1, myConnection);
            myCommand.Parameters.AddWithValue("@ProjectName", _tpProj.Name);
            myCommand.Parameters.AddWithValue("@Owner", _tpProj.OwnerName);
            SqlDataAdapter da = new SqlDataAdapter();
            da.SelectCommand = myCommand;
            da.TableMappings.Add("Table", "resourcePeriodData");
            da.Fill(ds);
        }

        /// <summary>
        /// Loads every cost object input with its value, units, note, display order and data-type
        /// short name. Language comes from the DBProperties row, not from the thread culture.
        /// </summary>
        public void GetInputData(ref DataSet ds)
        {
            // Cost Object Inputs
            string query1 = @"SELECT co.CostObjectId as COId, 
       coi.CostObjectInputId as Id,
       coi.NoteText as Notes, 
       coi.Units as Units, 
       coi.Value as Value, 
       coids.Name as Name,
       coid.DisplayOrder,
       dt.ShortName as DataType
 FROM Projects p, 
      Users u, 
      CostObjects co, 
      CostObjectInputs coi, 
      CostObjectInputDefinitions coid,
      CostObjectInputDefinitionStrings coids, 
       DataTypes dt,
       DBProperties dbp
WHERE p.Name = @ProjectName 
  AND p.Owner = u.UserId
  AND u.UserName = @Owner 
  AND co.ProjectId = p.ProjectId
  AND coi.CostObjectId = co.CostObjectId
  AND coid.CostObjectInputDefinitionId = coi.CostObjectInputDefinitionId 
  AND coid.CostObjectInputDefinitionId = coids.CostObjectInputDefinitionId 
  AND coids.LanguageCode = dbp.LanguageCode 
  AND coid.Type = dt.ValueType ";

            string connectStr = GetConnectionString();
            SqlConnection myConnection = new SqlConnection(connectStr);
            SqlCommand myCommand = new SqlCommand(query1, myConnection);
            myCommand.Parameters.AddWithValue("@ProjectName", _tpProj.Name);
            myCommand.Parameters.AddWithValue("@Owner", _tpProj.OwnerName);
            SqlDataAdapter da = new SqlDataAdapter();
            da.SelectCommand = myCommand;
            da.TableMappings.Add("Table", "inputData");
            da.Fill(ds);
        }

        /// <summary>
        /// Loads cost object outputs, used as metrics, in the same way as the inputs, with the
        /// language taken from DBProperties.
        /// </summary>
        public void GetMetricData(ref DataSet ds)
        {
            string query1 = @"SELECT co.CostObjectId as COId, 
       coo.CostObjectOutputId as Id,
       coo.Units, 
       coo.Value, 
       coods.Name,
       cood.DisplayOrder,
       dt.ShortName as DataType
FROM Projects p, 
      Users u, 
      CostObjects co, 
      CostObjectOutputs coo, 
      CostObjectOutputDefinitions cood,
      CostObjectOutputDefinitionStrings coods, 
       DataTypes dt,
       DBProperties dbp
WHERE p.Name = @ProjectName
  AND p.Owner = u.UserId
  AND u.UserName = @Owner
  AND co.ProjectId = p.ProjectId
  AND co.CostObjectId = coo.CostObjectId
  AND coo.CostObjectOutputDefinitionId = cood.CostObjectOutputDefinitionId 
  AND cood.CostObjectOutputDefinitionId = coods.CostObjectOutputDefinitionId 
  AND coods.LanguageCode = dbp.LanguageCode 
  AND cood.Type = dt.ValueType";

            string connectStr = GetConnectionString();
            SqlConnection myConnection = new SqlConnection(connectStr);
            SqlCommand myCommand = new SqlCommand(query1, myConnection);
            myCommand.Parameters.AddWithValue("@ProjectName", _tpProj.Name);
            myCommand.Parameters.AddWithValue("@Owner", _tpProj.OwnerName);
            SqlDataAdapter da = new SqlDataAdapter();
            da.SelectCommand = myCommand;
            da.TableMappings.Add("Table", "metricData");
            da.Fill(ds);
        }

        /// <summary>
        /// Must run before any method that calls GetConnectionString, because the connection is
        /// found by this name.
        /// </summary>
        public void SetConnectionName(string conName)
        {
            ConnectionName = conName;
        }

        /// <summary>
        /// The database path is used only when UseDB.txt exists in the folder and a test query runs
        /// without error. Path "Tools" becomes "Tools\UseDB.txt". An empty path makes Last() throw
        /// before any check.
        /// </summary>
        public bool CanConnectDB(string path)
        {
            bool bCan = true;
            // Check if app can access the DB
            string filePath = path;
            if (filePath.Last() != '\\')
                filePath += @"\";
            filePath += @"UseDB.txt";
            if (File.Exists(filePath))
            {
                try
                {

                    // Any failure while building the connection string, opening the connection or
                    // reading rows makes the method return false.
                    string query1 = "SELECT count(*) from DBProperties ";

                    string connectStr = GetConnectionString();
                    log.AddMessage(string.Format("TP2016Bridge.CanConnectDB: connection string: {0}", MaskPassword(connectStr)));
                    SqlConnection myConnection = new SqlConnection(connectStr);
                    SqlCommand myCommand = new SqlCommand(query1, myConnection);
                    myConnection.Open();

                    SqlDataReader reader = myCommand.ExecuteReader();
                    // Every row is read to confirm that the query actually ran. The rows
                    // themselves are ignored.
                    while (reader.Read()) { }
                    myConnection.Close();
                }
                catch
                {
                    bCan = false;
                }
                return bCan;
            }
            else
                return false;
        }

        public void ConfigureEnvironment()
        {
        }

        /// <summary>
        /// Creates a license manager for the entity type given. A non-empty error message, or any
        /// exception, makes the result false.
        /// </summary>
        public bool IsTPLicensed()
        {
            bool bIsLicensed = true;

            try
            {
                LogMsg("TP2016_0Bridge:IsTPLicensed start", "Normal");

                // The default language is English
                uint languageCode = 1033;
                // Each call replaces the shared static manager.
                m_licenseManager = new CPLicenseManager(CPLicenseManager.FRAMEWORK_ENTITY_TYPE_TRUEMAPPER_M, languageCode);
                LogMsg("TP2016_0Bridge:IsTPLicensed Initialized license checked out", "Verbose");
                if (!string.IsNullOrEmpty(m_licenseManager.GetErrorMessage()))
                {
                    bIsLicensed = false;
                    LogMsg("TP2016_0Bridge:IsTPLicensed Error: " + m_licenseManager.GetErrorMessage(), "Normal");
                }
                else
                LogMsg("TP2016_0Bridge:IsTPLicensed Initialized license Checked in", "Verbose");

            }
            catch (Exception ex)
            {
                LogMsg("TP2016_0Bridge:IsTPLicensed Error: " + ex.ToString(), "Normal");
                bIsLicensed = false;
            }
            return bIsLicensed;
        }

        /// <summary>
        /// Starts its own application instance, separate from _tpApp, and saves each cost object
        /// definition's small icon under that definition's internal name. Any exception is
        /// swallowed. Icons saved before the failure remain, and the completion message is logged
        /// regardless.
        /// </summary>
        public void UpdateImages(IImageHandler imgH)
        {
            LogMsg("TP2016.UpdateImages start", "Normal");
            try
            {
                TruePlanningApi_16_0.Application curTPApp = (TruePlanningApi_16_0.Application)Activator.CreateInstance(Marshal.GetTypeFromCLSID(new Guid("A193BE8F-6B11-4F5D-BF86-9F220AB9805A")));
                TruePlanningApi_16_0.CostObjectDefinitions myCODefs = curTPApp.CostObjectDefinitions;
                foreach (TruePlanningApi_16_0.CostObjectDefinition curCO in myCODefs)
                {
                    // The icon is held as dynamic, so the SaveImage overload is chosen at run time
                    // from the object's actual type.
                    dynamic curBmp = curCO.SmallIcon;

                    LogMsg(string.Format("TP2016.UpdateImages Add: {0}", curCO.InternalName), "Verbose");
                    imgH.SaveImage(curBmp, curCO.InternalName);
                }
                curTPApp.CloseApplication();
            }
            catch (System.Exception ex)
            {
                string myMsg = ex.Message;
            }

            LogMsg("TP2016.UpdateImages Complete", "Normal");
        }

        #region Private Methods

        /// <summary>
        /// Maps the API activity enum, with OperationAndSupport becoming Maintenance. Any other
        /// value stays Undefined.
        /// </summary>
        private PBSTreeAct.ActivityType GetActType(ActivityTypeEnum inType)
        {
            // Translate TP activity type enum to EMV activity type enum

            PBSTreeAct.ActivityType conType = PBSTreeAct.ActivityType.Undefined;

            switch (inType)
            {
                case ActivityTypeEnum.Development:
                    conType = PBSTreeAct.ActivityType.Development;
                    break;

                case ActivityTypeEnum.Production:
                    conType = PBSTreeAct.ActivityType.Production;
                    break;

                case ActivityTypeEnum.OperationAndSupport:
                    conType = PBSTreeAct.ActivityType.Maintenance;
                    break;
            }

            return conType;

        }

        /// <summary>
        /// Maps activity type names. Only the three exact names match, and any other name stays
        /// Undefined.
        /// </summary>
        private PBSTreeAct.ActivityType GetActType(string inType)
        {
            // Translate TP activity type name to EMV activity type enum

            PBSTreeAct.ActivityType conType = PBSTreeAct.ActivityType.Undefined;

            switch (inType)
            {
                case "Development":
                    conType = PBSTreeAct.ActivityType.Development;
                    break;

                case "Production":
                    conType = PBSTreeAct.ActivityType.Production;
                    break;

                case "Maintenance":
                    conType = PBSTreeAct.ActivityType.Maintenance;
                    break;
            }

            return conType;

        }

        /// <summary>
        /// Builds the tree by walking the COM objects in collection order. It reads costs and
        /// per-period vectors straight from the calculated project. Unlike the SQL path, it also
        /// fills cost object totals, notes and UniqueId.
        /// </summary>
        private void FillPbsTreeListOrig(ref PBSTreeList pbsTreeList, LifeCylcleList lcList)
        {
            int fy = _tpProj.FiscalYear;

            int pboOrder = 1;
            foreach (CostObject co in _tpProj.CostObjects)
            {
                PBSTreeCO c = new PBSTreeCO(log);
                c.Order = pboOrder;
                c.DefinitionName = co.Definition.Name;
                c.InternalName = co.Definition.InternalName;
                c.Id = new Guid(co.Id);
                // A fresh Guid is made on every fill, so UniqueId differs between two loads of the
                // same project.
                c.UniqueId = Guid.NewGuid();
                c.Indent = co.Level;
                c.Name = co.Name;
                c.EstimatedCost = Convert.ToDouble(co.EstimatedCost);
                c.LaborRequirement = Convert.ToDouble(co.LaborRequirement);
                c.Note = co.Note;
                c.isParent = false;

                List<PBSTreeAct> acts = new List<PBSTreeAct>();
                double coLabor = 0;

                int actOrder = 1;
                foreach (Activity act in co.Activities)
                {
                    PBSTreeAct a = new PBSTreeAct(this.myStringMapper, log);
                    a.Id = new Guid(act.Id);
                    a.Name = act.Name;
                    a.DefinitionName = act.Definition.Name;
                    a.InternalName = act.Definition.InternalName;
                    // The type is looked up through the application's ActivityTypes collection by
                    // the definition's activity type, and its InternalName is stored.
                    a.TypeStr = _tpApp.ActivityTypes.ItemById(act.Definition.ActivityType).InternalName;
                    a.Order = actOrder;
                    a.EstimatedCost = Convert.ToDouble(act.EstimatedCost);
                    a.LaborRequirement = act.LaborRequirement;
                    a.ParentId = new Guid(co.Id);

                    double actLabor = 0;

                    foreach (Resource res in act.Resources)
                    {
                        // Only labor resources add to the activity's labor cost. The activity
                        // totals then add up to the cost object's EstimatedCostLabor.
                        if (res.Definition.ResourceType == ResourceTypes.Labor)
                            actLabor += Convert.ToDouble(res.EstimatedCost);
                        PBSTreeResource gr = new PBSTreeResource(log);
                        gr.Name = res.Name;
                        gr.DefinitionName = res.Definition.Name;
                        gr.InternalName = res.Definition.InternalName;
                        gr.Id = new Guid(res.Id);

                        gr.EstimatedCost = Convert.ToDouble(res.EstimatedCost);
                        if (res.Definition.ResourceType == ResourceTypes.Labor)
                            gr.LaborRequirement = res.LaborRequirement;

                        gr.SetResourceType(GetPbsTreeResourceType(res.Definition.ResourceType));

                        gr.StartDate = act.CalculatedStartDate;
                        gr.FiscalMonth = fy;

                        List<double> LRCMonths = new List<double>();
                        // Each vector element is converted to double in order, one entry per
                        // period.
                        foreach (object m in (IEnumerable)res.EstimatedCostVector)
                            LRCMonths.Add(Convert.ToDouble(m));
                        gr.FillEstimatedCostMonths(LRCMonths);
                        LRCMonths.Clear();

                        // Unlike the SQL path, the requirement vector is read for every resource
                        // type, not only for labor.
                        foreach (object m in (IEnumerable)res.LaborRequirementVector)
                            LRCMonths.Add(Convert.ToDouble(m));
                        gr.FillLaborRateMonths(LRCMonths);

                        a.myRes.Add(gr);
                    }
                    a.EstimatedCostLabor = actLabor;
                    coLabor += actLabor;

                    acts.Add(a);
                    actOrder++;
                }
                c.SetActList(acts);
                c.EstimatedCostLabor = coLabor;

                List<PBSTreeInput> tempInputList = new List<PBSTreeInput>();
                foreach (Input i in co.Inputs)
                {
                    PBSTreeInput ti = new PBSTreeInput();
                    ti.Id = new Guid(i.Id);
                    ti.Name = i.Name;
                    ti.DefinitionName = i.Definition.Name;
                    ti.InternalName = i.Definition.InternalName;
                    ti.Unit = i.Unit;
                    // A null value leaves ti.Value unset rather than converting it.
                    if (i.Value != null)
                        ti.Value = Utility.GetStr(i.Value);

                    ti.Note = i.Note;
                    ti.IsCurrencyType = IsInputCurrency(i);
                    ti.IsHoursType = IsInputHoursBased(i);
                    ti.IsLifeCycle = lcList.IsInputLifeCycle(c.InternalName, ti.InternalName);
                    tempInputList.Add(ti);
                }
                c.SetInputsList(tempInputList);

                List<PBSTreeMetric> tempMetricList = new List<PBSTreeMetric>();
                foreach (Metric m in co.Metrics)
                {
                    PBSTreeMetric tm = new PBSTreeMetric();
                    tm.Id = new Guid(m.Id);
                    tm.Name = m.Name;
                    tm.DefinitionName = m.Definition.Name;
                    tm.InternalName = m.Definition.InternalName;
                    tm.Unit = m.Unit;
                    if (m.Value != null)
                        tm.Value = Utility.GetStr(m.Value);

                    // Metrics use their own tests, which do not treat "DAY" units as hours the way
                    // inputs do.
                    tm.IsCurrencyType = IsMetricCurrency(m);
                    tm.IsHoursType = IsMetricHourBased(m);
                    tm.IsLifeCycle = lcList.IsMetricLifeCycle(c.InternalName, tm.InternalName);
                    tempMetricList.Add(tm);
                }
                c.SetMetrics(tempMetricList);

                pbsTreeList.coList.Add(c);

                pboOrder++;
            }
        }

        /// <summary>
        /// True for the five currency data types, including per-area, per-size, per-weight and
        /// rate.
        /// </summary>
        private bool IsMetricCurrency(Metric m)
        {
            bool bRetVal = false;
            TruePlanningApi_16_0.MetricDefinition cd = m.Definition;

            if (cd.DataType == DataTypes.Currency || cd.DataType == DataTypes.CurrencyPerArea
                || cd.DataType == DataTypes.CurrencyPerSoftwareSize || cd.DataType == DataTypes.CurrencyPerUnitWeight
                || cd.DataType == DataTypes.CurrencyRate)
            {
                bRetVal = true;
            }

            return bRetVal;
        }

        /// <summary>
        /// True for five time-related data types, or when the unit contains "HOUR" in any case, as
        /// in "Hours" or "person-hours".
        /// </summary>
        private bool IsMetricHourBased(Metric m)
        {
            bool bRetVal = false;
            TruePlanningApi_16_0.MetricDefinition cd = m.Definition;

            if (cd.DataType == DataTypes.HoursPerSoftwareSize || cd.DataType == DataTypes.Availability
                || cd.DataType == DataTypes.Duration || cd.DataType == DataTypes.TimeWorked
                || cd.DataType == DataTypes.Work)
            {
                bRetVal = true;
            }

            // Check if unit indicates an hour
            if (m.Unit.ToUpper().Contains("HOUR"))
                bRetVal = true;

            return bRetVal;

        }

        /// <summary>
        /// Like the metric test, but a unit containing "DAY" also counts, so a "Days" unit is
        /// hours-based.
        /// </summary>
        private bool IsInputHoursBased(Input inI)
        {
            bool bRetVal = false;
            TruePlanningApi_16_0.InputDefinition id = inI.Definition;

            if (id.DataType == DataTypes.Availability || id.DataType == DataTypes.Duration
                || id.DataType == DataTypes.HoursPerSoftwareSize || id.DataType == DataTypes.TimeWorked
                || id.DataType == DataTypes.Work)
            {
                bRetVal = true;
            }
            if (inI.Unit.ToUpper().Contains("HOUR") || inI.Unit.ToUpper().Contains("DAY"))
                bRetVal = true;

            return bRetVal;

        }

        /// <summary>
        /// True for the same five currency data types that IsMetricCurrency checks.
        /// </summary>
        private bool IsInputCurrency(Input inI)
        {
            bool bRetVal = false;
            TruePlanningApi_16_0.InputDefinition id = inI.Definition;

            if (id.DataType == DataTypes.Currency || id.DataType == DataTypes.CurrencyPerArea
                || id.DataType == DataTypes.CurrencyPerSoftwareSize || id.DataType == DataTypes.CurrencyPerUnitWeight
                || id.DataType == DataTypes.CurrencyRate)
            {
                bRetVal = true;
            }

            return bRetVal;
        }

        /// <summary>
        /// Any resource type other than Labor, Material or OtherCost becomes Undefined.
        /// </summary>
        private PBSTreeResource.PBSTreeResourceType GetPbsTreeResourceType(ResourceTypes rType)
        {

            PBSTreeResource.PBSTreeResourceType retType = PBSTreeResource.PBSTreeResourceType.Undefined;

            switch (rType)
            {
                case ResourceTypes.Labor:
                    retType = PBSTreeResource.PBSTreeResourceType.Labor;
                    break;
                case ResourceTypes.Material:
                    retType = PBSTreeResource.PBSTreeResourceType.Material;
                    break;
                case ResourceTypes.OtherCost:
                    retType = PBSTreeResource.PBSTreeResourceType.OtherCost;
                    break;
                default:
                    retType = PBSTreeResource.PBSTreeResourceType.Undefined;
                    break;
            }

            return retType;

        }

        /// <summary>
        /// Returns the LCID as a decimal string, matching the LanguageCode parameters bound in the
        /// queries.
        /// </summary>
        private string GetLCID()
        {
            // Get the Language Code of the current thread. Only English, Korean, and Chinese (PRC) are kept.
            string lcid = System.Threading.Thread.CurrentThread.CurrentCulture.LCID.ToString();
            string retVal = lcid;

            switch (lcid)
            {
                case "1033": // English
                    break;
                case "1042": // Korean
                    break;
                case "2052": // Chinese (PRC)
                    break;
                default:     // Any other language falls back to English.
                    retVal = "1033";
                    break;
            }
            return retVal;
        }

        /// <summary>
        /// Takes the server and database from the connection named by ConnectionName and builds a
        /// new connection string with a 30-second timeout. The masked result is logged on every
        /// call, and each SQL query calls this once.
        /// </summary>
        private string GetConnectionString()
        {
            TruePlanningApi_16_0.Connection myCon = this._tpApp.Connections.ItemByName(this.ConnectionName);
            string dataServer = myCon.DataServer;
            string dbName = myCon.DataBase;

            string rawConnectStr = myCon._GetConnectionString();

            // this was needed because the UID/PWD where not in the string if the IntegratedSecuirty=SSPI false from the _getconnectionsting
            string connectStr = string.Empty;
            // Only the exact, case-sensitive text "Integrated Security=SSPI" selects Windows
            // authentication. A raw string with "Integrated Security=True" goes to the SQL login
            // branch.
            if (rawConnectStr.Contains(@"Integrated Security=SSPI"))
            {
                connectStr = @"Data Source=" + dataServer + ";Initial Catalog=" + dbName + ";Integrated Security=SSPI;Connection Timeout=30";
            }
            else
            {
                connectStr = @"Data Source=" + dataServer + ";Initial Catalog=" + dbName +
                    ";User Id=TruePlanningAdmin;Password=YOUR_DB_PASSWORD;Connection Timeout=30";
            }
            string message = string.Format("Connection Name: {0}, Server: {1}, dbName: {2}, Full string: {3}", this.ConnectionName, dataServer, dbName, MaskPassword(connectStr));
            log.AddMessage(message);
            return connectStr;
        }

        /// <summary>
        /// Replaces each "Password=" value, up to the next semicolon, with asterisks, ignoring
        /// case. "User Id=a;Password=xyz;Connection Timeout=30" becomes "User
        /// Id=a;Password=*****;Connection Timeout=30". Null or empty input is returned as it is.
        /// </summary>
        private static string MaskPassword(string connectStr)
        {
            if (string.IsNullOrEmpty(connectStr))
                return connectStr;
            return Regex.Replace(connectStr, "Password=[^;]*", "Password=*****", RegexOptions.IgnoreCase);
        }

        /// <summary>
        /// Works on data-type short names from the SQL path. It also accepts any name containing
        /// HOUR or DAY, so "HoursPerSoftwareSize" matches either way.
        /// </summary>
        private bool IsInputHoursBased(string type)
        {
            bool bRetVal = false;

            if (type == "Availability" || type == "Duration"
                || type == "HoursPerSoftwareSize" || type == "TimeWorked"
                || type == "Work")
            {
                bRetVal = true;
            }
            if (type.ToUpper().Contains("HOUR") || type.ToUpper().Contains("DAY"))
                bRetVal = true;

            return bRetVal;

        }

        /// <summary>
        /// Any short name containing "Currency" with that exact casing counts, so "CurrencyRate"
        /// and "CurrencyPerArea" are true.
        /// </summary>
        private bool IsInputCurrency(string type)
        {
            bool bRetVal = false;

            if (type.Contains("Currency"))
            {
                bRetVal = true;
            }

            return bRetVal;
        }

        /// <summary>
        /// Matches the type names from the ResourceTypes table. "OtherCost" without the space falls
        /// to Undefined.
        /// </summary>
        private PBSTreeResource.PBSTreeResourceType GetPbsTreeResourceType(string rType)
        {

            // this will handle ResourceTypes as string names
            PBSTreeResource.PBSTreeResourceType retType = PBSTreeResource.PBSTreeResourceType.Undefined;

            switch (rType)
            {
                case "Labor":
                    retType = PBSTreeResource.PBSTreeResourceType.Labor;
                    break;
                case "Material":
                    retType = PBSTreeResource.PBSTreeResourceType.Material;
                    break;
                case "Other Cost":
                    retType = PBSTreeResource.PBSTreeResourceType.OtherCost;
                    break;
                default:
                    retType = PBSTreeResource.PBSTreeResourceType.Undefined;
                    break;
            }

            return retType;

        }

        /// <summary>
        /// Gives the same mapping as GetActType(string), with the Undefined default written out.
        /// </summary>
        private PBSTreeAct.ActivityType GetPbsTreeActivityType(string aType)
        {
            // Translate TP activity type name to EMV activity type enum

            PBSTreeAct.ActivityType retType = PBSTreeAct.ActivityType.Undefined;

            switch (aType)
            {
                case "Development":
                    retType = PBSTreeAct.ActivityType.Development;
                    break;
                case "Production":
                    retType = PBSTreeAct.ActivityType.Production;
                    break;
                case "Maintenance":
                    retType = PBSTreeAct.ActivityType.Maintenance;
                    break;
                default:
                    retType = PBSTreeAct.ActivityType.Undefined;
                    break;
            }

            return retType;
        }

        /// <summary>
        /// Passes the detail level, such as "Normal" or "Verbose", on to the log. Nothing is
        /// written before SetLog has run.
        /// </summary>
        private void LogMsg(string msg, string detail)
        {
            if (log != null)
                log.AddMessage(msg, detail);
        }

        #endregion

    }
}
