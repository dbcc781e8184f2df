/*
 * Wraps the TruePlanning 16.2 API behind ITruePlanningBridge. It starts an application object,
 * logs into the first configured connection, opens one project by name and owner or from a file,
 * and reads that project into the viewer's tree models. The fields _tpApp, _tpSes and _tpProj
 * carry this state between calls, so TruePlanning must be opened, then a project, before any
 * project query. The breakdown list is filled either by walking API objects or, when a UseDB.txt
 * marker exists and a test query succeeds, by five SQL queries whose DataTables are grouped in
 * memory. Several methods call the log without a null check, so SetLog should run first.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using TruePlanningApi_16_2;
using EMViewerLib.Domain;
using System.Runtime.InteropServices;
using System.Data;
using DataSet = System.Data.DataSet;
using Utility = EMViewerLib.Domain.Utility;
using CostObjectDefinition = TruePlanningApi_16_2.CostObjectDefinition;
using System.Data.SqlClient;
using LaunchPadUtility;
using System.IO;
using System.Text.RegularExpressions;
using System.Threading;

namespace EMViewerLib.DAL
{
    /// <summary>
    /// This is part of the DAL and has the explicit code to access the True Planning 2016 SR2  API.
    /// </summary>
    public class TP2016SR2Bridge : ITruePlanningBridge
    {
        #region Members

        /// <summary>
        /// Application object created by OpenTruePlanning or OpenTruePlanningNoSession.
        /// OpenProjectFromFile, GetProjectList, GetFirstConnectionName and GetConnectionString read
        /// it, and CloseTruePlanning drops it.
        /// </summary>
        private IApplication _tpApp;
        /// <summary>
        /// Login session. It stays null when there are no connections or when login failed with an
        /// "Unable to connect" message, and OpenProject and GetProjectList then quietly do nothing.
        /// </summary>
        private Session _tpSes;
        /// <summary>
        /// Currently open project, set by OpenProject or OpenProjectFromFile and cleared by
        /// CloseProject. The GetOpenProject* helpers and CalculateOpenProject check it for null;
        /// the tree fills, id lookups and SQL methods read it directly.
        /// </summary>
        private Project _tpProj;
        /// <summary>
        /// Name of the TruePlanning connection whose server and database GetConnectionString uses.
        /// It is set only through SetConnectionName, and every SQL method and CanConnectDB depend
        /// on it.
        /// </summary>
        private string ConnectionName;
        /// <summary>
        /// Log sink set by SetLog. LogMsg tolerates null, but FillPbsTreeList, CanConnectDB and
        /// GetConnectionString call AddMessage on it directly.
        /// </summary>
        private IEMVLog log = null;
        /// <summary>
        /// Mapper handed to every PBSTreeAct built by either fill path.
        /// </summary>
        private IStringMapper myStringMapper;
        /// <summary>
        /// Static, so one license manager is shared by all bridge instances and is replaced on each
        /// IsTPLicensed call.
        /// </summary>
        private static LicenseManager.CPLicenseManager m_licenseManager;
        /// <summary>
        /// Password value inserted into SQL-login connection strings. MaskPassword looks for
        /// exactly "Password=" followed by this value to hide it in log lines.
        /// </summary>
        private const string DbPasswordPlaceholder = "YOUR_DB_PASSWORD";

        #endregion Members

        #region Constructors

        public TP2016SR2Bridge()
        {
            // Default construction takes whichever mapper the factory reports as current.
            this.myStringMapper = LaunchPadUtility.StringMapperFactory.GetCurrentMapper();
        }
        public TP2016SR2Bridge(IStringMapper sm)
        {
            // Lets the caller supply a specific mapper instead of the factory's current one.
            this.myStringMapper = sm;
        }

        #endregion Constructors

        public void SetLog(IEMVLog inLog)
        {
            // This should run before FillPbsTreeList or CanConnectDB, which dereference the log
            // directly.
            this.log = inLog;
        }
        #region ITruePlanningBridge

        /// <summary>
        /// Creates a fresh application object and tries to log into its first connection. On
        /// success, later calls can list and open projects; otherwise _tpSes ends up null and those
        /// calls return nothing.
        /// </summary>
        public void OpenTruePlanning()
        {
            _tpApp = new TruePlanningApi_16_2.Application();
            if (_tpApp.Connections.Count > 0) //If no connections are available we can't login to TP, don't bother
            {
                try
                {
                    // Only the first connection is tried; any others are not used by this method.
                    _tpSes = _tpApp.Login(_tpApp.Connections[0]); // Default connection
                }
                catch (Exception ex)
                {
                    if (ex.Message.Contains("Unable to connect")) //typically during a Rebase Button press, the license is invalid. Masking the exception will allow the normal Rebase logic to error properly
                    {
                        _tpSes = null;
                        LogMsg(string.Format("TP2016_2Bridge: TP Login Error: {0}", ex.ToString()), "Normal");
                    }
                    else
                    {
                        // A bare throw rethrows any other login error with its original stack
                        // trace.
                        throw;
                    }
                }
            }
            else { _tpSes = null; }

        }
        /// <summary>
        /// Used where only application-level data is needed, such as opening a project from a file.
        /// With _tpSes null, OpenProject and GetProjectList return nothing.
        /// </summary>
        public void OpenTruePlanningNoSession()
        {
            _tpApp = new TruePlanningApi_16_2.Application();
            _tpSes = null;
        }
        /// <summary>
        /// Finds the session project whose Name and OwnerName both match td, opens it for editing
        /// and recalculates it.
        /// </summary>
        public void OpenProject(TPProjectDetails td)
        {
            if (_tpSes == null)
                return;

            IEnumerable<Project> matchingProjects = _tpSes.Projects.Cast<Project>().Where(q => q.Name == td.Name && q.OwnerName == td.Owner);
            // With zero or more than one match, the method returns without touching _tpProj, so no
            // exception tells the caller that nothing opened.
            if (matchingProjects.Count() != 1) return;

            _tpProj = matchingProjects.First();
            if (_tpProj.LockState == false) //File is not locked
            {
                try
                {
                _tpProj.Open();
                }
                catch (Exception ex)
                {
                    if (ex.Message.Contains("NoneType")) //typically during a Rebase Button press, the license is invalid. Masking the exception will allow the normal Rebase logic to error properly
                    {
                        // Only a message is carried over; the original exception is not attached
                        // as the inner exception.
                        throw new Exception("Please restart TrueMapper: an error occured connecting to TruePlanning via the API.");
                    }
                    throw;
                }
                // Calculate runs right after Open, so costs read later through the API are
                // computed for this project.
                _tpProj.Calculate();
            }
            else
            {
                throw new Exception("Project Locked");
                //You can't open a Project in Edit mode if someone else has it open already
            }
        }
        /// <summary>
        /// Opens a project file through the application object rather than the session, so it works
        /// after OpenTruePlanningNoSession. It returns without effect if TruePlanning was never
        /// opened.
        /// </summary>
        public void OpenProjectFromFile(TPProjectDetails td)
        {
            if (_tpApp == null)
                return;
            if (_tpApp == null)
                return;
            try
            {
                _tpProj = _tpApp.OpenProject(td.FileName);
            }
            catch (Exception ex)
            {
                if (ex.Message.Contains("NoneType")) //typically during a Rebase Button press, the license is invalid. Masking the exception will allow the normal Rebase logic to error properly
                {
                    throw new Exception("Please restart TrueMapper: an error occured connecting to TruePlanning via the API.");
                }
                throw;
            }
            // The project is recalculated on load, as in OpenProject, so the tree fills read
            // computed values.
            _tpProj.Calculate();

        }
        /// <summary>
        /// Builds a template tree with one child per cost object definition rather than per cost
        /// object. Each child lists the activities and resources of the first cost object found
        /// with that definition, and the root is named after the System Folder object.
        /// </summary>
        public void FillGlobalCOTree(ref GCOTreeCostObject gcoNode)
        {
            //We need to exclde any cost objects that have the same definition that they already exist underneath.  This is because each Cost Object definition can have one but only one child cost object of their same definition if it is a child (works for the relationships of exclusively EM-1 cost object definitions)
            Dictionary<string, string> cosProcessed = new Dictionary<string, string>();

            // Sorting by definition name decides which cost object stands for each definition.
            // OrderBy is stable, so among objects with the same definition the first in the
            // project's collection wins.
            foreach (CostObject coIndex in _tpProj.CostObjects.Cast<CostObject>().OrderBy(x => x.Definition.Name))
            {
                if (coIndex.Definition.InternalName == "System Folder") //Only one of these
                {
                    // If more than one System Folder object matched, the last in sort order would
                    // set the root name.
                    gcoNode.Name = coIndex.Name;
                    gcoNode.InternalName = coIndex.Definition.InternalName;
                }
                else
                {
                    if (!cosProcessed.Keys.Contains(coIndex.Definition.Name)) // only process one of a definition type at a time
                    {
                        cosProcessed.Add(coIndex.Definition.Name, coIndex.Definition.Name); //We just need the key to be able to search the dictionary so the value is arbitrary

                        // The child takes the definition's name, not the instance's, because it
                        // stands for every cost object of that definition.
                        GCOTreeCostObject coChild = new GCOTreeCostObject();
                        coChild.Name = coIndex.Definition.Name;
                        coChild.InternalName = coIndex.Definition.InternalName;

                        foreach (Activity actIndex in coIndex.Activities)
                        {
                            GCOTreeActivity actChild = new GCOTreeActivity();
                            actChild.Name = actIndex.Definition.Name;
                            actChild.InternalName = actIndex.Definition.InternalName;

                            foreach (Resource resIndex in actIndex.Resources)
                            {
                                GCOTreeResource resChild = new GCOTreeResource();
                                resChild.Name = resIndex.Definition.Name;
                                resChild.InternalName = resIndex.Definition.InternalName;
                                // Labor, Material and OtherCost map to their GCOTreeResource
                                // counterparts, and any other type becomes Undefined. Here
                                // OtherCost maps to Other, whereas GetPbsTreeResourceType maps it
                                // to OtherCost.
                                if (resIndex.Definition.ResourceType == ResourceTypes.Labor)
                                    resChild.Type = GCOTreeResource.ResourceType.Labor;
                                else if (resIndex.Definition.ResourceType == ResourceTypes.Material)
                                    resChild.Type = GCOTreeResource.ResourceType.Material;
                                else if (resIndex.Definition.ResourceType == ResourceTypes.OtherCost)
                                    resChild.Type = GCOTreeResource.ResourceType.Other;
                                else
                                    resChild.Type = GCOTreeResource.ResourceType.Undefined;
                                actChild.AddResource(resChild);
                            }
                            coChild.AddActivity(actChild);
                        }
                        gcoNode.AddChild(coChild);
                    }
                }

            }
        }
        /// <summary>
        /// Requires an open project. It closes the project in TruePlanning and clears the
        /// reference, so the GetOpenProject* helpers then report no project.
        /// </summary>
        public void CloseProject()
        {
            _tpProj.Close();
            _tpProj = null;
        }
        /// <summary>
        /// Logs out only if a session exists, then drops both the session and application
        /// references. _tpProj is not cleared here; CloseProject does that.
        /// </summary>
        public void CloseTruePlanning()
        {
            if (_tpSes != null)
                _tpSes.Logout();
            _tpSes = null;
            _tpApp = null;
        }

        /// <summary>
        /// Passes the id in Guid.ToString()'s default hyphenated form. Any lookup exception
        /// propagates unchanged to the caller.
        /// </summary>
        public string GetCOName(Guid Id)
        {
            CostObject co = null;
            try
            {
                co = _tpProj.CostObjects.ItemById(Id.ToString());
            }
            catch
            {
                throw;
            }
            return co.Name;
        }

        /// <summary>
        /// Uses the same id lookup as GetCOName and returns the cost object's note text.
        /// </summary>
        public string GetNoteInfoFromCO(Guid  Id)
        {
            CostObject co = _tpProj.CostObjects.ItemById(Id.ToString());
            return co.Note;
        }

        /// <summary>
        /// Returns an empty string rather than null when no project is open.
        /// </summary>
        public string GetOpenProjectName()
        {
            string projectName = string.Empty;
            if (_tpProj != null)
               projectName = _tpProj.Name;
            return projectName;
        }

        /// <summary>
        /// Guid.Empty means no project is open. Otherwise the API's id string is parsed, and new
        /// Guid throws FormatException if it is not a valid GUID.
        /// </summary>
        public Guid GetOpenProjectdId()
        {
            Guid id = Guid.Empty;
            if (_tpProj != null)
                id = new Guid(_tpProj.Id);

            return id;
        }

        /// <summary>
        /// Chooses the fill path: the SQL path when CanConnectDB finds UseDB.txt in appPath and the
        /// database answers, otherwise the API walk. Both paths need an open project and a log set
        /// through SetLog.
        /// </summary>
        public void FillPbsTreeList(ref PBSTreeList pbsTreeList, string appPath, LifeCylcleList lcList)
        {
            //Regardless of version, we need to know the following if we are going to use the DB.  Either a text file or entry in the registry.  This would be useful information in the registry regardless of whether we use that info or not at this time
            if (CanConnectDB(appPath))
            {
                log.AddMessage("TP2016SR2Bridge.FillPbsTreeList: using DB");
                FillPbsTreeListFromDB(ref pbsTreeList, lcList);
            }
            else
            {
                log.AddMessage("TP2016SR2Bridge.FillPbsTreeList: Not using DB");
                FillPbsTreeListOrig(ref pbsTreeList, lcList);
            }


        }

        /// <summary>
        /// Returns an empty string when no project is open.
        /// </summary>
        public string GetOpenProjectCurrencySymbol()
        {
            string tmpSymbol = string.Empty;
            if (_tpProj != null)
            {
                tmpSymbol = _tpProj.Country.CurrencySymbol;
            }
            return tmpSymbol;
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
		/// Lists every project visible in the session, sorted by name, as display rows. With no
		/// application or no session, the list is empty.
		/// </summary>
		public List<TPProjectDetails> GetProjectList(string TPVersion)
		{
			List<TPProjectDetails> projects = new List<TPProjectDetails>();
			if (_tpApp != null && _tpSes != null)
			{
				IEnumerable<Project> _localProjs = _tpSes.Projects.Cast<Project>().OrderBy(z => z.Name).Select(q => q);
				foreach (Project s in _localProjs)
				{
					TPProjectDetails newPD = new TPProjectDetails();
					newPD.Name = s.Name;
					newPD.Owner = s.OwnerName;
					string currencyStr = s.Country.CurrencySymbol;
					// Rounds to whole currency units and formats with N0 in the current culture.
					// For example, symbol "$" and 12345.6 give "$12,346" under en-US. Math.Round
					// uses banker's rounding by default, so 2.5 becomes 2.
					newPD.EstimatedCost = string.Format("{0}{1:N0}", currencyStr, Math.Round(s.EstimatedCost));
					// Dates before 1900 are treated as never calculated and shown as "--";
					// DateTime.MinValue, for example, is year 1 and falls here.
					if (Convert.ToDateTime(s.LastModified).Year < 1900)
						newPD.Calculated = "--";
					else
						newPD.Calculated = Convert.ToDateTime(s.LastModified).ToShortDateString();
					// The version string is passed in by the caller and stamped on each row
					// unchanged.
					newPD.TPVersion = TPVersion;
					projects.Add(newPD);
				}
			}
			return projects;
		}

		/// <summary>
		/// Index 0 is read without a count check, so this needs at least one connection.
		/// </summary>
		public string GetFirstConnectionName()
		{
			string connectionName = string.Empty;
			if (_tpApp != null)
			{
				connectionName = _tpApp.Connections[0].Name;
			}
			return connectionName;
		}

        /// <summary>
        /// Builds the PBS tree from five result sets loaded into one DataSet. The tree table gives
        /// order and indent; coData gives activity and resource rows; period data gives
        /// colon-separated per-period cost and requirement strings; input and metric tables give
        /// values per cost object. Groups are formed by watching ids change, so each query's
        /// ordering matters.
        /// </summary>
        public void FillPbsTreeListFromDB(ref PBSTreeList pbsTreeList, LifeCylcleList lcList)
        {
            // The API's FiscalYear value is stored as FiscalMonth on each resource, as
            // FillPbsTreeListOrig also does.
            int fiscalMonth = _tpProj.FiscalYear;

            DataSet myDS = new DataSet();
            // Each Get*Data call adds a table named through its TableMappings, so the table names
            // read below must match those mappings.
            GetCOTreeData(ref myDS);
            GetCOData(ref myDS);
            GetResourcePeriodData(ref myDS);
            GetInputData(ref myDS);
            GetMetricData(ref myDS);

            DataTable dtCOTree = myDS.Tables["coTreeData"];
            DataTable dtCOData = myDS.Tables["coData"];
            DataTable dtResourcePeriodData = myDS.Tables["resourcePeriodData"];
            DataTable dtInputData = myDS.Tables["inputData"];
            DataTable dtMetricData = myDS.Tables["metricData"];

            // An empty resource period table is taken to mean the project has not been calculated,
            // and it stops the fill with an exception.
            if (dtResourcePeriodData.Rows.Count < 1)
                throw new Exception("Project not calculated");

            // Produces one row per cost object, ordered by tree position. Distinct compares every
            // projected field of the anonymous type, so duplicate joined rows with identical
            // values collapse to one.
            var cosColumns = (from cod in dtCOTree.AsEnumerable()
                              orderby cod.Field<int>("COOrder")
                              select new { Id = cod.Field<System.Guid>("CostObjectId"), Name = cod.Field<string>("COName"), DefName = cod.Field<string>("CODefName"), IntName = cod.Field<string>("COIntName"), Order = cod.Field<int>("COOrder"), Indent = cod.Field<int>("COIndent"), EstCost = cod.Field<double>("EstCost") }).Distinct();

            // With no cost object rows, the list is left untouched.
            if (cosColumns == null || cosColumns.Count() < 1)
                return;

            int coOrderCount = 1; //This is used as the unique key needed by the DataGridView for the child grid

            // coId and actId hold the last seen ids; a change in either value starts a new group.
            var coId = Guid.Empty;
            var actId = Guid.Empty;
            var resId = Guid.Empty;

            PBSTreeCO myCostObject = null;
            PBSTreeAct myAct = null;
            PBSTreeResource myResource = null;

            List<PBSTreeAct> myCOActsList = null;
            // These three are reset for each resource and hold that resource's cost, labor cost
            // and labor requirement before they are added to the activity totals.
            double coResCostSum = 0.0;
            double coLabCostSum = 0.0;
            double coLabReqSum = 0.0;

            // Running totals for the current activity. They are written into it when the next
            // activity starts and once more after the loop.
            double actResSum = 0.0;
            double actResCostSum = 0.0;
            double actResReqSum = 0.0;

            foreach (var coData in cosColumns)
            {

                // A new cost object id first finishes the previous cost object by attaching its
                // activity list and appending it. Each cost object is therefore added when its
                // successor appears, and the final one after the loop.
                if (coId != coData.Id)
                {
                    if (myCostObject != null)
                    {
                        myCostObject.SetActList(myCOActsList);
                        pbsTreeList.coList.Add(myCostObject);
                        // Order advances only when a cost object is appended, so the first gets 1,
                        // the next 2, and so on.
                        coOrderCount++;
                    }
                    coId = coData.Id;
                    myCostObject = new PBSTreeCO(log);
                    myCostObject.Id = coData.Id;
                    myCostObject.Name = coData.Name;
                    myCostObject.DefinitionName = coData.DefName;
                    myCostObject.InternalName = coData.IntName;
                    myCostObject.Indent = coData.Indent;
                    myCostObject.Order = coOrderCount;
                    myCOActsList = new List<PBSTreeAct>();

                    // Inputs for this cost object, ordered by their definition's display order.
                    var cosInputs = (from cod in dtInputData.AsEnumerable()
                                     where cod.Field<System.Guid>("COId") == myCostObject.Id
                                     orderby cod.Field<int>("DisplayOrder")
                                     select new { Name = cod.Field<string>("Name"), Id = cod.Field<System.Guid>("Id"), Note = cod.Field<string>("Notes"), Value = cod.Field<string>("Value"), Units = cod.Field<string>("Units"), DataType = cod.Field<string>("DataType") });

                    List<PBSTreeInput> inputsInnerList = new List<PBSTreeInput>();
                    foreach (var coInput in cosInputs)
                    {
                        PBSTreeInput innerInput = new PBSTreeInput();
                        innerInput.Id = coInput.Id;
                        // Data type names from the database go to the string overloads, which test
                        // names and substrings rather than API enums.
                        innerInput.IsCurrencyType = IsInputCurrency(coInput.DataType);
                        innerInput.IsHoursType = IsInputHoursBased(coInput.DataType);
                        innerInput.Name = coInput.Name;
                        // The database path has only one name per input, so the definition and
                        // internal names reuse it, and the life-cycle lookup keys on that name.
                        innerInput.DefinitionName = coInput.Name;
                        innerInput.InternalName = coInput.Name;
                        innerInput.Note = coInput.Note;
                        innerInput.Value = coInput.Value;
                        innerInput.Unit = coInput.Units;
                        innerInput.IsLifeCycle = lcList.IsInputLifeCycle(myCostObject.InternalName, innerInput.InternalName);
                        
                        inputsInnerList.Add(innerInput);
                    }
                    myCostObject.SetInputsList(inputsInnerList);

                    // Metrics mirror inputs but have no note column.
                    var cosMetrics = (from cod in dtMetricData.AsEnumerable()
                                      where cod.Field<System.Guid>("COId") == myCostObject.Id
                                      orderby cod.Field<int>("DisplayOrder")
                                      select new { Name = cod.Field<string>("Name"), Id = cod.Field<System.Guid>("Id"), Value = cod.Field<string>("Value"), Units = cod.Field<string>("Units"), DataType = cod.Field<string>("DataType") });

                    List<PBSTreeMetric> metricsInnerList = new List<PBSTreeMetric>();
                    foreach (var coMetric in cosMetrics)
                    {
                        PBSTreeMetric innerMetric = new PBSTreeMetric();
                        innerMetric.Id = coMetric.Id;
                        // Metrics reuse the input classifiers, so the hours test also matches
                        // "DAY" here, unlike IsMetricHourBased on the API path.
                        innerMetric.IsCurrencyType = IsInputCurrency(coMetric.DataType);
                        innerMetric.IsHoursType = IsInputHoursBased(coMetric.DataType);
                        innerMetric.Name = coMetric.Name;
                        innerMetric.DefinitionName = coMetric.Name;
                        innerMetric.InternalName = coMetric.Name;
                        innerMetric.Value = coMetric.Value;
                        innerMetric.Unit = coMetric.Units;
                        innerMetric.IsLifeCycle = lcList.IsMetricLifeCycle(myCostObject.InternalName, innerMetric.InternalName);

                        metricsInnerList.Add(innerMetric);
                    }
                    myCostObject.SetMetrics(metricsInnerList);

                }

                // Gets all activity and resource rows of the current cost object, ordered by
                // activity then resource position, so the rows of one activity are contiguous. The
                // query reads the column as "Actid", and DataTable column lookups fall back to
                // case-insensitive matching, so it resolves to the ActId alias.
                var cosActivity = (from cod in dtCOData.AsEnumerable()
                                   where cod.Field<System.Guid>("CostObjectId") == myCostObject.Id
                                   orderby cod.Field<int>("ActOrder"), cod.Field<int>("ResOrder")
                                   select new { ActId = cod.Field<System.Guid>("Actid"),
                                       ActName = cod.Field<string>("ActName"),
                                       ActDefName = cod.Field<string>("ActDefName"), 
                                       ActIntName = cod.Field<string>("ActIntName"), 
                                       ActType = cod.Field<string>("ActType"),
                                       ActOrder = cod.Field<int>("ActOrder"),
                                       ActSD = cod.Field<DateTime?>("ActSD"),
                                       ActED = cod.Field<DateTime?>("ActED"),
                                       ResId = cod.Field<System.Guid>("ResId"),
                                       ResName = cod.Field<string>("ResName"), 
                                       ResDefName = cod.Field<string>("ResDefName"), 
                                       ResIntName = cod.Field<string>("ResIntName"), 
                                       ResOrder = cod.Field<int>("ResOrder"),
                                       ResType = cod.Field<string>("ResType")
                                   }).Distinct();

                foreach (var coResIndex in cosActivity)
                {
                    // At an activity boundary, the previous activity's totals are closed, the sums
                    // reset and a new activity started under the current cost object.
                    if (actId != coResIndex.ActId)
                    {
                        if (myAct != null)
                        {
                            myAct.EstimatedCost = actResSum;
                            myAct.EstimatedCostLabor = actResCostSum;
                            myAct.LaborRequirement = actResReqSum;
                        }
                        actResSum = 0.0;
                        actResCostSum = 0.0;
                        actResReqSum = 0.0;
                        myAct = new PBSTreeAct(this.myStringMapper, log);
                        myAct.Id = coResIndex.ActId;
                        myAct.Name = coResIndex.ActName;
                        myAct.DefinitionName = coResIndex.ActDefName;
                        myAct.InternalName = coResIndex.ActIntName;
                        myAct.Order = coResIndex.ActOrder;
                        myAct.ParentId = myCostObject.Id;
                        myAct.TypeStr = coResIndex.ActType;
                        actId = coResIndex.ActId;
                        myCOActsList.Add(myAct);
                    }
                    myResource = new PBSTreeResource(log);
                    myResource.Id = coResIndex.ResId;
                    myResource.Name = coResIndex.ResName;
                    myResource.DefinitionName = coResIndex.ResDefName;
                    myResource.InternalName = coResIndex.ResIntName;
                    // The resource start date is the activity's calculated start; a null date
                    // becomes DateTime.MinValue.
                    if (coResIndex.ActSD.HasValue)
                        myResource.StartDate = Convert.ToDateTime(coResIndex.ActSD);
                    else
                        myResource.StartDate = DateTime.MinValue;
                    bool isLabor = false;
                    // Only the exact type text "Labor" counts as labor, the same value
                    // GetPbsTreeResourceType(string) matches.
                    if (coResIndex.ResType == "Labor")
                        isLabor = true;
                    // Period rows for this resource; if there are several, all of them are added
                    // into the same totals and lists.
                    var resInnerData = from cod in dtResourcePeriodData.AsEnumerable()
                                       where cod.Field<System.Guid>("ResourceId") == myResource.Id
                                       select new { ResECStr = cod.Field<string>("ResEC"), ResLRStr = cod.Field<string>("ResLR") };
                    coResCostSum = 0.0;
                    coLabCostSum = 0.0;
                    coLabReqSum = 0.0;
                    List<double> outList = new List<double>();
                    List<double> outList2 = new List<double>();
                    List<string> tmpECList = new List<string>();
                    List<string> tmpLRList = new List<string>();
                    // Period values are stored in the DB with US number formatting, so parse them independently of the regional settings
                    NumberStyles numberStyle = NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowCurrencySymbol;
                    // The fixed en-US culture makes ',' the thousands separator and '.' the
                    // decimal point regardless of the user's locale.
                    CultureInfo provider = CultureInfo.CreateSpecificCulture("en-US");
                    foreach (var resValues in resInnerData)
                    {
                        try
                        {
                            // Each period string holds one value per period, separated by colons.
                            // For example, ResEC "1,200.50:300" yields 1200.5 and 300, adding
                            // 1500.5 to the resource cost.
                            tmpECList = Regex.Split(resValues.ResECStr, ":").ToList();
                            tmpLRList = Regex.Split(resValues.ResLRStr, ":").ToList();
                            if (tmpECList.Count > 0 && tmpLRList.Count >0)
                            {
                                for (int icount = 0; icount < tmpECList.Count; icount++)
                                {
                                    double ecTemp = 0.0;
                                    // Text that fails to parse, such as the empty middle segment
                                    // of "5::7", counts as 0, so every period keeps its slot.
                                    if (!double.TryParse(tmpECList[icount], numberStyle, provider, out ecTemp)) ecTemp = 0.0;
                                    double lrTemp = 0.0;
                                    // The requirement list is indexed with the cost list's
                                    // positions, so both strings are expected to have the same
                                    // number of segments.
                                    if (!double.TryParse(tmpLRList[icount], numberStyle, provider, out lrTemp)) lrTemp = 0.0;
                                    coResCostSum += ecTemp;
                                    outList.Add(ecTemp);
                                    // Non-labor resources still get per-period costs, but they add
                                    // nothing to labor cost, requirement or outList2, so their
                                    // labor-rate list stays empty.
                                    if (isLabor)
                                    {
                                        coLabCostSum += ecTemp;
                                        coLabReqSum += lrTemp;
                                        outList2.Add(lrTemp);
                                    }
                                }
                            }
                            }
                            catch (Exception excp)
                            {
                            var tmpString = excp.Message;
                            // The exception is rethrown unchanged, so one bad period row aborts
                            // the whole fill.
                            throw;
                            }
                    }
                    myResource.EstimatedCost = coResCostSum;
                    // LaborRequirement is set only for labor resources; others keep the
                    // PBSTreeResource default.
                    if (isLabor)
                        myResource.LaborRequirement = coLabReqSum;
                    myResource.FillEstimatedCostMonths(outList);
                    myResource.FillLaborRateMonths(outList2);
                    myResource.SetResourceType(GetPbsTreeResourceType(coResIndex.ResType));
                    myResource.FiscalMonth = fiscalMonth;
                    // Resources are attached to whichever activity is current, which is why the
                    // rows must be ordered by activity.
                    myAct.myRes.Add(myResource);
                    // Resource totals roll up to the activity. For example, a labor resource with
                    // cost 1500.5 and requirement 40 adds 1500.5 to both the all-resource cost and
                    // the labor cost, and 40 to the requirement.
                    actResSum += coResCostSum;
                    actResCostSum += coLabCostSum;
                    actResReqSum += coLabReqSum;
                }
            }

            // The last activity never meets a following id change, so its totals are written here.
            if (myAct != null)
            {
                myAct.EstimatedCost = actResSum;
                myAct.EstimatedCostLabor = actResCostSum;
                myAct.LaborRequirement = actResReqSum;
            }

            // Likewise, the last cost object is appended only here. Both being non-null means at
            // least one cost object was started.
            if (myCOActsList != null && myCostObject != null)
            {
                myCostObject.SetActList(myCOActsList);
                pbsTreeList.coList.Add(myCostObject);
            }
        }

        /// <summary>
        /// Loads one row per cost object of the open project with its tree order, indent,
        /// definition short name, localized definition name and the project's total cost. The
        /// definition strings are limited to the language code from GetLCID.
        /// </summary>
        public void GetCOTreeData(ref DataSet ds)
        {
            string sqlStr = "  SELECT co.CostObjectId, " + 
                      "       co.Name as COName, " +
                      "       cod.ShortName as COIntName, " +
                      "      tk.TreeKeyOrder as COOrder, " +
                      "      tk.Indent as COIndent, " +
                      "      p.EstimatedCost as EstCost, " +
                      "       cods.Name as CODefName " +
                      "  FROM Projects p, " +
                      "      Users u, " +
                      "      CostObjects co, " +
                      "      TreeKey tk, " +
                      "       CostObjectDefinitions cod, " +
                      "       CostObjectDefinitionStrings cods " +
                      "WHERE p.Name = @ProjectName " +
                      "  AND p.Owner = u.UserId " +
                      "  AND u.UserName = @Owner " +
                      "  AND co.ProjectId = p.ProjectId " +
                      "  AND co.CostObjectId = tk.CostObjectId " +
                      "  AND co.CostObjectDefinitionId = cod.CostObjectDefinitionId " +
                      "  AND co.CostObjectDefinitionId = cods.CostObjectDefinitionId " +
                      "  AND cods.LanguageCode = @langCode ";

            // Name and owner come from the open project and are bound as parameters. The project
            // is matched by name plus the owner's user name, the same pair OpenProject uses.
            string langCode = GetLCID();
            string connStr = GetConnectionString();
            SqlConnection conn = new SqlConnection(connStr);
            SqlCommand sqlComm = new SqlCommand(sqlStr, conn);
            sqlComm.Parameters.AddWithValue("@ProjectName", _tpProj.Name);
            sqlComm.Parameters.AddWithValue("@Owner", _tpProj.OwnerName);
            sqlComm.Parameters.AddWithValue("@langCode", langCode);
            SqlDataAdapter da = new SqlDataAdapter();
            da.SelectCommand = sqlComm;
            // TableMappings renames the adapter's default "Table" result to coTreeData, the name
            // FillPbsTreeListFromDB reads.
            da.TableMappings.Add("Table", "coTreeData");
            // Fill opens and closes the connection itself when it is closed, so no explicit Open
            // is needed here.
            da.Fill(ds);

        }

        /// <summary>
        /// Loads one row per resource, joined to its activity, cost object, definitions, localized
        /// definition names, type texts and tree orders. Inner joins mean cost objects without
        /// activities, or activities without resources, produce no rows.
        /// </summary>
        public void GetCOData(ref DataSet ds)
        {
            string langCode = GetLCID();
            string sqlStr = "  SELECT co.CostObjectId, " +
                            "       co.Name as COName, " +
                            "       cod.ShortName as COIntName, " +
                            "      a.ActivityId as ActId, " +
                            "      a.Name as ActName, " +
                            "      ad.ShortName as ActIntName, " +
                            "      ads.Name as ActDefName, " +
                            "       at.Value as ActType, " +
                            "      aad.TreeOrder as ActOrder, " +
                            "      a.CalculatedStartDate ActSD, " +
                            "      a.CalculatedEndDate as ActED, " +
                            "      r.ResourceId as ResId, " +
                            "      r.Name as ResName, " +
                            "       rpd.ShortName as ResIntName, " +
                            "       rpds.Name as ResDefName, " +
                            "       rpad.TreeOrder as ResOrder, " +
                            "       rt.Value as ResType, " +
                            "      tk.TreeKeyOrder as COOrder, " +
                            "      tk.Indent as COIndent " +
                            "FROM Projects p, " +
                            "      Users u, " +
                            "      CostObjects co, " +
                            "      Activities a, " +
                            "      Resources r, " +
                            "       ActivityDefinitions ad, " +
                            "       ActivityAssignmentDefinitions aad, " +
                            "       ActivityDefinitionStrings ads, " +
                            "       ActivityTypes at, " +
                            "       ResourcePoolDefinitions rpd, " +
                            "       ResourcePoolAssignmentDefinitions rpad, " +
                            "       ResourcePoolDefinitionStrings rpds, " +
                            "       ResourceTypes rt, " +
                            "       TreeKey tk, " +
                            "       CostObjectDefinitions cod " +
                            "WHERE p.Name = @ProjectName" +
                            "  AND p.Owner = u.UserId" +
                            "  AND u.UserName = @Owner" +
                            "  AND co.ProjectId = p.ProjectId" +
                            "  AND co.CostObjectId = a.CostObjectId" +
                            "  AND co.CostObjectId = tk.CostObjectId" +
                            "  AND co.CostObjectDefinitionId = cod.CostObjectDefinitionId" +
                            "  AND a.ActivityId = r.ActivityId" +
                            "  AND a.ActivityAssignmentDefinitionId = aad.ActivityAssignmentDefinitionId " +
                            "  AND ad.ActivityDefinitionId = aad.ActivityDefinitionId" +
                            "  AND ad.ActivityDefinitionId = ads.ActivityDefinitionId" +
                            "  AND ads.LanguageCode = @langCode1 " +
                            "  AND ad.Type = at.Id" +
                            "  AND r.ResourcePoolAssignmentDefinitionId = rpad.ResourcePoolAssignmentDefinitionId" +
                            "  AND rpd.ResourcePoolDefinitionId = rpad.ResourcePoolDefinitionId" +
                            "  AND rpd.ResourcePoolDefinitionId = rpds.ResourcePoolDefinitionId " +
                            "  AND rpds.LanguageCode = @langCode2 " +
                            "  AND rpd.Type = rt.Id";

            string connStr = GetConnectionString();
            SqlConnection conn = new SqlConnection(connStr);
            SqlCommand sqlComm = new SqlCommand(sqlStr,conn);
            sqlComm.Parameters.AddWithValue("@ProjectName", _tpProj.Name);
            sqlComm.Parameters.AddWithValue("@Owner", _tpProj.OwnerName);
            // The same language code is bound twice: once for activity definition strings and once
            // for resource pool definition strings.
            sqlComm.Parameters.AddWithValue("@langCode1", langCode);
            sqlComm.Parameters.AddWithValue("@langCode2", langCode);
            SqlDataAdapter da = new SqlDataAdapter();
            da.SelectCommand = sqlComm;
            da.TableMappings.Add("Table", "coData");
            da.Fill(ds);
        }

        /// <summary>
        /// Loads the raw period strings of every resource in the project, keyed by ResourceId;
        /// FillPbsTreeListFromDB parses them.
        /// </summary>
        public void GetResourcePeriodData(ref DataSet ds)
        {
            string sqlStr = "SELECT r.ResourceId, " +
                "       r.EstimatedCostPeriodData as ResEC, " +
                "       r.RequirementsPeriodData as ResLR " +
                "  FROM Projects p, " +
                "      Users u, " +
                "      CostObjects co, " +
                "      Activities a, " +
                "      Resources r " +
                "WHERE p.Name = @ProjectName " +
                "  AND p.Owner = u.UserId" +
                "  AND u.UserName = @Owner " +
                "  AND co.ProjectId = p.ProjectId" +
                "  AND co.CostObjectId = a.CostObjectId" +
                "  AND a.ActivityId = r.ActivityId";

            string connStr = GetConnectionString();
            SqlConnection conn = new SqlConnection(connStr);
            SqlCommand sqlComm = new SqlCommand(sqlStr, conn);
            sqlComm.Parameters.AddWithValue("@ProjectName", _tpProj.Name);
            sqlComm.Parameters.AddWithValue("@Owner", _tpProj.OwnerName);
            SqlDataAdapter da = new SqlDataAdapter();
            da.SelectCommand = sqlComm;
            da.TableMappings.Add("Table", "resourcePeriodData");
            da.Fill(ds);
        }

        /// <summary>
        /// Loads every cost object input with its note, units, raw value, definition display order
        /// and data type short name. Definition names use the language code stored in DBProperties,
        /// not GetLCID.
        /// </summary>
        public void GetInputData(ref DataSet ds)
        {
            string sqlStr = "SELECT co.CostObjectId as COId, " +
                "       coi.CostObjectInputId as Id, " +
                "       coi.NoteText as Notes, " +
                "       coi.Units as Units, " +
                "       coi.Value as Value, " +
                "       coids.Name as Name, " +
                "       coid.DisplayOrder, " +
                "       dt.ShortName as DataType " +
                "  FROM Projects p, " +
                "      Users u, " +
                "      CostObjects co, " +
                "      CostObjectInputs coi, " +
                "      CostObjectInputDefinitions coid, " +
                "      CostObjectInputDefinitionStrings coids, " +
                "       DataTypes dt, " +
                "       DBProperties dbp " +
                "WHERE p.Name = @ProjectName" +
                "  AND p.Owner = u.UserId" +
                "  AND u.UserName = @Owner " +
                "  AND co.ProjectId = p.ProjectId" +
                "  AND coi.CostObjectId = co.CostObjectId" +
                "  AND coid.CostObjectInputDefinitionId = coi.CostObjectInputDefinitionId" +
                "  AND coid.CostObjectInputDefinitionId = coids.CostObjectInputDefinitionId" +
                "  AND coids.LanguageCode = dbp.LanguageCode" +
                "  AND coid.Type = dt.ValueType ";

            string connStr = GetConnectionString();
            SqlConnection conn = new SqlConnection(connStr);
            SqlCommand sqlComm = new SqlCommand(sqlStr, conn);
            sqlComm.Parameters.AddWithValue("@ProjectName", _tpProj.Name);
            sqlComm.Parameters.AddWithValue("@Owner", _tpProj.OwnerName);
            SqlDataAdapter da = new SqlDataAdapter();
            da.SelectCommand = sqlComm;
            da.TableMappings.Add("Table", "inputData");
            da.Fill(ds);

        }

        /// <summary>
        /// Loads cost object outputs the same way as inputs, also localized by the DBProperties
        /// language rather than by GetLCID.
        /// </summary>
        public void GetMetricData(ref DataSet ds)
        {
            string sqlStr = "SELECT co.CostObjectId as COId, " +
                                    "       coo.CostObjectOutputId as Id, " +
                                    "       coo.Units, " +
                                    "       coo.Value, " +
                                    "       coods.Name, " +
                                    "       cood.DisplayOrder, " +
                                    "       dt.ShortName as DataType " +
                                    "FROM Projects p, " +
                                    "      Users u, " +
                                    "      CostObjects co, " +
                                    "      CostObjectOutputs coo, " +
                                    "      CostObjectOutputDefinitions cood, " +
                                    "      CostObjectOutputDefinitionStrings coods, " +
                                    "       DataTypes dt, " +
                                    "       DBProperties dbp " +
                                    "WHERE p.Name = @ProjectName" +
                                    "  AND p.Owner = u.UserId" +
                                    "  AND u.UserName = @Owner" +
                                    "  AND co.ProjectId = p.ProjectId" +
                                    "  AND co.CostObjectId = coo.CostObjectId" +
                                    "  AND coo.CostObjectOutputDefinitionId = cood.CostObjectOutputDefinitionId" +
                                    "  AND cood.CostObjectOutputDefinitionId = coods.CostObjectOutputDefinitionId" +
                                    "  AND coods.LanguageCode = dbp.LanguageCode" +
                                    "  AND cood.Type = dt.ValueType";

            string connStr = GetConnectionString();
            SqlConnection conn = new SqlConnection(connStr);
            SqlCommand sqlComm = new SqlCommand(sqlStr, conn);
            sqlComm.Parameters.AddWithValue("@ProjectName", _tpProj.Name);
            sqlComm.Parameters.AddWithValue("@Owner", _tpProj.OwnerName);
            SqlDataAdapter da = new SqlDataAdapter();
            da.SelectCommand = sqlComm;
            da.TableMappings.Add("Table", "metricData");
            da.Fill(ds);
        }

        /// <summary>
        /// This must run before GetConnectionString is reached, which happens from every SQL method
        /// and from CanConnectDB.
        /// </summary>
        public void SetConnectionName(string conName)
        {
            ConnectionName = conName;
        }

        /// <summary>
        /// Gate for the SQL path. It returns false unless UseDB.txt exists in the given folder and
        /// a count query against DBProperties runs.
        /// </summary>
        public bool CanConnectDB(string path)
        {
            bool rval = true;
            string filePath = path;

            // Adds a trailing backslash, so "app" and "app\" both become a folder path before the
            // file name is appended.
            if (filePath[filePath.Length-1] != '\\')
                filePath = filePath + "\\";
            filePath = filePath + "UseDB.txt";

            if (!File.Exists(filePath))
                return false;

            try
            {
                // The read loop only proves that the query executes; the count itself is not used.
                string sqlStr = "SELECT count(*) from DBProperties ";
                string connStr = GetConnectionString();
                // Logged through MaskPassword so the SQL-login password does not appear in the
                // log.
                log.AddMessage(string.Format("TP2016SR2Bridge.CanConnectDB: connection string: {0}", MaskPassword(connStr)));
                SqlConnection conn = new SqlConnection(connStr);
                SqlCommand sqlComm = new SqlCommand(sqlStr, conn);
                conn.Open();
               SqlDataReader rdr = sqlComm.ExecuteReader();
                while (rdr.Read())
                {
                }
                conn.Close();
            }
            catch
            {
                // Any failure, such as an unknown connection name or a refused login, returns
                // false, so FillPbsTreeList falls back to the API walk.
                rval = false;
            }

            return rval;
        }

        public void ConfigureEnvironment()
        {
            //Not used in TP 2016 R2
        }

        /// <summary>
        /// Checks out a license for the TrueMapper entity and reports true only when the manager
        /// returns no error message. Any exception also gives false, and both outcomes are logged.
        /// </summary>
        public bool IsTPLicensed()
        {
            bool result = true;
            try
            {
                LogMsg("TP2016_2Bridge:IsTPLicensed start", "Normal");
                // activate the TP license
                m_licenseManager = new LicenseManager.CPLicenseManager(LicenseManager.CPLicenseManager.FRAMEWORK_ENTITY_TYPE_TRUEMAPPER_M, 1033);

                LogMsg("TP2016_2Bridge:IsTPLicensed Initialized license checked out", "Verbose");

                // A null or empty error message is the only success signal checked.
                if (!string.IsNullOrEmpty(m_licenseManager.GetErrorMessage()))
                {
                    result = false;
                    LogMsg("TP2016_2Bridge:IsTPLicensed Error: " + m_licenseManager.GetErrorMessage(), "Normal");
                }
                else
                {
                    LogMsg("TP2016_2Bridge:IsTPLicensed Initialized license Checked in", "Verbose");
                }
            }
            catch (Exception ex)
            {
                LogMsg("TP2016_2Bridge:IsTPLicensed Error: " + ex.ToString(), "Normal");
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Saves each cost object definition's small icon under its internal name through the
        /// handler. It uses a separate application instance that is closed afterwards, so it does
        /// not depend on _tpApp.
        /// </summary>
        public void UpdateImages(IImageHandler imgH)
        {
            LogMsg("TP2016.UpdateImages start", "Normal");
            try
            {
                IApplication myApp = new TruePlanningApi_16_2.Application();
                CostObjectDefinitions myDefs = myApp.CostObjectDefinitions;

                foreach (CostObjectDefinition def in myDefs)
                {
                    dynamic tmpImage = def.SmallIcon;
                    LogMsg(string.Format("TP2016.UpdateImages Add: {0}", def.InternalName), "Verbose");
                    imgH.SaveImage(tmpImage, def.InternalName);
                }
                // An exception skips this close and is not rethrown; the completion message is
                // still logged.
                myApp.CloseApplication();
            }
            catch (Exception ex)
            {
                string tmpStr = ex.Message;
            }
            LogMsg("TP2016.UpdateImages Complete", "Normal");
        }


        #endregion ITruePlanningBridge

        #region Private Methods

        /// <summary>
        /// Maps the API's activity type enum. OperationAndSupport becomes Maintenance, and anything
        /// else becomes Undefined.
        /// </summary>
        private PBSTreeAct.ActivityType GetActType(ActivityTypeEnum inType)
        {
            PBSTreeAct.ActivityType outAct = PBSTreeAct.ActivityType.Undefined;
            switch (inType)
            {
                case ActivityTypeEnum.Development:
                    outAct = PBSTreeAct.ActivityType.Development;
                    break;
                case ActivityTypeEnum.Production:
                    outAct = PBSTreeAct.ActivityType.Production;
                    break;
                case ActivityTypeEnum.OperationAndSupport:
                    outAct = PBSTreeAct.ActivityType.Maintenance;
                    break;
                default:
                    break;
            }
            return outAct;
        }

        /// <summary>
        /// String form of the same mapping; only the exact, case-sensitive names match.
        /// </summary>
        private PBSTreeAct.ActivityType GetActType(string inType)
        {
            PBSTreeAct.ActivityType outAct = PBSTreeAct.ActivityType.Undefined;
            switch (inType)
            {
                case "Development":
                    outAct = PBSTreeAct.ActivityType.Development;
                    break;
                case "Production":
                    outAct = PBSTreeAct.ActivityType.Production;
                    break;
                case "Maintenance":
                    outAct = PBSTreeAct.ActivityType.Maintenance;
                    break;
                default:
                    break;
            }
            return outAct;
        }

        /// <summary>
        /// API version of the PBS fill. It walks the project's cost objects, activities and
        /// resources directly, takes totals and per-period vectors from the API, and adds labor
        /// cost sums per activity and per cost object.
        /// </summary>
        private void FillPbsTreeListOrig(ref PBSTreeList pbsTreeList, LifeCylcleList lcList)
        {
            int fiscalMonth = _tpProj.FiscalYear;
            int coOrderCount = 1; //This is used as the unique key needed by the DataGridView for the child grid
            foreach (CostObject co in _tpProj.CostObjects)
            {
                PBSTreeCO myCostObject = new PBSTreeCO(log);
                myCostObject.Order = coOrderCount;
                myCostObject.DefinitionName = co.Definition.Name;
                myCostObject.InternalName = co.Definition.InternalName;
                myCostObject.Id = new Guid(co.Id);
                // A new random UniqueId is assigned on every fill, so it differs between runs even
                // for the same cost object; the database path does not set it.
                myCostObject.UniqueId = Guid.NewGuid();
                // The API's Level is used as the indent, which the database path takes from
                // TreeKey.Indent instead.
                myCostObject.Indent = co.Level;
                myCostObject.Name = co.Name;
                myCostObject.EstimatedCost = Convert.ToDouble(co.EstimatedCost);
                myCostObject.LaborRequirement = Convert.ToDouble(co.LaborRequirement);
                myCostObject.Note = co.Note;
                myCostObject.isParent = false;
                List<PBSTreeAct> myCOActsList = new List<PBSTreeAct>();
                double COLaborSum = 0.0;
                int activityOrderCount = 1; //Used to keep track of the order that the activities appear in
                foreach (Activity act in co.Activities)
                {
                    PBSTreeAct myAct = new PBSTreeAct(this.myStringMapper, log);
                    myAct.Id = new Guid(act.Id);
                    myAct.Name = act.Name;
                    myAct.DefinitionName = act.Definition.Name;
                    myAct.InternalName = act.Definition.InternalName;
                    myAct.TypeStr = _tpApp.ActivityTypes.ItemById(act.Definition.ActivityType).InternalName;  //This works but we have to verify that the InternalName exists in the string-mapper library.  Even if not it will just display the English version of the string
                    myAct.Order = activityOrderCount;
                    myAct.EstimatedCost = Convert.ToDouble(act.EstimatedCost);
                    myAct.LaborRequirement = act.LaborRequirement;
                    myAct.ParentId = new Guid(co.Id);
                    double actLaborSum = 0.0;
                    foreach (Resource res in act.Resources)
                    {
                        // Only labor resources add to the activity's labor cost. For example,
                        // labor 800 plus material 200 gives EstimatedCostLabor 800, while
                        // EstimatedCost stays the API's total.
                        if (res.Definition.ResourceType == ResourceTypes.Labor)
                            actLaborSum += Convert.ToDouble(res.EstimatedCost);
                        PBSTreeResource pbsRes = new PBSTreeResource(log);
                        pbsRes.Name = res.Name;
                        pbsRes.DefinitionName = res.Definition.Name;
                        pbsRes.InternalName = res.Definition.InternalName;
                        pbsRes.Id = new Guid(res.Id);
                        pbsRes.EstimatedCost = Convert.ToDouble(res.EstimatedCost);
                        if (res.Definition.ResourceType == ResourceTypes.Labor)
                            pbsRes.LaborRequirement = res.LaborRequirement;
                        pbsRes.SetResourceType(GetPbsTreeResourceType(res.Definition.ResourceType));
                        // Resources take the activity's calculated start date, the same rule the
                        // database path applies with ActSD.
                        pbsRes.StartDate = act.CalculatedStartDate;
                        pbsRes.FiscalMonth = fiscalMonth;
                        List<double> tmpList = new List<double>();
                        // The API vectors hold one value per period, and each value is converted
                        // to double before being handed on.
                        foreach(var est in res.EstimatedCostVector)
                            tmpList.Add(Convert.ToDouble(est));
                        pbsRes.FillEstimatedCostMonths(tmpList);
                        tmpList.Clear();
                        foreach (var rate in res.LaborRequirementVector)
                            tmpList.Add(Convert.ToDouble(rate));
                        pbsRes.FillLaborRateMonths(tmpList);
                        myAct.myRes.Add(pbsRes);
                    }
                    myAct.EstimatedCostLabor = actLaborSum;
                    COLaborSum += actLaborSum;
                    myCOActsList.Add(myAct);
                    activityOrderCount++;
                }
                myCostObject.SetActList(myCOActsList);
                // The cost object's labor cost is the sum of its activities' labor sums.
                myCostObject.EstimatedCostLabor = COLaborSum;
                //inputs
                List<PBSTreeInput> inputsInnerList = new List<PBSTreeInput>();
                foreach (Input inI in co.Inputs)
                {
                    PBSTreeInput innerInput = new PBSTreeInput();
                    innerInput.Id = new Guid(inI.Id);
                    innerInput.Name = inI.Name;
                    innerInput.DefinitionName = inI.Definition.Name;
                    innerInput.InternalName = inI.Definition.InternalName;
                    innerInput.Unit = inI.Unit;
                    // A null value leaves Value unset instead of converting it.
                    if (inI.Value != null)
                    {
                        innerInput.Value = Utility.GetStr(inI.Value);
                    }
                    innerInput.Note = inI.Note;
                    // The API path classifies by the definition's DataTypes enum, and for hours
                    // also by the unit text.
                    innerInput.IsCurrencyType = IsInputCurrency(inI);
                    innerInput.IsHoursType = IsInputHoursBased(inI);
                    innerInput.IsLifeCycle = lcList.IsInputLifeCycle(myCostObject.InternalName, innerInput.InternalName);
                    inputsInnerList.Add(innerInput);
                }
                myCostObject.SetInputsList(inputsInnerList);
                //Metrics
                List<PBSTreeMetric> metricsInnerList = new List<PBSTreeMetric>();
                foreach (Metric m in co.Metrics)
                {
                    PBSTreeMetric innerMetric = new PBSTreeMetric();
                    innerMetric.Id = new Guid(m.Id);
                    innerMetric.Name = m.Name;
                    innerMetric.DefinitionName = m.Definition.Name;
                    innerMetric.InternalName = m.Definition.InternalName;
                    innerMetric.Unit = m.Unit;
                    if (m.Value != null)
                    {
                        innerMetric.Value = Utility.GetStr(m.Value);
                    }
                    innerMetric.IsCurrencyType = IsMetricCurrency(m);
                    innerMetric.IsHoursType = IsMetricHourBased(m);
                    innerMetric.IsLifeCycle = lcList.IsMetricLifeCycle(myCostObject.InternalName, innerMetric.InternalName);
                    metricsInnerList.Add(innerMetric);
                }
                myCostObject.SetMetrics(metricsInnerList);
                pbsTreeList.coList.Add(myCostObject);
                coOrderCount++;
            }
        }

        /// <summary>
        /// True when the metric definition's data type is one of the five currency types.
        /// </summary>
        private bool IsMetricCurrency(Metric m)
        {
            bool IsCurr = false;
            MetricDefinition dfn = m.Definition;
            if (dfn.DataType == DataTypes.Currency ||
               dfn.DataType == DataTypes.CurrencyPerArea ||
               dfn.DataType == DataTypes.CurrencyPerSoftwareSize ||
               dfn.DataType == DataTypes.CurrencyPerUnitWeight ||
               dfn.DataType == DataTypes.CurrencyRate)
            {
                IsCurr = true;
            }
            return IsCurr;
        }

        /// <summary>
        /// True for the five hour-like data types, or when the unit text contains HOUR in any case;
        /// for example, unit "Hours/Month" matches.
        /// </summary>
        private bool IsMetricHourBased(Metric m)
        {
            bool IsHour = false;
            MetricDefinition dfn = m.Definition;
            if (dfn.DataType == DataTypes.HoursPerSoftwareSize || 
                dfn.DataType == DataTypes.Availability || 
                dfn.DataType == DataTypes.Duration || 
                dfn.DataType == DataTypes.TimeWorked || 
                dfn.DataType == DataTypes.Work)
            {
                IsHour = true;
            }
            if (m.Unit.ToUpper().Contains("HOUR"))
                IsHour = true;
            return IsHour;
        }

        /// <summary>
        /// Works like IsMetricHourBased but also accepts units containing DAY, such as "Days".
        /// </summary>
        private bool IsInputHoursBased(Input inI)
        {
            bool IsHour = false;
            InputDefinition dfn = inI.Definition;
            if (dfn.DataType == DataTypes.Availability || 
                dfn.DataType == DataTypes.Duration || 
                dfn.DataType == DataTypes.HoursPerSoftwareSize || 
                dfn.DataType == DataTypes.TimeWorked || 
                dfn.DataType == DataTypes.Work)
            {
                IsHour = true;
            }
            if (inI.Unit.ToUpper().Contains("HOUR") || inI.Unit.ToUpper().Contains("DAY"))
                IsHour = true;
            return IsHour;
        }
        /// <summary>
        /// Applies the same five currency data types as IsMetricCurrency to an input's definition.
        /// </summary>
        private bool IsInputCurrency(Input inI)
        {
            bool IsCurr = false;
            InputDefinition dfn = inI.Definition;
            if (dfn.DataType == DataTypes.Currency ||
               dfn.DataType == DataTypes.CurrencyPerArea ||
               dfn.DataType == DataTypes.CurrencyPerSoftwareSize ||
               dfn.DataType == DataTypes.CurrencyPerUnitWeight ||
               dfn.DataType == DataTypes.CurrencyRate)
            {
                IsCurr = true;
            }
            return IsCurr;
        }
        /// <summary>
        /// Maps API resource types. Anything other than Labor, Material or OtherCost becomes
        /// Undefined.
        /// </summary>
        private PBSTreeResource.PBSTreeResourceType GetPbsTreeResourceType(ResourceTypes rType)
        {
            PBSTreeResource.PBSTreeResourceType tmpResType = PBSTreeResource.PBSTreeResourceType.Undefined;
            switch (rType)
            {
                case ResourceTypes.Labor:
                    tmpResType = PBSTreeResource.PBSTreeResourceType.Labor;
                    break;
                case ResourceTypes.Material:
                    tmpResType = PBSTreeResource.PBSTreeResourceType.Material;
                    break;
                case ResourceTypes.OtherCost:
                    tmpResType = PBSTreeResource.PBSTreeResourceType.OtherCost;
                    break;
                default:
                    tmpResType = PBSTreeResource.PBSTreeResourceType.Undefined;
                    break;
            }
            return tmpResType;
        }

        /// <summary>
        /// Returns the current thread culture's LCID as text when it is one of the three listed
        /// codes, and "1033" for any other culture, so the SQL language filters always get a value.
        /// </summary>
        private string GetLCID()
        {
            string rVal = Thread.CurrentThread.CurrentCulture.LCID.ToString();
            string retVal = rVal;

            switch (rVal)
            {
                case "1033":    //English
                    break;
                case "1042":    //Korean
                    break;
                case "2052":    //Chinese
                    break;
                default:
                    retVal ="1033";   
                    break;
            }
            return retVal;
        }


        /// <summary>
        /// Builds a SqlClient connection string from the server and database of the connection
        /// named by ConnectionName. It needs _tpApp and a prior SetConnectionName.
        /// </summary>
        private string GetConnectionString()
        {
             Connection _con = _tpApp.Connections.ItemByName(ConnectionName);
            string server = _con.DataServer;
            string database = _con.DataBase;

            string connTemp = _con._GetConnectionString();
            string conStr = string.Empty;
            // The TruePlanning connection's own string decides the authentication mode. If it
            // contains that exact substring, Windows integrated security is used; otherwise a SQL
            // login with a fixed user id. Both variants use a 30-second timeout.
            if (connTemp.Contains("Integrated Security=SSPI"))
            {
                conStr = "Data Source=" + server + ";Initial Catalog=" + database + ";Integrated Security=SSPI;Connection Timeout=30";
            }
            else
            {
                conStr = "Data Source=" + server + ";Initial Catalog=" + database + ";User Id=TruePlanningAdmin;Password=" + DbPasswordPlaceholder + ";Connection Timeout=30";

            }
            // Logged with the password masked.
            log.AddMessage(string.Format("Connection Name: {0}, Server: {1}, dbName: {2}, Full string: {3}", ConnectionName, server, database, MaskPassword(conStr)));
            return conStr;

        }

        /// <summary>
        /// Hides only the exact "Password=" plus constant segment; null or empty input comes back
        /// as is.
        /// </summary>
        private string MaskPassword(string connStr)
        {
            if (string.IsNullOrEmpty(connStr))
                return connStr;
            return connStr.Replace("Password=" + DbPasswordPlaceholder, "Password=*****");
        }

        /// <summary>
        /// Database-path classifier working on the data type short name. It matches exact hour-like
        /// names, or any name containing HOUR or DAY regardless of case; "HoursPerSoftwareSize"
        /// passes both tests.
        /// </summary>
        private bool IsInputHoursBased(string type)
        {
            bool IsHour = false;
            if (type == "Availability" || 
                type == "Duration" || 
                type == "HoursPerSoftwareSize" || 
                type == "TimeWorked" || 
                type == "Work")
            {
                IsHour = true;
            }
            if (type.ToUpper().Contains("HOUR") || type.ToUpper().Contains("DAY"))
                IsHour = true;
            return IsHour;
        }

        /// <summary>
        /// Case-sensitive substring test, so "CurrencyRate" and "CurrencyPerArea" give true but
        /// "currency" does not.
        /// </summary>
        private bool IsInputCurrency(string type)
        {
            bool IsCurr = false;
            if(type.Contains("Currency"))
            {
                IsCurr = true;
            }
            return IsCurr;
        }


        /// <summary>
        /// Maps the ResourceTypes table's value text. The other-cost case is spelled "Other Cost"
        /// with a space, unlike the enum name OtherCost.
        /// </summary>
        private PBSTreeResource.PBSTreeResourceType GetPbsTreeResourceType(string rType)
        {
            PBSTreeResource.PBSTreeResourceType tmpResType = PBSTreeResource.PBSTreeResourceType.Undefined;
            switch (rType)
            {
                case "Labor":
                    tmpResType = PBSTreeResource.PBSTreeResourceType.Labor;
                    break;
                case "Material":
                    tmpResType = PBSTreeResource.PBSTreeResourceType.Material;
                    break;
                case "Other Cost":
                    tmpResType = PBSTreeResource.PBSTreeResourceType.OtherCost;
                    break;
                default:
                    tmpResType = PBSTreeResource.PBSTreeResourceType.Undefined;
                    break;
            }
            return tmpResType;
        }

        /// <summary>
        /// This is used when filling from the DB.  The string passed in is the activity type value read from the db
        /// </summary>
        /// <param name="aType"></param>
        /// <returns></returns>
        private PBSTreeAct.ActivityType GetPbsTreeActivityType(string aType)
        {
            // Any unrecognised string, including one with different casing, falls back to
            // Undefined.
            PBSTreeAct.ActivityType tmpActType = PBSTreeAct.ActivityType.Undefined;
            switch (aType)
            {
                case "Development":
                    tmpActType = PBSTreeAct.ActivityType.Development;
                    break;
                case "Production":
                    tmpActType = PBSTreeAct.ActivityType.Production;
                    break;
                case "Maintenance":
                    tmpActType = PBSTreeAct.ActivityType.Maintenance;
                    break;
                default:
                    tmpActType = PBSTreeAct.ActivityType.Undefined;
                    break;
            }
            return tmpActType;
        }

        /// <summary>
        /// Null-safe wrapper used by the login, license and image methods; detail is passed through
        /// as the level text, such as Normal or Verbose.
        /// </summary>
        void LogMsg(string msg, string detail)
        {
            if (log != null)
                log.AddMessage(msg, detail);
        }
        #endregion Private Methods
    }
}
