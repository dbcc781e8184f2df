#region Using directives

using System;
using System.Collections.Generic;
using System.Data;
using DataSet = System.Data.DataSet;
using Utility = EMViewerLib.Domain.Utility;
using System.Data.SqlClient;
using System.IO;

using System.Linq;
using System.Text.RegularExpressions;
using LaunchPadUtility;
using EMViewerLib.Domain;
using System.Globalization;

#endregion

namespace EMViewerLib.DAL
{
    /// <summary>
    /// Class used to interact with TruePlanning API
    /// </summary>
    public class TP2016SR1Bridge : ITruePlanningBridge
    {
        #region Private Class Members/Variables
        TruePlanningApi_16_1.IApplication _tpApp;
        TruePlanningApi_16_1.Session _tpSes;
        TruePlanningApi_16_1.Project _tpProj;

        string ConnectionName;

        EMViewerLib.Domain.IEMVLog log;
        LaunchPadUtility.IStringMapper myStringMapper;
      
        static LicenseManager.CPLicenseManager m_licenseManager = null;
        
        #endregion

        #region Constructors

        /// <summary>
        /// The default constructor takes the string mapper that is current at construction time.
        /// </summary>
        public TP2016SR1Bridge()
        {
            this.myStringMapper = LaunchPadUtility.StringMapperFactory.GetCurrentMapper();
        }

        public TP2016SR1Bridge(LaunchPadUtility.IStringMapper sm)
        {
            this.myStringMapper = sm;
        }
        #endregion

        #region ITruePlanningBridge Methods

        public void SetLog(IEMVLog inLog)
        {
            this.log = inLog;
        }
        /// <summary>
        /// Uses the TruePlanning API to create the application object 
        /// which allows programatic access to open and close projects,
        /// as well as various other tasks.
        /// </summary>
        public void OpenTruePlanning()
        {
            this._tpApp = new TruePlanningApi_16_1.Application() as TruePlanningApi_16_1.IApplication;
            // With no connections the session stays null, and OpenProject and GetProjectList then
            // do nothing.
            if (this._tpApp.Connections.Count > 0)
            {
                try
                {
                    // Only the first configured connection is used for login.
                    this._tpSes = this._tpApp.Login(this._tpApp.Connections[0]);
                }
                catch (Exception ex)
                {
                    // A failure to connect leaves the session null and is only logged. Any other
                    // login error propagates.
                    if (ex.Message.Contains("Unable to connect"))
                    {
                        this._tpSes = null;
                        LogMsg(string.Format("TP2016_1Bridge: TP Login Error: {0}", ex.ToString()), "Normal");
                    }
                    else throw;
                }
            }
            else
            {
                this._tpSes = null;
            }

        }

        /// <summary>
        /// Uses the TruePlanning API to create the application object 
        /// which allows programatic access to open and close projects,
        /// as well as various other tasks.  This version of the opener does not log into a cost space.
        /// </summary>
        public void OpenTruePlanningNoSession()
        {
            this._tpApp = new TruePlanningApi_16_1.Application() as TruePlanningApi_16_1.IApplication;

            // _tpSes = null because there is no connection to a cost space
            this._tpSes = null;
        }

         /// <summary>
        /// Using TruePlanning API opens the provided project.
        /// Throws an exception if the project is locked.
        /// </summary>
        /// <param name="td">Object containing details about the project to open.</param>
        public void OpenProject(TPProjectDetails td)
        {
            // Without a session there is no project list, so the call returns quietly and leaves
            // _tpProj as it was.
            if (this._tpSes == null)
                return;

            // get details of project to open
            var prjs = from q in this._tpSes.Projects.Cast<TruePlanningApi_16_1.Project>()
                       where q.Name == td.Name && q.OwnerName == td.Owner
                       select q;

            // if exists, exact one projects found, get handle on IProject to store as
            // member variable.
            if (prjs.Count() == 1)
            {
                // _tpProj is assigned before the lock check, so a locked project is still held
                // here when the exception is thrown.
                this._tpProj = prjs.First();

                //
                // Open project and upload it's values if project not locked.
                //
                if (!this._tpProj.LockState)  // project is active if not locked
                {
                    try
                    {
                        this._tpProj.Open();
                    }
                    catch (Exception ex)
                    {
                        // An API error that mentions "NoneType" is replaced by a restart message.
                        // All other errors propagate unchanged.
                        if (ex.Message.Contains("NoneType"))
                        {
                            throw new Exception("Please restart TrueMapper: an error occured connecting to TruePlanning via the API.");
                        }
                        else
                        {
                            throw;
                        }
                    }
                    // The project is calculated after opening so that costs, period data and
                    // metrics are current before any tree is built.
                    this._tpProj.Calculate();
                }
                else
                {
                    throw new Exception("Project Locked");
                }
            }

        }


        /// <summary>
        /// Using TruePlanning API opens the provided project from the provided file name.
        /// </summary>
        /// <param name="td">Object containing details about the project to open.</param>
        public void OpenProjectFromFile(TPProjectDetails td)
        {
            if (this._tpApp == null)
                return;

            if (this._tpApp == null)
                return;

             try
             {
                 // Optional API arguments are passed as Type.Missing. No session is needed to open
                 // from a file.
                 this._tpProj = this._tpApp.OpenProject(td.FileName, System.Type.Missing, System.Type.Missing);
             }
            catch (Exception ex)
            {
                if (ex.Message.Contains("NoneType"))
                {
                    throw new Exception("Please restart TrueMapper: an error occured connecting to TruePlanning via the API.");
                }
                else
                {
                    throw;
                }
            }
            // The project is calculated for the same reason as in OpenProject: the trees read
            // calculated values.
            this._tpProj.Calculate();
        }

