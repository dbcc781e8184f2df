using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Runtime.InteropServices;
using System.Data;

using TruePlanningApi_14_2;

using System.Runtime.CompilerServices;

namespace TPDomain
{
    /// <summary>
    /// Represents the TPData for interfacing with TP2014SR2
    /// </summary>
    public class TPData2014SR2 : ITPData, IDisposable
    {
        #region ...variable declarations...

        private IApplication myApp;
        private TruePlanningApi_14_2.Session mySes;
        private TruePlanningApi_14_2.Project myProj;

        /// <summary>
        /// Holds the live API cost object for each id so spreadsheet rows can reach it. It is
        /// rebuilt by each GetCostObjectList variant and by CreateSysFolderAndChildrenInTP. Methods
        /// that read it need one of those to have run first.
        /// </summary>
        private SortedDictionary<System.Guid, TruePlanningApi_14_2.CostObject> myCOs;
        /// <summary>
        /// Maps a row order number to a cost object id in myCOs. The GetCostObjectList variants
        /// number from 1 in project order. CreateSysFolderAndChildrenInTP gives the system folder 0
        /// and numbers its descendants from 1, depth first. The setters that take spreadsheet rows
        /// find their cost object through this map.
        /// </summary>
        private SortedDictionary<int, System.Guid> myCOsOrderMap;

        bool disposed = false;

        private System.Guid myID;

        #endregion
         


        #region ...constructors and destructor...

        public TPData2014SR2()
        {
            myApp = null;
            mySes = null;
            myProj = null;

            myCOs = null;

            myID = System.Guid.NewGuid();

            disposed = false;
        }

        /// <summary>
        /// The finalizer cleans up through CloseProject and CloseSessionAndApp rather than
        /// Dispose(false). An instance that was never disposed therefore still logs out and
        /// releases its application object when collected.
        /// </summary>
        ~TPData2014SR2()
        {
            string id = myID.ToString();


            if (myCOs != null)
                myCOs.Clear();

            CloseProject();
            CloseSessionAndApp();
        }
        // handle memory leak
       
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
       
        /// <summary>
        /// Releases the application object only when called from Dispose. disposed is set even when
        /// there was nothing to release. GetTPSession and CreateProject reset it, so a later
        /// application object can still be released.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            
            if (disposed)
                return; 
           
            if (disposing && myApp != null && Marshal.IsComObject(myApp))
            {
                 
                // ReleaseComObject lowers the runtime wrapper's count once. FinalReleaseComObject
                // then takes it to zero, so the wrapper is released whatever its count was.
                Marshal.ReleaseComObject(myApp);
                Marshal.FinalReleaseComObject(myApp);
            }
            disposed = true;
           
        }

        #endregion
         
        #region ...public methods...

        public void SetProjectName(string pName)
        {
            return;
        }

        public DataTable GetProjectList()
        {
            GetTPSession();

            if (mySes == null)
                throw new Exception("Could not create TP2014 Session");

            DataTable dt = new DataTable();
            dt.Columns.Add("Project Name");
            dt.Columns.Add("Cost");
            dt.Columns.Add("Owner");

            SortedDictionary<System.Guid, List<string>> sd = new SortedDictionary<System.Guid, List<string>>();

            // 2013-07-05 - this is needed to support a change in behavior related to not opening locked projects when exporting them
            //  in .act format
            foreach (TruePlanningApi_14_2.Project proj in mySes.Projects)
            {
                // The displayed name carries the lock marker. LoadAndCalcProject compares against
                // the plain project name, so passing this text back finds no project.
                string locked = proj.Name;
                if (proj.LockState == true)
                    locked += " (LOCKED - Do not use)"; 
                //ES-17640
                 
                string symbol = proj.Country.CurrencySymbol;
                // Symbol "$" and a cost of 1234.567 give "$1,234.57". The N2 separators follow the
                // current culture.
                string estCost = string.Format("{0}{1:N2}",symbol, Math.Round(Convert.ToDouble(proj.EstimatedCost),2));
                //ES-17640
             
                sd.Add(new System.Guid(proj.Id), new List<string>() { locked, estCost, proj.OwnerName });
            }
            // this is for duplicate name detection and handling
            SortedDictionary<string, List<string>> namedupsd = new SortedDictionary<string, List<string>>();
            foreach (KeyValuePair<Guid, List<string>> kvp in sd)
            {
                // The sort key is name plus owner. A repeat of the same pair gets 1, 2 and so on
                // appended, so a second "Alpha" owned by "ops" becomes "Alphaops1". The suffix
                // only changes the key, not the displayed row, so both rows show the same text.
                // Rows come out sorted by this key.
                string name2use = kvp.Value[0] + kvp.Value[2];

                int number = 1;
                string baseName = name2use;
                while (namedupsd.Keys.Contains(name2use) == true)
                {
                    name2use = baseName + number.ToString();
                    number++;
                }
                namedupsd.Add(name2use, kvp.Value);

            }
            foreach (KeyValuePair<string, List<string>> kvp in namedupsd)
            {
                dt.Rows.Add(new object[] { kvp.Value[0], kvp.Value[1], kvp.Value[2] });
            }

            string id = myID.ToString();

            // The session is closed before returning, so listing leaves no session behind. The
            // load methods log in again on their own.
            CloseSessionAndApp();

            return dt;
        }
        // 2013-07-05 - gets the session disconnected using the app object
         
        private void GetTPSession()
        { 
            // Each call creates a new application object and logs in to the default connection,
            // overwriting myApp and mySes. The load and create methods close any earlier project
            // and session before calling this.
            myApp = new TruePlanningApi_14_2.Application();
            disposed = false;
             
            LogMsg("TPData2014SR2.GetTPSession - about to get session");
            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            mySes = myApp.Login(myApp.Connections.Default);
             
            LogMsg("TPData2014SR2.GetTPSession - obtained sessoin");
            
        }


        /// <summary>
        /// Closes the project without calling proj.Save - expectation is that this will 
        /// result in any changes being discarded unless the user specifically calls SaveProject
        /// </summary>
        public void CloseProject()
        {
            // Close failures are swallowed so that myProj is cleared whatever happens.
            try
            {
            if (myProj != null)
            {
                LogMsg("TPData2014SR2.CloseProject - about to close project");

                // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                myProj.Close();
                LogMsg("TPData2014SR2.CloseProject - CloseProject complete");
            }
            }
            catch
            { }

            myProj = null;
        }

     
        public void CloseSession()
        {
            if (mySes != null)
                mySes.Logout();
            mySes = null;
        }
        /// <summary>
        /// Closes the session.  To be done before proj.Save or to open the project from the pick list
        ///  so that the lock can be released.
        ///  
        ///  Added to get around a problem opening a project with locking using the open from the pick list in TPAssist (ES-16533)
        /// </summary>
        public void CloseSessionAndApp()
        {
            string id = myID.ToString();

            // Logs out while the application object that created the session is still held, and
            // only then releases the application. Both fields are nulled, so a second call or
            // Dispose finds nothing to release.
            if (mySes != null)
                mySes.Logout();
            if (myApp != null && Marshal.IsComObject(myApp))
            {
                Marshal.ReleaseComObject(myApp);
                Marshal.FinalReleaseComObject(myApp);
                disposed = true;
            }

            mySes = null;
            myApp = null;
        }

