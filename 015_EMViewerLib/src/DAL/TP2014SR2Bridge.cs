/*
 * Connects the viewer to a TruePlanning 14.2 installation through its COM API and, when allowed,
 * through its SQL Server database, and turns an open project into the viewer's cost-object trees.
 * A caller sets the log, opens the application and logs in on its first connection, then opens one
 * project by name and owner. After that it fills either a global cost-object catalog or a PBS tree
 * list. Closing the project and then the application clears the shared _tpApp, _tpSes and _tpProj
 * fields. FillPbsTreeList chooses its source: if a UseDB.txt file sits in the application folder
 * and a test query succeeds, five SQL queries fill one DataSet that is folded into the tree;
 * otherwise the project is walked object by object through the COM model. SetConnectionName must
 * run before the database path, because every connection string is built from the named
 * connection.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Data;
using DataSet = System.Data.DataSet;
using Utility = EMViewerLib.Domain.Utility;
using System.Data.SqlClient;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Threading;
using System.Runtime.InteropServices;

using EMViewerLib.Domain;
using LaunchPadUtility;
using LicenseManager;

using TruePlanningApi_14_2;

namespace EMViewerLib.DAL
{
    /// <summary>
    /// Implements ITruePlanningBridge for the 14.2 API. An instance holds at most one application,
    /// one session and one open project at a time, in the three fields below.
    /// </summary>
    public class TP2014SR2Bridge : ITruePlanningBridge
    {
        /// <summary>
        /// COM application object created by OpenTruePlanning. GetConnectionString and
        /// GetFirstConnectionName read its connection list, and CloseTruePlanning sets it back to
        /// null.
        /// </summary>
        TruePlanningApi_14_2.IApplication _tpApp = null;

        /// <summary>
        /// Session obtained by logging in on the application's first connection. OpenProject and
        /// GetProjectList search its project collection.
        /// </summary>
        TruePlanningApi_14_2.Session _tpSes = null;

        /// <summary>
        /// Project chosen by OpenProject. Every fill, lookup and SQL query reads it, and the SQL
        /// queries find the project by its Name and OwnerName rather than by its Id.
        /// </summary>
        TruePlanningApi_14_2.Project _tpProj = null;

        /// <summary>
        /// Name of the connection that GetConnectionString looks up. It stays null until
        /// SetConnectionName is called.
        /// </summary>
        string ConnectionName;
        /// <summary>
        /// Log sink set by SetLog. Most methods call it directly and so need it set first; only
        /// LogMsg checks it for null.
        /// </summary>
        IEMVLog log = null;

        /// <summary>
        /// String mapper handed to every PBSTreeAct that the fill methods create.
        /// </summary>
        LaunchPadUtility.IStringMapper myStringMapper;
        /// <summary>
        /// Static, so the license manager from the latest IsTPLicensed call is shared by all
        /// instances.
        /// </summary>
        private static CPLicenseManager m_licenseManager;

        // constructor
        public TP2014SR2Bridge()
        {
            // The default constructor takes whichever mapper the factory reports as current.
            this.myStringMapper = StringMapperFactory.GetCurrentMapper();

        }
        public TP2014SR2Bridge(LaunchPadUtility.IStringMapper sm)
        {
            // Lets the caller supply the mapper, so activities use it instead of the factory's
            // current one.
            this.myStringMapper = sm;
        }

        // Bridge Methods
        public void SetLog(IEMVLog inLog)
        {
            log = inLog;
        }
        public void OpenTruePlanning()
        {
            // The application class is found by this fixed COM class id and created through
            // Activator; creation throws if no COM server can be instantiated for it.
            Type applicationType = Marshal.GetTypeFromCLSID(
                new Guid("2B763B2C-9F4C-4A65-8F47-338CB685D759"));
            _tpApp =
                (TruePlanningApi_14_2.Application)Activator.CreateInstance(applicationType);

            // Always logs in on the connection at index 0 of the application's list; the caller
            // cannot choose another one here.
            _tpSes = _tpApp.Login(_tpApp.Connections[0]);
        }

        public void OpenTruePlanningNoSession()
        {
            // Always throws, so a session-less open is not available through this bridge.
            throw new Exception("OpenTruePlanningNoSession not supported in this version of Windows");
        }

        public void OpenProject(TPProjectDetails td)
        {
            // Both the name and the owner must equal the details passed in. The query is lazy and
            // runs once for Count and again for First.
            var pLst = from q in _tpSes.Projects.Cast<TruePlanningApi_14_2.Project>()
                       where q.Name == td.Name
                       && q.OwnerName == td.Owner
                       select q;

            // Only a single exact match is opened. With zero or several matches the method returns
            // without error, and _tpProj keeps whatever value it had before.
            if (pLst.Count() == 1)
            {
                _tpProj = pLst.First();
                // A locked project is refused with an exception. An unlocked one is opened and
                // recalculated at once, so its computed costs are current before any fill reads
                // them.
                if (_tpProj.LockState == false)
                {
                    _tpProj.Open();
                    _tpProj.Calculate();
                }
                else
                {
                    throw new Exception("Project Locked");
                }
            }
        }
        public void OpenProjectFromFile(TPProjectDetails td)
        {
            // Throws unconditionally, so a project cannot be opened from a file through this
            // bridge.
            throw new Exception("OpenTruePlanningNoSession not supported in this version of Windows");
        }

        /// <summary>
        /// Builds a one-level catalog under gcoNode: one child per distinct cost-object definition
        /// name. Each child carries the activity and resource definitions found on the first cost
        /// object of that definition.
        /// </summary>
        public void FillGlobalCOTree( ref GCOTreeCostObject gcoNode )
        {

            // Sorting by definition name makes the children come out alphabetically. It also
            // decides which cost object of each definition is visited first and therefore supplies
            // the activities.
            var cl = from p in _tpProj.CostObjects.Cast<CostObject>() orderby p.Definition.Name select p;
            // Set of definition names already added; each value only mirrors its key.
            Dictionary<string, string> tmpDic = new Dictionary<string, string>();

            foreach (CostObject co in cl)
            {
                // The project's root folder object names the root node itself instead of becoming
                // a child. If more than one System Folder object were present, the last one
                // visited would set the name.
                if (co.Definition.InternalName == "System Folder")
                {
                    // This is the project folder, set them up super then loop through
                    gcoNode.Name = co.Name;
                    gcoNode.InternalName = co.Definition.InternalName;
                }
                else
                {
                    // Later cost objects with the same definition name are skipped entirely. For
                    // example, two objects of one definition produce a single child, built from
                    // whichever comes first in sorted order.
                    if (!tmpDic.Keys.Contains( co.Definition.Name ))
                    {
                        tmpDic.Add(co.Definition.Name, co.Definition.Name);
                        GCOTreeCostObject gco = new GCOTreeCostObject();
                        gco.Name = co.Definition.Name;
                        gco.InternalName = co.Definition.InternalName;
                        foreach (Activity act in co.Activities)
                        {
                            GCOTreeActivity gAct = new GCOTreeActivity();
                            gAct.Name = act.Definition.Name;
                            gAct.InternalName = act.Definition.InternalName;

                            foreach (Resource res in act.Resources)
                            {
                                // Resource types other than Labor, Material and OtherCost fall
                                // through to Undefined in the chain below.
                                GCOTreeResource gRes = new GCOTreeResource();
                                gRes.Name = res.Definition.Name;
                                gRes.InternalName = res.Definition.InternalName;

                                // set the resource type
                                if (res.Definition.ResourceType == ResourceTypes.Labor)
                                    gRes.Type = GCOTreeResource.ResourceType.Labor;
                                else if (res.Definition.ResourceType == ResourceTypes.Material)
                                    gRes.Type = GCOTreeResource.ResourceType.Material;
                                else if (res.Definition.ResourceType == ResourceTypes.OtherCost)
                                    gRes.Type = GCOTreeResource.ResourceType.Other;
                                else
                                    gRes.Type = GCOTreeResource.ResourceType.Undefined;

                                gAct.AddResource(gRes);
                            }
                            gco.AddActivity(gAct);
                        }
                        gcoNode.AddChild(gco);
                    }
                }
            }
        }



        /// <summary>
        /// Closes the project in TruePlanning and clears the field. With no open project, the call
        /// on the null field throws.
        /// </summary>
        public void CloseProject()
        {
            _tpProj.Close();
            _tpProj = null;
        }
        /// <summary>
        /// Logs out of the session and drops both COM references. The project field is not touched
        /// here, so CloseProject runs separately.
        /// </summary>
        public void CloseTruePlanning()
        {
            _tpSes.Logout();
            _tpSes = null;
            _tpApp = null;
        }

        /// <summary>
        /// Looks up the cost object by the string form of its Id in the open project. The catch
        /// only rethrows, so lookup failures reach the caller unchanged.
        /// </summary>
        public String GetCOName(Guid Id)
        {

            CostObject cObj = null;
            try
            {
                cObj = _tpProj.CostObjects.ItemById(Id.ToString());
            }
            catch
            {
                throw;
            }
            return cObj.Name;
        }
        /// <summary>
        /// Same lookup as GetCOName, but returns the object's note text. It needs an open project.
        /// </summary>
        public String GetNoteInfoFromCO(Guid Id)
        {

            CostObject cObj = _tpProj.CostObjects.ItemById(Id.ToString());

            return cObj.Note;
        }

        /// <summary>
        /// Returns an empty string rather than null when no project is open.
        /// </summary>
        public String GetOpenProjectName()
        {
            string name = string.Empty;

            if (_tpProj != null)
                name = _tpProj.Name;

            return name;
        }

        /// <summary>
        /// Returns Guid.Empty when no project is open. Otherwise it parses the project's string Id,
        /// and the Guid constructor throws if that text is not in a GUID format.
        /// </summary>
        public Guid GetOpenProjectdId()
        {
            Guid id = Guid.Empty;

            if (_tpProj != null)
                id = new Guid(_tpProj.Id);

            return id;
        }

        /// <summary>
        /// Both paths append cost objects to pbsTreeList.coList without clearing it first, so a
        /// second call adds another copy.
        /// </summary>
        public void FillPbsTreeList(ref PBSTreeList pbsTreeList, string appPath, LifeCylcleList lcList)
        {

            // first determine if we use the database access, set by the presence of the "UseDB.txt" file
            if (CanConnectDB(appPath))
            {
                // CanConnectDB also requires a working test query. A flag file with an unreachable
                // server therefore falls back to the COM path.
                log.AddMessage("TP2014SR2Bridge.FillPbsTreeList: using DB");
                FillPbsTreeListFromDB(ref pbsTreeList, lcList);
            }
            else
            {
                log.AddMessage("TP2014SR2Bridge.FillPbsTreeList: Not using DB");
                FillPbsTreeListOrig(ref pbsTreeList, lcList);
            }

        }

        /// <summary>
        /// Maps API activity types to the tree's enum. OperationAndSupport becomes Maintenance, and
        /// any other value stays Undefined.
        /// </summary>
        private PBSTreeAct.ActivityType GetActType(TruePlanningApi_14_2.ActivityTypes inType)
        {
            PBSTreeAct.ActivityType outType = PBSTreeAct.ActivityType.Undefined;

            switch (inType)
            {
                case TruePlanningApi_14_2.ActivityTypes.Development:
                    outType = PBSTreeAct.ActivityType.Development;
                    break;
                case TruePlanningApi_14_2.ActivityTypes.Production:
                    outType = PBSTreeAct.ActivityType.Production;
                    break;
                case TruePlanningApi_14_2.ActivityTypes.OperationAndSupport:
                    outType = PBSTreeAct.ActivityType.Maintenance;
                    break;
            }

            return outType;
        }

        /// <summary>
        /// String form of the same mapping, expecting the labels that GetActivityTypeStr produces;
        /// any other text gives Undefined.
        /// </summary>
        private PBSTreeAct.ActivityType GetActType(string inType)
        {
            PBSTreeAct.ActivityType outType = PBSTreeAct.ActivityType.Undefined;

            switch (inType)
            {
                case "Development":
                    outType = PBSTreeAct.ActivityType.Development;
                    break;
                case "Production":
                    outType = PBSTreeAct.ActivityType.Production;
                    break;
                case "Maintenance":
                    outType = PBSTreeAct.ActivityType.Maintenance;
                    break;
            }

            return outType;
        }

        /// <summary>
        /// COM path. For each cost object in collection order it copies identity, costs and note,
        /// builds nested activities and resources with their monthly vectors, adds inputs and
        /// metrics, and appends one PBSTreeCO.
        /// </summary>
        private void FillPbsTreeListOrig(ref PBSTreeList pbsTreeList, LifeCylcleList lcList)
        {
            // The fiscal year is read once and copied into each resource's FiscalMonth.
            int FY = _tpProj.FiscalYear;

            // 1-based position of the cost object in the collection, stored as its Order.
            int coLoopCount = 1;

            // loop through cost object and add to list
            foreach (TruePlanningApi_14_2.CostObject myCO in _tpProj.CostObjects)
            {
                PBSTreeCO treeCO = new PBSTreeCO(log);
                treeCO.Order = coLoopCount;
                treeCO.DefinitionName = myCO.Definition.Name;
                treeCO.InternalName = myCO.Definition.InternalName;
                treeCO.Id = new Guid(myCO.Id);
                // A fresh GUID is made on every fill, so UniqueId differs between two fills of the
                // same project while Id does not.
                treeCO.UniqueId = Guid.NewGuid();
                treeCO.Indent = myCO.Level;
                treeCO.Name = myCO.Name;

                treeCO.EstimatedCost = Convert.ToDouble(myCO.EstimatedCost);
                treeCO.LaborRequirement = Convert.ToDouble(myCO.LaborRequirement);
                treeCO.Note = myCO.Note;
                treeCO.isParent = false;


                // Create the Activity Collection
                List<PBSTreeAct> treeActList = new List<PBSTreeAct>();

                // Sum of labor resource cost over all activities of this cost object; it becomes
                // the object's EstimatedCostLabor.
                double coLaborCost = 0;
                int actLoopCount = 1;

                foreach (TruePlanningApi_14_2.Activity myAct in myCO.Activities)
                {
                    PBSTreeAct treeAct = new PBSTreeAct(this.myStringMapper,log);
                    treeAct.Id = new Guid(myAct.Id);
                    treeAct.Name = myAct.Name;
                    treeAct.DefinitionName = myAct.Definition.Name;
                    treeAct.InternalName = myAct.Definition.InternalName;
                    treeAct.TypeStr = GetActivityTypeStr(myAct.Definition.ActivityType);
                    treeAct.Order = actLoopCount;
                    treeAct.EstimatedCost = Convert.ToDouble(myAct.EstimatedCost);
                    treeAct.LaborRequirement = myAct.LaborRequirement;
                    treeAct.ParentId = new Guid(myCO.Id);

                    // Sum of labor-type resource costs for this activity. For example, labor
                    // resources of 100 and 50 plus a material of 30 give 150, while EstimatedCost
                    // is taken from the API unchanged.
                    double actLaborCost = 0;

                    // Create the Resource Collection
                    foreach (TruePlanningApi_14_2.Resource myRes in myAct.Resources)
                    {
                        if (myRes.Definition.ResourceType == TruePlanningApi_14_2.ResourceTypes.Labor)
                            actLaborCost += Convert.ToDouble(myRes.EstimatedCost);

                        PBSTreeResource treeRes = new PBSTreeResource(log);
                        treeRes.Name = myRes.Name;
                        treeRes.DefinitionName = myRes.Definition.Name;
                        treeRes.InternalName = myRes.Definition.InternalName;
                        treeRes.Id = new Guid(myRes.Id);
                        treeRes.EstimatedCost = Convert.ToDouble(myRes.EstimatedCost);
                        // LaborRequirement is copied only for labor resources; other resources
                        // keep their default.
                        if (myRes.Definition.ResourceType == TruePlanningApi_14_2.ResourceTypes.Labor)
                            treeRes.LaborRequirement = myRes.LaborRequirement;



                        treeRes.SetResourceType(GetPbsTreeResourceType(myRes.Definition.ResourceType));

                        // FILL MONTHLY DATA
                        treeRes.StartDate = myAct.CalculatedStartDate;
                        // StartDate comes from the parent activity's calculated start, and the
                        // project's fiscal year is stored in FiscalMonth.
                        treeRes.FiscalMonth = FY;
                        // One list serves both vectors: it is cleared after the cost months are
                        // passed on and then refilled with the labor requirement months.
                        List<double> monList = new List<double>();
                        // Each element of the COM vector is converted to double in order, giving
                        // one entry per period.
                        foreach (var mV in myRes.EstimatedCostVector)
                            monList.Add(Convert.ToDouble(mV));
                        treeRes.FillEstimatedCostMonths(monList);
                        monList.Clear();

                        foreach (var mV in myRes.LaborRequirementVector)
                            monList.Add(Convert.ToDouble(mV));
                        treeRes.FillLaborRateMonths(monList);


                        treeAct.myRes.Add(treeRes);
                    }
                    treeAct.EstimatedCostLabor = actLaborCost;
                    // Rolls this activity's labor cost into the cost object's total.
                    coLaborCost += actLaborCost;



                    treeActList.Add(treeAct);

                    actLoopCount++;
                } // end of Activity
                treeCO.SetActList(treeActList);
                treeCO.EstimatedCostLabor = coLaborCost;

                // Add the inputs
                List<PBSTreeInput> inList = new List<PBSTreeInput>();
                // Each input records whether its data type or unit marks it as currency or hours.
                // It also records whether the life-cycle list flags it for this cost object's
                // internal name.
                foreach (TruePlanningApi_14_2.Input myInput in myCO.Inputs)
                {
                    PBSTreeInput treeInput = new PBSTreeInput();
                    treeInput.Id = new Guid(myInput.Id);
                    treeInput.Name = myInput.Name;
                    treeInput.DefinitionName = myInput.Definition.Name;
                    treeInput.InternalName = myInput.Definition.InternalName;
                    treeInput.Unit = myInput.Unit;
                    // A null value leaves treeInput.Value at its default. Otherwise Utility.GetStr
                    // turns it into text.
                    if (myInput.Value != null)
                    {
                        treeInput.Value = Utility.GetStr(myInput.Value);
                    }

                    treeInput.Note = myInput.Note;
                    treeInput.IsCurrencyType = IsInputCurrency(myInput);
                    treeInput.IsHoursType = IsInputHoursBased(myInput);
                    // set lifecycle
                    treeInput.IsLifeCycle = lcList.IsInputLifeCycle(treeCO.InternalName, treeInput.InternalName);

                    inList.Add(treeInput);
                }
                treeCO.SetInputsList(inList);

                // add metrics
                List<PBSTreeMetric> metrList = new List<PBSTreeMetric>();
                // Metrics follow the same pattern as inputs, but they have no note and use the
                // metric-specific currency and hours tests.
                foreach (TruePlanningApi_14_2.Metric myMetric in myCO.Metrics)
                {
                    PBSTreeMetric treeMetric = new PBSTreeMetric();
                    treeMetric.Id = new Guid(myMetric.Id);
                    treeMetric.Name = myMetric.Name;
                    treeMetric.DefinitionName = myMetric.Definition.Name;
                    treeMetric.InternalName = myMetric.Definition.InternalName;
                    treeMetric.Unit = myMetric.Unit;
                    if (myMetric.Value != null)
                    {
                        treeMetric.Value = Utility.GetStr(myMetric.Value);
                    }
                    treeMetric.IsCurrencyType = IsMetricCurrency(myMetric);
                    treeMetric.IsHoursType = IsMetricHourBased(myMetric);
                    // set lifecycle
                    treeMetric.IsLifeCycle = lcList.IsMetricLifeCycle(treeCO.InternalName, treeMetric.InternalName);

                    metrList.Add(treeMetric);
                }
                treeCO.SetMetrics(metrList);


                // Appended in collection order; coLoopCount advances so that Order runs 1, 2, 3
                // and so on.
                pbsTreeList.coList.Add(treeCO);
                coLoopCount++;
            }
        }

        /// <summary>
        /// True for the five currency data types: plain currency, per area, per software size, per
        /// unit weight, and rate.
        /// </summary>
        private bool IsMetricCurrency(Metric m)
        {
            bool isCur = false;

            MetricDefinition def = m.Definition;

            if (def.DataType == TruePlanningApi_14_2.DataTypes.Currency || def.DataType == TruePlanningApi_14_2.DataTypes.CurrencyPerArea
                || def.DataType == TruePlanningApi_14_2.DataTypes.CurrencyPerSoftwareSize
                || def.DataType == TruePlanningApi_14_2.DataTypes.CurrencyPerUnitWeight
                || def.DataType == TruePlanningApi_14_2.DataTypes.CurrencyRate)
            {
                isCur = true;
            }

            return isCur;
        }

        /// <summary>
        /// Hour-based if the data type is one of five time-related types, or if the unit text
        /// contains HOUR in any case. For example, a unit of hours/month passes on the unit test
        /// alone.
        /// </summary>
        private bool IsMetricHourBased(Metric m)
        {
            bool isHr = false;
            MetricDefinition def = m.Definition;

            if (def.DataType == TruePlanningApi_14_2.DataTypes.HoursPerSoftwareSize
                || def.DataType == TruePlanningApi_14_2.DataTypes.Availability
                || def.DataType == TruePlanningApi_14_2.DataTypes.Duration
                || def.DataType == TruePlanningApi_14_2.DataTypes.TimeWorked
                || def.DataType == TruePlanningApi_14_2.DataTypes.Work)
            {
                isHr = true;
            }

            // The unit must be non-null, because ToUpper is called on it.
            if (m.Unit.ToUpper().Contains("HOUR"))
                isHr = true;

            return isHr;
       }

        /// <summary>
        /// Like the metric test, but units containing DAY also count, so an input measured in days
        /// is treated as hours-based.
        /// </summary>
        private bool IsInputHoursBased(Input inI)
        {
            bool isHr = false;
            InputDefinition def = inI.Definition;

            if (def.DataType == TruePlanningApi_14_2.DataTypes.Availability
                || def.DataType == TruePlanningApi_14_2.DataTypes.Duration
                || def.DataType == TruePlanningApi_14_2.DataTypes.HoursPerSoftwareSize
                || def.DataType == TruePlanningApi_14_2.DataTypes.TimeWorked
                || def.DataType == TruePlanningApi_14_2.DataTypes.Work)
            {
                isHr = true;
            }

            // As in the metric test, a null Unit would throw here.
            if (inI.Unit.ToUpper().Contains("HOUR") || inI.Unit.ToUpper().Contains("DAY"))
                isHr = true;

            return isHr;
        }

        private bool IsInputCurrency(Input inI)
        {
            bool isCur = false;
            InputDefinition def = inI.Definition;

            if (def.DataType == TruePlanningApi_14_2.DataTypes.Currency || def.DataType == TruePlanningApi_14_2.DataTypes.CurrencyPerArea
                || def.DataType == TruePlanningApi_14_2.DataTypes.CurrencyPerSoftwareSize
                || def.DataType == TruePlanningApi_14_2.DataTypes.CurrencyPerUnitWeight
                || def.DataType == TruePlanningApi_14_2.DataTypes.CurrencyRate)
            {
                isCur = true;
            }

            return isCur;
        }

        /// <summary>
        /// Maps API resource types one-to-one onto the tree's resource types, with anything else
        /// Undefined. The string overload further down does the same for database labels.
        /// </summary>
        private PBSTreeResource.PBSTreeResourceType GetPbsTreeResourceType(TruePlanningApi_14_2.ResourceTypes rType)
        {
            PBSTreeResource.PBSTreeResourceType outType = PBSTreeResource.PBSTreeResourceType.Undefined;

            switch (rType)
            {
                case TruePlanningApi_14_2.ResourceTypes.Labor:
                    outType = PBSTreeResource.PBSTreeResourceType.Labor;
                    break;
                case TruePlanningApi_14_2.ResourceTypes.Material:
                    outType = PBSTreeResource.PBSTreeResourceType.Material;
                    break;
                case TruePlanningApi_14_2.ResourceTypes.OtherCost:
                    outType = PBSTreeResource.PBSTreeResourceType.OtherCost;
                    break;
                default:
                    outType = PBSTreeResource.PBSTreeResourceType.Undefined;
                    break;
            }

            return outType;

        }


        /// <summary>
        /// Returns an empty string when no project is open; otherwise the currency symbol of the
        /// project's country.
        /// </summary>
        public string GetOpenProjectCurrencySymbol()
        {

            string sym = string.Empty;

            if (this._tpProj != null)
            {
                sym = _tpProj.Country.CurrencySymbol;
            }

            return sym;
        }

        /// <summary>
        /// Recalculates only when a project is open; otherwise it does nothing.
        /// </summary>
        public void CalculateOpenProject()
        {
            if (this._tpProj != null)
            {
                _tpProj.Calculate();
            }
        }

        /// <summary>
        /// Lists every project in the session, sorted by name, and tags each one with the version
        /// label the caller passes. An empty list comes back when the application or session is not
        /// open.
        /// </summary>
        public List<TPProjectDetails> GetProjectList(string TPVersion)
        {
            List<TPProjectDetails> tmpLst = new List<TPProjectDetails>();

            if (_tpApp != null && _tpSes != null)
            {
                var projLst =
                    from q in _tpSes.Projects.Cast<TruePlanningApi_14_2.Project>()
                    orderby q.Name
                    select q;

                foreach (TruePlanningApi_14_2.Project proj in projLst)
                {
                    TPProjectDetails td = new TPProjectDetails();
                    td.Name = proj.Name;
                    td.Owner = proj.OwnerName;
                    string sym = proj.Country.CurrencySymbol;
                    // Cost is rounded to whole units and grouped. For example, symbol $ and
                    // 1234567.6 give $1,234,568 under a culture that groups with commas.
                    td.EstimatedCost = string.Format("{0}{1:N0}", sym, Math.Round(proj.EstimatedCost));
                    // A LastModified year before 1900 is treated as having no calculation date and
                    // is shown as --.
                    if (Convert.ToDateTime(proj.LastModified).Year < 1900)
                        td.Calculated = "--";
                    else
                        td.Calculated = Convert.ToDateTime(proj.LastModified).ToShortDateString();
                    td.TPVersion = TPVersion;
                    tmpLst.Add(td);
                }
            }
            return tmpLst;
        }

        /// <summary>
        /// Returns the name of the connection at index 0, the same one OpenTruePlanning logs in
        /// with. It is empty when the application is not open.
        /// </summary>
        public string GetFirstConnectionName()
        {
            string str = string.Empty;

            if (_tpApp != null)
            {
                str = _tpApp.Connections[0].Name;
            }

            return str;
        }

        /// <summary>
        /// Database path. It loads five tables into one DataSet, then walks cost objects in tree
        /// order. Inputs and metrics are built once per cost object; activities and resources come
        /// from joined rows, and each resource's period strings are summed into costs and monthly
        /// lists.
        /// </summary>
        public void FillPbsTreeListFromDB(ref PBSTreeList pbsTreeList, LifeCylcleList lcList)
        {
            // FY is copied to every resource's FiscalMonth, as in the COM path.
            int FY = _tpProj.FiscalYear;

            // Each Get* method maps its result to a named table in this DataSet, so all five must
            // run before the tables are read below.
            DataSet myDS = new DataSet();
            GetCOTreeData(ref myDS);
            GetCOData(ref myDS);
            GetResourcePeriodData(ref myDS);
            GetInputData(ref myDS);
            GetMetricData(ref myDS);

            DataTable cotd = myDS.Tables["coTreeData"];
            DataTable codt = myDS.Tables["coData"];
            DataTable rpd = myDS.Tables["resourcePeriodData"];
            DataTable id = myDS.Tables["inputData"];
            DataTable md = myDS.Tables["metricData"];

            // If there are no resource period rows at all, the project is reported as not
            // calculated, and the fill stops with an exception before anything is added.
            if (rpd.Rows.Count < 1)
                throw new Exception("Project not calculated");

            // One row per cost object in TreeKey order. Distinct drops identical rows, because
            // anonymous objects compare by all their fields.
            var coQ = (
                from coInfo in cotd.AsEnumerable().OrderBy(cod => cod.Field<int>("COOrder"))
                select new
                {
                    Id = coInfo.Field<System.Guid>("CostObjectId"),
                    COName = coInfo.Field<string>("COName"),
                    CODefName = coInfo.Field<string>("CODefName"),
                    COIntName = coInfo.Field<string>("COIntName"),
                    COOrder = coInfo.Field<int>("COOrder"),
                    Indent = coInfo.Field<int>("COIndent"),
                    EC = coInfo.Field<double>("EstCost")
                    
                }).Distinct();

            // With no cost objects the method returns and leaves the list untouched.
            if ((coQ == null) || (coQ.Count() < 1)) return;

            // Order counter that advances only when a finished cost object is flushed, so the
            // emitted objects get 1, 2, 3 in tree order.
            int COOrder = 1;

            // These fields hold the last seen ids for control-break grouping. currAct is not reset
            // between cost objects; a new activity starts whenever a row's id differs from the
            // previous row's.
            Guid currCO = Guid.Empty;
            Guid currAct = Guid.Empty;
            Guid currRes = Guid.Empty;
            PBSTreeCO treeCO = null;
            PBSTreeAct treeAct = null;
            PBSTreeResource treeRes = null;
            List<PBSTreeAct> actList = null;

            // Running totals for the current activity. They are written to it when the next
            // activity starts, or after the loop ends.
            double actRunLaborReq = 0;
            double actRunCost = 0;
            double actRunLabor = 0;

            // Totals for the current resource, reset for every resource row.
            double resRunCost = 0;
            double resRunLabor = 0;
            double resRunLaborCost = 0;

            foreach (var co in coQ)
            {
                // A new cost object id flushes the previous object with its activity list and
                // starts a new node.
                if (currCO != co.Id)
                {
                    if (treeCO != null)
                    {
                        treeCO.SetActList(actList);
                        pbsTreeList.coList.Add(treeCO);
                        COOrder++;
                    }

                    currCO = co.Id;

                    treeCO = new PBSTreeCO(log);

                    treeCO.Id = co.Id;
                    treeCO.Name = co.COName;
                    treeCO.DefinitionName = co.CODefName;
                    treeCO.InternalName = co.COIntName;
                    treeCO.Indent = co.Indent;
                    treeCO.Order = COOrder;
                
                    // get activities
                    actList = new List<PBSTreeAct>();

                    // Inputs of this cost object in definition display order, read from the
                    // inputData table held in id.
                    var actQ = (
                        from actInfo in id.AsEnumerable().Where(cod => cod.Field<Guid>("COId") == treeCO.Id).OrderBy(cod => cod.Field<int>("DisplayOrder"))
                        select new
                        {
                            Name = actInfo.Field<string>("Name"),
                            Id = actInfo.Field<Guid>("Id"),
                            Notes = actInfo.Field<string>("Notes"),
                            Value = actInfo.Field<string>("Value"),
                            Units = actInfo.Field<string>("Units"),
                            DataType = actInfo.Field<string>("DataType")
                        });
                    List<PBSTreeInput> inLst = new List<PBSTreeInput>();
                    foreach (var inQ in actQ)
                    {
                        PBSTreeInput myIn = new PBSTreeInput();
                        myIn.Id = inQ.Id;
                        // Currency and hours flags come from the text of the data type's short
                        // name rather than from the API enum.
                        myIn.IsCurrencyType = IsInputCurrency(inQ.DataType);
                        myIn.IsHoursType = IsInputHoursBased(inQ.DataType);
                        myIn.Name = inQ.Name;
                        // A database row carries only the localized name, so Name, DefinitionName
                        // and InternalName all receive it, and life-cycle lookups match on that
                        // name.
                        myIn.DefinitionName = inQ.Name;
                        myIn.InternalName = inQ.Name;
                        myIn.Note = inQ.Notes;
                        myIn.Value = inQ.Value;
                        myIn.Unit = inQ.Units;
                        myIn.IsLifeCycle = lcList.IsInputLifeCycle(treeCO.InternalName, myIn.InternalName);

                        inLst.Add(myIn);


                    }
                    treeCO.SetInputsList(inLst);


                    // metrics
                    var metQ = (
                        from metInfo in md.AsEnumerable().Where(cod => cod.Field<Guid>("COId") == treeCO.Id).OrderBy(cod => cod.Field<int>("DisplayOrder"))
                        select new
                        {
                            Name = metInfo.Field<string>("Name"),
                            Id = metInfo.Field<Guid>("Id"),
                            Value = metInfo.Field<string>("Value"),
                            Units = metInfo.Field<string>("Units"),
                            DataType = metInfo.Field<string>("DataType")
                        });
                    // Metrics are classified with the same string tests as inputs.
                    List<PBSTreeMetric> myMList = new List<PBSTreeMetric>();
                    foreach (var mQ in metQ)
                    {
                        PBSTreeMetric met = new PBSTreeMetric();
                        met.Id = mQ.Id;
                        met.IsCurrencyType = IsInputCurrency(mQ.DataType);
                        met.IsHoursType = IsInputHoursBased(mQ.DataType);
                        met.Name = mQ.Name;
                        met.DefinitionName = mQ.Name;
                        met.InternalName = mQ.Name;
                        met.Value = mQ.Value;
                        met.Unit = mQ.Units;
                        met.IsLifeCycle = lcList.IsMetricLifeCycle(treeCO.InternalName, met.InternalName);

                        myMList.Add(met);
                    }
                    treeCO.SetMetrics(myMList);

                }

                // Activity and resource rows of this cost object, ordered by activity order and
                // then resource order. This keeps the rows of one activity together, provided each
                // activity has its own ActOrder.
                var actQuery = (
                    from actInfo in codt.AsEnumerable().Where(cod => cod.Field<Guid>("CostObjectId") == treeCO.Id).OrderBy(cod => cod.Field<int>("ActOrder")).ThenBy(cod => cod.Field<int>("ResOrder"))
                    select new
                    {
                        ActId = actInfo.Field<Guid>("Actid"),
                        ActName = actInfo.Field<string>("ActName"),
                        ActDefName = actInfo.Field<string>("ActDefName"),
                        ActIntName = actInfo.Field<string>("ActIntName"),
                        ActType = actInfo.Field<string>("ActType"),
                        ActOrder = actInfo.Field<int>("ActOrder"),
                        ActSD = actInfo.Field<DateTime?>("ActSD"),
                        ActED = actInfo.Field<DateTime?>("ActED"),
                        ResId = actInfo.Field<Guid>("ResId"),
                        ResName = actInfo.Field<string>("ResName"),
                        ResDefName = actInfo.Field<string>("ResDefName"),
                        ResIntName = actInfo.Field<string>("ResIntName"),
                        ResOrder = actInfo.Field<int>("ResOrder"),
                        ResType = actInfo.Field<string>("ResType")
                    }).Distinct();

                foreach (var qq in actQuery)
                {
                    // A changed activity id writes the totals of the previous activity and starts
                    // a new PBSTreeAct, which is appended to this cost object's list.
                    if (currAct != qq.ActId)
                    {
                        // save the work from the work on the activity and reset running vars

                        if (treeAct != null)
                        {
                            treeAct.EstimatedCost = actRunCost;
                            treeAct.EstimatedCostLabor = actRunLabor;
                            treeAct.LaborRequirement = actRunLaborReq;
                        }
                        // initialize rolling variables
                        actRunCost = 0;
                        actRunLabor = 0;
                        actRunLaborReq = 0;

                        treeAct = new PBSTreeAct(myStringMapper, log);
                        treeAct.Id = qq.ActId;
                        treeAct.Name = qq.ActName;
                        treeAct.DefinitionName = qq.ActDefName;
                        treeAct.InternalName = qq.ActIntName;
                        treeAct.Order = qq.ActOrder;
                        treeAct.ParentId = treeCO.Id;
                        // TypeStr takes the text of the database ActivityTypes value as it is.
                        treeAct.TypeStr = qq.ActType;
                        currAct = qq.ActId;


                        actList.Add(treeAct);

                    }


                    // set up the resource
                    treeRes = new PBSTreeResource(log);
                    // Every row yields one resource. Its start date is the activity's calculated
                    // start, or DateTime.MinValue when that column is null.
                    treeRes.Id = qq.ResId;
                    treeRes.Name = qq.ResName;
                    treeRes.DefinitionName = qq.ResDefName;
                    treeRes.InternalName = qq.ResIntName;
                    if (qq.ActSD.HasValue)
                        treeRes.StartDate = Convert.ToDateTime(qq.ActSD);
                    else
                        treeRes.StartDate = DateTime.MinValue;

                    bool IsLabor = false;
                    // Only the exact type text Labor counts toward labor cost and labor
                    // requirement.
                    if (qq.ResType == "Labor")
                        IsLabor = true;

                    // All period rows for this resource; each row found is added into the totals.
                    var quarterQuery =
                        from resP in rpd.AsEnumerable().Where(cod => cod.Field<Guid>("ResourceId") == treeRes.Id)
                        select new
                        {
                            ResECStr = resP.Field<string>("ResEC"),
                            ResLRStr = resP.Field<string>("ResLR")
                        };

                    resRunCost = 0;
                    resRunLabor = 0;
                    resRunLaborCost = 0;

                    List<double> resRunECLst = new List<double>();
                    List<double> resRunLRLst = new List<double>();

                    List<string> estCostStrings = new List<string>();
                    List<string> lcStrings = new List<string>();
                    // Numbers are parsed with en-US rules whatever the user's culture. Decimal
                    // point, thousands separators and a currency symbol are allowed, but no sign,
                    // so -5 fails to parse and counts as 0.
                    NumberStyles style = NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowCurrencySymbol;
                    IFormatProvider enFormat = CultureInfo.CreateSpecificCulture("en-US");

                    foreach (var q in quarterQuery)
                    {
                        try
                        {
                                // Period data is stored as colon-separated values. For example,
                                // 1,000:250.5 yields 1000 and 250.5, a resource cost of 1250.5; a
                                // trailing colon adds one empty part that parses to 0.
                                estCostStrings = 
                                    Regex.Split(q.ResECStr, ":").ToList();
                                lcStrings = 
                                    Regex.Split(q.ResLRStr, ":").ToList();

                                // The labor string is read at every index of the cost string. It
                                // needs at least as many parts, or the indexing throws and the
                                // exception is rethrown below.
                                if (estCostStrings.Count > 0  && lcStrings.Count > 0)
                                {
                                    for (int i = 0; i < estCostStrings.Count; i++)
                                    {
                                        Double estCost = 0;
                                        if (!Double.TryParse(estCostStrings[i], style, enFormat, out estCost))
                                            estCost = 0;
                                        Double lc = 0;
                                        if (!Double.TryParse(lcStrings[i], style, enFormat, out lc))
                                            lc = 0;

                                        // Every part adds to the resource cost and the cost month
                                        // list. Labor parts fill the labor lists only for labor
                                        // resources, so other resources get an empty labor month
                                        // list.
                                        resRunCost += estCost;
                                        resRunECLst.Add(estCost);
                                        if (IsLabor)
                                        {
                                            resRunLaborCost += estCost;
                                            resRunLabor += lc;
                                            resRunLRLst.Add(lc);
                                        }
                                    }

                                }
                        }
                        catch (Exception e )
                        {
                            // The message is captured and the exception rethrown unchanged, so one
                            // bad row aborts the whole fill.
                            string msg = e.Message;
                            throw;
                        }
                    }

                    // Totals are set on the resource; LaborRequirement is set only for the labor
                    // type.
                    treeRes.EstimatedCost = resRunCost;
                    if (IsLabor)
                        treeRes.LaborRequirement = resRunLabor;
                    treeRes.FillEstimatedCostMonths(resRunECLst);
                    treeRes.FillLaborRateMonths(resRunLRLst);
                    // The type text goes through the string overload, where the other-cost label
                    // is spelled with a space.
                    treeRes.SetResourceType(GetPbsTreeResourceType(qq.ResType));
                    treeRes.FiscalMonth = FY;

                    treeAct.myRes.Add(treeRes);
                    //roll up the cost and labor on the activity level
                    actRunCost += resRunCost;
                    actRunLabor += resRunLaborCost;
                    actRunLaborReq += resRunLabor;
                }


            }


            // handle the last if needed
            if (treeAct != null)
            {
                // The last activity never meets a following id, so its totals are written here.
                treeAct.EstimatedCost = actRunCost;
                treeAct.EstimatedCostLabor = actRunLabor;
                treeAct.LaborRequirement = actRunLaborReq;
            }
            if (actList != null)
            {
                if (treeCO != null)
                {
                    // Likewise, the last cost object is flushed here, because inside the loop only
                    // a change of id adds an object.
                    treeCO.SetActList(actList);
                    pbsTreeList.coList.Add(treeCO);
                }
            }


        }

        /// <summary>
        /// Returns the current thread culture's LCID as text when it is one of the three kept here.
        /// Any other culture falls back to 1033; for example, a thread culture of 1031 queries with
        /// 1033.
        /// </summary>
        private string GetLCID()
        {
            string lcCode = Thread.CurrentThread.CurrentCulture.LCID.ToString();

            switch (lcCode)
            {
                case "1033": // english
                    break;
                case "1042":
                    break;  // Korean
                case "2052":
                    break;  // simple Chinese
                default:
                    lcCode = "1033";    // english
                    break;

            }

            return lcCode;
        }

        /// <summary>
        /// Fills coTreeData with one row per cost object of the open project: id, name, internal
        /// short name, tree order and indent, the project's total estimated cost, and the
        /// definition name in the chosen language.
        /// </summary>
        public void GetCOTreeData(ref DataSet ds)
        {
            string sql = @"SELECT co.CostObjectId, 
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

            // The project is found by its name and its owner's user name, not by id, using values
            // from the open COM project.
            string lcCode = GetLCID();
            string connectionString = GetConnectionString();

            // The connection is passed in closed, so the adapter's Fill opens and closes it on its
            // own.
            SqlConnection connection = new SqlConnection(connectionString);
            SqlCommand cmd = new SqlCommand(sql, connection);
            cmd.Parameters.AddWithValue("@ProjectName", _tpProj.Name);
            cmd.Parameters.AddWithValue("@Owner", _tpProj.OwnerName);
            cmd.Parameters.AddWithValue("@langCode", lcCode);


            SqlDataAdapter da = new SqlDataAdapter();
            da.SelectCommand = cmd;
            // Maps the adapter's default result name Table to coTreeData, so that
            // FillPbsTreeListFromDB can find the table by name.
            da.TableMappings.Add("Table", "coTreeData");

            // fill the DataTables
            da.Fill(ds);

        }
        /// <summary>
        /// Fills coData with one row per resource, joined with its activity, cost object,
        /// definitions, type labels, tree orders and calculated activity dates. Activity and
        /// resource definition names come in the chosen language.
        /// </summary>
        public void GetCOData(ref DataSet ds)
        {
            string lcCode = GetLCID();

            string sql = @"SELECT co.CostObjectId, 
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


            string connectionString = GetConnectionString();

            SqlConnection connection = new SqlConnection(connectionString);
            SqlCommand cmd = new SqlCommand(sql, connection);
            cmd.Parameters.AddWithValue("@ProjectName", _tpProj.Name);
            cmd.Parameters.AddWithValue("@Owner", _tpProj.OwnerName);
            // The same language code is bound twice because the SQL text uses two separately named
            // parameters.
            cmd.Parameters.AddWithValue("@langCode1", lcCode);
            cmd.Parameters.AddWithValue("@langCode2", lcCode);

            SqlDataAdapter da = new SqlDataAdapter();
            da.SelectCommand = cmd;
            da.TableMappings.Add("Table", "coData");

            // fill the DataTables
            da.Fill(ds);

        }
        /// <summary>
        /// Fills resourcePeriodData with each resource's period cost string and requirement string,
        /// which the fill later splits on colons. No language filter is needed here.
        /// </summary>
        public void GetResourcePeriodData(ref DataSet ds)
        {

            string sql = @"SELECT r.ResourceId, 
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

            string connectionString = GetConnectionString();

            SqlConnection connection = new SqlConnection(connectionString);
            SqlCommand cmd = new SqlCommand(sql, connection);
            cmd.Parameters.AddWithValue("@ProjectName", _tpProj.Name);
            cmd.Parameters.AddWithValue("@Owner", _tpProj.OwnerName);

            SqlDataAdapter da = new SqlDataAdapter();
            da.SelectCommand = cmd;
            da.TableMappings.Add("Table", "resourcePeriodData");

            // fill the DataTables
            da.Fill(ds);
        }

        /// <summary>
        /// Fills inputData with each cost object's inputs: value, units, note, display order,
        /// localized name and data type short name. The language comes from the database's
        /// DBProperties rather than from the thread culture.
        /// </summary>
        public void GetInputData(ref DataSet ds)
        {
            string sql = @"SELECT co.CostObjectId as COId, 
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

            string connectionString = GetConnectionString();

            SqlConnection connection = new SqlConnection(connectionString);
            SqlCommand cmd = new SqlCommand(sql, connection);
            cmd.Parameters.AddWithValue("@ProjectName", _tpProj.Name);
            cmd.Parameters.AddWithValue("@Owner", _tpProj.OwnerName);

            SqlDataAdapter da = new SqlDataAdapter();
            da.SelectCommand = cmd;
            da.TableMappings.Add("Table", "inputData");

            // fill the DataTables
            da.Fill(ds);

        }
        /// <summary>
        /// Fills metricData the same way as inputData, but from the output tables and without
        /// notes.
        /// </summary>
        public void GetMetricData(ref DataSet ds)
        {
            string sql = @"SELECT co.CostObjectId as COId, 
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

            string connectionString = GetConnectionString();

            SqlConnection connection = new SqlConnection(connectionString);
            SqlCommand cmd = new SqlCommand(sql, connection);
            cmd.Parameters.AddWithValue("@ProjectName", _tpProj.Name);
            cmd.Parameters.AddWithValue("@Owner", _tpProj.OwnerName);

            SqlDataAdapter da = new SqlDataAdapter();
            da.SelectCommand = cmd;
            da.TableMappings.Add("Table", "metricData");

            // fill the DataTables
            da.Fill(ds);
        }

        /// <summary>
        /// Builds a SQL Server connection string from the named connection's server and database.
        /// It keeps Windows authentication when the API's own string uses it, and otherwise uses
        /// SQL authentication with a fixed user id and password.
        /// </summary>
        private string GetConnectionString()
        {
            // ItemByName uses ConnectionName, so SetConnectionName must already have run with a
            // name that exists among the application's connections.
            TruePlanningApi_14_2.Connection myC = _tpApp.Connections.ItemByName(ConnectionName);
            string dataS = myC.DataServer;
            string dbName = myC.DataBase;

            string fullStr = myC._GetConnectionString();

            string connStr = string.Empty;

            // differentiate the connection string for the specific authentication method
            if (fullStr.Contains("Integrated Security=SSPI"))
            {
                // Both forms set a 120-second connection timeout and turn pooling off, so each
                // query opens a new physical connection.
                connStr = "Data Source=" + dataS + ";Initial Catalog=" + dbName + ";Integrated Security=SSPI" + ";Connection Timeout=120;Pooling=false";

            }
            else
            {
                connStr = "Data Source=" + dataS + ";Initial Catalog=" + dbName + ";User Id=" + "TruePlanningAdmin" + ";Password=" + "<password>" + ";Connection Timeout=120;Pooling=false";

            }


            // Logged with any password masked. This runs on every query, so each Get* call writes
            // one such line.
            string connDebugStr = string.Format("Connection Name: {0}, Server: {1}, dbName: {2}, Full string: {3}", ConnectionName, dataS, dbName, MaskConnectionString(connStr));
            log.AddMessage(connDebugStr);

            return connStr;

        }

        /// <summary>
        /// Parses the string and replaces a non-empty password with asterisks. Strings without a
        /// password come back in the builder's normalized form and are otherwise unchanged.
        /// </summary>
        private static string MaskConnectionString(string connStr)
        {
            SqlConnectionStringBuilder builder = new SqlConnectionStringBuilder(connStr);
            if (!string.IsNullOrEmpty(builder.Password))
                builder.Password = "*****";
            return builder.ConnectionString;
        }

        /// <summary>
        /// Must be called before any database access, because GetConnectionString looks the
        /// connection up by this name.
        /// </summary>
        public void SetConnectionName(string conName)
        {
            ConnectionName = conName;
        }

        /// <summary>
        /// String form for database data type names: true for five exact names, or for any name
        /// containing HOUR or DAY in any case. A null type throws at ToUpper.
        /// </summary>
        private bool IsInputHoursBased(string type)
        {
            bool isHr = false;

            if (type == "Availability" || type == "Duration" || type == "HoursPerSoftwareSize" || type == "TimeWorked" || type == "Work")
            {
                isHr = true;
            }

            if (type.ToUpper().Contains("HOUR") || type.ToUpper().Contains("DAY"))
                isHr = true;

            return isHr;
        }

        /// <summary>
        /// Case-sensitive substring test, so any data type name containing Currency, such as
        /// CurrencyRate, counts; lower-case currency does not.
        /// </summary>
        private bool IsInputCurrency(string type)
        {
            bool isCur = false;

            if (type.Contains("Currency"))
            {
                isCur = true;
            }

            return isCur;
        }


        /// <summary>
        /// Maps database labels to resource types; Other Cost is matched with its space, and any
        /// other text gives Undefined.
        /// </summary>
        private PBSTreeResource.PBSTreeResourceType GetPbsTreeResourceType(string rType)
        {
            PBSTreeResource.PBSTreeResourceType outType = PBSTreeResource.PBSTreeResourceType.Undefined;

            switch (rType)
            {
                case "Labor":
                    outType = PBSTreeResource.PBSTreeResourceType.Labor;
                    break;
                case "Material":
                    outType = PBSTreeResource.PBSTreeResourceType.Material;
                    break;
                case "Other Cost":
                    outType = PBSTreeResource.PBSTreeResourceType.OtherCost;
                    break;
                default:
                    outType = PBSTreeResource.PBSTreeResourceType.Undefined;
                    break;
            }

            return outType;

        }

        /// <summary>
        /// Same labels as GetActType(string), but written with an explicit default branch.
        /// </summary>
        private PBSTreeAct.ActivityType GetPbsTreeActivityType(string aType)
        {
            PBSTreeAct.ActivityType outType = PBSTreeAct.ActivityType.Undefined;

            switch (aType)
            {
                case "Development":
                    outType = PBSTreeAct.ActivityType.Development;
                    break;
                case "Production":
                    outType = PBSTreeAct.ActivityType.Production;
                    break;
                case "Maintenance":
                    outType = PBSTreeAct.ActivityType.Maintenance;
                    break;
                default:
                    outType = PBSTreeAct.ActivityType.Undefined;
                    break;
            }

            return outType;

        }


        

        /// <summary>
        /// True only when UseDB.txt exists in the given folder and a count query on DBProperties
        /// runs. Any exception while building the string, opening the connection or reading sets
        /// the result to false.
        /// </summary>
        public bool CanConnectDB(string path)
        {
            bool Can = true;

            // Adds a trailing backslash when missing, so appdir becomes appdir\UseDB.txt. An empty
            // path makes Last throw before the try block is reached.
            if (path.Last<char>() != '\\')
                path = path + "\\";
            path = path + "UseDB.txt";

            if (!File.Exists(path))
                return false;
            else
            {
                // try to get a dataset from the table
                try
                {
                    string sql = @"SELECT count(*) from DBProperties ";
                    string connectionString = GetConnectionString();
                    log.AddMessage(string.Format("TP2014SR2Bridge.CanConnectDB: connection string: {0}", MaskConnectionString(connectionString)));
                    SqlConnection connection = new SqlConnection(connectionString);
                    SqlCommand cmd = new SqlCommand(sql, connection);

                    connection.Open();
                    // Reading all rows only proves the query runs; the count itself is discarded.
                    SqlDataReader dr = cmd.ExecuteReader();
                    while (dr.Read())
                    {

                    }
                    connection.Close();
                }
                catch
                {
                    Can = false;
                }

                return Can;
            }
        }




        public void ConfigureEnvironment()
        {
            // this is a no-op in this version.  Only there for consistency across the interface
        }

        /// <summary>
        /// Defaults to licensed. It returns false only when the license manager reports an error
        /// message or its construction throws, and it logs the reason in either case.
        /// </summary>
        public bool IsTPLicensed()
        {
            bool result = true;

            try
            {
                LogMsg("TP2014Bridge:IsTPLicensed start", "Normal");
                // The new manager replaces the static one shared by all instances.
                m_licenseManager = new CPLicenseManager(CPLicenseManager.FRAMEWORK_ENTITY_TYPE_TRUEMAPPER_M, 1033);
                LogMsg("TP2014Bridge:IsTPLicensed Initialized license checked out", "Verbose");

                if (!String.IsNullOrEmpty(m_licenseManager.GetErrorMessage()))
                {
                    result = false;
                    LogMsg("TP2014Bridge:IsTPLicensed Error: " + m_licenseManager.GetErrorMessage(), "Normal");
                }
                else
                {
                    LogMsg("TP2014Bridge:IsTPLicensed Initialized license Checked in", "Verbose");
                }
            }
            catch (Exception e)
            {
                LogMsg("TP2014Bridge:IsTPLicensed Error: " + e.ToString(), "Normal" );
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Null-safe logging with a detail level such as Normal or Verbose.
        /// </summary>
        private void LogMsg(string msg, string detail)
        {
            if (this.log != null)
                log.AddMessage(msg, detail);
        }

        /// <summary>
        /// Produces the labels that the COM path stores in TypeStr, the same ones
        /// GetActType(string) expects. OperationAndSupport becomes Maintenance, and other values
        /// become Undefined.
        /// </summary>
        private string GetActivityTypeStr(TruePlanningApi_14_2.ActivityTypes inType)
        {
            string type = "Undefined";
            switch (inType)
            {
                case TruePlanningApi_14_2.ActivityTypes.Development:
                    type = "Development";
                    break;
                case TruePlanningApi_14_2.ActivityTypes.Production:
                    type = "Production";
                    break;
                case TruePlanningApi_14_2.ActivityTypes.OperationAndSupport:
                    type = "Maintenance";
                    break;
            }
            return type;
        }

        /// <summary>
        /// Nothing to do for this version; the image handler is ignored.
        /// </summary>
        public void UpdateImages(IImageHandler imgH)
        {
        }
    }
}