        /// <summary>
        /// Get CO Structure from currently open project
        /// Remove duplicate cost objects that are the same defintion but different
        /// project positions in the tree.
        ///
        /// Only retrieves tree structure, does not cover activities
        /// or data.
        /// </summary>
        /// <param name="gcoNode">root node of global CO tree</param>
        public void FillGlobalCOTree(ref GCOTreeCostObject gcoNode)
        {
            // store visted cost objects to remove duplicates
            Dictionary<string, string> dict = new Dictionary<string, string>();

            // order the cost objects by definition name
            var cos = from x in this._tpProj.CostObjects.Cast<TruePlanningApi_16_1.CostObject>()
                      orderby x.Definition.Name
                      select x;
            
            // build up CO-Activity-Resource hierarchy to use for teh M&S mapper
            foreach (TruePlanningApi_16_1.CostObject co in cos)
            {
                // Is this a system foler node?  Yes, its values go into the root node.
                if (co.Definition.InternalName == "System Folder")
                {
                    // The system folder's values go on the root node. It is not added to the
                    // dictionary, so it never blocks another node.
                    gcoNode.Name = co.Name;
                    gcoNode.InternalName = co.Definition.InternalName;
                    continue;
                }

                // Have we added a cost object from this CODefinition?  Yes the CO object is a duplicate for M&S mapper purposes
                if (dict.Keys.Contains(co.Definition.Name))
                    continue;
                else  // we have not yet recorded this cost object, so do so now
                    dict.Add(co.Definition.Name, co.Definition.Name);

                // Create new CO Tree node and add to overall structure
                GCOTreeCostObject gco = new GCOTreeCostObject();
                gco.Name = co.Definition.Name;
                gco.InternalName = co.Definition.InternalName;

                // build up CO-Activity-Resource hierarchy to use for teh M&S mapper
                foreach (TruePlanningApi_16_1.Activity act in co.Activities)
                {
                    GCOTreeActivity gact = new GCOTreeActivity();
                    gact.Name = act.Definition.Name;
                    gact.InternalName = act.Definition.InternalName;

                    foreach (TruePlanningApi_16_1.Resource res in act.Resources)
                    {
                        GCOTreeResource gres = new GCOTreeResource();
                        gres.Name = res.Definition.Name;
                        gres.InternalName = res.Definition.InternalName;

                        if (res.Definition.ResourceType == TruePlanningApi_16_1.ResourceTypes.Labor)
                            gres.Type = GCOTreeResource.ResourceType.Labor;
                        else if (res.Definition.ResourceType == TruePlanningApi_16_1.ResourceTypes.Material)
                            gres.Type = GCOTreeResource.ResourceType.Material;
                        else if (res.Definition.ResourceType == TruePlanningApi_16_1.ResourceTypes.OtherCost)
                            gres.Type = GCOTreeResource.ResourceType.Other;
                        else
                            gres.Type = GCOTreeResource.ResourceType.Undefined;
                        
                        gact.AddResource(gres);
                    }
                    gco.AddActivity(gact);
                }
                gcoNode.AddChild(gco);
            }
        }//end FillGlobalCOTree


        /// <summary>
        /// Close current TruePlanning project
        /// </summary>
        public void CloseProject()
        {
            // A project must be open, because _tpProj is dereferenced without a check.
            this._tpProj.Close();
            this._tpProj = null;
        }

        /// <summary>
        /// Closes the TruePlanning application
        /// </summary>
        public void CloseTruePlanning()
        {
            // Logout is called only when a session exists. Both references are then cleared either
            // way.
            if (this._tpSes != null)
                this._tpSes.Logout();
            this._tpSes = null;
            this._tpApp = null;
        }

        /// <summary>
        /// Get the CO name for a given Guid
        /// </summary>
        public string GetCOName(Guid Id)
        {
            // get reference for CO object
            TruePlanningApi_16_1.CostObject co = null;
            try
            {
                // Guid.ToString gives the hyphenated "D" form, which is the form passed to
                // ItemById.
                co = this._tpProj.CostObjects.ItemById(Id.ToString());
            }
            catch
            {
                throw;
            }

            return co.Name;
        }

        /// <summary>
        /// Get notes details for the given cost object.
        /// </summary>
        public string GetNoteInfoFromCO(Guid Id)
        {
            TruePlanningApi_16_1.CostObject co = this._tpProj.CostObjects.ItemById(Id.ToString());
            return co.Note;
        }

        /// <summary>
        /// Get the currently open project name
        /// </summary>
        public string GetOpenProjectName()
        {
            string name = string.Empty;
            if (this._tpProj != null)
                name = this._tpProj.Name;

            return name;
        }

        /// <summary>
        /// Gets the currency symbol of the currenlty open project.  If no project
        /// is open, returns an empty string
        /// </summary>
        /// <returns>project's currency symbol</returns>
        public string GetOpenProjectCurrencySymbol()
        {
            string sym = string.Empty;
            if (this._tpProj != null)
            {
                sym = this._tpProj.Country.CurrencySymbol;
              
            }

            return sym;
        }

        /// <summary>
        /// Get the currently open project Guid
        /// </summary>
        public Guid GetOpenProjectdId()
        {
            Guid id = Guid.Empty;
            if (this._tpProj != null)
                id = new Guid(this._tpProj.Id);

            return id;
        }

        /// <summary>
        /// Build a PBS structure from the open project, reading the database
        /// directly when it can be used, otherwise through the API.
        /// </summary>
        public void FillPbsTreeList(ref PBSTreeList pbsTreeList, string appPath, LifeCylcleList lcList)
        {
            // Both paths fill the same structure. The database path needs UseDB.txt in appPath and
            // a working database connection.
            if (this.CanConnectDB(appPath))
            {
                // log is used directly here, so SetLog must have been called before this method.
                log.AddMessage("TP2016SR1Bridge.FillPbsTreeList: using DB");
                this.FillPbsTreeListFromDB(ref pbsTreeList, lcList);
            }
            else
            {
                log.AddMessage("TP2016SR1Bridge.FillPbsTreeList: Not using DB");
                this.FillPbsTreeListOrig(ref pbsTreeList, lcList);
            }
        }

        /// <summary>
        /// Recalculated the current project.
        /// </summary>
        public void CalculateOpenProject()
        {
            if (this._tpProj != null)
            {
                this._tpProj.Calculate();
            }
        }

        /// <summary>
        /// Gets all the projects available for a given Cost Space.
        /// </summary>
        /// <param name="TPVersion">TruePlanning product version name.</param>
        /// <returns>list of project details for all projects in the current cost space.</returns>
        public List<TPProjectDetails> GetProjectList(string TPVersion)
        {
            List<TPProjectDetails> prjs = new List<TPProjectDetails>();

            if (this._tpApp != null && this._tpSes != null)
            {
                var projects = from z in this._tpSes.Projects.Cast<TruePlanningApi_16_1.Project>().OrderBy(z => z.Name)
                               select z;

                // repopulate project project list
                foreach (TruePlanningApi_16_1.Project p in projects)
                {
                    TPProjectDetails details = new TPProjectDetails();
                    details.Name = p.Name;
                    details.Owner = p.OwnerName;

                    // Math.Round rounds half to even, so 1234.5 becomes 1234 before formatting.
                    // With "$" in en-US, 1234567.6 displays as "$1,234,568".
                    string symbol = p.Country.CurrencySymbol;
                    details.EstimatedCost = string.Format("{0}{1:N0}", symbol, Math.Round(p.EstimatedCost));
                    // Any last-modified year before 1900, such as a default minimum date, is shown
                    // as "--" instead of a date.
                    if (Convert.ToDateTime(p.LastModified).Year < 1900)
                        details.Calculated = "--";
                    else
                        details.Calculated = Convert.ToDateTime(p.LastModified).ToShortDateString();

                    details.TPVersion = TPVersion;
                    prjs.Add(details);
                }
            }

            return prjs;
        }//end GetProjectList

        /// <summary>
        /// Get the first connection's name
        /// </summary>
        public string GetFirstConnectionName()
        {
            string connName = string.Empty;
            
            if (this._tpApp != null)
            {
                // At least one connection must exist, because the first entry is read without
                // checking Count.
                connName = this._tpApp.Connections[0].Name;
            }

            return connName;
        }