        /// <summary>
        /// Given a project ina try planning file, open it and the associated session
        /// </summary>
        public void LoadAndCalcProject(string projectName)
        {
            // Any earlier project and session are closed first, so every load starts from a fresh
            // login.
            CloseProject();
            CloseSessionAndApp();

            GetTPSession();

            if (mySes == null)
                throw new Exception("Could not create TP2012SR1 Session");

            // The loop does not stop at the first match. With several projects of the same name
            // the last one is kept, and a locked match throws as soon as it is reached.
            foreach (TruePlanningApi_14_2.Project pr in mySes.Projects)
            {
                if (pr.Name == projectName)
                {
                    if(pr.InUseBy != null)
                    {
                        throw new Exception(string.Format("Project {0} is locked. Please make sure all other applications are finished using the project and any locks on the project are cleared before selecting a project",
                           projectName ));
                    }

                    myProj = pr;
                }
            }

            // CloseProject cleared myProj above, so null here means no project matched.
            if (myProj == null)
            { 
                // 2013-07-05 fixed a possible exception for a 'string.Format' passed in an invalid number of arguments
                //  (not a result of any change in TP)
                throw new Exception(String.Format("Project {0} not found", projectName));
            }

            try
            {
                // If opening fails, the session is released before rethrowing so none is left
                // behind.
                myProj.Open();

            }
            catch
            {
                CloseSessionAndApp();

                throw;
            }
            try
            {
                // A failed calculation is ignored, and the project stays open with the values it
                // already had.
                myProj.Calculate();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Given a project ina try planning file, open it and the associated session
        /// </summary>
        public void LoadAndCalcProject(string projectName, string projectOwner)
        {
            CloseProject();
            CloseSessionAndApp();

            GetTPSession();

            if (mySes == null)
                throw new Exception("Could not create TP2014SR1 Session");

            foreach (TruePlanningApi_14_2.Project pr in mySes.Projects)
            {
                // Both name and owner must match. This tells apart projects that share a name in
                // the list from GetProjectList.
                if (pr.Name == projectName && pr.OwnerName == projectOwner)
                {
                    if (pr.InUseBy != null)
                    {
                        throw new Exception(string.Format("Project {0} is locked. Please make sure all other applications are finished using the project and any locks on the project are cleared before selecting a project",
                           projectName));
                    }

                    myProj = pr;
                }
            }

            if (myProj == null)
            {
                // 2013-07-05 fixed a possible exception for a 'string.Format' passed in an invalid number of arguments
                //  (not a result of any change in TP)
                throw new Exception(String.Format("Project {0} not found", projectName));
            }

            try
            {
                myProj.Open();

            }
            catch
            {
                CloseSessionAndApp();

                throw;
            }
            try
            {
                myProj.Calculate();
            }
            catch
            {
            }
        }
        /// <summary>
        /// Imports a xmltp file into a TP Model & opens it
        /// </summary>
        public void LoadAndCalcProjectFromFile(string fileName)
        {
            CloseProject();
            CloseSessionAndApp();

            GetTPSession();

             if (mySes == null)
                throw new Exception("Could not create TP2014SR1 Session");
            // If the import fails or returns null, the session is released before the exception is
            // rethrown.
            try
            {
                myProj = mySes.Projects.Import(fileName);
                if (myProj == null)
                    throw new Exception(String.Format("Project {0} not found", fileName));


            }
            catch
            {
                CloseSessionAndApp();

                throw;
            }
            try
            {
                myProj.Calculate();
            }
            catch
            {
            }
        }
        /// <summary>
        /// Saves the current project to the TP Db
        /// </summary>
        public void SaveProject()
        {
            if (myProj == null)
                throw new Exception("SaveProject called when project not open");
            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            myProj.Save();
        }
        /// <summary>
        /// Exports the current TP project to a file.
        /// </summary>
        public void ExportProject(string fileName, string filePath)
        {
            // Needs a project opened by one of the load methods or created by CreateProject.
            myProj.Export(fileName,filePath);
        }
        /// <summary>
        /// Returns true if connections exist to try for planning databases, false if they don't
        /// </summary>
        public bool DBConnectionsExist()
        {
            // Uses its own application object, so the current session and project fields are left
            // untouched.
            IApplication app = new TruePlanningApi_14_2.Application();
            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            if(app.Connections.Count > 0)
                return true;
            else
                return false;
        }

        public void CalcAndSaveAs(string fileName)
        {
            return;
        }
        public TPProject GetProjectData()
        {
            if (myProj == null)
                throw new Exception("GetProjectData called without a project being open");

            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            TPProject returnMe = new TPProject();
            returnMe.Country = myProj.Country.Name;
            returnMe.EndDate = myProj.EndDate;
            returnMe.FiscalYear = myProj.FiscalYear.ToString();
            returnMe.IsApplyEscalation = myProj.IsApplyEscalation;
            returnMe.ExchangeRateYear = myProj.ExchangeRateYear;
            // EconBaseYear is filled from ExchangeRateYear. CreateProject writes EconBaseYear back
            // into ExchangeRateYear, so the value round-trips.
            returnMe.EconBaseYear = myProj.ExchangeRateYear;
            returnMe.Name = myProj.Name;
            returnMe.OutputYear = myProj.OutputYear;
            returnMe.StartDate = myProj.StartDate;
            // Only the first escalation's name is reported.
            returnMe.Escalation = myProj.Escalations[0].Name;


            return returnMe;
        }

        public List<TPEscalation> GetEscalationData()
        {
            if (myProj == null)
                throw new Exception("GetEsclationData called without an open project");

            List<TPEscalation> retList = new List<TPEscalation>();
            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            foreach(TruePlanningApi_14_2.Escalation esc in myProj.Escalations)
            {
                TPEscalation tpesc = new TPEscalation();
                tpesc.Country = esc.Country.Name;
                tpesc.Name = esc.Name;
                tpesc.StartOfFY = esc.StartOfFiscalYear;
                tpesc.YearOfEcon = esc.YearOfEconomics;

                // Copies every year from 1900 to 2200 inclusive, 301 entries per escalation.
                // AddEscalations writes each one back.
                for(int i=1900;i<=2200;i++)
                {
                    tpesc.YearData.Add(i, esc[i]);
                }

                retList.Add(tpesc);
            }
            return retList;
        }

        /// <summary>
        /// Gets a list of unique inputs for building a list on the Catalog Inputs sheet of ExcelMgr
        /// </summary>
        public TPCatalogList FillNonTemporalUniqueInputsList(int CONumberingStart)
        {
            if (myProj == null)
                throw new Exception("FillNonTemporalUniqueInputsList called when a project was not open");
            if (myCOs == null)
                throw new Exception("FillNonTemporalUniqueInputsList called when list of COs is empty");

            // Column ids start at CONumberingStart and are shared across catalogs, so one input
            // name always gets one column. Only the first cost object of each definition builds a
            // catalog. With a start of 6, definition A with "Weight" (which has units) and "Qty"
            // gives Weight 6, Weight's unit column 7 and Qty 8. Definition B with "Qty" then
            // reuses 8.
            int uniqueColId = CONumberingStart;
            TPCatalogList retList = new TPCatalogList();
            SortedDictionary<string, int> uniquerow = new SortedDictionary<string, int>();
            foreach (KeyValuePair<System.Guid, TruePlanningApi_14_2.CostObject> kvp in myCOs)
            {
                // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                TruePlanningApi_14_2.CostObject co = kvp.Value;

              
                if (!retList.ContainsCatalog(co.Definition.Name))
                {
                    TPCatalog cat = new TPCatalog();
                    cat.Name = kvp.Value.Definition.Name;
                    foreach (TruePlanningApi_14_2.Input input in co.Inputs)
                    {
                        // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                        if (!input.Definition.IsTemporal)
                        {
                            TPInputDef tpInputDef = new TPInputDef();
                            tpInputDef.Name = input.Definition.Name;
                            tpInputDef.isSpread = input.Definition.IsTemporal;
                            // this check for the unique inputs w/ a given name 
                            if (uniquerow.Keys.Contains(tpInputDef.Name))
                            {
                                tpInputDef.ColId = uniquerow[tpInputDef.Name];
                            }
                            else

                            {
                                tpInputDef.ColId = uniqueColId;
                                uniquerow.Add(input.Name, uniqueColId);
                                uniqueColId = uniqueColId + 1;
                            }
                            cat.inputs.Add(tpInputDef);

                            // if this input has units then count them
                            if (input.UnitList.Count > 0)
                            {
                                TPInputDef tpInputDefUnit = new TPInputDef();
                                tpInputDefUnit.ColId = uniqueColId;
                                tpInputDefUnit.IsUnit = true;

                                // Unit columns are named "<input>.Economic Base Year" for currency
                                // inputs and "<input>.<DataType> Unit" otherwise.
                                // FillExcelRowFromTPData builds names by the same pattern, and
                                // SetInputs uses the '.' to tell these columns apart.
                                string unitName = input.Definition.Name + ".";
                                if (input.Definition.DataType == DataTypes.Currency)
                                {
                                    unitName += "Economic Base Year";
                                }
                                else
                                {
                                    unitName += input.Definition.DataType.ToString() + " Unit";
                                }

                                tpInputDefUnit.Name = unitName;
                                tpInputDefUnit.isSpread = input.Definition.IsTemporal;
                                // this check for the unique inputs w/ a given name 
                                if (uniquerow.Keys.Contains(tpInputDefUnit.Name))
                                {
                                    tpInputDefUnit.ColId = uniquerow[unitName];
                                }
                                else

                                {
                                    tpInputDefUnit.ColId = uniqueColId;
                                    uniquerow.Add(tpInputDefUnit.Name, tpInputDefUnit.ColId);
                                    uniqueColId = uniqueColId + 1;
                                }
                                cat.inputs.Add(tpInputDefUnit);
                            }
                        }
                    }
                    // add this now that its filled up
                    retList.AddCatalog(cat);
                }
            }

            return retList;
        }

        /// <summary>
        /// Gets a list of unique inputs for building a list on the Catalog Inputs sheet of ExcelMgr
        /// </summary>
        public TPCatalogList FillAllInputsListForNotes(int CONumberingStart)
        {
            if (myProj == null)
                throw new Exception("FillNonTemporalUniqueInputsList called when a project was not open");
            if (myCOs == null)
                throw new Exception("FillNonTemporalUniqueInputsList called when list of COs is empty");

            int uniqueColId = CONumberingStart;
            TPCatalogList retList = new TPCatalogList();
            SortedDictionary<string, int> uniquerow = new SortedDictionary<string, int>();
            foreach (KeyValuePair<System.Guid, TruePlanningApi_14_2.CostObject> kvp in myCOs)
            {
                // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                TruePlanningApi_14_2.CostObject co = kvp.Value;

              
                if (!retList.ContainsCatalog(co.Definition.Name))
                {
                    TPCatalog cat = new TPCatalog();
                    cat.Name = kvp.Value.Definition.Name;
                    // Unlike FillNonTemporalUniqueInputsList, temporal inputs are included here,
                    // so notes on spread inputs also get a column.
                    foreach (TruePlanningApi_14_2.Input input in co.Inputs)
                    {
                        TPInputDef tpInputDef = new TPInputDef();
                        tpInputDef.Name = input.Definition.Name;
                        tpInputDef.isSpread = input.Definition.IsTemporal;
                        // this check for the unique inputs w/ a given name 
                        if (uniquerow.Keys.Contains(tpInputDef.Name))
                        {
                            tpInputDef.ColId = uniquerow[tpInputDef.Name];
                        }
                        else

                        {
                            tpInputDef.ColId = uniqueColId;
                            uniquerow.Add(input.Name, uniqueColId);
                            uniqueColId = uniqueColId + 1;
                        }
                        cat.inputs.Add(tpInputDef);

                        // if this input has units then count them
                        if (input.UnitList.Count > 0)
                        {
                            TPInputDef tpInputDefUnit = new TPInputDef();
                            tpInputDefUnit.ColId = uniqueColId;
                            
                            string unitName = input.Definition.Name + ".";
                            if (input.Definition.DataType == DataTypes.Currency)
                            {
                                unitName += "Economic Base Year";
                            }
                            else
                            {
                                unitName += input.Definition.DataType.ToString() + " Unit";
                            }
                            tpInputDefUnit.Name = unitName;
                            tpInputDefUnit.isSpread = input.Definition.IsTemporal;
                            // this check for the unique inputs w/ a given name 
                            if (uniquerow.Keys.Contains(tpInputDefUnit.Name))
                            {
                                tpInputDefUnit.ColId = uniquerow[tpInputDefUnit.Name];
                            }
                            else

                            {
                                tpInputDefUnit.ColId = uniqueColId;
                                uniquerow.Add(tpInputDefUnit.Name, tpInputDefUnit.ColId);
                                uniqueColId = uniqueColId + 1;
                            }
                            tpInputDefUnit.IsUnit = true;
                            cat.inputs.Add(tpInputDefUnit);
                        }
                    }
                    // add this now that its filled up
                    retList.AddCatalog(cat);
                }
            }

            return retList;
        }
        /// <summary>
        /// Gets the project's cost object list
        /// </summary>
        public TPCostObjectList GetCostObjectList()
        {
            // Rebuilds both maps. Order numbers start at 1 and follow the project's cost object
            // order, and the row-driven setters depend on them.
            myCOs = new SortedDictionary<System.Guid, TruePlanningApi_14_2.CostObject>();
            myCOsOrderMap = new SortedDictionary<int, Guid>();

            TPCostObjectList newCos = new TPCostObjectList();

            // Build the list of the cost object list items
            int currOrder = 1;
            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            foreach (TruePlanningApi_14_2.CostObject co in myProj.CostObjects)
            {
                // Used to retrieve the proper cost objects when writing out an TPElementList
                myCOs.Add(new Guid(co.Id), co);

                TPCostObjectListElement coElem = new TPCostObjectListElement();
                coElem.COCustName = co.Name;
                coElem.CODefName = co.Definition.Name;
                coElem.COIntName = co.Definition.InternalName;
                coElem.Id = new Guid(co.Id);
                coElem.Indent = co.Level;
                coElem.Order = currOrder;
                coElem.WorksheetName = co.WorksheetSet.Name;

                foreach (TruePlanningApi_14_2.Activity act in co.Activities)
                {
                    TPActivity tpActivity = new TPActivity();
                    tpActivity.Name = act.Name;
                    tpActivity.DefinitionName = act.Definition.Name;
                    tpActivity.InternalName = act.Definition.InternalName;
                    tpActivity.StartDate = act.StartDate;
                    tpActivity.EndDate = act.EndDate;
                    coElem.AddActivity(tpActivity);
                }


                
                SortedDictionary<string, string> tempDictionary = new SortedDictionary<string, string>();
                foreach (TruePlanningApi_14_2.Metric metric in co.Metrics)
                {
                    // Metric definition names are used as keys, so two metrics with the same name
                    // make Add throw.
                    tempDictionary.Add(metric.Definition.Name, TPUtility.GetString(metric.Value));
                }

                coElem.SetMetricData(tempDictionary);

                myCOsOrderMap.Add(currOrder, coElem.Id);
                newCos.coList.Add(coElem);
                currOrder++;
            }

            return newCos;
        }
        /// <summary>
        /// Gets the TargetProject's Cost Object List
        /// </summary>
        // Cannot call GetCostObject on a single instance of TPCostObject because the values of the outputs, inputs, cost etc.
        // still need to be summed per instance somewhere
        // Need the Cost Object Definitions to get this
        public TPCostObjectList GetCostObjectListFast()
        {
            // Fills the same two maps as GetCostObjectList but skips activities and metrics.
            myCOs = new SortedDictionary<System.Guid, TruePlanningApi_14_2.CostObject>();
            myCOsOrderMap = new SortedDictionary<int, Guid>();

            TPCostObjectList newCos = new TPCostObjectList();

            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            // Build the list of the cost object list items
            int currOrder = 1;
            foreach (TruePlanningApi_14_2.CostObject co in myProj.CostObjects)
            {
                // Used to retrieve the proper cost objects when writing out an TPElementList
                myCOs.Add(new Guid(co.Id), co);

                TPCostObjectListElement coElem = new TPCostObjectListElement();
                coElem.COCustName = co.Name;
                coElem.CODefName = co.Definition.Name;
                coElem.COIntName = co.Definition.InternalName;
                coElem.Id = new Guid(co.Id);
                coElem.Indent = co.Level;
                coElem.Order = currOrder;
                coElem.WorksheetName = co.WorksheetSet.Name;
                            
                myCOsOrderMap.Add(currOrder, coElem.Id);
                newCos.coList.Add(coElem);
                currOrder++;
            }

            return newCos;
        }

        /// <summary>
        /// Gets the TargetProject's Cost Object List and Activity List
        /// </summary>
        // Cannot call GetCostObject on a single instance of TPCostObject because the values of the outputs, inputs, cost etc.
        // still need to be summed per instance somewhere
        // Need the Cost Object Definitions to get this
        public TPCostObjectList GetCostObjectAndActivitiesFast()
        {
            myCOs = new SortedDictionary<System.Guid, TruePlanningApi_14_2.CostObject>();
            myCOsOrderMap = new SortedDictionary<int, Guid>();

            TPCostObjectList newCos = new TPCostObjectList();

            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            // Build the list of the cost object list items
            int currOrder = 1;
            foreach (TruePlanningApi_14_2.CostObject co in myProj.CostObjects)
            {
                // Used to retrieve the proper cost objects when writing out an TPElementList
                myCOs.Add(new Guid(co.Id), co);

                TPCostObjectListElement coElem = new TPCostObjectListElement();
                coElem.COCustName = co.Name;
                coElem.CODefName = co.Definition.Name;
                coElem.COIntName = co.Definition.InternalName;
                coElem.Id = new Guid(co.Id);
                coElem.Indent = co.Level;
                coElem.Order = currOrder;
                coElem.WorksheetName = co.WorksheetSet.Name;

      

                foreach (TruePlanningApi_14_2.Activity act in co.Activities)
                {
                    TPActivity tpActivity = new TPActivity();
                    tpActivity.Name = act.Name;
                    tpActivity.DefinitionName = act.Definition.Name;
                    tpActivity.InternalName = act.Definition.InternalName;
                    tpActivity.StartDate = act.StartDate;
                    tpActivity.EndDate = act.EndDate;
                    coElem.AddActivity(tpActivity);
                }

                myCOsOrderMap.Add(currOrder, coElem.Id);
                newCos.coList.Add(coElem);
                currOrder++;
            }

            return newCos;
        }
        /// <summary>
        /// Fills a set of lists stored in row with the data from the tree nodes.
        /// This fills the main sheet in the catalog
        /// </summary>
        public void FillExcelRowFromTPData(TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList)
        {
            List<string> row = new List<string>();



            // this should be a fast lookup since we are doing an = operator with a guid key
            if (!myCOs.Keys.Contains(node.Id))
                throw new Exception("Cost Object Node ID not found in TruePlanning project");

            // using the guid we can find the name of the CO from the map list
            TruePlanningApi_14_2.CostObject co = myCOs[node.Id];

            // force the col limit to be > than this value even if there 
            // isn't a value at the max col through the loop below


            //2013-07-05 - added column 'J' and column 'K' for WorksheetSetName to the export
            row.Add(node.Order.ToString());
            // Five fixed cells come first: order, indent, definition, custom name and worksheet
            // set. Input column ids are 1-based sheet columns, so id 6 lands in the sixth cell.
            // The catalog must be numbered from 6 for the two to line up.
            row.Add(node.Indent.ToString());
            row.Add(node.CODefName);
            row.Add(node.COCustName);
            row.Add(co.WorksheetSet.Name);

            // Cache each value at a given column id
            SortedDictionary<int, string> colValMap = new SortedDictionary<int, string>();
            // Actual data dumping loop

            foreach (string keys in cList.GetInputsForCatalog(co.Definition.Name))
            {
                TruePlanningApi_14_2.Input input = co.Inputs.ItemByName(keys);
                
              
                    if (input.Definition.IsTemporal == false)
                    {
                        int colId = cList.GetColIdForInput(node.CODefName, input.Definition.Name);

                        if (colId > 0)
                        {
                            //2013.04.18 - Attempt to correct issues regarding dalenull types
                            try
                            {
                                // input.Value is dynamic, so the GetStr overload is chosen at run
                                // time from its actual type, and DBNull gives an empty string. A
                                // type with no overload, or a repeated column id, throws; the
                                // catch absorbs it and the cell stays empty.
                                colValMap.Add(colId, GetStr(input.Value));

                            }
                            catch (Exception e)
                            {
                                string errorMsg = e.Message + " " + input.Definition.Name;
                            }
                        }

                        // If the input has units fill it as well
                        if (input.UnitList.Count > 0)
                        {
                            // this will be the column id
                            // 2013.04.18: Sets this to 0 to prevent an exception
                            colId = 0;
                            string unitName = input.Name + ".";

                            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                            if (input.Definition.DataType == DataTypes.Currency)
                            {
                                unitName += "Economic Base Year";
                            }
                            else
                            {
                                unitName += input.Definition.DataType.ToString() + " Unit";
                            }

                            colId = cList.GetColIdForInput(node.CODefName, unitName);



                            if (colId > 0)
                            {
                                string value = String.Empty;

                                // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                                // input economic base year or unit is based on data type
                                if (input.Definition.DataType == DataTypes.Currency)
                                {
                                    // Economic base years before 1900 are treated as not set and
                                    // leave the cell empty.
                                    if (input.EconomicBaseYear.Year >= 1900)
                                    {
                                        value = input.EconomicBaseYear.ToShortDateString();
                                    }
                                    else
                                    {
                                        value = null;
                                    }
                                }
                                else
                                {
                                    value = GetStr(input.Unit);
                                }
                                colValMap.Add(colId, value);

                            }
                        }
                    } 
            }

            // Fill the row in the element order
            // add 6 for the other columns before inputs which were defined as literals
            int maxColumns = cList.GetCountAllInputs() + 6;
            // Writes exactly GetCountAllInputs() cells after the fixed ones, for ids 6 to count +
            // 5. Three inputs fill ids 6, 7 and 8. Ids missing from colValMap give null cells.
            for (int currRowvalue = 6; currRowvalue < maxColumns; currRowvalue++)
            {
                if (colValMap.Keys.Contains(currRowvalue))
                    row.Add(colValMap[currRowvalue]);
                else
                    row.Add(null);
            }

            data.Add(row);
            // Children follow their parent, so rows come out depth first in tree order.
            foreach (TPCostObjectBase child in node.GetChildren())
            {
                FillExcelRowFromTPData(child, ref data, cList);
            }
        }

        /// <summary>
        /// Gets a dictionary of cost object defintions with temporal inputs
        /// </summary>
        public SortedDictionary<string, List<string>> GetCODefWithTemporalInputs()
        {
            if (myProj == null)
                throw new Exception("GetCODefWithTemproalInputs called when project not open");

            if (mySes == null)
                throw new Exception("GetCODefWithTemporalInputs called when session not avaliable");

            // Key = CO Definition name
            // Value = List<string> Input names
            SortedDictionary<string, List<string>> cOdInputs = new SortedDictionary<string, List<string>>();
            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            foreach (CostObjectDefinition def in mySes.CostObjectDefinitions)
            {
                foreach (InputDefinition input in def.InputDefinitions)
                {
                    if (input.IsTemporal)
                    {
                        if (cOdInputs.Keys.Contains(def.Name))
                        {
                            cOdInputs[def.Name].Add(input.Name);
                        }
                        else
                        {
                            cOdInputs.Add(def.Name, new List<string>());
                            cOdInputs[def.Name].Add(input.Name);
                        }
                    }
                }
            }

            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            // account for system folder's temporals
            TruePlanningApi_14_2.CostObject sysFol = myProj.CostObjects[0];
            // Keys are definition names and values are temporal input names. The system folder's
            // own temporal inputs are added from the project's first cost object. If its
            // definition was already listed from the session, its names can appear twice.
            foreach (Input input in sysFol.Inputs)
            {

                if (input.Definition.IsTemporal )
                {
                    string defName = sysFol.Definition.Name;
                    if (cOdInputs.Keys.Contains(defName))
                    {
                        cOdInputs[defName].Add(input.Name);
                    }
                    else
                    {
                        cOdInputs.Add(defName, new List<string>());
                        cOdInputs[defName].Add(input.Name);
                    }
                }
            }

            return cOdInputs;

        }
       
        public void FillExcelRowFromTPTemporalData(TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList,
                                                    string inputName, SortedDictionary<string, List<string>> inputSD)
        {
            List<string> row = new List<string>();

            // this should be a fast lookup since we are doing an = operator with a guid key
            if (!myCOs.Keys.Contains(node.Id))
                throw new Exception("CostObject Id not found in CostObject list");

            // using the guid we can find the name of the CO from the map list
            TruePlanningApi_14_2.CostObject co = myCOs[node.Id];

            // force the col limit to be > than this value even if there 
            // isn't a value at the max col through the loop below


            row.Add(node.Order.ToString());
            // There are four fixed cells here, with no worksheet set. Cell 5 is the economic base
            // year and cells 6 onward are the spread values, the layout ProcessSpreadInput reads
            // back.
            row.Add(node.Indent.ToString());
            row.Add(node.CODefName);
            row.Add(node.COCustName);



            // check if the temporal is defined on this CO

            if (inputSD.Keys.Contains(node.CODefName) && inputSD[node.CODefName].Contains(inputName))
            {
                TruePlanningApi_14_2.Input input = co.Inputs.ItemByName(inputName);

                // if input type is currency then export the economic base year as well
                // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                if (input.Definition.DataType == DataTypes.Currency)
                {
                    DateTime dt = input.EconomicBaseYear;
                    if (dt.Year >= 1900)
                    {
                        row.Add(input.EconomicBaseYear.ToShortDateString());
                    }
                    else
                    {
                        // econ use values are defaulted
                        row.Add(null);
                    }
                }
                else
                {
                    // export an empty cell if the temporal inputs are not of currency
                    row.Add(null);
                }

                // export the values for the temporal
                // need to handle custom vs cumulative differently
                if (String.Compare(input.SpreadDistribution, "Custom", true) == 0)
                {
                    // Both branches write one cell per element of input.Value.
                    string val = string.Empty;
                    // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                    foreach (dynamic v in input.Value)
                    {
                        val = GetStr(v);
                        row.Add(val);
                    }
                }
                else
                {
                    string val = string.Empty;
                    // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                    foreach (dynamic v in input.Value)
                    {
                        val = GetStr(v);
                        row.Add(val);
                    }
                }
            }

            data.Add(row);
            foreach (TPCostObjectBase child in node.GetChildren())
            {
                FillExcelRowFromTPTemporalData(child, ref data, cList, inputName, inputSD);
            }
        }

        /// <summary>
        /// Gets the CO and activity names (ActDef names) in a sorted dictioary
        /// </summary>
        public SortedDictionary<string, List<string>> GetActivityDefNamesByCODef(List<string> coTypesUsed)
        {
            if (mySes == null)
                throw new Exception("GetActivityDefNamesByCODef called without session");

            SortedDictionary<string, List<string>> retVal = new SortedDictionary<string, List<string>>();
            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            foreach (CostObjectDefinition cod in mySes.CostObjectDefinitions)
            {
                // skip anything not used in the project
                if (!(coTypesUsed.Contains(cod.Name)))
                    continue;

                List<string> actNames = new List<string>();

                foreach (ActivityDefinition act in cod.ActivityDefinitions)
                {
                    actNames.Add(act.Name);
                }
                
                // 2013-07-05 - found crashes due to duplicate dictionary entries, adding checks below
                if (!retVal.Keys.Contains(cod.Name))
                    retVal.Add(cod.Name, actNames);
            }

            return retVal;
        }

        /// <summary>
        /// Dumps the worksheet by resource level of detail
        /// </summary>
        public List<List<string>> GetWorkSheetDataDump()
        {
            if (myProj == null)
                throw new Exception("GetWorksheetDataDump called when Project not open");

            List<List<string>> retList = new List<List<string>>();
            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            foreach (TruePlanningApi_14_2.WorksheetSet ws in myProj.WorksheetSets)
            {
                string wsName = ws.Name;
                foreach (TruePlanningApi_14_2.WorksheetCostObject costObj in ws.WorksheetCostObjects)
                {
                    foreach (TruePlanningApi_14_2.WorksheetActivity wksActivity in costObj.WorksheetActivities)
                    {//  511 Environmental	Operating Improvements	Maintenance	10	10	YES	Electrical	1.5	Actual	Hours Per Year	120
                        // Each activity first gets a row whose resource name is "Activity
                        // Multiplier" and which carries the activity's multiplier.
                        // AddWorksheetsToProject recognises that name when the sheet is read back.
                        List<string> resource = new List<string>();
                        resource.Add(wsName);
                        resource.Add(costObj.Name);
                        resource.Add(wksActivity.Name);
                        resource.Add("Activity Multiplier");
                        resource.Add(wksActivity.Multiplier.ToString());


                        bool firstPass = false;
                        foreach (TruePlanningApi_14_2.WorksheetResource wr in wksActivity.WorksheetResources)
                        {
                            try
                            {
                                // The activity row is added only on the first resource. An
                                // activity with no resources therefore gets no row at all. The row
                                // has the same 21 columns as a resource row, with most cells empty
                                // and the escalation taken from the first resource.
                                if (firstPass == false)
                                {
                                    resource.Add(string.Empty); // UnitCost
                                    resource.Add(string.Empty); // UnitCostUnit
                                    resource.Add(string.Empty); // Overhead
                                    resource.Add(string.Empty); // Overtime
                                    resource.Add(string.Empty); // CostOfMoney
                                    resource.Add(string.Empty); // FeeProfit
                                    resource.Add(string.Empty); // GandA

                                    resource.Add(wr.Escalation.Name); // EscName

                                    resource.Add(string.Empty); // EconBaseYr
                                    resource.Add(string.Empty); // MaterialBurden
                                    resource.Add(string.Empty); // Availability
                                    resource.Add(string.Empty); // AvailabilityUnit
                                    resource.Add(string.Empty); // TimeWorked
                                    resource.Add(string.Empty); // TimeWorkedUnit
                                    resource.Add(string.Empty); // Distribution

                                    // 2014-06-30: added country based off worksheet's country
                                    string firstPassCountryName = ws.Country.Name;
                                    resource.Add(firstPassCountryName);

                                    retList.Add(resource);
                                    firstPass = true;
                                }

                                // Column order: set, cost object, activity, resource, multiplier,
                                // unit cost, unit cost unit, overhead, overtime, cost of money,
                                // fee or profit, general and administrative, escalation, economic
                                // base year, material burden, availability, availability unit,
                                // time worked, time worked unit, distribution, country.
                                List<string> resourceFilled = new List<string>();
                                resourceFilled.Add(wsName);
                                resourceFilled.Add(costObj.Name);
                                resourceFilled.Add(wksActivity.Name);
                                resourceFilled.Add(wr.Name);
                                resourceFilled.Add(wr.Multiplier.ToString()); // Res Multiplier


                                // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                                if (wr.ResourceType == ResourceTypes.Labor)
                                {
                                    resourceFilled.Add(wr.UnitCost.ToString()); // UnitCost
                                    resourceFilled.Add(UnitCostUnitString(wr.UnitCostUnit)); // UnitCostUnit
                                    resourceFilled.Add(wr.Overhead.ToString()); // Overhead
                                    resourceFilled.Add(wr.Overtime.ToString()); // Overtime
                                }
                                else
                                {
                                    resourceFilled.Add(null); // UnitCost
                                    resourceFilled.Add(null); // UnitCostUnit
                                    resourceFilled.Add(null); // Overhead
                                    resourceFilled.Add(null); // Overtime

                                }
                                resourceFilled.Add(wr.CostOfMoney.ToString());
                                resourceFilled.Add(wr.FeeOrProfit.ToString());
                                resourceFilled.Add(wr.GeneralAndAdministrative.ToString());
                                resourceFilled.Add(wr.Escalation.Name);

                                // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                                if (wr.ResourceType == ResourceTypes.Labor)
                                {
                                    resourceFilled.Add(wr.EconomicBaseYear.ToShortDateString()); // Econ. Base Year
                                }
                                else
                                {
                                    resourceFilled.Add(null);
                                }
                                if (wr.ResourceType == ResourceTypes.Material)
                                {
                                    resourceFilled.Add(wr.MaterialBurden.ToString()); // Material burden
                                }
                                else
                                {
                                    resourceFilled.Add(null);
                                }
                                 // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                                if (wr.ResourceType == ResourceTypes.Labor)
                                {
                                    resourceFilled.Add(wr.Availability.ToString()); // Availability
                                    resourceFilled.Add(wr.AvailabilityUnit);
                                    resourceFilled.Add(wr.TimeWorked.ToString()); // Time worked
                                    string timeWorkedUnitTxt = "Hours Per Year"; // timework unit
                                    // Any time-worked unit other than hours per week is written as
                                    // "Hours Per Year". This is the text AddWorksheetsToProject
                                    // compares against when reading back.
                                    if (wr.TimeWorkedUnit == TimeWorkedUnits.HoursPerWeek)
                                    {
                                        timeWorkedUnitTxt = "Hours Per Week";
                                    }
                                    resourceFilled.Add(timeWorkedUnitTxt);
                                }
                                else
                                {
                                    resourceFilled.Add(null); // Availability
                                    resourceFilled.Add(null);
                                    resourceFilled.Add(null); // Time worked
                                    resourceFilled.Add(null); // timework unit
                                }
                               
                                resourceFilled.Add(wr.Distribution.ToString()); // Distribution

                                // 2014-06-30: added country based off wsCountryName so that the logic would be
                                // the same in CreateProject, CreateWorksheets, and FillMetaworkSheetInfo
                                string wsCountryName = ws.Country.Name;
                                resourceFilled.Add(wsCountryName);

                                retList.Add(resourceFilled);
                            }
                            catch(Exception e)
                            {
                                string resName = wr.Name + " : " + e.Message;
                                throw;
                            }
                        }
                    }
                }
            }

            return retList;
        }

        /// <summary>
        /// Fills a set of lists stored in row with the notes of the tree nodes and their inputs.
        /// </summary>
        public void FillExcelRowFromTPDataForNotes(TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList)
        {
            List<string> row = new List<string>();

            // this should be a fast lookup since we are doing an = operator with a guid key
            if (!myCOs.Keys.Contains(node.Id))
                throw new Exception("Cost Object Node ID not found in TruePlanning project");

            // using the guid we can find the name of the CO from the map list
            TruePlanningApi_14_2.CostObject co = myCOs[node.Id];

            row.Add(node.Order.ToString());
            row.Add(node.Indent.ToString());
            row.Add(node.CODefName);
            row.Add(node.COCustName);
            row.Add(co.WorksheetSet.Name);
            // There are six fixed cells here, including the cost object note. Column id 6
            // therefore lands in the seventh cell, one to the right of where it sits on the value
            // sheet.
            row.Add(co.Note);

            // Cache each value at a given column id
            SortedDictionary<int, string> colValMap = new SortedDictionary<int, string>();

            foreach (string keys in cList.GetInputsForCatalog(co.Definition.Name))
            {
                TruePlanningApi_14_2.Input input = co.Inputs.ItemByName(keys);

                int colId = cList.GetColIdForInput(node.CODefName, input.Definition.Name);

                if (colId > 0)
                {
                    try
                    {
                        colValMap.Add(colId, GetStr(input.Note));
                    }
                    catch (Exception e)
                    {
                        string errorMsg = e.Message + " " + input.Definition.Name;
                    }
                }
            }

            // Fill the row in the element order
            // add 6 for the other columns before inputs which were defined as literals
            int maxColumns = cList.GetCountAllInputs() + 6;
            for (int currRowvalue = 6; currRowvalue < maxColumns; currRowvalue++)
            {
                if (colValMap.Keys.Contains(currRowvalue))
                    row.Add(colValMap[currRowvalue]);
                else
                    row.Add(null);
            }

            data.Add(row);
            foreach (TPCostObjectBase child in node.GetChildren())
            {
                FillExcelRowFromTPDataForNotes(child, ref data, cList);
            }
        }

        /// <summary>
        /// Fills one row per tree node with its note, followed by one row per input that has a note.
        /// </summary>
        public void FillExcelRowFromTPDataForNotesTransposed(TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList)
        {
            List<string> row = new List<string>();

            // this should be a fast lookup since we are doing an = operator with a guid key
            if (!myCOs.Keys.Contains(node.Id))
                throw new Exception("Cost Object Node ID not found in TruePlanning project");

            // using the guid we can find the name of the CO from the map list
            TruePlanningApi_14_2.CostObject co = myCOs[node.Id];

            row.Add(node.Order.ToString());
            row.Add(node.Indent.ToString());
            row.Add(node.CODefName);
            row.Add(node.COCustName);
            row.Add(co.WorksheetSet.Name);
            // Cell 6 is left empty so the note sits in cell 7 on both row kinds. Input rows leave
            // the first five cells empty and put the input name in cell 6.
            row.Add("");
            row.Add(co.Note);
            data.Add(row);

            foreach (string keys in cList.GetInputsForCatalog(co.Definition.Name))
            {
                List<string> noteRow = new List<string>();
                TruePlanningApi_14_2.Input input = co.Inputs.ItemByName(keys);

                // only inputs with a note get a row
                if (!string.IsNullOrEmpty(input.Note))
                {
                    noteRow.Add(string.Empty);
                    noteRow.Add(string.Empty);
                    noteRow.Add(string.Empty);
                    noteRow.Add(string.Empty);
                    noteRow.Add(string.Empty);
                    noteRow.Add(input.Definition.Name);
                    noteRow.Add(input.Note);
                    data.Add(noteRow);
                }
            }

            foreach (TPCostObjectBase child in node.GetChildren())
            {
                FillExcelRowFromTPDataForNotesTransposed(child, ref data, cList);
            }
        }

        /// <summary>
        /// The object[,] via a variant can be dumped directly to a excel range per an MS article. (Brought from TPAssist)
        /// </summary>
        public object[,] GetWorksheetDataDumpFast()
        {
            return null;
        }

        public object[,] GetActResData(string fileName)
        {
            return null;
        }

        public object[,] GetAttributeData()
        {
            return null;
        }

        public object[,] GetEscalationDataFast()
        {
            return null;

        }

        public object[,] GetNoteDataFast()
        {
            return null;
        }

        public void GetInputNoteDescriptionData(string fileName, ref List<TPBOEAct> actList, GenStatus inGS)
        {
            return;
        }

        /// <summary>
        /// Create project in TP from TPProject
        /// </summary>
        /// <param name="newProj"></param>
        public void CreateProject(ref TPProject newProj)
        {
            // Closes any open project and session, then logs in on a new application object the
            // same way GetTPSession does.
            CloseProject();
            CloseSessionAndApp();

             myApp = new TruePlanningApi_14_2.Application();
            disposed = false;

            // 2013-07-09 - added the use of connection instead of magic string which may vary by summary level, ID, and subcontractor number
            mySes = myApp.Login(myApp.Connections.Default);

            // Get the country
            TruePlanningApi_14_2.Country country = null;
            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            foreach (TruePlanningApi_14_2.Country cty in mySes.Countries)
            {
                if (cty.Name == newProj.Country)
                {
                    country = cty;
                    break;
                }
            }
            if (country == null)
            {
                throw new Exception("Country: " + newProj.Country + " not found");
            }

            // 2013-07-05 heavy changes to handle changes to CreateProject-related functions here
            // Get the escalation
            TruePlanningApi_14_2.GlobalEscalation globalEsc = null;
            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            foreach (TruePlanningApi_14_2.GlobalEscalation esc in mySes.GlobalEscalations)
            {
                if (esc.Name == newProj.Escalation)
                {
                    globalEsc = esc;
                    break;
                }
            }
            // If no global escalation has the requested name, globalEsc is still null when the
            // project is created.
            myProj = mySes.Projects.New(newProj.Name, country, globalEsc);

            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            newProj.Name = myProj.Name;

            // newProj is passed by ref, and its Name has just been replaced with the name the new
            // project actually has.
            myProj.StartDate = newProj.StartDate;
            myProj.EndDate = newProj.EndDate;
            myProj.IsApplyEscalation = newProj.IsApplyEscalation;
            myProj.ExchangeRateYear = newProj.EconBaseYear;

            int intOut = 0;
            // A fiscal year that does not parse as an integer leaves the project's value
            // unchanged.
            if(int.TryParse(newProj.FiscalYear, out intOut))
                myProj.FiscalYear = intOut;

            myProj.OutputYear = newProj.OutputYear;


        }
        /// <summary>
        /// Fills a list of 4 sorted dictionaries from the TruePlanning resource.
        /// 
        /// The four sorted dictionaries contain these data:
        /// 
        /// A sorted dictionary of listPeriods for TPResource
        /// A sorted dictionary of the labappPeriods for TPResource.
        /// If the TPResource is not labor, then this member has a count of 0.
        /// A sorted dictionary of fiscalPeriods for TPResource.
        /// A sorted dictionary of the laboratePeriods for TPResource.
        /// If the TPResource is not labor, then this member is the last member in the list with a count of 0.
        /// </summary>
        public List<SortedDictionary<int, double>> FillTPResourcePeriods(TPResource tpRes, DateTime startDate, int fiscalMonth)
        {
            // now go fetch an resource and the value arry
            // a small input investment is needed
            SortedDictionary<int, double> listPeriods = new SortedDictionary<int, double>();
            SortedDictionary<int, double> fiscalPeriods = new SortedDictionary<int, double>();
            SortedDictionary<int, double> laborappPeriods = new SortedDictionary<int, double>();
            SortedDictionary<int, double> laboratePeriods = new SortedDictionary<int, double>();

            // call this 'myInput' to stay consistent with comments and conventions in CreateCancellationProjectFromMAR2Project
            CostObjects myInput = myProj.CostObjects;
            // now that we have a guid, get the resource object

            TruePlanningApi_14_2.Resource res = myInput.ItemById(tpRes.COId.ToString()).
                    Activities.ItemById(tpRes.ActId.ToString()).
                        Resources.ItemById(tpRes.ResId.ToString());

            listPeriods = new SortedDictionary<int, double>();
            // since we used the datetime to come up with the tpres period we can
            // use it to determine how to load this resource into its long term storage format
            int outerLimit = startDate.Month - 1; // - 1 because we start with a 0 value.
            int outerYear = startDate.Year;
            double yearSum = 0.0;

            foreach (dynamic costNum in res.EstimatedCostVector)
            {
                outerLimit = outerLimit + 1;
                if (outerLimit > 12)
                {
                    outerLimit = 1;

                    listPeriods.Add(outerYear, yearSum);
                    outerYear = outerYear + 1;
                    yearSum = 0.0;
                }
                yearSum += Convert.ToDouble(costNum);
            }
            // Stores the last, possibly partial, year. With an empty vector this still adds
            // startDate.Year with 0.0.
            listPeriods.Add(outerYear, yearSum);
            yearSum = 0.0;

            fiscalPeriods = new SortedDictionary<int, double>();
            // now do swapped periods
            DateTime currDate = startDate;
            // Walks the same vector again for fiscal-year totals. currDate moves one month per
            // element, and the sum is flushed whenever that month's fiscal year passes the one
            // being summed. With fiscalMonth 10 and a start in month 8 of year Y, months 8 and 9
            // go to Y and months 10 and 11 go to Y + 1.
            int fiscalYear = GetFiscalYear(currDate, fiscalMonth);
            foreach (dynamic costNum in res.EstimatedCostVector)
            {
                outerYear = GetFiscalYear(currDate, fiscalMonth);

                // see if we're in a fiscal year window
                if (outerYear > fiscalYear)
                {
                    fiscalPeriods.Add(fiscalYear, yearSum);
                    outerLimit = 1;
                    fiscalYear = outerYear;
                    yearSum = 0.0;
                }
                yearSum += Convert.ToDouble(costNum);
                currDate = currDate.AddMonths(1);
            }
            // After the loop outerYear holds the fiscal year of the last month, so the final
            // partial fiscal year is stored under it.
            fiscalPeriods.Add(outerYear, yearSum);
            yearSum = 0.0;

            // build the 2 dictionaries for the labor hours
            laborappPeriods = new SortedDictionary<int, double>();
            laboratePeriods = new SortedDictionary<int, double>();
            // Only labor resources get labor-hour totals. For every other type both labor
            // dictionaries are returned empty.
            if (res.Definition.ResourceType == TruePlanningApi_14_2.ResourceTypes.Labor)
            {
                // regular and swapped fiscal year for labor hours
                outerLimit = startDate.Month - 1; // - 1 because we start with a 0 value.
                outerYear = startDate.Year;
                yearSum = 0.0;
                foreach (dynamic laborNum in res.LaborRequirementVector)
                {
                    outerLimit = outerLimit + 1;
                    if (outerLimit > 12)
                    {
                        outerLimit = 1;
                        laborappPeriods.Add(outerYear, yearSum);
                        outerYear = outerYear + 1;
                        yearSum = 0.0;
                    }
                    yearSum += Convert.ToDouble(laborNum);
                }
                laborappPeriods.Add(outerYear, yearSum);
                yearSum = 0.0;

                laboratePeriods = new SortedDictionary<int, double>();
                // now do swapped periods
                currDate = startDate;
                fiscalYear = GetFiscalYear(currDate, fiscalMonth);
                foreach (dynamic laborNum in res.LaborRequirementVector)
                {
                    outerYear = GetFiscalYear(currDate, fiscalMonth);

                    // see if we're in a fiscal year window
                    if (outerYear > fiscalYear)
                    {
                        laboratePeriods.Add(fiscalYear, yearSum);
                        outerLimit = 1;
                        fiscalYear = outerYear;
                        yearSum = 0.0;
                    }
                    yearSum += Convert.ToDouble(laborNum);
                    currDate = currDate.AddMonths(1);
                }
                laboratePeriods.Add(outerYear, yearSum);
            }

            // The list order is calendar cost, calendar labor, fiscal cost, fiscal labor. This
            // differs from the order the dictionaries were built in. The caller gets the four
            // totals by position only, so this order is part of the method's contract.
            List<SortedDictionary<int, double>> returnMe = new List<SortedDictionary<int, double>>();
            returnMe.Add(listPeriods);
            returnMe.Add(laborappPeriods);
            returnMe.Add(fiscalPeriods);
            returnMe.Add(laboratePeriods);

            return returnMe;
        }

        /// <summary>
        /// Gets a list of inputs for all countries and all cost object types.
        /// </summary>
        /// <returns></returns>
        public List<TPCatalog> FillAllInputsList()
        {
            List<TPCatalog> retVal = new List<TPCatalog>();
            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            foreach (CostObjectDefinition co in mySes.CostObjectDefinitions)
            {
                TPCatalog catalog = new TPCatalog();
                catalog.Name = co.Name;
                catalog.InternalName = co.InternalName;
                foreach (InputDefinition input in co.InputDefinitions)
                {
                    TPInputDef def = new TPInputDef();
                    def.Name = input.Name;
                    def.InternalName = input.InternalName;
                    def.isSpread = input.IsTemporal;
                    // SpreadType is set only for temporal inputs, and non-temporal ones keep the
                    // TPInputDef default. Any spread type other than the three named maps to
                    // Undefined.
                    if (def.isSpread)
                    {
                        // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                        if (input.SpreadType == SpreadTypes.Cumulative)
                            def.SpreadType = TPInputDef.TPInputDefSpreadType.Cumulative;
                        else if (input.SpreadType == SpreadTypes.Rate)
                            def.SpreadType = TPInputDef.TPInputDefSpreadType.Rate;
                        else if (input.SpreadType == SpreadTypes.Total)
                            def.SpreadType = TPInputDef.TPInputDefSpreadType.Total;
                        else
                            def.SpreadType = TPInputDef.TPInputDefSpreadType.Undefined;
                    }

                    def.Id = new Guid(input.Id);
                    catalog.inputs.Add(def);
                }
                // Global definitions go into the same catalog as the input definitions, in the
                // same shape.
                foreach (GlobalDefinition input in co.GlobalDefinitions)
                {
                    TPInputDef def = new TPInputDef();
                    def.Name = input.Name;
                    def.InternalName = input.InternalName;
                    def.isSpread = input.IsTemporal;
                    if (def.isSpread)
                    {
                        // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                        if (input.SpreadType == SpreadTypes.Cumulative)
                            def.SpreadType = TPInputDef.TPInputDefSpreadType.Cumulative;
                        else if (input.SpreadType == SpreadTypes.Rate)
                            def.SpreadType = TPInputDef.TPInputDefSpreadType.Rate;
                        else if (input.SpreadType == SpreadTypes.Total)
                            def.SpreadType = TPInputDef.TPInputDefSpreadType.Total;
                        else
                            def.SpreadType = TPInputDef.TPInputDefSpreadType.Undefined;
                    }

                    def.Id = new Guid(input.Id);
                    catalog.inputs.Add(def);
                }
                retVal.Add(catalog);
            }
            return retVal;
        }

          
        /// <summary>
        /// Gets the inputs in the TP project for the list of countries and cost object types.
        /// 
        /// When creating the catalog metadata  sheets
        /// </summary>
        public List<TPCatalog> FillAllInputsList(List<string> UsedCONames)
        {
            List<TPCatalog> retVal = new List<TPCatalog>();
            // UsedCONames - string names of all cost object definitions used in the current TP Model

            foreach (string strCODef in UsedCONames)
            {
                // Every name in UsedCONames is looked up in the session's definitions.
                CostObjectDefinition co = mySes.CostObjectDefinitions.ItemByName(strCODef);
                TPCatalog catalog = new TPCatalog();
                catalog.Name = co.Name;
                catalog.InternalName = co.InternalName;
                foreach (InputDefinition input in co.InputDefinitions)
                {

                    TPInputDef def = new TPInputDef();
                    def.Name = input.Name;
                    def.InternalName = input.InternalName;
                    def.isSpread = input.IsTemporal;
                    if (def.isSpread)
                    {
                        // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                        if (input.SpreadType == SpreadTypes.Cumulative)
                            def.SpreadType = TPInputDef.TPInputDefSpreadType.Cumulative;
                        else if (input.SpreadType == SpreadTypes.Rate)
                            def.SpreadType = TPInputDef.TPInputDefSpreadType.Rate;
                        else if (input.SpreadType == SpreadTypes.Total)
                            def.SpreadType = TPInputDef.TPInputDefSpreadType.Total;
                        else
                            def.SpreadType = TPInputDef.TPInputDefSpreadType.Undefined;
                    }

                    def.Id = new Guid(input.Id);
                    catalog.inputs.Add(def);

                }
                foreach (GlobalDefinition input in co.GlobalDefinitions)
                {
                    TPInputDef def = new TPInputDef();
                    def.Name = input.Name;
                    def.InternalName = input.InternalName;
                    def.isSpread = input.IsTemporal;
                    if (def.isSpread)
                    {
                        // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                        if (input.SpreadType == SpreadTypes.Cumulative)
                            def.SpreadType = TPInputDef.TPInputDefSpreadType.Cumulative;
                        else if (input.SpreadType == SpreadTypes.Rate)
                            def.SpreadType = TPInputDef.TPInputDefSpreadType.Rate;
                        else if (input.SpreadType == SpreadTypes.Total)
                            def.SpreadType = TPInputDef.TPInputDefSpreadType.Total;
                        else
                            def.SpreadType = TPInputDef.TPInputDefSpreadType.Undefined;
                    }

                    def.Id = new Guid(input.Id);
                    catalog.inputs.Add(def);
                }
                retVal.Add(catalog);
            }

            return retVal;
        }

        /// <summary>
        /// Gets the system folder inputs for the current PBS we are writing to.
        /// </summary>
        /// <returns></returns>
        public TPCatalog GetSystemFolderInputsForCurrentPBS()
        {
            // The definition is found by internal name "System Folder", but the inputs come from
            // the project's first cost object. That object is taken to be the system folder, as in
            // GetCODefWithTemporalInputs and CreateSysFolderAndChildrenInTP.
            CostObjectDefinition co = mySes.CostObjectDefinitions.ItemByInternalName("System Folder");
            TPCatalog catalog = new TPCatalog();
            catalog.Name = co.Name;
            catalog.InternalName = co.InternalName;

            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            foreach (Input i in myProj.CostObjects[0].Inputs)
            {
                InputDefinition input = i.Definition;
                TPInputDef def = new TPInputDef();
                def.Name = input.Name;
                def.InternalName = input.InternalName;
                def.isSpread = input.IsTemporal;
                if (def.isSpread)
                {
                    // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                    if (input.SpreadType == SpreadTypes.Cumulative)
                        def.SpreadType = TPInputDef.TPInputDefSpreadType.Cumulative;
                    else if (input.SpreadType == SpreadTypes.Rate)
                        def.SpreadType = TPInputDef.TPInputDefSpreadType.Rate;
                    else if (input.SpreadType == SpreadTypes.Total)
                        def.SpreadType = TPInputDef.TPInputDefSpreadType.Total;
                    else
                        def.SpreadType = TPInputDef.TPInputDefSpreadType.Undefined;
                }

                def.Id = new Guid(input.Id);
                catalog.inputs.Add(def);
            }

            return catalog;

        }


        // Cdrl metadata support
        /// <summary>
        /// Creates escalation objects in TP
        /// </summary>
        /// <param name="escList"></param>
        public void AddEscalations(List<TPEscalation> escList)
        {
            if (myProj == null)
                throw new Exception("Add Escalations called when myProj is null");
            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            foreach (TPEscalation newEsc in escList)
            {
                bool found = false;
                // Escalations are matched by name. The economic year, the fiscal-year start and
                // every year present in YearData are overwritten. Years absent from YearData keep
                // their values.
                foreach (TruePlanningApi_14_2.Escalation esc in myProj.Escalations)
                {
                    if (esc.Name == newEsc.Name)
                    {
                        found = true;
                        esc.YearOfEconomics = newEsc.YearOfEcon;
                        esc.StartOfFiscalYear = newEsc.StartOfFY;
                        if (esc.Country.Name != newEsc.Country)
                        {
                            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                            TruePlanningApi_14_2.Country country = null;
                            // find it
                            foreach (TruePlanningApi_14_2.Country loc in mySes.Countries)
                            {
                                if (loc.Name == newEsc.Country)
                                {
                                    country = loc;
                                }
                            }
                            // An unknown country name leaves the escalation's country as it was.
                            if (country != null)
                            {
                                esc.Country = country;

                            }
                        }
                        foreach (KeyValuePair<int, double> kvp in newEsc.YearData)
                        {
                            esc[kvp.Key] = kvp.Value;
                        }
                        break;
                    }
                }
                if (!found)
                {
                    // add it
                    // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                    TruePlanningApi_14_2.Country country = mySes.Countries.ItemByName(newEsc.Country);
                    // An escalation not found by name is created, with its country looked up by
                    // name.
                    TruePlanningApi_14_2.Escalation newOne = myProj.Escalations.New(newEsc.Name, country, newEsc.YearOfEcon, newEsc.StartOfFY);
                    foreach (KeyValuePair<int, double> kvp in newEsc.YearData)
                    {
                        newOne[kvp.Key] = kvp.Value;
                    }

                }
            }

        }

        /// <summary>
        /// Creates the PBS's sys folder/CO's in TP. 
        /// 
        /// Has to be created from the top down because TP doesn't allow creating in the middle
        /// of a PBS structure
        /// </summary>
        /// <param name="sysFolder"></param>
        public void CreateSysFolderAndChildrenInTP(ref TPCostObjectBase sysFolder)
        {
            if (myProj == null)
                throw new Exception("CreateCOsInTP called when project not open");


            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            myCOs = new SortedDictionary<System.Guid, TruePlanningApi_14_2.CostObject>();


            TruePlanningApi_14_2.CostObject sysFol = myProj.CostObjects[0];
            myCOs.Add(new Guid(sysFol.Id), sysFol);
            sysFolder.Id = new Guid(sysFol.Id);
            // The system folder takes order 0, and coOrder is shared by reference through the
            // recursion. Descendants are therefore numbered in depth-first order: system folder 0,
            // child A 1, A's first child 2, A's sibling B 3.
            int coOrder = 0;
            myCOsOrderMap = new SortedDictionary<int, Guid>();
            myCOsOrderMap.Add(coOrder, sysFolder.Id);
            if (sysFolder.isParent)
            {
                TPCostObjectNode parent = sysFolder as TPCostObjectNode;
                if (parent != null)
                {
                    for (int i = 0; i < parent.GetChildren().Count(); i++)
                    {
                        TPCostObjectBase co = parent.GetChildren()[i];
                        CreateCostObjectsInTP(sysFolder, ref co, ref coOrder);
                    }
                }
            }
        }

        /// <summary>
        /// Recursive calls for creating COs.
        /// </summary>
        /// <returns></returns>
        // Even though parentCO can be 'looked up' by the co.Parent, it's already passed down to avoid another
        //  traversal up the tree (how it's fetched now for brand new COs)
        private void CreateCostObjectsInTP(TPCostObjectBase parentCO, ref TPCostObjectBase co, ref int coOrder)
        {
            if (myProj == null)
                throw new Exception("CreateCostObjectsInTP called when project not open");


            // Creation runs top down, so the parent is always in myCOs before any of its children
            // are created. A child reached before its parent throws here.
            if (!myCOs.Keys.Contains(parentCO.Id))
                throw new Exception("CreateCostObjectsInTP called with a parent CO not in the list of COs already created");

            // Used when creating the CO
            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            TruePlanningApi_14_2.CostObject parent = myCOs[parentCO.Id];

            TruePlanningApi_14_2.CostObjectDefinition coDef = GetCODef(co.CODefName);

            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            // Create the CO
            TruePlanningApi_14_2.CostObject newCO = parent.New(coDef, co.COCustName, TruePlanningApi_14_2.InsertAs.Child);

            // Add to the CO and ID dicitonary
            co.Id = new Guid(newCO.Id);
            // The id the project assigned replaces the node's id. This lets the caller's node tree
            // find the new object in myCOs afterwards.
            myCOs.Add(co.Id, newCO);

            // Add to the CO Order dictionary
            coOrder++;
            myCOsOrderMap.Add(coOrder, co.Id);


            // Call next recursion
            if (co.isParent)
            {
                TPCostObjectNode parent1 = co as TPCostObjectNode;
                if (parent1 != null)
                {
                    for (int i = 0; i < parent1.GetChildren().Count(); i++)
                    {
                        TPCostObjectBase child = parent1.GetChildren()[i];
                        CreateCostObjectsInTP(co, ref child, ref coOrder);
                    }
                }
            }
        }


        /// <summary>
        /// Adds all the worksheet values from the xls doc into the TP project.
        /// </summary>
        /// <param name="values"></param>
        /// <param name="rowcnt"></param>
        /// <param name="colCnt"></param>
        /// <param name="headers"></param>
        public void AddWorksheetsToProject(object[,] values, int rowcnt, int colCnt, SortedDictionary<string, int>  headers)
        {
            //Get the CODef names in this project, we'll check against this to make sure the Worksheet Data they have to compare to is valid before proceeding
            List<string> existingCODefs = new List<string>();
            // myCOs must already be filled. It is read here before the project check.
            foreach (KeyValuePair<System.Guid, TruePlanningApi_14_2.CostObject> kvp in myCOs)
            {
                if (!existingCODefs.Contains(kvp.Value.Definition.Name))
                {
                    existingCODefs.Add(kvp.Value.Definition.Name);
                }
            }

            if (myProj == null)
                throw new Exception("AddWorksheetsToProject called when Project not open");

            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            WorksheetSet curWorkSet = myProj.WorksheetSets.ItemByName("A");
            TruePlanningApi_14_2.WorksheetActivity curWorkAct = null;
            // Reading starts in the set named "A", and row 1 holds the headers. headers must
            // contain every column name read below, or the lookup throws. Rows must be grouped by
            // worksheet set. Whenever the name differs from the current set's, a new set is
            // created with that row's country and escalation, so a name that returns after another
            // one is created again.
            for (int r = 2; r <= rowcnt; r++)
            {
                string WSSName = GetValOrEmptyString(values, r, headers["Worksheet Name"]);
                if (curWorkSet.Name != WSSName)
                {


                    // create these
                    string countryName = GetValOrEmptyString(values, r, headers["Country"]);
                    TruePlanningApi_14_2.Country country = GetCountryByName(countryName);
                    if (country == null)
                        throw new Exception("Country not found: " + countryName +
                            " Please verify Worksheet data in the Excel file");
                    string escName = GetValOrEmptyString(values, r, headers["Escalation"]);
                    TruePlanningApi_14_2.Escalation worksheetEscSet = GetEscalationByName(escName);
                    if (worksheetEscSet == null)
                        throw new Exception("Escalation not found: " + escName +
                            " Please verify Worksheet data in Excel file");

                    curWorkSet = myProj.WorksheetSets.New(WSSName, country, worksheetEscSet);
                }
                string CONameVal = GetValOrEmptyString(values, r, headers["Cost Object Name"]);
                // The "Cost Object Name" cell is compared with the cost object definition names in
                // the project. Rows for any other name are skipped.
                if (existingCODefs.Contains(CONameVal))
                {
                    TruePlanningApi_14_2.WorksheetCostObject curWorkCO = curWorkSet.WorksheetCostObjects.ItemByName(CONameVal);
                    string ActName = GetValOrEmptyString(values, r, headers["Activity Name"]);
                    curWorkAct = curWorkCO.WorksheetActivities.ItemByName(ActName);

                    //2013-08-07 - Updates to incorporate TP 2014 changes
                    double numVal = 0.0;
                    string tempVal = GetValOrEmptyString(values, r, headers["Resource Name"]);
                    // The "Activity Multiplier" row written by GetWorkSheetDataDump sets the
                    // activity's multiplier instead of a resource's. Text that does not parse sets
                    // it to 0, and an empty cell also gives 0.
                    if( tempVal == "Activity Multiplier")
                    {
                        tempVal = GetValOrEmptyString(values, r, headers["Multiplier"]);

                        if (!double.TryParse(tempVal, out numVal))
                            numVal = 0.0;
                        curWorkAct.Multiplier = numVal;
                    }
                    else
                    {

                        TruePlanningApi_14_2.WorksheetResource curWorkRes = curWorkAct.WorksheetResources.ItemByName(tempVal);
                        tempVal = GetValOrEmptyString(values, r, headers["Multiplier"]);
                        // From here on, an empty cell leaves the resource's value unchanged and
                        // text that does not parse writes 0.
                        if (tempVal != string.Empty)
                        {
                            if (!double.TryParse(tempVal, out numVal))
                                numVal = 0.0;
                            curWorkRes.Multiplier = numVal;
                        }
                        tempVal = GetValOrEmptyString(values, r, headers["Unit Cost"]);
                        if (tempVal != string.Empty)
                        {
                            if (!double.TryParse(tempVal, out numVal))
                                numVal = 0.0;
                            curWorkRes.UnitCost = numVal;
                        }
                        tempVal = GetValOrEmptyString(values, r, headers["Overhead"]);
                        if (tempVal != string.Empty)
                        {
                            if (!double.TryParse(tempVal, out numVal))
                                numVal = 0.0;
                            curWorkRes.Overhead = numVal;
                        }
                        tempVal = GetValOrEmptyString(values, r, headers["Overtime"]);
                        if (tempVal != string.Empty)
                        {
                            if (!double.TryParse(tempVal, out numVal))
                                numVal = 0.0;
                            curWorkRes.Overtime = numVal;
                        }
                        tempVal = GetValOrEmptyString(values, r, headers["Cost Of Money"]);
                        if (tempVal != string.Empty)
                        {
                            if (!double.TryParse(tempVal, out numVal))
                                numVal = 0.0;
                            curWorkRes.CostOfMoney = numVal;
                        }
                        tempVal = GetValOrEmptyString(values, r, headers["Fee Or Profit"]);
                        if (tempVal != string.Empty)
                        {
                            if (!double.TryParse(tempVal, out numVal))
                                numVal = 0.0;
                            curWorkRes.FeeOrProfit = numVal;
                        }
                        tempVal = GetValOrEmptyString(values, r, headers["General And Administrative"]);
                        if (tempVal != string.Empty)
                        {
                            if (!double.TryParse(tempVal, out numVal))
                                numVal = 0.0;
                            curWorkRes.GeneralAndAdministrative = numVal;
                        }
                        tempVal = GetValOrEmptyString(values, r, headers["Escalation"]);
                        if (tempVal != string.Empty)
                        {
                            TruePlanningApi_14_2.Escalation worksheetEsc = GetEscalationByName(tempVal);
                            curWorkRes.Escalation = worksheetEsc;
                        }
                        tempVal = GetValOrEmptyString(values, r, headers["Economic Base Year"]);
                        if (tempVal != string.Empty)
                        {
                            int intVal = 0;
                            // A whole number is read as an OLE Automation date serial. Any other
                            // text is parsed as a date in the current culture, and text that is
                            // neither leaves the value unchanged.
                            if (int.TryParse(tempVal, out intVal))
                            {
                                // 2013-01-14 - fix for ES16387 (corrected in TPData2012 as well) 
                                DateTime dt = DateTime.FromOADate(intVal);
                                curWorkRes.EconomicBaseYear = dt;
                            }
                            else
                            {
                                DateTime dt;
                                if (DateTime.TryParse(tempVal, out dt))
                                {
                                    curWorkRes.EconomicBaseYear = dt;
                                }
                            }
                        }
                        tempVal = GetValOrEmptyString(values, r, headers["Material Burden"]);
                        if (tempVal != string.Empty)
                        {
                            if (!double.TryParse(tempVal, out numVal))
                                numVal = 0.0;
                            curWorkRes.MaterialBurden = numVal;
                        }
                        tempVal = GetValOrEmptyString(values, r, headers["Availability"]);
                        if (tempVal != string.Empty)
                        {
                            if (!double.TryParse(tempVal, out numVal))
                                numVal = 0.0;
                            curWorkRes.Availability = numVal;
                        }
                        tempVal = GetValOrEmptyString(values, r, headers["Time Worked"]);
                        if (tempVal != string.Empty)
                        {
                            if (!double.TryParse(tempVal, out numVal))
                                numVal = 0.0;
                            curWorkRes.TimeWorked = numVal;
                        }
                        tempVal = GetValOrEmptyString(values, r, headers["Time Worked Unit"]);
                        if (tempVal != string.Empty)
                        {
                            // Any text other than exactly "Hours Per Year" sets hours per week.
                            if (tempVal == "Hours Per Year")
                                curWorkRes.TimeWorkedUnit = TimeWorkedUnits.HoursPerYear;
                            else
                                curWorkRes.TimeWorkedUnit = TimeWorkedUnits.HoursPerWeek;
                        }
                        tempVal = GetValOrEmptyString(values, r, headers["Distribution"]);
                        if (tempVal != string.Empty)
                        {
                            curWorkRes.Distribution = tempVal;

                        }
                    }
                }
            }
        }

        /// <summary>
        /// Sets spread input values
        /// </summary>
        public void ProcessSpreadInput(object[,] values, int rowCntValues, int colCntValues, string inputName, SortedDictionary<string, List<string>> usedCOs)
        {
            if (!usedCOs.Keys.Contains(inputName))
                return;

            // rows
            for (int r = 3; r <= rowCntValues; r++)
            {
                // do this per valid CO
                List<string> cosForInput = usedCOs[inputName];
                // access the cost object given the current row - from 'ordered' map CO dictionary
                string coDef = values[r, 3].ToString();
                if (cosForInput.Contains(coDef))
                {
                    // Set the values - column 05-255
                    List<object> yearData = new List<object>();
                    for (int c = 6; c <= colCntValues; c++)
                    {
                        // Empty cells are dropped rather than written as zero, so a blank in the
                        // middle moves every later value one position earlier. Text that does not
                        // parse is written as 0.
                        if (values[r, c] != null)
                        {
                            double data = 0.0;
                            if (!double.TryParse(values[r, c].ToString(), out data))
                                data = 0.0;

                            yearData.Add(data);
                        }

                    }

                    // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                    Input input = myCOs[myCOsOrderMap[r - 3]].Inputs.ItemByName(inputName);
                    // adding check & fix for ES16430
                    if (input.IsInheritanceAvailable == true)
                        input.IsInherited = false;

                    // A row with every value cell empty leaves the input's existing values in
                    // place.
                    if (yearData.Count() > 0)
                        input.Value = yearData.ToArray();

                    // Set economic base year
                    //2013.04.18 - Added this check to prevent Economic Base Year from firing for non-currency inputs
                    // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                    if (input.Definition.DataType == DataTypes.Currency && values[r, 5] != null)
                    {
                        double val = 0.0;
                        if (double.TryParse(values[r, 5].ToString(), out val))
                        {
                            // The cell holds an OLE Automation date serial. The whole part counts
                            // days and any fraction is the time of day.
                            input.EconomicBaseYear = DateTime.FromOADate(val);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Gets the CO Def names and temporal inputs found in the open project only.
        /// </summary>
        public SortedDictionary<string, List<string>> GetTemporalInputByInProjectCODefList()
        {
            if (mySes == null)
                throw new Exception("GetTemporalInputsFoundInProject called without an open session");
            if (myProj == null)
                throw new Exception("GetTemporalInputsFoundInProject called without an open project");
            if (myCOs == null)
                throw new Exception("GetTemporalInputsFoundInProject called with an empyt set of Cost Objects");

            List<string> CODefs = new List<string>();
            TruePlanningApi_14_2.CostObject sysFolder = null;
            foreach (KeyValuePair<System.Guid, TruePlanningApi_14_2.CostObject> kvp in myCOs)
            {
                // The system folder is found by its definition's internal name.
                if (kvp.Value.Definition.InternalName == "System Folder")
                {
                    sysFolder = kvp.Value;
                }
					// 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                if (!CODefs.Contains(kvp.Value.Definition.Name))
                {
                    CODefs.Add(kvp.Value.Definition.Name);
                }
            }

			// 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            SortedDictionary<string, List<string>> temporalsInProj = new SortedDictionary<string, List<string>>();
            // The result is keyed the other way round from GetCODefWithTemporalInputs: temporal
            // input name to the definitions in this project that have it. ProcessSpreadInput takes
            // this as usedCOs.
            foreach (TruePlanningApi_14_2.CostObjectDefinition cod in mySes.CostObjectDefinitions)
            {
                if (!CODefs.Contains(cod.Name))
                    continue;

                foreach (TruePlanningApi_14_2.InputDefinition id in cod.InputDefinitions)
                {
                    if (id.IsTemporal)
                    {
                        if (!temporalsInProj.Keys.Contains(id.Name))
                            temporalsInProj.Add(id.Name, new List<string>());

                        // check if the cod is not added since they are unique
                        if (!temporalsInProj[id.Name].Contains(cod.Name))
                            temporalsInProj[id.Name].Add(cod.Name);
                    }
                }
            }

            // if the inputsByCO are not in the set, they should be in the sys folder

			// 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            foreach (TruePlanningApi_14_2.Input input in sysFolder.Inputs)
            {
                if (input.Definition.IsTemporal)
                {
                    if (!temporalsInProj.Keys.Contains(input.Name))
                        temporalsInProj.Add(input.Name, new List<string>());

                    temporalsInProj[input.Name].Add(sysFolder.Definition.Name);
                }
            }

            return temporalsInProj;
        }

        /// <summary>
        /// Sets inputs on all cost objects except the sys folder
        /// </summary>
        public void SetInputs(int rowId, SortedDictionary<int, string> inputList, SortedDictionary<int, object> inputData, SortedDictionary<string, List<string>> inputsInCatVersions)
        {
            // rowId is innately 1 based due to the row on the TPDataDump sheet where the inputs are written
            // the row matches the prefixed incrementer on that sheet which is innately 1 based

            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            List<string> sysFolderNames = null;

            try
            {
                // rowId is used as the order number directly, without the row offsets the other
                // row-driven setters subtract.
                TruePlanningApi_14_2.CostObject curObj = myCOs[myCOsOrderMap[rowId]];
                if (curObj.Definition.InternalName == "System Folder")
                {
                    // For the system folder, only inputs the folder itself has are written. For
                    // every other cost object sysFolderNames stays null and this name filter is
                    // skipped.
                    sysFolderNames = new List<string>();
                    // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                    foreach (TruePlanningApi_14_2.Input input in curObj.Inputs)
                    {
                        sysFolderNames.Add(input.Name);
                    }
                }

                foreach (KeyValuePair<int, object> kvp in inputData)
                {
                    double val = 0.0;
                    bool valueisnum = double.TryParse(kvp.Value.ToString(), out val);

                    // normal input should not have a . as this char is reserved for inputs with units
                    if (!inputList[kvp.Key].Contains('.'))
                    {
                        // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                        if ((sysFolderNames == null) || sysFolderNames.Contains(inputList[kvp.Key]))
                        {
                            // inputsInCatVersions must have an entry for every cost object
                            // definition reached here, or this lookup throws.
                            if (inputsInCatVersions[curObj.Definition.Name].Contains(inputList[kvp.Key]))
                            {
                                TruePlanningApi_14_2.Input input = curObj.Inputs.ItemByName(inputList[kvp.Key]);

                                // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                                // skip temporals
                                if (!input.Definition.IsTemporal)
                                {
                                    // only update the input if it has changed
                                    if (Convert.ToString(input.Value) != Convert.ToString(kvp.Value))
                                    {
                                        // adding check & fix for ES16430
                                        // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                                        if (input.IsInheritanceAvailable == true)
                                            input.IsInherited = false;
                                        try
                                        {
                                            if (valueisnum)
                                            {
                                                // account for int val vs double val that the API requires
                                                if (input.Definition.NumDecimals == 0)
                                                    val = Math.Round(val);
                                                // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                                                input.Value = val;
                                            }
                                            else
                                            {
                                                // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                                                input.Value = kvp.Value.ToString();
                                            }
                                        }
                                        catch (Exception e)
                                        {
                                            // A value the API rejects as invalid is skipped and
                                            // the input keeps its old value. Any other error stops
                                            // the whole row.
                                            if (!e.Message.Contains("Invalid value"))
                                            {
                                                throw;
                                            }
                                        }
                                    }
                                }
                            }

                        }
                    }
                    else
                    {
                        // fix for ES 16596 - 2011-11-10
                        if ((sysFolderNames == null) || sysFolderNames.Contains(inputList[kvp.Key].Split('.')[0]))
                        {
                            // this input had units, so pull out the 
                            string[] splits = inputList[kvp.Key].Split('.');
                            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                            if (inputsInCatVersions[curObj.Definition.Name].Contains(splits[0])) // fix for ES 16484
                            { // first 2 lines in the if statment stop selected temporal inputs, those will throw an error on the economic base year set.
                                TruePlanningApi_14_2.Input input = curObj.Inputs.ItemByName(splits[0]);

                                // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                                if (!input.Definition.IsTemporal)
                                {
                                    // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                                    // - gfix for ES16521
                                    if (input.Definition.DataType == DataTypes.Currency && valueisnum)
                                    {
                                        DateTime econ = DateTime.FromOADate(val);
                                        input.EconomicBaseYear = econ;
                                    }
                                    else
                                    {
                                        // only change this if it's different than what we have originally
                                        if (Convert.ToString(input.Unit) != kvp.Value.ToString())
                                        {
                                            // adding check & fix for ES16430
                                            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                                            if (input.IsInheritanceAvailable == true)
                                                input.IsInherited = false;
                                            input.Unit = kvp.Value.ToString();
                                        }
                                    }
                                }

                            }
                        }
                    }

                }
            }
            catch (Exception ex)
            {
                string msg = ex.ToString();
                throw;
            }
        }

        /// <summary>
        /// Sets the schedule based on the activity name key
        /// </summary>
        /// <param name="values">data from the TPDataDump</param>
        /// <param name="rowCnt">rows in values array</param>
        /// <param name="colCnt">cols in values array</param>
        /// <param name="actList">Dictionary with the columns to find the data in, and the activity they belong to in key,value</param>
        public void SetSchedule(object[,] values, int rowCnt, int colCnt, SortedDictionary<int, string> actList)
        {
            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            for (int r = 1; r <= rowCnt; r++)
            {
                TruePlanningApi_14_2.CostObject co = null;

                // Row 1 normally holds headers. Those are passed over because only cells that
                // parse as numbers are used. Data row r maps to order r - 2, so row 2 is order 0.
                for (int c = 1; c <= colCnt; c++)
                {
                    if (values[r, c] != null)
                    {
                        double val = 0.0;
                        // filter out the strings. TPDataDump excel doc should only have nums on
                        // its schedule fields.
                        if (double.TryParse(values[r, c].ToString(), out val))
                        {
                            // double val is OADate Value when converted to a string - just like in TPAssist
                            DateTime date = DateTime.FromOADate(val);

                            // get co using row element
                            if (co == null)
                            {
                                // what consitutes an 'ordered' map is a CO dictionary keyed via ints which represent
                                //  the 'ordered' form of the cost objects in TruePlanning
                                // NOTE: This was presumed to be M2M, but it's NOT!!! SEE NOTES IN CostObjectUtil.cs
                                co = myCOs[myCOsOrderMap[r - 2]];
                            }

                            if (co == null)
                                throw new Exception("Row did not result in a valid Cost Object");

                            // get the activity def names from the column name
                            // check that the split list has 3 parts, else it's 
                            // not a schedule record.
                            string[] scheduleData = actList[c].Split('.');
                            // Every column that holds a number must have an entry in actList. Its
                            // header must have exactly three parts, definition, activity and
                            // "Start Date" or "End Date", for example "Hardware.Design.Start
                            // Date". The third part is compared without regard to case, and any
                            // other word there is ignored.
                            if (scheduleData.Length != 3)
                            {
                                throw new Exception(string.Format("Schedule column header for column: {0} invalid", c));
                            }

                            // check we've got the same object as the column scheduled for it
                            if (co.Definition.Name != scheduleData[0])
                            {
                                // this will skip over an object types not matching
                                // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                                continue;
                            }
                            else
                            {
                                // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                                TruePlanningApi_14_2.Activity activity = co.Activities.ItemByName(scheduleData[1]);
                                if (scheduleData[2].ToUpper() == "START DATE")
                                {
                                    activity.StartDate = date;
                                }
                                else if (scheduleData[2].ToUpper() == "END DATE")
                                {
                                    activity.EndDate = date;
                                }
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Sets the worksheet set for the col names pulled from the TPDataDump sheet.
        /// </summary>
        /// <param name="values"></param>
        /// <param name="rowCnt"></param>
        public void SetWorksheetSet(object[,] values, int rowCnt, int colCnt)
        {

            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            for (int r = 2; r <= rowCnt; r++)
            {
                // The worksheet set name is read from the last column, colCnt. Row r maps to order
                // r - 2, the same offset SetSchedule uses. Rows with an empty name cell are left
                // unchanged.
                if (values[r, colCnt] != null)
                {
                    string wSetName = values[r, colCnt].ToString();

                    // query co via row number given by the TPDataDump sheet
                    // spit value out to an object
                    // set the object's value with the current row/worksheet name.
                    TruePlanningApi_14_2.CostObject co = myCOs[myCOsOrderMap[r - 2]];

                    // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                    WorksheetSet ws = myProj.WorksheetSets.ItemByName(wSetName);

                    // setting the worksheet in TP will auto set the counrty & escalation as well
                    // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                    co.WorksheetSet = ws;
                }
            }
        }
        /// <summary>
        /// Converts a CalculatorDefinition in a CalculatorOutput or input value for use
        /// as a cell name for ExcelMgr
        /// </summary>
        /// <returns>A dictionary of COs as a string list and a corresponding dictionary of the link between data objects and column names</returns>
        public void GetCalculatorInputData(string calcName, TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList)
        {
            if (mySes == null)
            {
                // Without a session nothing is added to data.
                return;
            }

            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            SortedDictionary< string, List<string>> coInputPairs = new SortedDictionary<string, List<string>>();
            SortedDictionary< string, int> calcHeaderMap = new SortedDictionary<string, int>();
            foreach (CostObjectDefinition cod in mySes.CostObjectDefinitions)
            {
                foreach (InputDefinition inputDef in cod.InputDefinitions)
                {
                    CalculatorDefinitions calcDefs = inputDef.CalculatorDefinitions;

                    for (int i = 0; i < calcDefs.Count; i++)
                    {
                        TruePlanningApi_14_2.CalculatorDefinition calcDef = calcDefs[i];

                        if (calcDef.Name == calcName)
                        {
                            if (!coInputPairs.Keys.Contains(cod.Name))
                            {

                                coInputPairs.Add(cod.Name, new List<string>() { inputDef.Name });
                            }
                            else
                            {
                                coInputPairs[cod.Name].Add(inputDef.Name);
                            }

                            // Only add the header to the data list once
                            if (!data[0].Contains("Input Name"))
                            {
                                data[0].Add("Input Name");
                            }

                            int headerCount = data[0].Count();
                            // Can retrieve whether or not the value is an ouput/input/cost object definition
                            foreach (TruePlanningApi_14_2.CalculatorInputDefinition calcInputDef in calcDef.CalculatorInputDefinitions)
                            {
                                if (!calcHeaderMap.Keys.Contains(calcInputDef.Name))
                                {
                                    data[0].Add(calcInputDef.Name);
                                    calcHeaderMap.Add(calcInputDef.Name, headerCount);
                                    headerCount++;
                                }
                            }
                        }
                    }
                }
            }
            GetCalculatorInputDataPerNode(calcName, coInputPairs, node, ref data, cList, calcHeaderMap);
        }

        private void GetCalculatorInputDataPerNode(string calcName, SortedDictionary<string, List<string>> coInputPairs, TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList, SortedDictionary<string, int> calcHeaderMap)
        {
            // this should be a fast lookup since we are doing an = operator with a guid key
            if (!myCOs.Keys.Contains(node.Id))
                throw new Exception("CostObject Id not found in CostObject list");

            // this coInputPairs is used to build the data dump and 
            // filter what inputs on what CO's we want to fill

            // if the CODef isn't found then just fill the values in as normal
            if (!coInputPairs.Keys.Contains(node.CODefName))
            {
                List<string> row = new List<string>();
                
                // using the guid we can find the name of the CO from the map list
                TruePlanningApi_14_2.CostObject co = myCOs[node.Id];


                row.Add(node.Order.ToString());
                row.Add(node.Indent.ToString());
                row.Add(node.CODefName);
                row.Add(node.COCustName);
                row.Add(co.WorksheetSet.Name);
                // A cost object whose definition has no input using this calculator gets one row,
                // padded with empty cells to the full header width.
                for (int currValue = 5; currValue < data[0].Count(); currValue++)
                {
                    row.Add(string.Empty);
                }
                
                data.Add(row);
            }
            // if the CODef is found, fill the row with all the inputs associated with this CODef
            else
            {
                List<string> inputVals = coInputPairs[node.CODefName];

                // Otherwise each input that uses the calculator gets its own row. The input name
                // goes in cell 5 and the calculator values are placed by calcHeaderMap.
                foreach (string inputName in inputVals)
                {
                    List<string> row = new List<string>();
                    // using the guid we can find the name of the CO from the map list
                    TruePlanningApi_14_2.CostObject co = myCOs[node.Id];

                    row.Add(node.Order.ToString());
                    row.Add(node.Indent.ToString());
                    row.Add(node.CODefName);
                    row.Add(node.COCustName);
                    row.Add(co.WorksheetSet.Name);
                    row.Add(inputName);

                    // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                    for (int currValue = row.Count(); currValue < data[0].Count(); currValue++)
                    {
                        row.Add(string.Empty);
                    }
                    
                    
                    // Check if the CO name is in the look up to verify
                    // this Cost Object is contains calculated values - this will verify this is the CO we want
                    if (coInputPairs.Keys.Contains(node.CODefName) && cList.GetInputsForCatalog(node.CODefName).Contains(inputName))
                    {
                        // check the calculator
                        TruePlanningApi_14_2.Input input = co.Inputs.ItemByName(inputName);
                        for (int i = 0; i < input.calculators.Count; i++)
                        {
                            TruePlanningApi_14_2.Calculator calc = input.calculators[i];
                            if (calc.Name == calcName)
                            {
								// 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                                // Can retrieve whether or not the value is an ouput/input/cost object definition
                                foreach (TruePlanningApi_14_2.CalculatorInput calcInput in calc.CalculatorInputs)
                                {
                                    //2013.04.18 - Added this check to prevent null values from continuing
                                    if (calcInput.Value != null)
                                    {
                                        //2013.04.25 - Added a check for headers that aren't there to prevent error
                                        if (!calcHeaderMap.Keys.Contains(calcInput.Name))
                                        {
                                            throw new Exception("Calculator defintion for: " + calc.Name + " contained an input not found in an instance of the calculator");
                                        }
                                        row[calcHeaderMap[calcInput.Name]] = GetStr(calcInput.Value);
                                    }
                                }
                            }
                        }
                    }

                    data.Add(row);
                }
            }

            foreach (TPCostObjectBase child in node.GetChildren())
            {
                GetCalculatorInputDataPerNode(calcName, coInputPairs, child, ref data, cList, calcHeaderMap);
            }
        }

        /// <summary>
        /// Updates the Cost Object's inputs in the project with data from ExcelMgr.
        /// </summary>
        public void UpdateCalcDataInProject(string projName, string projOwner, SortedDictionary<string, SortedDictionary<int, List<string>>> sheetData)
        {
            if (mySes == null)
                return;

            

            List<string> calcNames = sheetData.Keys.ToList();

            // Get the inputs that didn't get set due to their max/min ranges
            SortedDictionary<string, List<int>> failedCalcsMap = new SortedDictionary<string, List<int>>();

            // currID counts cost objects from 1 in project order. It must match the Order cell of
            // the sheet rows, the same numbering GetCostObjectList produces.
            int currID = 1;
            //Cannot recalculate, values are sucked into TP for cost objects in Worksheet Sets in TP but not in the Project tab.
            foreach (TruePlanningApi_14_2.CostObject co in myProj.CostObjects)
            {
                foreach (string calcName in calcNames)
                {
                    if (COContainsCalc(calcName, co.Definition.Name, sheetData))
                    {
                        int inID = currID;

                        // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                        foreach (TruePlanningApi_14_2.Input input in co.Inputs)
                        {
                            List<TruePlanningApi_14_2.Calculator> calcsRun = new List<TruePlanningApi_14_2.Calculator>();
                            
                            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                            foreach (TruePlanningApi_14_2.Calculator calc in input.calculators)
                            {
                                bool didSet = false;
                                if (calc.Name == calcName)
                                {
                                    List<List<string>> dataToSet = GetCalcDataForCOandInput(calcName, inID.ToString(), co.Definition.Name, input.Definition.Name, sheetData);

                                    // With no matching row this calculator is left untouched for
                                    // this input.
                                    if (dataToSet.Count() < 2)
                                        continue;

                                    if (dataToSet.Count() > 2)
                                        throw new Exception("Too many rows for Cost Object, Input, and a Calculator intersect found");

                                    List<string> headers = dataToSet[0];
                                    List<string> vals = dataToSet[1];
                                    // Cells from index 6 hold calculator input values under the
                                    // header row's names. Only values whose text differs from the
                                    // current one are written.
                                    for (int i = 6; i < headers.Count(); i++)
                                    {
                                        // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                                        foreach (TruePlanningApi_14_2.CalculatorInput calcInput in calc.CalculatorInputs)
                                        {
                                            // Found a match - after this the other case is due to removed calculators from the excel doc
                                            if (calcInput.Name == headers[i])
                                            {
                                                if (GetStr(calcInput.Value) != vals[i])
                                                {
                                                    try
                                                    {
                                                        calcInput.Value = vals[i];
                                                        didSet = true;
                                                    }
                                                    catch (Exception e)
                                                    {
                                                        // These are the error messages we care about
                                                        if (e.Message.ToUpper().Contains("FAILED TO SET VALUE"))
                                                        {
                                                            if (!failedCalcsMap.Keys.Contains(calcName))
                                                                failedCalcsMap.Add(calcName, new List<int>());

                                                            failedCalcsMap[calcName].Add(inID);
                                                        }
                                                        else
                                                        {
                                                            throw;
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                                if (didSet)
                                {
                                    calcsRun.Add(calc);
                                }
                            }

                            // Calculate each calculator that had inputs set
                            foreach (TruePlanningApi_14_2.Calculator calc in calcsRun)
                            {
                                try
                                {
                                    // Only calculators that had a value changed are run. Outputs
                                    // are mapped after Calculate so they carry the new results.
                                    calc.Calculate();
                                    calc.MapOutputs();
                                }
                                catch (Exception e)
                                {
                                    // These are the error messages we care about
                                    if (e.Message.ToUpper().Contains("FAILED TO SET VALUE"))
                                    {
                                        if (!failedCalcsMap.Keys.Contains(calcName))
                                            failedCalcsMap.Add(calcName, new List<int>());

                                        failedCalcsMap[calcName].Add(inID);
                                    }
                                    else
                                    {
                                        throw;
                                    }
                                }
                            }
                        }
                    }
                }
                currID++;
            }
            foreach (KeyValuePair<string, List<int>> kvp in failedCalcsMap)
            {
                LogMsg("TPData2014SR2.UpdateCalcDataInProject - Failed to set value for calculator: " + kvp.Key + " on cost objects: " + string.Join(", ", kvp.Value.Distinct()));
            }
        }

        /// <summary>
        /// Lists Calculators in the TP database
        /// </summary>
        public SortedDictionary<string, SortedDictionary<string, List<string>>> ListCalculators()
        {
            SortedDictionary<string, SortedDictionary<string, List<string>>> calcNames = new SortedDictionary<string, SortedDictionary<string, List<string>>>();
            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            GetTPSession();
            foreach (TruePlanningApi_14_2.CostObjectDefinition cod in mySes.CostObjectDefinitions)
            {
                if (!calcNames.Keys.Contains(cod.Name))
                {
                    calcNames.Add(cod.Name, new SortedDictionary<string, List<string>>());
                }

                SortedDictionary<string, List<string>> calcToInputMap = calcNames[cod.Name];

                foreach (TruePlanningApi_14_2.InputDefinition input in cod.InputDefinitions)
                {
                    if (!calcToInputMap.Keys.Contains(input.Name))
                    {
                        calcToInputMap.Add(input.Name, new List<string>());
                    }

                    // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                    // NOTE: CalculatorDefinitions dont really have xml representations on the TP API side - 
                    //    the class object here is used essentially as a Dictionary
                    foreach (TruePlanningApi_14_2.CalculatorDefinition calc in input.CalculatorDefinitions)
                    {
                        // 2013.04.24 - Adds check to filter out cognitive (HTML) calcs
                        if (calc.IsHtml == 0)
                        {
                            // adds this calc to the input's list of valid calcs
                            // the calcToInputMap is a sorted dictionary so it will be unique entries
                            calcToInputMap[input.Name].Add(calc.Name);
                        }
                    }
                }
            }

            return calcNames;
        }

        public void CreateAttribute(string fileName, string attrName, string attrType, string attrUnit, string attrValue)
        {
        }

        private List<List<string>> GetCalcDataForCOandInput(string calcType, string Order, string coType, string InputName, SortedDictionary<string, SortedDictionary<int, List<string>>> sheetData)
        {
            // Orders match up like this: <sheetname,<orderlist>>

            // These are the offsets in the order dump for the given values - from CalcDataSheet
            const int OrderOffset = 0;
            const int COOffset = 2;
            const int InputOffset = 5;

            List<List<string>> retList = new List<List<string>>();
            foreach (KeyValuePair<string, SortedDictionary<int, List<string>>> calcs in sheetData)
            {
                // this is a correct calc type - look through its data
                if (calcs.Key == calcType)
                {
                    // the orders are the values
                    foreach (KeyValuePair<int, List<string>> order in calcs.Value)
                    {
                        // this is the CO orer
                        if ((order.Value[OrderOffset] == Order) &&
                            (order.Value[COOffset] == coType) &&
                            (order.Value[InputOffset] == InputName))
                        {
                            // this is the correct order - add a special case for the first row since
                            // it will always contain the headers
                            if (retList.Count() == 0)
                            {
                                retList.Add(sheetData[calcs.Key][1]);
                            }
                            retList.Add(order.Value);
                            // Stops at the first matching row, so the result holds at most a
                            // header and one data row.
                            break;
                        }

                    }
                }
                if (retList.Count() > 0)
                    break;
            }
            return retList;
        }
        /// <summary>
        /// Returns true if the order and co type exist in the given calc definition sort dictionary
        /// </summary>
        private bool COContainsCalc(string calcType, string coType, SortedDictionary<string, SortedDictionary<int, List<string>>> sheetData)
        {
            // These are the offsets in the order dump for the given values - from CalcDataSheet
            const int COOffset = 2;
            const int InputOffset = 5;

            foreach (KeyValuePair<string, SortedDictionary<int, List<string>>> calcs in sheetData)
            {
                // this is a correct calc type - look through its data
                if (calcs.Key == calcType)
                {
                    // the orders are the values
                    foreach (KeyValuePair<int, List<string>> order in calcs.Value)
                    {
                        // this is the CO orer
                        if (order.Value[COOffset] == coType)
                        {
                            // check for inputs
                            if (!string.IsNullOrEmpty((order.Value[InputOffset])))
                            {
                                return true;
                            }
                        }
                    }
                }
            }
            return false;
        }
        /// <summary>
        /// Returns null if not defintion is found
        /// </summary>
        private CostObjectDefinition GetCODef(string defName)
        {
            if (mySes == null)
                throw new Exception("GetCODef called when session not available");
            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            CostObjectDefinition def = null;
            // 2013-07-05 - big change! - see TruePlanningApi.Application 2013 API documentation
            foreach(CostObjectDefinition cod in mySes.CostObjectDefinitions)
            {
                // The loop has no break, so with repeated names the last definition wins. The
                // result is null when nothing matches.
                if(cod.Name == defName)
                {
                    def = cod;
                }
            }
            return def;
        }

        /// <summary>
        /// Returns null if not found.
        /// </summary>
        private TruePlanningApi_14_2.Escalation GetEscalationByName(string name)
        {
            if (myProj == null)
                throw new Exception("GetEsclationByName called when project not open");
            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            TruePlanningApi_14_2.Escalation esc = null;
            // 2013-07-05 - big change! - see TruePlanningApi.Application 2013 API documentation
            foreach (TruePlanningApi_14_2.Escalation escx in myProj.Escalations)
            {
                // The first escalation with this exact name wins.
                if (escx.Name == name)
                {
                    esc = escx;
                    break;
                }
            }
            return esc;
        }

        /// <summary>
        /// Returns null if not found
        /// </summary>
        private TruePlanningApi_14_2.Country GetCountryByName(string name)
        {
            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            if(mySes == null)
                throw new Exception("GetCountryByName called when session not available");

            TruePlanningApi_14_2.Country co = null;
            // 2013-07-05 - big change! - see TruePlanningApi.Application 2013 API documentation
            foreach (TruePlanningApi_14_2.Country coY in mySes.Countries)
            {
                if (coY.Name == name)
                {
                    co = coY;
                    break;
                }
            }
            return co;
        }

        private string GetValOrEmptyString(object[,] values, int row, int col)
        {
            // An empty cell comes back as an empty string. The setters treat that as "leave
            // unchanged".
            string retVal = string.Empty;
            if (values[row, col] != null)
            {
                retVal = values[row, col].ToString();
            }
            return retVal;
        }

        
        private TPActivity.TPActivityType SetActivityType(
            TruePlanningApi_14_2.ActivityTypes type)
        {
            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            TPActivity.TPActivityType retVal = TPActivity.TPActivityType.UNDEFINED;
            // Activity types other than development, production and operation and support map to
            // UNDEFINED.
            switch (type)
            {
                case TruePlanningApi_14_2.ActivityTypes.Development:
                    retVal = TPActivity.TPActivityType.DEVELOPMENT;
                    break;
                case TruePlanningApi_14_2.ActivityTypes.Production:
                    retVal = TPActivity.TPActivityType.PRODUCTION;
                    break;
                case TruePlanningApi_14_2.ActivityTypes.OperationAndSupport:
                    retVal = TPActivity.TPActivityType.OPERATION_SUPPORT;
                    break;
                default:
                    retVal = TPActivity.TPActivityType.UNDEFINED;
                    break;
            }
            return retVal;
        }

        private TPResource.TPResourceType SetResourceType(
            TruePlanningApi_14_2.ResourceTypes type)
        {
            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            TPResource.TPResourceType retVal = TPResource.TPResourceType.UNDEFINED;
            // Resource types other than labor, material and other cost map to UNDEFINED. The
            // public overload below applies the same mapping.
            switch (type)
            {
                case TruePlanningApi_14_2.ResourceTypes.Labor:
                    retVal = TPResource.TPResourceType.LABOR;
                    break;
                case TruePlanningApi_14_2.ResourceTypes.Material:
                    retVal = TPResource.TPResourceType.MATERIAL;
                    break;
                case TruePlanningApi_14_2.ResourceTypes.OtherCost:
                    retVal = TPResource.TPResourceType.OTHERCOST;
                    break;
                default:
                    retVal = TPResource.TPResourceType.UNDEFINED;
                    break;
            }
            return retVal;
        }

        /// <summary>
        /// Maps a month to its fiscal year, where fiscalMonth is the month the fiscal year starts.
        /// Start months before 7 label the fiscal year by the calendar year it starts in. Start
        /// months of 7 or later label it by the calendar year it ends in. The four branches cover
        /// every pair of values, so fYear is never left at 0. With fiscalMonth 10, month 11 of year
        /// Y gives Y + 1 and month 3 of Y gives Y. With fiscalMonth 4, month 3 of Y gives Y - 1 and
        /// month 5 of Y gives Y.
        /// </summary>
        private int GetFiscalYear(DateTime dt, int fiscalMonth)
        {
            int currMonth = dt.Month;
            int currYear = dt.Year;
            int calendarEndMonth = 7;
            int fYear = 0;
            // normal case
            if (currMonth >= fiscalMonth && fiscalMonth < calendarEndMonth)
            {
                fYear = currYear;
            }// swap the month cases to account for the Year being incremented.
            else if (currMonth >= fiscalMonth &&
                        fiscalMonth >= calendarEndMonth)
            { // add one
                fYear = currYear + 1;
            }
            // these use the same formula as the others but the addition of 1 since 
            // the month is before the wrap around point of the calendar
            else if (currMonth < fiscalMonth &&
                        fiscalMonth < calendarEndMonth)
            {
                fYear = currYear - 1;
            }
            else if (currMonth < fiscalMonth &&
                    fiscalMonth >= calendarEndMonth)
            { // set to current year
                fYear = currYear;
            }
            return fYear;
        }

        /// <summary>
        /// Unit cost units are written as codes: "1" for per hour, "2" for per year and an empty
        /// string for anything else.
        /// </summary>
        private string UnitCostUnitString(UnitCostUnits unit)
        {
            string retVal = string.Empty;
            switch (unit)
            {
                case UnitCostUnits.CurrencyPerHour:
                    retVal = "1";
                    break;
                case UnitCostUnits.CurrencyPerYear:
                    retVal = "2";
                    break;
            }
            return retVal;
        }

        private string GetStr(double val)
        {
            return val.ToString();
        }
        private string GetStr(string val)
        {
            return val;
        }
        private string GetStr(DateTime val)
        {
            return val.ToShortDateString();
        }
        private string GetStr(int val)
        {
            return val.ToString();
        }
        private string GetStr(decimal val)
        {
            return val.ToString();
        }
        /// <summary>
        /// Database nulls become an empty cell.
        /// </summary>
        private string GetStr(DBNull val)
        {
            return string.Empty;
        }

        /// <summary>
        /// Returns the worksheet set resources - used by TPData
        /// </summary>
        /// <returns></returns>
        public List<TPWorksheetSetResource> GetWorksheetSetResources()
        {
            if (myProj == null)
                throw new Exception("Project not open, can't get Cost Objects");

            List<TPWorksheetSetResource> retList = new List<TPWorksheetSetResource>();

            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            foreach (TruePlanningApi_14_2.WorksheetSet wSet in myProj.WorksheetSets)
            {
                foreach (TruePlanningApi_14_2.WorksheetCostObject co in wSet.WorksheetCostObjects)
                {
                    foreach (TruePlanningApi_14_2.WorksheetActivity act in co.WorksheetActivities)
                    {
                        foreach (TruePlanningApi_14_2.WorksheetResource res in act.WorksheetResources)
                        {
                            TPWorksheetSetResource wRes = new TPWorksheetSetResource();
                            wRes.ActivityName = act.Name;
                            wRes.CostObjectName = co.Name;
                            wRes.CostOfMoney = res.CostOfMoney;
                            wRes.Distribution = res.Distribution;
                            wRes.EscalationSet = res.Escalation.Name;
                            wRes.FeeProfit = res.FeeOrProfit;
                            wRes.GandA = res.GeneralAndAdministrative;
                            wRes.Multiplier = res.Multiplier;
                            wRes.ResourceName = res.Name;
                            wRes.WorksheetSetName = wSet.Name;
                            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                            if (res.ResourceType == ResourceTypes.Labor)
                            {
                                wRes.UnitCost = res.UnitCost;
                                wRes.Availability = res.Availability;
                                wRes.Overhead = res.Overhead;
                                wRes.Overtime = res.Overtime;
                            }
                            retList.Add(wRes);
                        }
                    }
                }
            }
            return retList;
        }

        /// <summary>
        /// TPData fills the act/res for each TPCostObject item from this list
        /// </summary>
        public void FillActivityList(TPCostObjectBase inBase, int fiscalYear)
        {
            if (myProj == null)
                throw new Exception("FillActivityList called without a project open");
            // inBase and every descendant must be in myCOs. The check throws at the first one that
            // is not.
            if (!myCOs.Keys.Contains(inBase.Id))
                throw new Exception("FillActivityList called with a TPCostObjectBase that isn't in the list of CO's from TP");

            inBase.AddActivityList(GetActivityList(inBase.Id, fiscalYear));

            TPCostObjectNode parent = inBase as TPCostObjectNode;
            if (parent != null)
            {
                foreach (TPCostObjectBase node in parent.GetChildren())
                {
                    FillActivityList(node, fiscalYear);
                }
            }
        }

        private List<TPActivity> GetActivityList(System.Guid coId, int fiscalYear)
        {
            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            TruePlanningApi_14_2.CostObject co = myProj.CostObjects.ItemById(coId.ToString());

            // Activities - Age, InheritedFrom, Name
            List<TPActivity> retList = new List<TPActivity>();
            int actOrder = 1;
            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            foreach (TruePlanningApi_14_2.Activity tpAct in co.Activities)
            {
                TPActivity newAct = new TPActivity();
                newAct.Name = tpAct.Name;
                newAct.DefinitionName = tpAct.Definition.Name;
                newAct.InternalName = tpAct.Definition.InternalName;
                newAct.COId = new Guid(co.Id);
                newAct.ActId = new Guid(tpAct.Id);
                // Uses the calculated dates, and the resource period totals below start from this
                // date.
                newAct.StartDate = tpAct.CalculatedStartDate;
                newAct.EndDate = tpAct.CalculatedEndDate;
                newAct.Type = SetActivityType(tpAct.Definition.ActivityType);
                newAct.Order = actOrder;
                actOrder++;
                int resOrder = 1;
                // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                foreach (TruePlanningApi_14_2.Resource tpRes in tpAct.Resources)
                {
                    TPResource newRes = new TPResource();
                    newRes.Name = tpRes.Name;
                    newRes.DefinitionName = tpRes.Definition.Name;
                    newRes.InternalName = tpRes.Definition.InternalName;
                    newRes.COId = newAct.COId;
                    newRes.ActId = newAct.ActId;
                    newRes.ResId = new Guid(tpRes.Id);
                    newRes.EstimatedCost = Convert.ToDouble(tpRes.EstimatedCost);
                    // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
                    if (tpRes.Definition.ResourceType == ResourceTypes.Labor)
                    {
                        newRes.LaborRequirement = tpRes.LaborRequirement;
                    }
                    else
                    {
                        // 2013-01-18: Changed from null to 0 due to bugfix for ES16737 and not storing labor req. when resource type != Labor
                        newRes.LaborRequirement = 0.0;
                    }

                    newRes.Type = SetResourceType(tpRes.Definition.ResourceType);
                    // The period totals are anchored on the activity's calculated start date. Each
                    // resource vector is therefore read as beginning in that month.
                    List<SortedDictionary<int, double>> resVectors = FillTPResourcePeriods(newRes, newAct.StartDate, fiscalYear);
                    newRes.FillResourcePeriods(resVectors);
                    newRes.Order = resOrder;
                    resOrder++;
                    newAct.myRes.Add(newRes);
                }

                retList.Add(newAct);

            }
            return retList;
        }

        /// <summary>
        /// Gets the TPResourceType given an id's and start date
        /// </summary>
        public TPResource.TPResourceType SetResourceType(TPResource tpRes)
        {
            // 2013-07-05 - see TruePlanningApi.Application 2013 API documentation
            TruePlanningApi_14_2.Resource res = myProj.CostObjects.ItemById(tpRes.COId.ToString()).
                    Activities.ItemById(tpRes.ActId.ToString()).
                        Resources.ItemById(tpRes.ResId.ToString());

            TPResource.TPResourceType retVal = TPResource.TPResourceType.UNDEFINED;
            switch (res.Definition.ResourceType)
            {
                case TruePlanningApi_14_2.ResourceTypes.Labor:
                    retVal = TPResource.TPResourceType.LABOR;
                    break;
                case TruePlanningApi_14_2.ResourceTypes.Material:
                    retVal = TPResource.TPResourceType.MATERIAL;
                    break;
                case TruePlanningApi_14_2.ResourceTypes.OtherCost:
                    retVal = TPResource.TPResourceType.OTHERCOST;
                    break;
                default:
                    retVal = TPResource.TPResourceType.UNDEFINED;
                    break;
            }
            return retVal;
        }

        /// <summary>
        /// Gets the fiscal year for the TP project.
        /// </summary>
        public int GetFiscalYear()
        {
            if (myProj == null)
                throw new Exception("GetFiscalYear called when Project not open");

            return myProj.FiscalYear;
        }

        // Log Message event for SEFast API
        public event EventHandler<TPData_LogMsgEvenArgs> LogMsgEvent;

        /// <summary>
        /// Display message when logging event occured.
        /// </summary>
        /// <param name="msg">message for log event</param>
        private void LogMsg(string msg)
        {
            // The message is dropped when no handler is subscribed.
            if (LogMsgEvent != null)
                LogMsgEvent(this, new TPData_LogMsgEvenArgs(msg));
        }
        #endregion
    }
}