        /// <summary>
        /// Build a PBS structure from an open project
        /// </summary>
        public void FillPbsTreeListFromDB(ref PBSTreeList pbsTreeList, LifeCylcleList lcList)
        {
            // Need fiscal year from Project object.
            int fiscalYear = this._tpProj.FiscalYear;

            // Don't need declaration dates (start and end) from project, as that
            // is already available from union of activity dates set in query.


            System.Data.DataSet ds = new System.Data.DataSet();

            //
            // Build data sets for getting data objects
            //
            this.GetCOTreeData(ref ds);
            // Each call fills one named table in the same DataSet. The names given in
            // TableMappings must match the lookups below.
            this.GetCOData(ref ds);
            this.GetResourcePeriodData(ref ds);
            this.GetInputData(ref ds);
            this.GetMetricData(ref ds);

            //
            // Validate data
            //
            DataTable cotree = ds.Tables["coTreeData"];
            DataTable codata = ds.Tables["coData"];
            DataTable resPeriod = ds.Tables["resourcePeriodData"];
            DataTable inputs = ds.Tables["inputData"];
            DataTable metrics = ds.Tables["metricData"];

            // The period table is empty until the project has been calculated. It is checked
            // before anything is built, so a failure leaves pbsTreeList untouched.
            if (resPeriod.Rows.Count < 1)
                throw new Exception("Project not calculated");

            //
            // Get distinct values from the CO tree.
            //
             var treelist = (from cod in cotree.AsEnumerable().OrderBy(cod => cod.Field<int>("COOrder"))
                            select new
                            {
                                // EstCost is the project total, the same on every row, so it does
                                // not split rows under Distinct. Distinct only collapses rows
                                // whose columns are all identical.
                                Id = cod.Field<Guid>("CostObjectId"), 
                                COName = cod.Field<string>("COName"), 
                                CODefName = cod.Field<string>("CODefName"), 
                                COIntName = cod.Field<string>("COIntName"), 
                                COOrder = cod.Field<int>("COOrder"), 
                                COIndent = cod.Field<int>("COIndent"),
                                EstCost = cod.Field<double>("EstCost"),
                            }).Distinct();

            //
            // Nothing to do if no data returned
            //
            if (treelist == null || treelist.Count() < 1)
                return;

            //
            // Build PBS object from lower ADO dataset
            //
            int coOrder = 1;
            Guid cid = Guid.Empty;
            Guid actid = Guid.Empty;
            PBSTreeCO pbsCO = null;
            PBSTreeAct pbsA = null;
            PBSTreeResource pbsRes = null;
            List<PBSTreeAct> acts = null;

            // Est. Cost totals for activity
            double actCosts = 0.0;
            double actLabCosts = 0.0;
            double actHours = 0.0;
            double resHours = 0.0;

            // The tree is assembled one step behind. A cost object is stored only when the next
            // one starts, and its activity totals are settled when the next activity starts. The
            // steps after the loop store the final pair.
            foreach (var node in treelist)
            {
                //
                // If found a new cost object, process previous cost object and actvity and in tree, add new CO node to tree, 
                // make acts list
                //
                if (cid != node.Id)
                {
                    // Store fully build cost object
                    if (pbsCO != null)
                    {
                        pbsCO.SetActList(acts);
                        pbsTreeList.coList.Add(pbsCO);
                        // The counter rises only when a cost object is stored, so Order is a
                        // 1-based position among stored nodes, not the database COOrder. For
                        // example, the first node gets 1 and the second gets 2.
                        coOrder++;
                    }


                    // Get new cost object's meta-data
                    cid = node.Id;
                    pbsCO = new PBSTreeCO(log);
                    pbsCO.Id = node.Id;
                    pbsCO.Name = node.COName;
                    pbsCO.DefinitionName = node.CODefName;
                    pbsCO.InternalName = node.COIntName;
                    pbsCO.Indent = node.COIndent;
                    pbsCO.Order = coOrder;

                    // make activity list for CO
                    acts = new List<PBSTreeAct>();

                    //
                    // get cost space data that is related to this particular cost object
                    //
                    var inData = from cod in inputs.AsEnumerable().Where(cod => cod.Field<Guid>("COId") == pbsCO.Id)
                                 orderby cod.Field<int>("DisplayOrder")
                                 select new
                                 {
                                     Name = cod.Field<string>("Name"),
                                     Id = cod.Field<Guid>("Id"),
                                     Note = cod.Field<string>("Notes"),
                                     Value = cod.Field<string>("Value"),
                                     Units = cod.Field<string>("Units"),
                                     DataType = cod.Field<string>("DataType")
                                 };

                    // build up input list
                    List<PBSTreeInput> inputList = new List<PBSTreeInput>();
                    foreach (var ind in inData)
                    {
                        PBSTreeInput ip = new PBSTreeInput();
                        ip.Id = ind.Id;
                        // The data type short names from the database go through the string
                        // overloads. The API path tests enum values instead.
                        ip.IsCurrencyType = this.IsInputCurrency(ind.DataType);
                        ip.IsHoursType = this.IsInputHoursBased(ind.DataType);
                        ip.Name = ind.Name;
                        ip.DefinitionName = ind.Name;
                        ip.InternalName = ind.Name;
                        ip.Note = ind.Note;
                        ip.Value = ind.Value;
                        ip.Unit = ind.Units;

                        // Life cycle feature customization
                        // If the cost space has certain inputs, then those are marked as lifecycle inputs
                        ip.IsLifeCycle = lcList.IsInputLifeCycle(pbsCO.InternalName, ip.InternalName);
                                                
                        inputList.Add(ip);
                    }
                    // store Cost Object's Inputs
                    pbsCO.SetInputsList(inputList);

                    // get output/metric data
                    var metData = from cod in metrics.AsEnumerable().Where(cod => cod.Field<Guid>("COId") == pbsCO.Id)
                                  orderby cod.Field<int>("DisplayOrder")
                                  select new
                                  {
                                      Name = cod.Field<string>("Name"),
                                      Id = cod.Field<Guid>("Id"),
                                      Value = cod.Field<string>("Value"),
                                      Units = cod.Field<string>("Units"),
                                      DataType = cod.Field<string>("DataType")
                                  };

                    // build up Metric list
                    List<PBSTreeMetric> metricList = new List<PBSTreeMetric>();
                    foreach (var oo in metData)
                    {
                        PBSTreeMetric met = new PBSTreeMetric();
                        met.Id = oo.Id;
                        met.IsCurrencyType = this.IsInputCurrency(oo.DataType);
                        met.IsHoursType = this.IsInputHoursBased(oo.DataType);
                        met.Name = oo.Name;
                        met.DefinitionName = oo.Name;
                        met.InternalName = oo.Name;
                        met.Value = oo.Value;
                        met.Unit = oo.Units;

                        // Life cycle feature customization
                        // If the cost space has certain Metric (outputs, done this way for a bug), then those are marked as lifecycle Metric
                        met.IsLifeCycle = lcList.IsMetricLifeCycle(pbsCO.InternalName, met.InternalName);
                            

                        metricList.Add(met);
                    }
                    // store Cost Object's Outputs (Metrics)
                    pbsCO.SetMetrics(metricList);
                }//endif

                //
                // Get activities and nested resources
                //
                var acdata = (from cod in codata.AsEnumerable().Where(cod => cod.Field<Guid>("CostObjectId") == pbsCO.Id)
                             orderby cod.Field<int>("ActOrder"), cod.Field<int>("ResOrder")
                             select new
                             {
                                 // The query aliases this column as ActId. DataRow lookup falls
                                 // back to case-insensitive matching, so "Actid" still finds it.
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
                             }).Distinct();

                //
                // Top level PBS objects are activities
                //
                foreach (var act in acdata)
                {
                    // new activity found: store the totals of the previous activity and start a new one
                    if (actid != act.Actid)
                    {
                        //
                        // Fully populated activity load in estimated cost total for the entire activity
                        //
                        if (pbsA != null)
                        {
                            // These totals go onto the previous activity object. When the cost
                            // object has just changed, that activity already sits in the earlier
                            // cost object's list, and because the list holds a reference it sees
                            // the update.
                            pbsA.EstimatedCost = actCosts;
                            pbsA.EstimatedCostLabor = actLabCosts;
                            pbsA.LaborRequirement = actHours;
                        }

                        actCosts = 0.0;
                        actLabCosts = 0.0;
                        actHours = 0.0;

                        //
                        // Reset for next activity
                        // 
                        pbsA = new PBSTreeAct(this.myStringMapper, log);
                        pbsA.Id = act.Actid;
                        pbsA.Name = act.ActName;
                        pbsA.DefinitionName = act.ActDefName;
                        pbsA.InternalName = act.ActIntName;
                        pbsA.Order = act.ActOrder;
                        pbsA.ParentId = pbsCO.Id;
                        pbsA.TypeStr = act.ActType;

                        // store current activity and add to activity list for CO
                        actid = act.Actid;
                        acts.Add(pbsA);
                    }// end if 
                    
                    //
                    // Add resource to activity, and make resource object
                    //
                    pbsRes = new PBSTreeResource(log);
                    pbsRes.Id = act.ResId;
                    pbsRes.Name = act.ResName;
                    pbsRes.DefinitionName = act.ResDefName;
                    pbsRes.InternalName = act.ResIntName;
                    // The resource takes the activity's calculated start date. A null date becomes
                    // DateTime.MinValue.
                    if (act.ActSD.HasValue)
                        pbsRes.StartDate = Convert.ToDateTime(act.ActSD);
                    else
                        pbsRes.StartDate = DateTime.MinValue;

                    bool isLabor = false;
                    // This is an exact, case-sensitive match on the database type text. Any other
                    // spelling is treated as non-labour, so no hours are collected for it.
                    if (act.ResType == "Labor")
                        isLabor = true;

                    //
                    // Get resource level Estimated Costs and Labor Rates
                    //
                    var resPeriodRows = from cod in resPeriod.AsEnumerable().Where(cod => cod.Field<Guid>("ResourceId") == pbsRes.Id)
                               select new
                               {
                                   ResECStr = cod.Field<string>("ResEC"), 
                                   ResLRStr = cod.Field<string>("ResLR"),
                               };

                    // resHours is per resource. It is reset here and then added into actHours once
                    // the resource is finished.
                    resHours = 0.0;
                    double actEC = 0.0;
                    double actLR = 0.0;

                    // store total from period values
                    List<double> estCostVals = new List<double>();
                    List<double> actLRVals = new List<double>();

                    // store string coded value
                    List<string> ecStr = new List<string>();
                    List<string> lrStr = new List<string>();

                    // number parsing set up
                    System.Globalization.NumberStyles aNumberStyles =
                        NumberStyles.AllowDecimalPoint |
                        NumberStyles.AllowThousands |
                        NumberStyles.AllowCurrencySymbol;
                    // A fixed en-US culture makes the stored strings parse the same way whatever
                    // the user's locale is. With it, "1,234.5" reads as 1234.5 and "$" is accepted
                    // as the currency symbol.
                    System.Globalization.CultureInfo provider = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");
                    foreach (var eca in resPeriodRows)
                    {
                        try
                        {
                            // Each period column holds one value per period, separated by colons.
                            // For example, "1,200.50:300:" splits into "1,200.50", "300" and "",
                            // which parse to 1200.5, 300 and 0. A null column makes Regex.Split
                            // throw, and the catch below rethrows, which aborts the whole tree
                            // build.
                            ecStr = Regex.Split(eca.ResECStr, ":").ToList();
                            lrStr = Regex.Split(eca.ResLRStr, ":").ToList();

                            // TruePlanning stores the values over periods as colon separated strings
                            if (ecStr.Count > 0 && lrStr.Count > 0)
                            {
                                // The loop runs over the cost periods and reads the requirement
                                // string at the same index. Each requirement string must therefore
                                // have at least as many periods as its cost string, or the index
                                // throws.
                                for (int ivals = 0; ivals < ecStr.Count; ivals++)
                                {
                                    double ecDouble = 0.0;
                                    if (!double.TryParse(ecStr[ivals], aNumberStyles, provider, out ecDouble))
                                        ecDouble = 0.0;

                                    double lrDouble = 0.0;
                                    if (!double.TryParse(lrStr[ivals], aNumberStyles, provider, out lrDouble))
                                        lrDouble = 0.0;

                                    actEC += ecDouble;
                                    estCostVals.Add(ecDouble);

                                    // Hours are collected only for labour resources. Every other
                                    // resource passes an empty list to FillLaborRateMonths and
                                    // keeps its default LaborRequirement.
                                    if (isLabor)
                                    {
                                        // The labour total adds the period cost, not the hours.
                                        // Hours go into resHours, so actLabCosts ends up as the
                                        // sum of labour resource costs only.
                                        actLR += ecDouble;
                                        resHours += lrDouble;
                                        actLRVals.Add(lrDouble);
                                    }
                                }//endfor
                            }//end if
                        }
                        catch (Exception ex)
                        {
                            string msg = ex.Message;
                            throw;
                        }
                    }//end foreach

                    //
                    // store costs and labors.  periods should be the same as TP period store for CO node
                    //
                    pbsRes.EstimatedCost = actEC;

                    // Only labour resources get a labour requirement. Others keep their default.
                    if (isLabor)
                        pbsRes.LaborRequirement = resHours;

                    pbsRes.FillEstimatedCostMonths(estCostVals);
                    pbsRes.FillLaborRateMonths(actLRVals);

                    //
                    // Set descrpetive values
                    //
                    pbsRes.SetResourceType(this.GetPbsTreeResourceType(act.ResType));
                    pbsRes.FiscalMonth = fiscalYear;

                    //
                    // add resource to current actienty, set cost values.
                    //
                    pbsA.myRes.Add(pbsRes);

                    actCosts += actEC;
                    actLabCosts += actLR;
                    actHours += resHours;
                }// end foreach (activity data)
            }//end for (tree data & cost data)

            // store totals of the last activity
            if (pbsA != null)
            {
                pbsA.EstimatedCost = actCosts;
                pbsA.EstimatedCostLabor = actLabCosts;
                pbsA.LaborRequirement = actHours;
            }

            // store final pieces of cost object
            if (acts != null && pbsCO != null)
            {
                pbsCO.SetActList(acts);
                pbsTreeList.coList.Add(pbsCO);
            }
        }//end FillPbsTreeListFromDB


        public void GetCOTreeData(ref System.Data.DataSet ds)
        {
             // All data queries find the project by its name and its owner's user name, not by Id.
             // If two projects match both, their rows would be merged.
             string qstr = @"  SELECT co.CostObjectId,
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

            // The tree and activity queries filter definition names by this language code. The
            // input and metric queries take the code from DBProperties instead.
            string lcid = this.GetLCID();
            string connString = this.GetConnectionString();

            SqlConnection conn = new SqlConnection(connString);
            SqlCommand cmd = new SqlCommand(qstr, conn);
            cmd.Parameters.AddWithValue("@ProjectName", this._tpProj.Name);
            cmd.Parameters.AddWithValue("@Owner", this._tpProj.OwnerName);
            cmd.Parameters.AddWithValue("@langCode", lcid);

            SqlDataAdapter da = new SqlDataAdapter();
            da.SelectCommand = cmd;
            da.TableMappings.Add("Table", "coTreeData");
            da.Fill(ds);
        }

        public void GetCOData(ref System.Data.DataSet ds)
        {
            string lcid = this.GetLCID();
             //
            // Query TP Space for CO objects, PBS
            // Level activity data for presentation   
            //
            string qstr = @"  SELECT co.CostObjectId,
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

            // The connection name comes from ConnectionName, so SetConnectionName must have been
            // called before any database read.
            string connString = this.GetConnectionString();
            SqlConnection conn = new SqlConnection(connString);
            SqlCommand cmd = new SqlCommand(qstr, conn);
            cmd.Parameters.AddWithValue("@ProjectName", this._tpProj.Name);
            cmd.Parameters.AddWithValue("@Owner", this._tpProj.OwnerName);
            cmd.Parameters.AddWithValue("@langCode1", lcid);
            cmd.Parameters.AddWithValue("@langCode2", lcid);

            SqlDataAdapter da = new SqlDataAdapter();
            da.SelectCommand = cmd;
            da.TableMappings.Add("Table", "coData");
            da.Fill(ds);
        }

        public void GetResourcePeriodData(ref System.Data.DataSet ds)
        {
            string qstr = @"SELECT r.ResourceId, 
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

            string connString = this.GetConnectionString();
            SqlConnection conn = new SqlConnection(connString);
            SqlCommand cmd = new SqlCommand(qstr, conn);
            cmd.Parameters.AddWithValue("@ProjectName", this._tpProj.Name);
            cmd.Parameters.AddWithValue("@Owner", this._tpProj.OwnerName);

            SqlDataAdapter da = new SqlDataAdapter();
            da.SelectCommand = cmd;
            da.TableMappings.Add("Table", "resourcePeriodData");
            da.Fill(ds);
        }



        public void GetInputData(ref System.Data.DataSet ds)
        {
            //
            // Query TP Space for CO objects, PBS
            // input presentation   
            //
            string qstr = @"SELECT co.CostObjectId as COId, 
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

            string connString = this.GetConnectionString();
            SqlConnection conn = new SqlConnection(connString);
            SqlCommand cmd = new SqlCommand(qstr, conn);
            cmd.Parameters.AddWithValue("@ProjectName", this._tpProj.Name);
            cmd.Parameters.AddWithValue("@Owner", this._tpProj.OwnerName);

            SqlDataAdapter da = new SqlDataAdapter();
            da.SelectCommand = cmd;
            da.TableMappings.Add("Table", "inputData");
            da.Fill(ds);
        }

        public void GetMetricData(ref System.Data.DataSet ds)
        {
            //
            // Query TP Space for CO objects, PBS
            // metric presentation   
            //
            string qstr = @"SELECT co.CostObjectId as COId,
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

            string connString = this.GetConnectionString();
            SqlConnection conn = new SqlConnection(connString);
            SqlCommand cmd = new SqlCommand(qstr, conn);
            cmd.Parameters.AddWithValue("@ProjectName", this._tpProj.Name);
            cmd.Parameters.AddWithValue("@Owner", this._tpProj.OwnerName);

            SqlDataAdapter da = new SqlDataAdapter();
            da.SelectCommand = cmd;
            da.TableMappings.Add("Table", "metricData");
            da.Fill(ds);
        }

       
        public void SetConnectionName(string conName)
        {
            this.ConnectionName = conName;
        }

        public bool CanConnectDB(string path)
        {
            bool canConnect = true;

            string path1 = path;
            // path must not be empty, because Last() throws on an empty string. For example,
            // "C:\App" becomes "C:\App\UseDB.txt".
            if (path1.Last() != '\\')
                path1 += "\\";

            path1 += "UseDB.txt";
            // Without the UseDB.txt marker file the database is never tried, and the caller falls
            // back to the API.
            if (!File.Exists(path1))
                return false;
            else
            {
                try
                {
                    string qstr = @"SELECT count(*) from DBProperties ";
                    string connString = this.GetConnectionString();
                    log.AddMessage(string.Format("TP2016SR1Bridge.CanConnectDB: connection string: {0}", HidePassword(connString)));
                    SqlConnection conn = new SqlConnection(connString);
                    SqlCommand cmd = new SqlCommand(qstr, conn);
                    conn.Open();
                    SqlDataReader myReader = cmd.ExecuteReader();
                    // The count itself is ignored. Reaching this point without an exception is the
                    // whole test, and any failure in connecting or querying returns false.
                    while (myReader.Read())
                    {
                    }
                    conn.Close();
                }
                catch
                {
                    canConnect = false;
                }
            }
            return canConnect;
        }

        public void ConfigureEnvironment()
        {
        }

        public bool IsTPLicensed()
        {
            bool isOk = true;
            try 
            {
                this.LogMsg("TP2016_1Bridge:IsTPLicensed start", "Normal");

                // Creating the manager performs the check. It is held in a static field, so it
                // outlives this call and is shared by all instances.
                m_licenseManager = new LicenseManager.CPLicenseManager(LicenseManager.CPLicenseManager.FRAMEWORK_ENTITY_TYPE_TRUEMAPPER_M, 1033u);
                this.LogMsg("TP2016_1Bridge:IsTPLicensed Initialized license checked out", "Verbose");

                // A non-empty error message means the check failed, even though no exception was
                // thrown.
                if (!String.IsNullOrEmpty(m_licenseManager.GetErrorMessage()))
                {
                    isOk = false;
                    
                    this.LogMsg("TP2016_1Bridge:IsTPLicensed Error: " + m_licenseManager.GetErrorMessage(), "Normal");
                }
                else
                {
                    this.LogMsg("TP2016_1Bridge:IsTPLicensed Initialized license Checked in", "Verbose");
                }
            }
            catch (Exception ex) 
            {
                this.LogMsg("TP2016_1Bridge:IsTPLicensed Error: " + ex.ToString(), "Normal");
                isOk = false;
            }
            
            return isOk;
        }


        /// <summary>
        /// Save the cost object definition icons through the image handler.
        /// </summary>
        /// <param name="imgH"></param>
        public void UpdateImages(IImageHandler imgH)
        {
            this.LogMsg("TP2016.UpdateImages start", "Normal");
            try
            {
                // This is a separate Application instance from _tpApp, so no session or open
                // project is needed to read the icons.
                TruePlanningApi_16_1.Application aTPApp = new TruePlanningApi_16_1.Application();

                //
                // Get Cost Object icons
                //
                TruePlanningApi_16_1.CostObjectDefinitions cods = aTPApp.CostObjectDefinitions;
                foreach (TruePlanningApi_16_1.CostObjectDefinition cod in cods)
                {
                    dynamic img = cod.SmallIcon;
                    this.LogMsg(string.Format("TP2016.UpdateImages Add: {0}", cod.InternalName), "Verbose");
                    imgH.SaveImage(img, cod.InternalName);
                }

                aTPApp.CloseApplication();
            }
            catch (Exception ex)
            {
                string iteststr = ex.Message;
            }
            this.LogMsg("TP2016.UpdateImages Complete", "Normal");
            return;
        }

        #endregion
        #region TP2016 specific support methods

        /// <summary>
        /// Convert TruePlanning API activity type enum 
        /// to equivalent TrueMappper enum
        /// </summary>
        /// <param name="inType">TruePlanning API activity type.</param>
        /// <returns>TrueMapper activity type enum</returns>
        private PBSTreeAct.ActivityType GetActType(TruePlanningApi_16_1.ActivityTypeEnum inType)
        {
            PBSTreeAct.ActivityType tmType = PBSTreeAct.ActivityType.Undefined;
            switch (inType)
            {
                // OperationAndSupport maps to Maintenance. Any other value stays Undefined.
                case TruePlanningApi_16_1.ActivityTypeEnum.Development:
                    tmType = PBSTreeAct.ActivityType.Development;
                    break;
                case TruePlanningApi_16_1.ActivityTypeEnum.Production:
                    tmType = PBSTreeAct.ActivityType.Production;
                    break;
                case TruePlanningApi_16_1.ActivityTypeEnum.OperationAndSupport:
                    tmType = PBSTreeAct.ActivityType.Maintenance;
                    break;
            }
            return tmType;
        }//end GetActType

        /// <summary>
        /// Convert TruePlanning string activity type to equivalent TrueMappper 
        /// PBS Activity enum
        /// </summary>
        /// <param name="inType">Truiplan string</param>
        /// <returns>true mapperEnum</returns>
        private PBSTreeAct.ActivityType GetActType(string inType)
        {
            PBSTreeAct.ActivityType tmType = PBSTreeAct.ActivityType.Undefined;
            switch (inType)
            {
                case "Development":
                    tmType = PBSTreeAct.ActivityType.Development;
                    break;
                case "Production":
                    tmType = PBSTreeAct.ActivityType.Production;
                    break;
                case "Maintenance":
                    tmType = PBSTreeAct.ActivityType.Maintenance;
                    break;
            }
            return tmType;
        }//end GetActType

        /// <summary>
        /// This is the API-based fallback. It reads each value through the object model instead of
        /// parsing period strings.
        /// </summary>
        private void FillPbsTreeListOrig(ref PBSTreeList pbsTreeList, LifeCylcleList lcList)
        {
            //
            // Build PBS structure from open project
            //

            // Need fiscal year from Project object.
            int fiscalYear = this._tpProj.FiscalYear;

            // Don't need declaration dates (start and end) from project, as that
            // is already available from union of activity dates set in query.
            


            // go through TP Cost Obejcts and build TP PBS Tree structure
            int coOrder = 1;
            foreach (TruePlanningApi_16_1.CostObject co in this._tpProj.CostObjects)
            {

                //
                // Build PBS Cost Object and load up from TP cost object
                //
                PBSTreeCO pbsCO = new PBSTreeCO(log);

                // Order is 1-based in API enumeration order, like the counter in
                // FillPbsTreeListFromDB.
                pbsCO.Order = coOrder;
                pbsCO.DefinitionName = co.Definition.Name;
                pbsCO.InternalName = co.Definition.InternalName;
                pbsCO.Id = new Guid(co.Id);
                // UniqueId is new on every build, so it differs between calls for the same cost
                // object.
                pbsCO.UniqueId = Guid.NewGuid();
                pbsCO.Indent = co.Level;
                pbsCO.Name = co.Name;
                pbsCO.EstimatedCost = Convert.ToDouble(co.EstimatedCost);
                pbsCO.LaborRequirement = Convert.ToDouble(co.LaborRequirement);
                pbsCO.Note = co.Note;
                pbsCO.isParent = false;

                // build up activity list for Cost Object
                List<PBSTreeAct> acts = new List<PBSTreeAct>();

                // total for activty
                double actCosts = 0.0;

                // tot for summarized cost object
                int actorder = 1;
                foreach (TruePlanningApi_16_1.Activity a in co.Activities)
                {
                    PBSTreeAct pbsA = new PBSTreeAct(this.myStringMapper, log);
                    pbsA.Id = new Guid(a.Id);
                    pbsA.Name = a.Name;
                    pbsA.DefinitionName = a.Definition.Name;
                    pbsA.InternalName = a.Definition.InternalName;
                    // The type is stored as the activity type's internal name, looked up by the id
                    // held on the definition.
                    pbsA.TypeStr = this._tpApp.ActivityTypes.ItemById(a.Definition.ActivityType).InternalName;
                    pbsA.Order = actorder;
                    pbsA.EstimatedCost = Convert.ToDouble(a.EstimatedCost);
                    pbsA.LaborRequirement = a.LaborRequirement;
                    pbsA.ParentId = new Guid(co.Id);

                    //
                    // Build Resources based on TP Resources
                    //
                    double labCosts = 0.0;
                    foreach (TruePlanningApi_16_1.Resource r in a.Resources)
                    {
                        //
                        // add into activity totals cost
                        //
                        if (r.Definition.ResourceType == TruePlanningApi_16_1.ResourceTypes.Labor)
                            labCosts += Convert.ToDouble(r.EstimatedCost);

                        //
                        // Create PBS Resource and fill in from TP resource
                        //
                        PBSTreeResource pbsRes = new PBSTreeResource(log);
                        pbsRes.Name = r.Name;
                        pbsRes.DefinitionName = r.Definition.Name;
                        pbsRes.InternalName = r.Definition.InternalName;
                        pbsRes.Id = new Guid(r.Id);
                        pbsRes.EstimatedCost = Convert.ToDouble(r.EstimatedCost);
                        // Material and other cost resources keep their default LaborRequirement.
                        if (r.Definition.ResourceType == TruePlanningApi_16_1.ResourceTypes.Labor)  // only valid for labor
                            pbsRes.LaborRequirement = r.LaborRequirement;
                        pbsRes.SetResourceType(this.GetPbsTreeResourceType(r.Definition.ResourceType));
                        pbsRes.StartDate = a.CalculatedStartDate;   // same date as activity
                        pbsRes.FiscalMonth = fiscalYear;

                        //
                        // Build Monthly Est. Cost Data
                        //
                        List<double> estCostVals = new List<double>();
                        foreach (object ec in (System.Collections.IEnumerable)r.EstimatedCostVector)
                        {
                            estCostVals.Add(Convert.ToDouble(ec));
                        }
                        pbsRes.FillEstimatedCostMonths(estCostVals);

                        //
                        // Build Monthly Labor Rate Data
                        //
                        estCostVals.Clear();
                        foreach (object lc in (System.Collections.IEnumerable)r.LaborRequirementVector)
                        {
                            estCostVals.Add(Convert.ToDouble(lc));
                        }
                        pbsRes.FillLaborRateMonths(estCostVals);


                        //
                        // Add resource to activity list
                        //
                        pbsA.myRes.Add(pbsRes);

                    }//end foreach (TP resources)
                    pbsA.EstimatedCostLabor = labCosts;

                    // The cost object's labour total is the sum of each activity's labour resource
                    // costs.
                    actCosts += labCosts;

                    // store activity
                    acts.Add(pbsA);
                    actorder++;
                }//end loop (TP activities)
                pbsCO.SetActList(acts);
                pbsCO.EstimatedCostLabor = actCosts;

                //
                // Build input list for Cost Object
                //
                List<PBSTreeInput> inputList = new List<PBSTreeInput>();
                foreach (TruePlanningApi_16_1.Input inI in co.Inputs)
                {
                    PBSTreeInput ip = new PBSTreeInput();
                    ip.Id = new Guid(inI.Id);
                    ip.Name = inI.Name;
                    ip.DefinitionName = inI.Definition.Name;
                    ip.InternalName = inI.Definition.InternalName;
                    ip.Unit = inI.Unit;

                    // A null value leaves ip.Value at its default instead of passing null to
                    // GetStr.
                    if (inI.Value != null)
                        ip.Value = Utility.GetStr(inI.Value);

                    ip.Note = inI.Note;

                    ip.IsCurrencyType = this.IsInputCurrency(inI);
                    ip.IsHoursType = this.IsInputHoursBased(inI);

                    // Life cycle feature customization
                    // If the cost space has certain inputs, then those are marked as lifecycle inputs
                    ip.IsLifeCycle = lcList.IsInputLifeCycle(pbsCO.InternalName, ip.InternalName);

                    inputList.Add(ip);
                }
                // store Cost Object's Inputs
                pbsCO.SetInputsList(inputList);


                //
                // Build Metric list for Cost Object
                //
                List<PBSTreeMetric> metricList = new List<PBSTreeMetric>();
                foreach (TruePlanningApi_16_1.Metric inO in co.Metrics)
                {
                    PBSTreeMetric met = new PBSTreeMetric();
                    met.Id = new Guid(inO.Id);
                    met.Name = inO.Name;
                    met.DefinitionName = inO.Definition.Name;
                    met.InternalName = inO.Definition.InternalName;
                    met.Unit = inO.Unit;
                    // A null value leaves met.Value at its default.
                    if (inO.Value != null)
                        met.Value = Utility.GetStr(inO.Value);
                    
                    met.IsCurrencyType = this.IsMetricCurrency(inO);
                    met.IsHoursType = this.IsMetricHourBased(inO);

                    // Life cycle feature customization
                    // If the cost space has certain Metric (outputs, done this way for a bug), then those are marked as lifecycle Metric
                    met.IsLifeCycle = lcList.IsMetricLifeCycle(pbsCO.InternalName, met.InternalName);

                    metricList.Add(met);
                }
                // store Cost Object's Outputs (Metrics)
                pbsCO.SetMetrics(metricList);

                // store built Cost Object
                pbsTreeList.coList.Add(pbsCO);
                coOrder++;
            }//end foreach (TP Cost Objects)
        }//end FillPbsTreeListOrig


        /// <summary>
        /// Helper method to determine if a TP Metric is a currency type
        /// </summary>
        /// <param name="m">TP API Metric object</param>
        /// <returns>true if currency object</returns>
        private bool IsMetricCurrency(TruePlanningApi_16_1.Metric m)
        {
            bool IsCurrencyObject = false;
            TruePlanningApi_16_1.MetricDefinition md = m.Definition;
            if (md.DataType == TruePlanningApi_16_1.DataTypes.Currency ||
                md.DataType == TruePlanningApi_16_1.DataTypes.CurrencyPerArea ||
                md.DataType == TruePlanningApi_16_1.DataTypes.CurrencyPerSoftwareSize ||
                md.DataType == TruePlanningApi_16_1.DataTypes.CurrencyPerUnitWeight ||
                md.DataType == TruePlanningApi_16_1.DataTypes.CurrencyRate)
            {
                IsCurrencyObject = true;
            }

            return IsCurrencyObject;
        }

        /// <summary>
        /// Helper method to determine if TP Metric is an hours type
        /// </summary>
        /// <param name="m">TP API Metric object</param>
        /// <returns>true if hours based object</returns>
        private bool IsMetricHourBased(TruePlanningApi_16_1.Metric m)
        {
            bool IsHourObject = false;
            TruePlanningApi_16_1.MetricDefinition md = m.Definition;

            if (md.DataType == TruePlanningApi_16_1.DataTypes.HoursPerSoftwareSize ||
                md.DataType == TruePlanningApi_16_1.DataTypes.Availability ||
                md.DataType == TruePlanningApi_16_1.DataTypes.Duration ||
                md.DataType == TruePlanningApi_16_1.DataTypes.TimeWorked ||
                md.DataType == TruePlanningApi_16_1.DataTypes.Work)
            {
                IsHourObject = true;
            }
            // The unit text also marks a metric as hours based. For example, "Man Hours" qualifies
            // whatever its data type. Unlike inputs, "DAY" is not checked here.
            if (m.Unit.ToUpper().Contains("HOUR"))
                IsHourObject = true;
           
            return IsHourObject;
        }


        /// <summary>
        /// Convenience method to determine if particular TP input value is hours based
        /// </summary>
        /// <param name="inI">TP Input object</param>
        /// <returns>true if hours based</returns>
        private bool IsInputHoursBased(TruePlanningApi_16_1.Input inI)
        {
            bool IsHourObject = false;
            TruePlanningApi_16_1.InputDefinition inD = inI.Definition;
            if (inD.DataType == TruePlanningApi_16_1.DataTypes.Availability ||
                inD.DataType == TruePlanningApi_16_1.DataTypes.Duration ||
                inD.DataType == TruePlanningApi_16_1.DataTypes.HoursPerSoftwareSize ||
                inD.DataType == TruePlanningApi_16_1.DataTypes.TimeWorked ||
                inD.DataType == TruePlanningApi_16_1.DataTypes.Work)
            {
                IsHourObject = true;
            }

            // Units containing "HOUR" or "DAY", for example "Days", mark an input as hours based
            // whatever its data type.
            if (inI.Unit.ToUpper().Contains("HOUR") || inI.Unit.ToUpper().Contains("DAY"))
                IsHourObject = true;

            return IsHourObject;
        }

         /// <summary>
        /// Convenience method to determine if input is a currency type
        /// </summary>
        /// <param name="inI">TP Input object</param>
        /// <returns>true if currency based</returns>
        private bool IsInputCurrency(TruePlanningApi_16_1.Input inI)
        {
            bool IsCurrencyObject = false;
            TruePlanningApi_16_1.InputDefinition inD = inI.Definition;
            if (inD.DataType == TruePlanningApi_16_1.DataTypes.Currency ||
                inD.DataType == TruePlanningApi_16_1.DataTypes.CurrencyPerArea ||
                inD.DataType == TruePlanningApi_16_1.DataTypes.CurrencyPerSoftwareSize ||
                inD.DataType == TruePlanningApi_16_1.DataTypes.CurrencyPerUnitWeight ||
                inD.DataType == TruePlanningApi_16_1.DataTypes.CurrencyRate)
            {
                IsCurrencyObject = true;
            }

            return IsCurrencyObject;
        }


        /// <summary>
        /// Conver a TP Resource PBS Type to a PBSTreeResource enum type
        /// </summary>
        /// <param name="rType">TP Resource Type</param>
        /// <returns>Converted PBSTree Resource Type</returns>
        private PBSTreeResource.PBSTreeResourceType GetPbsTreeResourceType(TruePlanningApi_16_1.ResourceTypes rType)
        {
            PBSTreeResource.PBSTreeResourceType pbsType = PBSTreeResource.PBSTreeResourceType.Undefined;
            switch (rType)
            {
                case TruePlanningApi_16_1.ResourceTypes.Labor:
                    pbsType = PBSTreeResource.PBSTreeResourceType.Labor;
                    break;
                case TruePlanningApi_16_1.ResourceTypes.Material:
                    pbsType = PBSTreeResource.PBSTreeResourceType.Material;
                    break;
                case TruePlanningApi_16_1.ResourceTypes.OtherCost:
                    pbsType = PBSTreeResource.PBSTreeResourceType.OtherCost;
                    break;
                default:
                    pbsType = PBSTreeResource.PBSTreeResourceType.Undefined;
                    break;
            }

            return pbsType;
        }//end GetPbsTreeType 


        private string GetLCID()
        {
            string lcid = System.Threading.Thread.CurrentThread.CurrentCulture.LCID.ToString();
            // Only English, Korean and Simplified Chinese codes are passed through. Any other
            // culture, for example 1031, is sent as 1033.
            switch (lcid)
            {
                case "1033":  // English
                case "1042":  // Korean
                case "2052":  // Simplified Chinese
                     break;
                default:
					lcid = "1033"; // English
                    break;
            }
            return lcid;
        }

        private string GetConnectionString()
        {
            TruePlanningApi_16_1.Connection conn = this._tpApp.Connections.ItemByName(this.ConnectionName);
            string dataserver = conn.DataServer;
            string initialCatalog = conn.DataBase;
           
            string storedConnStr = conn._GetConnectionString();
            
            string result = string.Empty;
            // The database connection uses integrated security exactly when the API's own
            // connection string does. Otherwise it uses a SQL login.
            if (storedConnStr.Contains("Integrated Security=SSPI"))
            {
                // Using a trusted connection
                result = "Data Source=" + dataserver + ";Initial Catalog=" + initialCatalog + ";Integrated Security=SSPI;Connection Timeout=30";
            }
            else
            {
                result = "Data Source=" + dataserver + ";Initial Catalog=" + initialCatalog + ";User Id=TruePlanningAdmin;Password=<password>;Connection Timeout=30";
            }

            // The logged text is passed through HidePassword, so the returned string and the log
            // differ only in the password value.
            string fulltext = string.Format("Connection Name: {0}, Server: {1}, dbName: {2}, Full string: {3}", this.ConnectionName, dataserver, initialCatalog, HidePassword(result));
            log.AddMessage(fulltext);

            return result;
        }

        // keep passwords out of the log
        private static string HidePassword(string connString)
        {
            // Masks the value up to the next semicolon, ignoring case. For example, "User
            // Id=x;Password=abc;Timeout=30" becomes "User Id=x;Password=*****;Timeout=30".
            return Regex.Replace(connString, "Password=[^;]*", "Password=*****", RegexOptions.IgnoreCase);
        }


        private bool IsInputHoursBased(string type)
        {
            bool IsHourObject = false;
            if (type == "Availability" ||
                type == "Duration" ||
                type == "HoursPerSoftwareSize" ||
                type == "TimeWorked" ||
                type == "Work")
            {
                IsHourObject = true;
            }

            // Here the data type name, not a unit, is tested for "HOUR" or "DAY". The database
            // path has no unit at this point.
            if (type.ToUpper().Contains("HOUR") || type.ToUpper().Contains("DAY"))
                IsHourObject = true;

            return IsHourObject;
        }

        private bool IsInputCurrency(string type)
        {
            bool IsCurrencyObject = false;
            // Any data type name containing "Currency", such as "CurrencyRate", counts. The match
            // is case-sensitive.
            if (type.Contains("Currency"))
            {
                IsCurrencyObject = true;
            }

            return IsCurrencyObject;
        }


        private PBSTreeResource.PBSTreeResourceType GetPbsTreeResourceType(string rType)
        {
            PBSTreeResource.PBSTreeResourceType pbsType = PBSTreeResource.PBSTreeResourceType.Undefined;
            switch (rType)
            {
                case "Labor":
                    pbsType = PBSTreeResource.PBSTreeResourceType.Labor;
                    break;
                case "Material":
                    pbsType = PBSTreeResource.PBSTreeResourceType.Material;
                    break;
                // The database spells this type with a space. Any other text maps to Undefined.
                case "Other Cost":
                    pbsType = PBSTreeResource.PBSTreeResourceType.OtherCost;
                    break;
                default:
                    pbsType = PBSTreeResource.PBSTreeResourceType.Undefined;
                    break;
            }

            return pbsType;
        }//end GetPbsTreeType 

        private PBSTreeAct.ActivityType GetPbsTreeActivityType(string aType)
        {
            PBSTreeAct.ActivityType pbsType = PBSTreeAct.ActivityType.Undefined;
            switch (aType)
            {
                case "Development":
                    pbsType = PBSTreeAct.ActivityType.Development;
                    break;
                case "Production":
                    pbsType = PBSTreeAct.ActivityType.Production;
                    break;
                case "Maintenance":
                    pbsType = PBSTreeAct.ActivityType.Maintenance;
                    break;
                default:
                    pbsType = PBSTreeAct.ActivityType.Undefined;
                    break;
            }

            return pbsType;
        }

        // private logging utility
        private void LogMsg(string msg, string detail)
        {
            // Messages are dropped when SetLog has not been called. Direct log.AddMessage calls
            // elsewhere have no such guard.
            if (log != null)
                log.AddMessage(msg, detail);
        }
        #endregion
    }
    
}//end namespace EMViewerLib.DAL
