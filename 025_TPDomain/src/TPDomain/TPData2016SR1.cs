/*
 * Wraps one TruePlanning COM application and one open project. It reads project data out as flat
 * string rows, object grids and domain objects for spreadsheet export, and writes edited sheet
 * data back: cost objects, worksheets, inputs, schedules, calculators and escalations. The
 * application and project live in myApp and myProj; loading or creating a project replaces both,
 * and most readers and writers throw when myProj is null. A cost-object build (GetCostObjectList,
 * its Fast variants, or CreateSysFolderAndChildrenInTP) must run before the row fillers and
 * setters, because it fills myCOs (id to cost object) and myCOsOrderMap (sheet order number to
 * id), which those methods look up. Row fillers walk a TPCostObjectBase tree in pre-order, and the
 * grid readers turn the API's (row, column, value) tuples into two-dimensional arrays.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.IO;
using System.Runtime.InteropServices;
using TruePlanningApi_16_1;
using DataSet = TruePlanningApi_16_1.DataSet;
using GridOptions = TruePlanningApi_16_1.GridOptions;
using InputDefinition = TruePlanningApi_16_1.InputDefinition;

namespace TPDomain
{
    /// <summary>
    /// Holds at most one TruePlanning application and one open project at a time. GetActResData and
    /// DBConnectionsExist are the exceptions: they create their own local application and leave
    /// these fields untouched.
    /// </summary>
    public class TPData2016SR1 : ITPData, IDisposable
    {
        #region Private Members

        /// <summary>
        /// COM application object. GetTPApp, CreateProject, ReOpenProject and the file-based batch
        /// methods create it. CloseSessionAndApp releases the wrapper and nulls the field, while
        /// CalcAndSaveAs and the batch methods call CloseApplication and leave the reference in
        /// place.
        /// </summary>
        private IApplication myApp;
        /// <summary>
        /// The single open project. Most readers and writers throw when it is null; CloseProject
        /// closes and clears it.
        /// </summary>
        private Project myProj;
        /// <summary>
        /// Cost objects of the open project, keyed by the Guid parsed from each object's Id string.
        /// GetCostObjectList, its two Fast variants and CreateSysFolderAndChildrenInTP rebuild it
        /// from scratch. Row fillers and setters look every tree node up here by node.Id, so the
        /// tree must come from the same build.
        /// </summary>
        private SortedDictionary<Guid, CostObject> myCOs;
        /// <summary>
        /// Maps sheet order numbers to cost-object Guids and is filled alongside myCOs.
        /// GetCostObjectList and its Fast variants number from 1 in collection order, while
        /// CreateSysFolderAndChildrenInTP gives the system folder 0 and its descendants 1, 2, 3 and
        /// so on in pre-order. ProcessSpreadInput, SetInputs, SetSchedule and SetWorksheetSet turn
        /// sheet rows into these keys.
        /// </summary>
        private SortedDictionary<int, Guid> myCOsOrderMap;
        /// <summary>
        /// True once Dispose or CloseSessionAndApp has released the COM application; GetTPSession
        /// and CreateProject set it back to false when they create a new application.
        /// </summary>
        bool disposed;
        Guid myID;
        /// <summary>
        /// Input definition names that GetInputNoteDescriptionData leaves out of the
        /// basis-of-estimate input lists, even when their values differ from the defaults.
        /// </summary>
        List<string> I2S = new List<string> { "Year of Technology", "Completion Date of First Prototype", "Completion Date of First Production Unit" };
        #endregion

        #region Constructor / Destructor

        /// <summary>
        /// Creates no COM objects. The application and project stay null until a load or create
        /// method runs, and myID is a fresh random Guid for each instance.
        /// </summary>
        public TPData2016SR1()
        {
            myApp = null;
            myProj = null;
            myCOs = null;
            myID = Guid.NewGuid();
            disposed = false;
        }

        /// <summary>
        /// Finalizer path, reached only when Dispose was not called, because Dispose suppresses
        /// finalization. It drops the cost-object map, closes the project and then releases the
        /// application, so the project is closed while its application still exists.
        /// </summary>
        ~TPData2016SR1()
        {
            string bypass = myID.ToString();

            if (myCOs != null)
            {
                myCOs.Clear();
            }

            CloseProject();
            CloseSessionAndApp();
        }

        #endregion

        #region Dispose 

        /// <summary>
        /// Standard dispose pattern: it releases the COM application and suppresses the finalizer.
        /// It does not close myProj, so a caller that wants the project closed calls CloseProject
        /// first.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                // Runs only on the explicit Dispose path and only when myApp is a runtime callable
                // wrapper. ReleaseComObject drops one reference, then FinalReleaseComObject sets
                // the wrapper's count to zero. myApp itself is not set to null here.
                if (disposing && myApp != null && Marshal.IsComObject(myApp))
                {
                    Marshal.ReleaseComObject(myApp);
                    Marshal.FinalReleaseComObject(myApp);
                }

                // Set even when there was nothing to release, so repeated Dispose calls do
                // nothing.
                disposed = true;
            }
        }

        #endregion

        #region ITPData implementation
        public void SetProjectName(string pName)
        {
        }

        /// <summary>
        /// In TruePlanning 16.1.2 this method is no longer supported.
        /// </summary>
        /// <returns>DataTable</returns>
        public DataTable GetProjectList()
        {
            return null;
        }

        /// <summary>
        /// Creates a new application in myApp and checks that it has at least one database
        /// connection. With none, it only logs and returns, leaving disposed unchanged.
        /// </summary>
        private void GetTPSession()
        {
            myApp = new TruePlanningApi_16_1.Application() as TruePlanningApi_16_1.IApplication;
            if (myApp.Connections.Count < 1)
            {
                LogMsg("TPData2016SR1.GetTPSession - No connections: so no projects in database, cannot continue");
                return;
            }
            disposed = false;
            LogMsg("TPData2016SR1.GetTPSession - about to get session");

            LogMsg("TPData2016SR1.GetTPSession - obtained sessoin");
        }

        /// <summary>
        /// Creates a fresh application without the connection check that GetTPSession makes. The
        /// previous application is not released here, so callers release it first, as
        /// LoadAndCalcProjectFromFile does.
        /// </summary>
        private void GetTPApp()
        {
            LogMsg("TPData2016SR1.GetTPApp - Get just TPApp");
            myApp = (TruePlanningApi_16_1.IApplication)(new TruePlanningApi_16_1.Application());
        }

        /// <summary>
        /// Does nothing when no project is open. Any exception from Close is swallowed, and myProj
        /// is cleared in every case, so later calls see no project.
        /// </summary>
        public void CloseProject()
        {
            try
            {
                if (myProj != null)
                {
                    LogMsg("TPData2016SR1.CloseProject - about to close project");
                    myProj.Close();
                    LogMsg("TPData2016SR1.CloseProject - CloseProject complete");                    
                }
            }
            catch
            {
            }
            myProj = null;
        }

        public void CloseSession()
        {
        }

        /// <summary>
        /// Fully releases the COM wrapper with ReleaseComObject and then FinalReleaseComObject. It
        /// nulls myApp whether or not it was a COM object, so a new application must be created
        /// before any further API call.
        /// </summary>
        public void CloseSessionAndApp()
        {
            string bypass = myID.ToString();
            if (myApp != null && Marshal.IsComObject(myApp))
            {                
                Marshal.ReleaseComObject(myApp);
                Marshal.FinalReleaseComObject(myApp);
                disposed = true;
            }
            myApp = null;
        }

        public void LoadAndCalcProject(string projectName)
        {
        }

        public void LoadAndCalcProject(string projectName, string projectOwner)
        {
        }

        /// <summary>
        /// Starts from a clean state: it closes any open project and releases the current
        /// application before creating a new one, then opens the file and calculates it. If opening
        /// fails, the new application is released and the exception is rethrown. If calculating
        /// fails, the error is swallowed and the project stays open, uncalculated.
        /// </summary>
        public void LoadAndCalcProjectFromFile(string fileName)
        {
            CloseProject();
            CloseSessionAndApp();
            GetTPApp();
            try
            {
                // Type.Missing leaves the two optional COM arguments unspecified.
                myProj = myApp.OpenProject(fileName, Type.Missing, Type.Missing);
                if (myProj == null)
                {
                    // A null return becomes an exception, so the catch below releases the
                    // application exactly as it does for errors raised by OpenProject itself.
                    throw new Exception(string.Format("Project {0} not found", fileName));
                }
            }
            catch (Exception ex)
            {
                ex.ToString();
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
        /// Requires an open project and saves it in place under its current name.
        /// </summary>
        public void SaveProject()
        {
            if (myProj == null)
            {
                throw new Exception("SaveProject called when project not open");
            }
            myProj.Save();
        }

        /// <summary>
        /// Uses myProj directly, so it requires an open project; both arguments go straight to the
        /// API's Export.
        /// </summary>
        public void ExportProject(string fileName, string filePath)
        {
            myProj.Export(fileName, filePath);
        }

        /// <summary>
        /// Creates a separate application instead of using myApp, so it can be called before any
        /// project is loaded. Returns true when that application lists at least one connection.
        /// </summary>
        public bool DBConnectionsExist()
        {
            IApplication app = new TruePlanningApi_16_1.Application();

            if (app.Connections.Count > 0)
            {
                return true;
            }

            return false;
        }
        #endregion

        #region TPData2014SR2 Specific
        /// <summary>
        /// Calculates, saves under fileName, then closes the project and the application.
        /// Afterwards myProj and myApp still refer to the closed objects, so ReOpenProject or a
        /// load method must run before this instance is used again.
        /// </summary>
        public void CalcAndSaveAs(string fileName)
        {
            myProj.Calculate();
            myProj.SaveAs(fileName);
            myProj.Close();
            myApp.CloseApplication();
        }

        /// <summary>
        /// Closes any open project and its application through CloseApplication, then opens
        /// fileName in a brand-new application. GetInputNoteDescriptionData calls this every six
        /// cost objects and then reads cost objects by index from the new project.
        /// </summary>
        public void ReOpenProject(string fileName)
        {
            if (myProj != null)
            {
                myProj.Close();
            }
            myProj = null;

            if (myApp != null)
            {
                myApp.CloseApplication();
            }

            myApp = (TruePlanningApi_16_1.IApplication)(new TruePlanningApi_16_1.Application());
            myProj = myApp.OpenProject(fileName, Type.Missing, Type.Missing);
        }

        /// <summary>
        /// This method returns a TPProject instance with the Project attributes
        /// </summary>
        /// <returns></returns>
        public TPProject GetProjectData()
        {
            // Requires an open project; every field below is read from myProj.
            if( myProj == null )
            {
                throw new Exception("GetProjectData called without a project being open");
            }

            // EconBaseYear is read from ExchangeRateYear, mirroring CreateProject, which writes
            // EconBaseYear into ExchangeRateYear. FiscalYear becomes text that CreateProject
            // parses back. Escalation takes the name of the escalation at index 0 of the project's
            // list.
            TPProject proj = new TPProject
            {
                Country = myProj.Country.Name,
                EndDate = myProj.EndDate,
                FiscalYear = myProj.FiscalYear.ToString(),
                IsApplyEscalation = myProj.IsApplyEscalation,
                ExchangeRateYear = myProj.ExchangeRateYear,
                EconBaseYear = myProj.ExchangeRateYear,
                Name = myProj.Name,
                OutputYear = myProj.OutputYear,
                StartDate = myProj.StartDate,
                Escalation = myProj.Escalations[0].Name
            };

            return proj;
        }

        /// <summary>
        /// This method returns a list of TPEscalation instances that are attributes of the 
        /// current Project
        /// </summary>
        /// <returns></returns>
        public List<TPEscalation> GetEscalationData()
        {
            // Requires an open project. Returns one TPEscalation per project escalation, in the
            // collection's order.
            if (myProj == null)
            {
                throw new Exception("GetEsclationData called without an open project");
            }
            List<TPEscalation> escList = new List<TPEscalation>();
            foreach (Escalation esc in myProj.Escalations)
            {
                TPEscalation tpesc = new TPEscalation();
                tpesc.Country = esc.Country.Name;
                tpesc.Name = esc.Name;
                tpesc.StartOfFY = esc.StartOfFiscalYear;
                tpesc.YearOfEcon = esc.YearOfEconomics;
                // Copies the rate for every year from 1900 through 2200 inclusive, which is 301
                // entries per escalation whether or not a year carries data. AddEscalations writes
                // the same year keys back.
                for (int yr = 1900; yr <= 2200; yr++)
                {
                    tpesc.YearData.Add(yr, esc[yr]);
                }
                escList.Add(tpesc);
            }
            return escList;
        }

        /// <summary>
        /// Get a list of all of the TPCatalog objects in a given project.
        /// 
        /// </summary>
        /// <param name="CONumberingStart"></param>
        /// <returns></returns>
        public TPCatalogList FillNonTemporalUniqueInputsList(int CONumberingStart)
        {
            // Needs both an open project and the cost-object map from GetCostObjectList or a Fast
            // variant. The catalog is built from cost-object instances, not from definitions.
            if (myProj == null)
            {
                throw new Exception("FillNonTemporalUniqueInputsList called when a project was not open");
            }

            if (myCOs == null)
            {
                throw new Exception("FillNonTemporalUniqueInputsList called when list of COs is empty");
            }
            // Next unused column id. The first distinct input name gets CONumberingStart and each
            // later distinct name the next integer. FillExcelRowFromTPData places id 6 in the
            // first cell after its five fixed cells, so callers that pair the two start numbering
            // at 6.
            int colId = CONumberingStart;

            TPCatalogList CList = new TPCatalogList();
            // Shares column ids across catalogs: an input name already seen under another
            // cost-object definition reuses its column. Example with start 6: definition A has
            // Weight (with units) and Quantity, giving Weight 6, its unit pseudo-input 7 and
            // Quantity 8. Definition B's Quantity then also gets 8, and only B's new names take 9
            // onward.
            SortedDictionary<string, int> inputNameMap = new SortedDictionary<string, int>();

            // For each CO in the project
            foreach (var citem in myCOs)
            {
                    // Get the CO
                CostObject co = citem.Value;

                // Only the first cost object of each definition name is scanned. myCOs iterates in
                // Guid order, so which instance that is depends on the ids. Inputs that exist only
                // on other instances of the same definition are not listed.
                if (!CList.ContainsCatalog(co.Definition.Name))
                {
                    // Add it to the list
                    TPCatalog catalog = new TPCatalog();
                    catalog.Name = citem.Value.Definition.Name;

                    // Foreach of its inputs
                    foreach (Input ip in co.Inputs)
                    {
                        // Add all non-temporal inputs
                        if (!ip.Definition.IsTemporal)
                        {
                            TPInputDef input = new TPInputDef();
                            input.Name = ip.Definition.Name;
                            input.isSpread = ip.Definition.IsTemporal;
                            if (inputNameMap.Keys.Contains(input.Name))
                            {
                                input.ColId = inputNameMap[input.Name];
                            }
                            else
                            {
                                input.ColId = colId;
                                inputNameMap.Add(ip.Name, colId);
                                ++colId;
                            }
                            catalog.inputs.Add(input);

                            // An input with a unit list gets a second pseudo-input right after it.
                            // It is named "<input>.Economic Base Year" for currency or
                            // "<input>.<DataType> Unit" otherwise. FillExcelRowFromTPData builds
                            // the same name to find the column, and SetInputs recognises such
                            // headers by the dot and writes the base year or unit instead of the
                            // value.
                            if (ip.UnitList.Count > 0)
                            {
                                // Create an additional Input; if its the first input it will be the EconYear for a 
                                // Currency type Input or the default Unit selected on the First Occurrence of an Input with
                                // Units.
                                TPInputDef input2 = new TPInputDef();
                                // Provisional value, replaced below by either the shared id or a
                                // newly assigned one.
                                input2.ColId = colId;
                                input2.IsUnit = true;
                                string key = ip.Definition.Name + ".";
                                if( ip.Definition.DataType == DataTypes.Currency)
                                {
                                    key = key + "Economic Base Year";
                                }
                                else
                                {
                                    key = key + ip.Definition.DataType.ToString() + " Unit";
                                }
                                input2.Name = key;
                                input2.isSpread = ip.Definition.IsTemporal;
                                if (inputNameMap.Keys.Contains(input2.Name))
                                {
                                    input2.ColId = inputNameMap[key];
                                }
                                else
                                {
                                    input2.ColId = colId;
                                    inputNameMap.Add(input2.Name, input2.ColId);
                                    ++colId;
                                }
                                
                                catalog.inputs.Add(input2);
                            }
                        }
                    }
                    CList.AddCatalog(catalog);
                }
            }
            return CList;
        }

        /// <summary>
        /// Get all of the inputs for all of the Catalogs within the project. Return a TPCatalogList object
        /// </summary>
        /// <param name="CONumberingStart">First column id to assign</param>
        /// <returns></returns>
        public TPCatalogList FillAllInputsListForNotes(int CONumberingStart)
        {
            // Same preconditions and numbering as FillNonTemporalUniqueInputsList, but temporal
            // inputs are included too. Every input of the first instance of each definition
            // therefore gets a column, which FillExcelRowFromTPDataForNotes fills with input
            // notes.
            if (myProj == null)
            {
                throw new Exception("FillNonTemporalUniqueInputsList called when a project was not open");
            }

            if (myCOs == null)
            {
                throw new Exception("FillNonTemporalUniqueInputsList called when list of COs is empty");
            }
            int colId = CONumberingStart;

            TPCatalogList CList = new TPCatalogList();
            SortedDictionary<string, int> inputNameMap = new SortedDictionary<string, int>();

            // For each CO in the project
            foreach (var citem in myCOs)
            {
                // Get the CO
                CostObject co = citem.Value;


                // As in the non-temporal version, only the first instance of each definition name,
                // in Guid order, contributes inputs.
                if (!CList.ContainsCatalog(co.Definition.Name))
                {
                    // Add it to the list
                    TPCatalog catalog = new TPCatalog();
                    catalog.Name = citem.Value.Definition.Name;

                    // Foreach of its inputs
                    foreach (Input ip in co.Inputs)
                    {
                        // Add all inputs
                        TPInputDef input = new TPInputDef();
                        input.Name = ip.Definition.Name;
                        input.isSpread = ip.Definition.IsTemporal;
                        if (inputNameMap.Keys.Contains(input.Name))
                        {
                            input.ColId = inputNameMap[input.Name];
                        }
                        else
                        {
                            input.ColId = colId;
                            inputNameMap.Add(ip.Name, colId);
                            ++colId;
                        }
                        catalog.inputs.Add(input);

                        // Unit pseudo-columns are named exactly as in
                        // FillNonTemporalUniqueInputsList. The two catalogs agree on unit column
                        // names, though their ids can differ because temporal inputs take numbers
                        // here.
                        if (ip.UnitList.Count > 0)
                        {
                            // Create an additional Input; if its the first input it will be the EconYear for a 
                            // Currency type Input or the default Unit selected on the First Occurrence of an Input with
                            // Units.
                            TPInputDef input2 = new TPInputDef();
                            input2.ColId = colId;
                            string key = ip.Definition.Name + ".";
                            if (ip.Definition.DataType == DataTypes.Currency)
                            {
                                key = key + "Economic Base Year";
                            }
                            else
                            {
                                key = key + ip.Definition.DataType.ToString() + " Unit";
                            }
                            input2.Name = key;
                            input2.isSpread = ip.Definition.IsTemporal;
                            if (inputNameMap.Keys.Contains(input2.Name))
                            {
                                input2.ColId = inputNameMap[input2.Name];
                            }
                            else
                            {
                                input2.ColId = colId;
                                inputNameMap.Add(input2.Name, input2.ColId);
                                ++colId;
                            }
                            input2.IsUnit = true;
                            catalog.inputs.Add(input2);
                        }
                    }
                    CList.AddCatalog(catalog);
                }
            }
            return CList;
        }

        /// <summary>
        /// This method returns a TPCostObject list class that contains all of the necessary child CO data
        /// that will represent the PBS from TP. the class contains all of the pertinent data for a CO. 
        /// </summary>
        /// <returns></returns>
        public TPCostObjectList GetCostObjectList()
        {
            // Discards any previous maps and rebuilds them from the project's CostObjects
            // collection, which requires an open project. Order numbers start at 1 in collection
            // order and are written to the first cell of each exported row.
            myCOs = new SortedDictionary<Guid, CostObject>();
            myCOsOrderMap = new SortedDictionary<int, Guid>();
            TPCostObjectList coList = new TPCostObjectList();
            
            int order = 1;
            foreach (CostObject co in myProj.CostObjects)
            {
                // Dictionary.Add throws if two cost objects report the same Id.
                myCOs.Add(new Guid(co.Id), co);
                TPCostObjectListElement coElem = new TPCostObjectListElement();
                coElem.COCustName = co.Name;
                coElem.CODefName = co.Definition.Name;
                coElem.COIntName = co.Definition.InternalName;
                coElem.Id = new Guid( co.Id );
                // The cost object's Level is exported as the indent cell of each row.
                coElem.Indent = co.Level;
                coElem.Order = order;
                coElem.WorksheetName = co.WorksheetSet.Name;
                
                
                foreach (Activity act in co.Activities)
                {
                    TPActivity tpAct = new TPActivity
                    {
                        Name = act.Name, DefinitionName = act.Definition.Name, InternalName = act.Definition.InternalName,
                        StartDate = act.StartDate, EndDate = act.EndDate
                    };

                    coElem.AddActivity(tpAct);
                }

                // Metrics are keyed by definition name and turned into text by
                // TPUtility.GetString. Two metrics with the same definition name would make Add
                // throw.
                SortedDictionary<string, string> metrics = new SortedDictionary<string, string>();
                    
                foreach (Metric met in co.Metrics)
                {
                    metrics.Add(met.Definition.Name, TPUtility.GetString(met.Value));
                }
                coElem.SetMetricData(metrics);
                // The order map is filled in the same loop, so order n in the map and the element
                // with Order n in coList name the same cost object.
                myCOsOrderMap.Add(order, coElem.Id);
                coList.coList.Add(coElem);
                order++;
            }


            return coList;
        }

        /// <summary>
        /// Builds the same maps and elements as GetCostObjectList but without activities or
        /// metrics, which skips the per-activity and per-metric COM calls.
        /// </summary>
        public TPCostObjectList GetCostObjectListFast()
        {
            myCOs = new SortedDictionary<Guid, CostObject>();
            myCOsOrderMap = new SortedDictionary<int, Guid>();
            TPCostObjectList coList = new TPCostObjectList();

            int order = 1;
            foreach (CostObject co in myProj.CostObjects)
            {
                myCOs.Add(new Guid(co.Id), co);
                TPCostObjectListElement coElem = new TPCostObjectListElement();
                coElem.COCustName = co.Name;
                coElem.CODefName = co.Definition.Name;
                coElem.COIntName = co.Definition.InternalName;
                coElem.Id = new Guid(co.Id);
                coElem.Indent = co.Level;
                coElem.Order = order;
                coElem.WorksheetName = co.WorksheetSet.Name;
                myCOsOrderMap.Add(order, coElem.Id);
                coList.coList.Add(coElem);
                order++;
            }
            return coList;
        }

        /// <summary>
        /// Like GetCostObjectListFast, but also copies each activity's name, definition names and
        /// entered start and end dates. Metrics are skipped.
        /// </summary>
        public TPCostObjectList GetCostObjectAndActivitiesFast() 
        {
            myCOs = new SortedDictionary<Guid, CostObject>();
            myCOsOrderMap = new SortedDictionary<int, Guid>();
            TPCostObjectList coList = new TPCostObjectList();

            int order = 1;
            foreach (CostObject co in myProj.CostObjects)
            {
                myCOs.Add(new Guid(co.Id), co);
                TPCostObjectListElement coElem = new TPCostObjectListElement();
                coElem.COCustName = co.Name;
                coElem.CODefName = co.Definition.Name;
                coElem.COIntName = co.Definition.InternalName;
                coElem.Id = new Guid(co.Id);
                coElem.Indent = co.Level;
                coElem.Order = order;
                coElem.WorksheetName = co.WorksheetSet.Name;

                foreach (Activity act in co.Activities)
                {
                    TPActivity tpAct = new TPActivity
                    {
                        Name = act.Name,
                        DefinitionName = act.Definition.Name,
                        InternalName = act.Definition.InternalName,
                        StartDate = act.StartDate,
                        EndDate = act.EndDate
                    };

                    coElem.AddActivity(tpAct);
                }
                
                myCOsOrderMap.Add(order, coElem.Id);
                coList.coList.Add(coElem);
                order++;
            }
            return coList;
        }

        /// <summary>
        /// This method takes the base TPCostObject list created by GetCostObjectList() and recursively traverses it to create
        /// a List of data that will directly map to a row in an Excel spreadsheet. The order is specified by how the tree is 
        /// walked ina a "Pre-Order" fashion.
        /// </summary>
        /// <param name="node"></param>
        /// <param name="data"></param>
        /// <param name="cList"></param>
        public void FillExcelRowFromTPData(TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList)
        {
            // Each row starts with five fixed cells: order, indent, definition name, custom name
            // and worksheet set name. Catalog column ids are 1-based sheet columns, so id 6 lands
            // at list index 5, right after them.
            List<string> row = new List<string>();
                        
            // The node must come from a cost-object list built on this same project; a tree from
            // an earlier load fails here.
            if (!myCOs.Keys.Contains(node.Id))
            {
                throw new Exception("Cost Object Node ID not found in TruePlanning project");
            }

            CostObject co = myCOs[node.Id];
            row.Add(node.Order.ToString());
            row.Add(node.Indent.ToString());
            row.Add(node.CODefName);
            row.Add(node.COCustName);
            row.Add(co.WorksheetSet.Name);

            // Values are collected by column id first and laid out afterwards, because the
            // catalog's input order need not follow column order and absent columns need
            // placeholders.
            SortedDictionary<int, string> vals = new SortedDictionary<int, string>();

            List<string> cInputNames = cList.GetInputsForCatalog(co.Definition.Name);
            foreach (string iname in cInputNames)
            {
                Input ipt = co.Inputs.ItemByName(iname);
                // Don't want to set temporal input values in this method
                if (!ipt.Definition.IsTemporal)
                {
                    // Only positive ids are written; when no column is found for this definition
                    // and input, no cell is produced.
                    int colId = cList.GetColIdForInput(node.CODefName, ipt.Definition.Name);
                    if (colId > 0)
                    {
                        // ipt.Value is dynamic, so GetStr picks its overload from the runtime
                        // type. A type with no matching overload, or any other conversion failure,
                        // is caught, and the cell stays empty.
                        try
                        {
                            string s = GetStr(ipt.Value);
                            vals.Add(colId, s);
                        }
                        catch (Exception ex)
                        {
                            string s = string.Concat(ex.Message, " ", ipt.Definition.Name);                            
                        }
                    }

                    if (ipt.UnitList.Count > 0)
                    {
                        // Create an additional column after all of the Inputs; if its the first input it will be the EconYear for a 
                        // Currency type Input or the default Unit selected on the First Occurrence of an Input with
                        // Units.
                        string temp = ipt.Name + ".";
                        if (ipt.Definition.DataType == DataTypes.Currency)
                        {
                            temp = temp + "Economic Base Year";
                        }
                        else
                        {
                            temp = temp + ipt.Definition.DataType.ToString() + " Unit";
                        }
                        colId = 0;
                        colId = cList.GetColIdForInput(node.CODefName, temp);
                        if( colId > 0)
                        {
                            string objVal = string.Empty;
                            // Currency base years before 1900 count as unset and export as an
                            // empty cell; later ones export as a short date string.
                            if( ipt.Definition.DataType == DataTypes.Currency)
                            {
                                if( ipt.EconomicBaseYear.Year >= 1900)
                                {
                                    objVal = ipt.EconomicBaseYear.ToShortDateString();
                                }
                                else
                                {
                                    objVal = null;
                                }
                            }
                            else
                            {
                                // Other types export the selected unit, which SetInputs later
                                // compares with and writes back through the input's Unit property.
                                objVal = GetStr(ipt.Unit);
                            }
                            vals.Add(colId, objVal);
                        }
                    }
                }
            }

            // Emits one cell for every column id from 6 through the catalog's total input count
            // plus 5. Example: a catalog of 12 columns fills ids 6 to 17, giving 5 fixed cells
            // plus 12 value cells; ids with no collected value become null.
            int totalCols = cList.GetCountAllInputs();
            totalCols = totalCols + 6;
            for (int startingInput = 6; startingInput < totalCols; startingInput++ )
            {
                if (vals.Keys.Contains(startingInput))
                {
                    row.Add(vals[startingInput]);
                }
                else
                {
                    row.Add(null);
                }
            }

            // Pre-order: the node's row is added before any child rows, so sheet rows follow the
            // tree walk.
            data.Add(row);
            foreach (TPCostObjectBase child in node.GetChildren())
            {
                FillExcelRowFromTPData(child, ref data, cList);
            }
        }

        /// <summary>
        /// Creates a SortedDictionary that maps CO Def Names to a List of their temporal input names.
        /// This method is used to create global Temporal Input input worksheets.
        /// 
        /// </summary>
        /// <returns></returns>
        public SortedDictionary<string, List<string>> GetCODefWithTemporalInputs()
        {
            // Requires an open project. The map goes from cost-object definition name to its
            // temporal input names, taken from every definition the application knows, not only
            // those used in the project.
            if (myProj == null)
            {
                throw new Exception("GetCODefWithTemproalInputs called when project not open");
            }
            SortedDictionary<string, List<string>> retVal = new SortedDictionary<string, List<string>>();
            // Create the CO Def to Input Map
            
            foreach (CostObjectDefinition cod in myApp.CostObjectDefinitions)
            {
                foreach (InputDefinition inDef in cod.InputDefinitions)
                {
                    if (inDef.IsTemporal)
                    {
                        if (retVal.Keys.Contains(cod.Name))
                        {
                            retVal[cod.Name].Add(inDef.Name);
                        }
                        else
                        {
                            retVal.Add(cod.Name, new List<string>());
                            retVal[cod.Name].Add(inDef.Name);
                        }
                    }
                }
            }
            
            // The project's first cost object is treated as the system folder. Its instance
            // temporal inputs are appended under its definition name with no duplicate check
            // against names already added from the definition.
            CostObject sysCO = myProj.CostObjects[0];
            foreach (Input inp in sysCO.Inputs)
            {
                if (inp.Definition.IsTemporal)
                {
                    string s = sysCO.Definition.Name;
                    if (retVal.Keys.Contains(s))
                    {
                        retVal[s].Add(inp.Name);
                    }
                    else
                    {
                        retVal.Add(s, new List<string>());
                        retVal[s].Add(inp.Name);
                    }
                }                
            }

            return retVal;
        }


        /// <summary>
        /// This method will only fill in all of the temporal inputs for a given input
        /// 
        /// </summary>
        /// <param name="node"></param>
        /// <param name="data"></param>
        /// <param name="cList"></param>
        /// <param name="inputName"></param>
        /// <param name="inputSD"></param>
        public void FillExcelRowFromTPTemporalData(TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList,
                                                    string inputName, SortedDictionary<string, List<string>> inputSD)
        {
            
            // Temporal rows carry four fixed cells (order, indent, definition, name), then the
            // economic base year cell, then one cell per period value. ProcessSpreadInput reads
            // this layout back: 1-based column 3 for the definition, 5 for the base year, 6 onward
            // for periods.
            List<string> row = new List<string>();

            if (!myCOs.Keys.Contains(node.Id))
            {
                throw new Exception("CostObject Id not found in CostObject list");
            }
            CostObject co = myCOs[node.Id];

            row.Add(node.Order.ToString());
            row.Add(node.Indent.ToString());
            row.Add(node.CODefName);
            row.Add(node.COCustName);

            // Only cost objects whose definition has this temporal input get data. The others keep
            // just the four fixed cells, so every cost object still has a row.
            if( inputSD.Keys.Contains(node.CODefName) && inputSD[node.CODefName].Contains(inputName))
            {
                    Input ipt = co.Inputs.ItemByName(inputName);
                    // The fifth cell is the base year for currency inputs, empty when before 1900,
                    // and a null placeholder otherwise. This keeps period values starting at the
                    // sixth cell.
                    if (ipt.Definition.DataType == DataTypes.Currency)
                        {
                            if (ipt.EconomicBaseYear.Year >= 1900)
                            {
                                row.Add(ipt.EconomicBaseYear.ToShortDateString());
                            }
                            else
                            {
                                row.Add(null);
                            }
                        }
                        else
                        {
                            row.Add(null);
                        }
                        // Custom and other distributions export the same way: each element of the
                        // value array becomes one cell, in order.
                        if (string.Compare(ipt.SpreadDistribution, "Custom", true) == 0)
                        {
                            string res = string.Empty;
                                foreach (var obj in ipt.Value)
                                {
                                    res = GetStr(obj);
                                    row.Add(res);
                                }
                        }
                        else
                        {
                            string res = string.Empty;
                            foreach (var obj in ipt.Value)
                            {
                                res = GetStr(obj);
                                row.Add(res);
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
        /// Maps each definition named in coTypesUsed to its activity definition names, in the
        /// application's definition order. Names in coTypesUsed that the application does not know
        /// are ignored.
        /// </summary>
        public SortedDictionary<string, List<string>> GetActivityDefNamesByCODef(List<string> coTypesUsed)
        {
            SortedDictionary<string, List<string>> retVal = new SortedDictionary<string, List<string>>();
            foreach (CostObjectDefinition cod in myApp.CostObjectDefinitions)
            {
                if (coTypesUsed.Contains(cod.Name))
                {
                    List<string> actlist = new List<string>();
                    foreach (ActivityDefinition act in cod.ActivityDefinitions)
                    {
                        actlist.Add(act.Name);
                    }

                    retVal.Add(cod.Name, actlist);
                }
            }
            return retVal;
        }

        /// <summary>
        /// Requires an open project. It flattens all worksheet sets into 21-cell rows: 0 set, 1
        /// cost object, 2 activity, 3 resource, 4 multiplier, 5 unit cost, 6 unit cost unit, 7
        /// overhead, 8 overtime, 9 cost of money, 10 fee or profit, 11 G&amp;A, 12 escalation, 13
        /// economic base year, 14 material burden, 15 availability, 16 availability unit, 17 time
        /// worked, 18 time worked unit, 19 distribution, 20 country.
        /// </summary>
        public List<List<string>> GetWorkSheetDataDump()
        {
            if (myProj == null)
            {
                throw new Exception("GetWorksheetDataDump called when Project not open");
            }

            List<List<string>> retVal = new List<List<string>>();
            foreach (WorksheetSet srcWS in myProj.WorksheetSets)
            {
                string wsName = srcWS.Name;
                foreach (WorksheetCostObject srcWCO in srcWS.WorksheetCostObjects)
                {
                    foreach (WorksheetActivity srcWA in srcWCO.WorksheetActivities)
                    {

                        // Each activity yields one row with "Activity Multiplier" in the resource
                        // column, placed ahead of its resource rows and carrying the activity
                        // multiplier.
                        List<string> actRow = new List<string>();
                        actRow.Add(wsName);
                        actRow.Add(srcWCO.Name);
                        actRow.Add(srcWA.Name);
                        actRow.Add("Activity Multiplier");
                        actRow.Add(srcWA.Multiplier.ToString());
                        // The activity row is completed and added lazily on the first resource, so
                        // an activity with no resources produces no rows at all.
                        bool actRowAdded = false;

                        foreach (WorksheetResource srcWR in srcWA.WorksheetResources)
                        {
                            try
                            {
                                // Pads to the same 21 cells. Seven empties fill columns 5 to 11,
                                // the first resource's escalation goes in 12, seven more empties
                                // fill 13 to 19, and the set's country goes in 20.
                                if (!actRowAdded)
                                {
                                    actRow.Add(string.Empty);
                                    actRow.Add(string.Empty);
                                    actRow.Add(string.Empty);
                                    actRow.Add(string.Empty);
                                    actRow.Add(string.Empty);
                                    actRow.Add(string.Empty);
                                    actRow.Add(string.Empty);
                                    actRow.Add(srcWR.Escalation.Name);
                                    actRow.Add(string.Empty);
                                    actRow.Add(string.Empty);
                                    actRow.Add(string.Empty);
                                    actRow.Add(string.Empty);
                                    actRow.Add(string.Empty);
                                    actRow.Add(string.Empty);
                                    actRow.Add(string.Empty);
                                    actRow.Add(srcWS.Country.Name);
                                    retVal.Add(actRow);
                                    actRowAdded = true;
                                }

                                List<string> resRow = new List<string>();
                                resRow.Add(wsName);
                                resRow.Add(srcWCO.Name);
                                resRow.Add(srcWA.Name);
                                resRow.Add(srcWR.Name);
                                resRow.Add(srcWR.Multiplier.ToString());

                                // Labor-only fields get null for material and other resources, so
                                // later columns stay aligned.
                                if (srcWR.ResourceType == ResourceTypes.Labor)
                                {
                                    resRow.Add(srcWR.UnitCost.ToString());
                                    // UnitCostUnitString turns the unit enum into a code string;
                                    // units other than the two it handles export as empty.
                                    resRow.Add(UnitCostUnitString(srcWR.UnitCostUnit));
                                    resRow.Add(srcWR.Overhead.ToString());
                                    resRow.Add(srcWR.Overtime.ToString());
                                }
                                else
                                {
                                    resRow.Add(null);
                                    resRow.Add(null);
                                    resRow.Add(null);
                                    resRow.Add(null);
                                }
                                resRow.Add(srcWR.CostOfMoney.ToString());
                                resRow.Add(srcWR.FeeOrProfit.ToString());
                                resRow.Add(srcWR.GeneralAndAdministrative.ToString());
                                resRow.Add(srcWR.Escalation.Name);
                                if (srcWR.ResourceType == ResourceTypes.Labor)
                                {
                                    resRow.Add(srcWR.EconomicBaseYear.ToShortDateString());
                                }
                                else
                                {
                                    resRow.Add(null);
                                }
                                if (srcWR.ResourceType == ResourceTypes.Material)
                                {
                                    resRow.Add(srcWR.MaterialBurden.ToString());
                                }
                                else
                                {
                                    resRow.Add(null);
                                }
                                if (srcWR.ResourceType == ResourceTypes.Labor)
                                {
                                    resRow.Add(srcWR.Availability.ToString());
                                    resRow.Add(srcWR.AvailabilityUnit);
                                    resRow.Add(srcWR.TimeWorked.ToString());
                                    // Any time-worked unit other than HoursPerWeek exports as
                                    // "Hours Per Year". AddWorksheetsToProject maps that exact
                                    // text back and treats every other non-empty text as per week.
                                    string temp = "Hours Per Year";
                                    if (srcWR.TimeWorkedUnit == TimeWorkedUnits.HoursPerWeek)
                                    {
                                        temp = "Hours Per Week";
                                    }
                                    resRow.Add(temp);
                                }
                                else
                                {
                                    resRow.Add(null);
                                    resRow.Add(null);
                                    resRow.Add(null);
                                    resRow.Add(null);
                                }
                                resRow.Add(srcWR.Distribution.ToString());
                                resRow.Add(srcWS.Country.Name);
                                retVal.Add(resRow);
                            }
                            catch (Exception ex)
                            {
                                string bypass = string.Concat(srcWR.Name, " : ", ex.Message);
                                throw;
                            }
                        }
                    }
                }
            }
            return retVal;
        }

        /// <summary>
        /// Reads the worksheet data through a grid view instead of object by object. The calls run
        /// in this order: options for the view name, the project token set to the project id,
        /// GetGridOptions on those options, then GetDataSet. Descriptor and grid index 0 are read.
        /// </summary>
        public object[,] GetWorksheetDataDumpFast() 
        {
            if (myProj == null)
            {
                throw new Exception("GetWorksheetDataDump called when Project not open");
            }

            string viewName = "CWorksheetDataViewLogic";

            TruePlanningApi_16_1.GridOptions options = myApp.NewGridOptions(viewName);
            options.SetFeatureValue("ProjectToken", myProj.Id);
            myApp.GetGridOptions(options);
            TruePlanningApi_16_1.DataSet rawData = myApp.GetDataSet(options);
            object[,] colheaders = (object[,])rawData.GetRowDescriptor(0);
            object[,] rowheaders = (object[,])rawData.GetColumnDescriptor(0);
            object[,] gridvalues = (object[,])rawData.GetGrid(0);
            int gRow = gridvalues.GetLength(0);
            // Grid size comes from the first dimension of the two descriptors. No header row is
            // added, unlike GetAttributeData and the other views, which use the header overload.
            return ConvertTuplesToGrid(gridvalues, colheaders.GetLength(0), rowheaders.GetLength(0)); 
        }

        public void FillExcelRowFromTPDataForNotes(TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList)
        {
            // There are six fixed cells here, the cost-object note following the worksheet set.
            // Column id 6 therefore lands at index 6, one cell to the right of where
            // FillExcelRowFromTPData puts it for the same catalog.
            List<string> row = new List<string>();

            if (!myCOs.Keys.Contains(node.Id))
            {
                throw new Exception("Cost Object Node ID not found in TruePlanning project");
            }

            CostObject co = myCOs[node.Id];
            row.Add(node.Order.ToString());
            row.Add(node.Indent.ToString());
            row.Add(node.CODefName);
            row.Add(node.COCustName);
            row.Add(co.WorksheetSet.Name);
            row.Add(co.Note);
            
            SortedDictionary<int, string> vals = new SortedDictionary<int, string>();

            // Every catalog input, temporal or not, gets its note text in its column; catalogs
            // from FillAllInputsListForNotes supply the temporal ones.
            List<string> cInputNames = cList.GetInputsForCatalog(co.Definition.Name);
            foreach (string iname in cInputNames)
            {
                Input ipt = co.Inputs.ItemByName(iname);
                
                    int colId = cList.GetColIdForInput(node.CODefName, ipt.Definition.Name);
                    if (colId > 0)
                    {
                        try
                        {
                            string s = GetStr(ipt.Note);
                            vals.Add(colId, s);
                        }
                        catch (Exception ex)
                        {
                            string s = string.Concat(ex.Message, " ", ipt.Definition.Name);
                        }
                    }                
            }

            int totalCols = cList.GetCountAllInputs();
            totalCols = totalCols + 6;
            // Same layout loop as FillExcelRowFromTPData: column ids 6 through the total count
            // plus 5, null where an input has no note cell.
            for (int startingInput = 6; startingInput < totalCols; startingInput++)
            {
                if (vals.Keys.Contains(startingInput))
                {
                    row.Add(vals[startingInput]);
                }
                else
                {
                    row.Add(null);
                }
            }

            data.Add(row);
            foreach (TPCostObjectBase child in node.GetChildren())
            {
                FillExcelRowFromTPDataForNotes(child, ref data, cList);
            }
        }

        /// <summary>
        /// Writes notes in a tall layout. Each cost object gets one seven-cell row: order, indent,
        /// definition, name, worksheet set, an empty cell and the cost-object note. One row then
        /// follows for each input with a non-empty note: five empties, the input definition name
        /// and the note. Input names share the sixth column and all notes share the seventh.
        /// </summary>
        public void FillExcelRowFromTPDataForNotesTransposed(TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList)
        {


            if (!myCOs.Keys.Contains(node.Id))
            {
                throw new Exception("Cost Object Node ID not found in TruePlanning project");
            }

            CostObject co = myCOs[node.Id];

            List<string> cInputNames = cList.GetInputsForCatalog(co.Definition.Name);

            List<string> row = new List<string>();

            row.Add(node.Order.ToString());
            row.Add(node.Indent.ToString());
            row.Add(node.CODefName);
            row.Add(node.COCustName);
            row.Add(co.WorksheetSet.Name);
            row.Add("");
            row.Add(co.Note);
            data.Add(row);

            SortedDictionary<int, string> vals = new SortedDictionary<int, string>();

            foreach (string iname in cInputNames)
            {
                List<string> row2 = new List<string>();
                Input ipt = co.Inputs.ItemByName(iname);
                bool bAdd = false;

                if (ipt.Note != null)
                {
                    if (ipt.Note.Length > 0)
                    {
                        bAdd = true;
                    }
                }

                if (bAdd)
                {
                    row2.Add(string.Empty);
                    row2.Add(string.Empty);
                    row2.Add(string.Empty);
                    row2.Add(string.Empty);
                    row2.Add(string.Empty);
                    row2.Add(ipt.Definition.Name);
                    row2.Add(ipt.Note);
                    data.Add(row2);
                }

                 
            }

            // Children follow after the node's note rows, which keeps pre-order.
            foreach (TPCostObjectBase child in node.GetChildren())
            {
                FillExcelRowFromTPDataForNotesTransposed(child, ref data, cList);
            }
        }

        /// <summary>
        /// Works independently of myApp and myProj. It opens fileName in its own application,
        /// calculates, reads the activity/resource detail view into a grid with a header row, then
        /// closes the project and that application.
        /// </summary>
        public object[,] GetActResData(string fileName) 
        {         
            IApplication app = new TruePlanningApi_16_1.Application();

            Project proj = app.OpenProject(fileName, Type.Missing, Type.Missing);
            proj.Calculate();

            String viewName = "CProjectElementActResDetailDataEngine";
            TruePlanningApi_16_1.GridOptions options = app.NewGridOptions(viewName);

            options.SetFeatureValue("ProjectToken", proj.Id);
            app.GetGridOptions(options);
            TruePlanningApi_16_1.DataSet rawData = app.GetDataSet(options);
            object[,] colheaders = (object[,])rawData.GetRowDescriptor(0);
            object[,] rowheaders = (object[,])rawData.GetColumnDescriptor(0);
            object[,] gridvalues = (object[,])rawData.GetGrid(0);
            int gRow = colheaders.GetLength(0);            
            // The row count comes from colheaders and the header cells from rowheaders' first
            // column; the result has one extra row for the headers.
            object[,] retVal = this.ConvertTuplesToGrid(gridvalues, gRow, rowheaders);
            proj.Close();
            app.CloseApplication();
            return retVal;
        }

        /// <summary>
        /// Same grid read as GetWorksheetDataDumpFast, but for the attribute view on the open
        /// project. The result has header cells in row 0 and tuple rows shifted down by one.
        /// </summary>
        public Object[,] GetAttributeData()
        {
            if (myProj == null)
            {
                throw new Exception("GetWorksheetDataDump called when Project not open");
            }

            String viewName = "CProjectElementAttributeDataEngine";
            TruePlanningApi_16_1.GridOptions options = myApp.NewGridOptions(viewName);

            // Use the ID of your project; e.g. myProject.ID
            String MyProjectToken = myProj.Id;

            options.SetFeatureValue("ProjectToken", MyProjectToken);
            myApp.GetGridOptions(options);
            TruePlanningApi_16_1.DataSet rawData = myApp.GetDataSet(options);
            object[,] colheaders = (object[,])rawData.GetRowDescriptor(0);
            object[,] rowheaders = (object[,])rawData.GetColumnDescriptor(0);
            object[,] gridvalues = (object[,])rawData.GetGrid(0);
            int gRow = colheaders.GetLength(0);
            int gCol = rowheaders.GetLength(0);
            return this.ConvertTuplesToGrid(gridvalues, gRow, rowheaders);
        }

        /// <summary>
        /// Reads the escalation view exactly as GetAttributeData reads the attribute view.
        /// </summary>
        public Object[,] GetEscalationDataFast()
        {
            if (myProj == null)
            {
                throw new Exception("GetWorksheetDataDump called when Project not open");
            }

            String viewName = "CProjectEscalationDataEngine";
            TruePlanningApi_16_1.GridOptions options = myApp.NewGridOptions(viewName);

            // Use the ID of your project; e.g. myProject.ID
            String MyProjectToken = myProj.Id;

            options.SetFeatureValue("ProjectToken", MyProjectToken);
            myApp.GetGridOptions(options);
            var rawData = myApp.GetDataSet(options);
            object[,] colheaders = (object[,])rawData.GetRowDescriptor(0);
            object[,] rowheaders = (object[,])rawData.GetColumnDescriptor(0);
            object[,] gridvalues = (object[,])rawData.GetGrid(0);
            int gRow = colheaders.GetLength(0);
            int gCol = rowheaders.GetLength(0);
            return this.ConvertTuplesToGrid(gridvalues, gRow, rowheaders);
        }

        /// <summary>
        /// Reads the note view exactly as GetAttributeData reads the attribute view.
        /// </summary>
        public Object[,] GetNoteDataFast()
        {
            if (myProj == null)
            {
                throw new Exception("GetWorksheetDataDump called when Project not open");
            }

            String viewName = "CProjectNoteDataEngine";
            TruePlanningApi_16_1.GridOptions options = myApp.NewGridOptions(viewName);

            // Use the ID of your project; e.g. myProject.ID
            String MyProjectToken = myProj.Id;

            options.SetFeatureValue("ProjectToken", MyProjectToken);
            myApp.GetGridOptions(options);
            var rawData = myApp.GetDataSet(options);
            object[,] colheaders = (object[,])rawData.GetRowDescriptor(0);
            object[,] rowheaders = (object[,])rawData.GetColumnDescriptor(0);
            object[,] gridvalues = (object[,])rawData.GetGrid(0);
            int gRow = colheaders.GetLength(0);
            int gCol = rowheaders.GetLength(0);
            return this.ConvertTuplesToGrid(gridvalues, gRow, rowheaders);
        }

        /// <summary>
        /// Fills basis-of-estimate activities in actList from a project file: resource calculated
        /// dates, activity descriptions, inputs whose values differ from their defaults, and
        /// sensitivity charts for complexity inputs. It opens the file into myApp and myProj,
        /// replacing what they held without releasing it. The finally block closes both through
        /// CloseApplication, on success or error.
        /// </summary>
        public void GetInputNoteDescriptionData(string fileName, ref List<TPBOEAct> actList, GenStatus inGS)
        {
            myApp = new TruePlanningApi_16_1.Application();
            myProj = myApp.OpenProject(fileName, Type.Missing, Type.Missing);

            try
            {
                // Starts at -1 and is incremented before use, so inside the loop it equals i, the
                // zero-based position. It is matched as text against each activity's COOrder, so
                // the third cost object matches COOrder "2".
                int bypass = -1;
                int numCOs = myProj.CostObjects.Count;

                // Maps each level to the index of the most recent cost object seen at that level.
                // Entries are overwritten as the walk moves on but never removed, so deeper levels
                // from earlier branches can remain. GetParentAssembly searches only levels above
                // the current one.
                SortedList<int, int> parentList = new SortedList<int, int>();

                int cnt = 0;
                //for all Costobjects in Project
                for (int i = 0; i < numCOs; i++)
                {
                    // After six cost objects, ReOpenProject reopens the file and gives myProj a
                    // new project object. cnt counts cost objects since the last reopen, so
                    // reopens happen before positions 6, 12, 18 and so on. curCO is fetched by
                    // index after this check, so it always comes from the current project.
                    if (cnt > 5)
                    {
                        ReOpenProject(fileName);
                        cnt = 0;
                    }
                    CostObject curCO = myProj.CostObjects[i];
                    cnt++;
                    bypass++;
                    string coName = curCO.Name;

                    // Recorded before the activity check, so every cost object updates the level
                    // map, including those without matching activities.
                    parentList[curCO.Level] = i;

                    List<TPBOEAct> curActList = new List<TPBOEAct>();
                    // Activities are matched by both name and position, so two cost objects with
                    // the same name keep separate activity lists.
                    foreach (TPBOEAct act in actList)
                    {
                        if (act.COName == coName && act.COOrder == bypass.ToString())
                        {
                            curActList.Add(act);
                        }
                    }
                    // Cost objects with no matching activities are skipped after the level map is
                    // updated.
                    if (Enumerable.Count(curActList) != 0)
                    {
                        //foreach act in TP Cost Object
                        foreach (TPBOEAct tpAct in curActList)
                        {
                            string tpActName = tpAct.Name;
                            // Finds the project activity by the basis-of-estimate activity's name.
                            // Its resources get that activity's calculated dates as month/day/year
                            // text without zero padding.
                            Activity curTPAct = curCO.Activities.ItemByName(tpActName);
                            foreach (TPBOERes res in tpAct.myRes)
                            {
                                res.StartDate = string.Format("{0}/{1}/{2}", curTPAct.CalculatedStartDate.Month, curTPAct.CalculatedStartDate.Day, curTPAct.CalculatedStartDate.Year);
                                res.EndDate = string.Format("{0}/{1}/{2}", curTPAct.CalculatedEndDate.Month, curTPAct.CalculatedEndDate.Day, curTPAct.CalculatedEndDate.Year);
                            }
                            // The description comes from the activity definition, not the
                            // instance.
                            tpAct.Description = curTPAct.Definition.Description;
                        }
                        foreach (Input ip in curCO.Inputs)
                        {
                            // Status text for each input, sent to the caller's GenStatus and
                            // reused as the prefix of sensitivity progress messages.
                            string msg = string.Format("CO: {0} ({1}/{2}) -  Input: {3}", coName, bypass, numCOs, ip.Name);
                            inGS.SendStatus(msg);
                            
                            // Only scalar inputs are considered: temporal and yearly inputs are
                            // skipped, as are names listed in I2S.
                            if( !ip.Definition.IsTemporal && !ip.Definition.IsYearly)
                            {
                                string tempName = ip.Definition.Name;
                                if (!I2S.Contains(tempName))
                                {                                    
                                    string a = GetStr(ip.Value);
                                    string b = GetStr(ip.DefaultValue);
                                    double dA, dB;
                                    // Net rule: an input is kept only when both value and default
                                    // parse as numbers and differ. Value 3 with default 2.5
                                    // passes. Text such as "Yes" against "No" fails both parses,
                                    // leaving dA and dB at 0, so the input is skipped. One numeric
                                    // and one text value also fail, because the TryParse results
                                    // differ.
                                    if (double.TryParse(a, out dA) == double.TryParse(b, out dB) && dA != dB)
                                    {
                                        a = a.Trim();
                                        b = b.Trim();
                                        if (a != b || !string.IsNullOrEmpty(ip.Note))
                                        {
                                            TPBOEInput tempInput = new TPBOEInput();
                                            tempInput.Name = ip.Definition.Name;
                                            tempInput.DefaultValue = GetStr(ip.DefaultValue);
                                            tempInput.Value = GetStr(ip.Value);
                                            tempInput.Description = GetStr(ip.Definition.Description);
                                            // ipb is the same object as tempInput. That single
                                            // instance is added to every matching activity's
                                            // inputs list, so a change to it shows in all of them.
                                            TPBOEInput ipb = tempInput;
                                            ipb.Note = ip.Note;
                                            if (!string.IsNullOrEmpty(curCO.Note))
                                            {
                                                // The cost-object note is appended after the input
                                                // note with a " \nCost Object Note: " label.
                                                ipb.Note = ipb.Note + " \nCost Object Note: " + curCO.Note;
                                            }
                                            // curActInputList is built in the same order as
                                            // curActList, so index j of one names the project
                                            // activity for index j of the other. RunSensitivity
                                            // relies on that pairing.
                                            List<Activity> curActInputList = new List<Activity>();
                                            for (int j = 0; j < Enumerable.Count(curActList); j++)
                                            {
                                                TPBOEAct curAct = curActList[j];
                                                curActInputList.Add(curCO.Activities.ItemByName(curAct.Name));
                                                curAct.inputs.Add(ipb);
                                            }
                                            // Inputs whose definition name contains "COMPLEXITY",
                                            // in any case, get sensitivity charts.
                                            if (ip.Definition.Name.ToUpper().Contains("COMPLEXITY"))
                                            {
                                                CostObject parentCO = null;
                                                // For the internal type "Hardware COTS", the chart
                                                // tracks a parent assembly's cost instead of the
                                                // activities' own costs. The exception for a missing
                                                // parent is raised outside the try below, so it ends
                                                // the whole run.
                                                if (curCO.Definition.InternalName == "Hardware COTS")
                                                {
                                                   parentCO = GetParentAssembly(parentList, myProj, curCO.Level);

                                                    if (parentCO == null)
                                                    {
                                                        throw new Exception("Cost Object: " + curCO.Name + " is of type: " + curCO.Definition.InternalName +
                                                            ". This type should have its sensitivity analsys performed against a parent assembly, but one was not found in the PBS");
                                                    }
                                                }
                                                try
                                                {
                                                    RunSensitivity(myProj, ip, parentCO, curActInputList, ref curActList, inGS, msg);
                                                }
                                                catch (Exception ex)
                                                {
                                                    // Other sensitivity errors are appended to
                                                    // BOE_Error_Log.txt beside the project file, and
                                                    // processing moves on to the next input.
                                                    string home = Path.GetDirectoryName(fileName);
                                                    home = Path.Combine(home, "BOE_Error_Log.txt");
                                                    LogMsg("GetNoteDescriptionData.RunSensitivity Error: " + curCO.Name + "-" + ip.Name + " - " + ex.ToString(), home);
                                                }
                                            }
                                        }
                                    }
                                }                                
                            }
                        }
                    }
                }
            }
            finally
            {
                // myProj and myApp are closed but not cleared, so after this method they still
                // refer to closed objects.
                if(myProj != null)
                {
                    myProj.Close();
                }
                if(myApp != null)
                {
                    myApp.CloseApplication();
                }
            }
        }

        #region Helper Methods

        /// <summary>
        /// Creates an instance of a new project in TruePlanning
        /// Requires the TPProject instance to have all fields
        /// populated prior to calling.
        /// </summary>
        /// <param name="newProj"></param>
        public void CreateProject(ref TPProject newProj)
        {
            // Closes any open project and releases the application first, then creates a new
            // application and resets disposed.
            CloseProject();
            CloseSessionAndApp();

            myApp = (TruePlanningApi_16_1.IApplication)(new TruePlanningApi_16_1.Application());
            disposed = false;
            Country country = null;
            // The country must match newProj.Country exactly; with no match the method throws
            // before creating the project.
            foreach (Country c in myApp.Countries)
            {
                if (c.Name == newProj.Country)
                {
                    country = c;
                    break;
                }                
            }
            if(country == null)
            {
                throw new Exception("Country: " + newProj.Country + " not found");
            }
            // An escalation name with no match leaves esc null, and that null is passed to
            // NewProject.
            GlobalEscalation esc = null;
            foreach(GlobalEscalation e in myApp.GlobalEscalations)
            {
                if( e.Name == newProj.Escalation)
                {
                    esc = e;
                    break;
                }
            }
            myProj = myApp.NewProject(newProj.Name, country, esc, Type.Missing, 0);
            // The created project's name is copied back into newProj.
            newProj.Name = myProj.Name;
            myProj.StartDate = newProj.StartDate;
            myProj.EndDate = newProj.EndDate;
            myProj.IsApplyEscalation = newProj.IsApplyEscalation;
            // EconBaseYear is stored as the project's ExchangeRateYear; GetProjectData reads it
            // back from the same property.
            myProj.ExchangeRateYear = newProj.EconBaseYear;
            int year = 0;
            // A FiscalYear that is not an integer string leaves the project's fiscal year as
            // NewProject set it.
            if( int.TryParse(newProj.FiscalYear, out year) )
            {
                myProj.FiscalYear = year;
            }
            myProj.OutputYear = newProj.OutputYear;
        }

        
        /// <summary>
        /// Sums the monthly cost and labor vectors of a resource into calendar and fiscal year totals.
        /// </summary>
        /// <param name="tpRes"></param>
        /// <returns></returns>
        public List<SortedDictionary<int, double>> FillTPResourcePeriods(TPResource tpRes, DateTime startDate, int fiscalMonth)
        {
            // Returns four maps in a fixed order: [0] estimated cost per calendar year, [1] labor
            // hours per calendar year, [2] estimated cost per fiscal year, [3] labor hours per
            // fiscal year. monthlyData holds the calendar-year totals keyed by year. The two hours
            // maps stay empty for non-labor resources.
            SortedDictionary<int, double> monthlyData = new SortedDictionary<int, double>();
            SortedDictionary<int, double> annualHoursData = new SortedDictionary<int, double>();


            SortedDictionary<int, double> fiscalEstCost = new SortedDictionary<int, double>();
            SortedDictionary<int, double> fiscalAnnualHoursData = new SortedDictionary<int, double>();

            // Requires an open project; the cost object, activity and resource are looked up again
            // by the ids stored on tpRes.
            CostObject co = myProj.CostObjects.ItemById(tpRes.COId.ToString());
            Activity act = co.Activities.ItemById(tpRes.ActId.ToString());

            Resource res = act.Resources.ItemById(tpRes.ResId.ToString());
            monthlyData = new SortedDictionary<int, double>();

            // Each vector element is one month, starting at startDate's month. cntMonth starts one
            // below it so the first increment lands on the start month, and passing 12 closes the
            // year. Example: a November start with four values m1 to m4 gives {Y: m1+m2, Y+1:
            // m3+m4}. An empty vector still yields {startYear: 0}.
            int cntMonth = startDate.Month - 1;
            int cntYear = startDate.Year;
            double cntCost = 0.0;

            foreach (Object ooo in res.EstimatedCostVector)
            {
                double jj = Convert.ToDouble(ooo);
                ++cntMonth;
                if (cntMonth > 12)
                {
                    cntMonth = 1;
                    monthlyData.Add(cntYear, cntCost);
                    ++cntYear;
                    cntCost = 0.0;
                }
                cntCost += jj;
            }
            monthlyData.Add(cntYear, cntCost);
            cntCost = 0.0;

            fiscalEstCost = new SortedDictionary<int, double>();
            DateTime dt = startDate;
            // Fiscal totals: GetFiscalYear gives each month's fiscal year, and a total is closed
            // whenever it rises. Example with fiscalMonth 10 and a September start: September is
            // FY Y, October and November are FY Y+1, so three values give {Y: m1, Y+1: m2+m3}.
            int fiscalYear = GetFiscalYear(dt, fiscalMonth);
            foreach (Object ooo in res.EstimatedCostVector)
            {
                double jj = Convert.ToDouble(ooo);
                cntYear = GetFiscalYear(dt, fiscalMonth);
                if (cntYear > fiscalYear)
                {
                    fiscalEstCost.Add(fiscalYear, cntCost);
                    cntMonth = 1;
                    fiscalYear = cntYear;
                    cntCost = 0.0;
                }
                cntCost += jj;
                dt = dt.AddMonths(1);
            }
            // The last open total is stored under the fiscal year of the final month.
            fiscalEstCost.Add(cntYear, cntCost);
            cntCost = 0.0;



            annualHoursData = new SortedDictionary<int, double>();
            // Hours are summed only for labor resources, with the same calendar and fiscal rules
            // as cost.
            if (res.Definition.ResourceType == ResourceTypes.Labor)
            {
                cntMonth = startDate.Month - 1;
                cntYear = startDate.Year;
                cntCost = 0.0;

                foreach (Object ooo in res.LaborRequirementVector)
                {
                    double jj = Convert.ToDouble(ooo);
                    ++cntMonth;
                    if (cntMonth > 12)
                    {
                        cntMonth = 1;
                        annualHoursData.Add(cntYear, cntCost);
                        ++cntYear;
                        cntCost = 0.0;
                    }
                    cntCost += jj;
                }
                annualHoursData.Add(cntYear, cntCost);
                cntCost = 0.0;

                fiscalAnnualHoursData = new SortedDictionary<int, double>();
                dt = startDate;
                fiscalYear = GetFiscalYear(dt, fiscalMonth);
                foreach (Object ooo in res.LaborRequirementVector)
                {
                    double jj = Convert.ToDouble(ooo);
                    cntYear = GetFiscalYear(dt, fiscalMonth);
                    if (cntYear > fiscalYear)
                    {
                        fiscalAnnualHoursData.Add(fiscalYear, cntCost);
                        cntMonth = 1;
                        fiscalYear = cntYear;
                        cntCost = 0.0;
                    }
                    cntCost += jj;
                    dt = dt.AddMonths(1);
                }
                fiscalAnnualHoursData.Add(cntYear, cntCost);
            }

            return new List<SortedDictionary<int, double>>()
            {
                {monthlyData},
                {annualHoursData},
                {fiscalEstCost},
                {fiscalAnnualHoursData}                
            };
        }
        
        /// <summary>
        /// This method returns a list of all inputs available for all CO Types in the loaded TP project
        /// </summary>
        /// <returns></returns>
        public List<TPCatalog> FillAllInputsList()
        {
            // Builds one catalog per cost-object definition the application knows, whether or not
            // the project uses it, listing every input definition. Spread type is mapped only for
            // temporal inputs; non-temporal ones keep TPInputDef's default.
            List<TPCatalog> retVal = new List<TPCatalog>();
            foreach (CostObjectDefinition coDef in myApp.CostObjectDefinitions)
            {
                TPCatalog catalog = new TPCatalog();
                catalog.Name = coDef.Name;
                catalog.InternalName = coDef.InternalName;
                foreach (InputDefinition iDef in coDef.InputDefinitions)
                {
                    TPInputDef def = new TPInputDef();
                    def.Name = iDef.Name;
                    def.InternalName = iDef.InternalName;
                    def.isSpread = iDef.IsTemporal;
                    if (def.isSpread)
                    {
                        if (iDef.SpreadType == SpreadTypes.Cumulative)
                        {
                            def.SpreadType = TPInputDef.TPInputDefSpreadType.Cumulative;
                        }
                        else if (iDef.SpreadType == SpreadTypes.Rate)
                        {
                            def.SpreadType = TPInputDef.TPInputDefSpreadType.Rate;
                        }
                        else if (iDef.SpreadType == SpreadTypes.Total)
                        {
                            def.SpreadType = TPInputDef.TPInputDefSpreadType.Total;
                        }
                        else
                        {
                            def.SpreadType = TPInputDef.TPInputDefSpreadType.Undefined;
                        }
                    }
                    // Input definition ids are parsed as Guids; an id not in Guid format makes the
                    // Guid constructor throw.
                    def.Id = new Guid(iDef.Id);
                    catalog.inputs.Add(def);
                }
                retVal.Add(catalog);
            }
            return retVal;
        }

        /// <summary>
        /// This method returns a list of CO Definitions based on the UsedCONames list that contains
        /// a list of CO names from the current project
        /// 
        /// This version will serve the purpose of filling in the TPInputDefs for each of the TPCatalog objects as well
        /// </summary>
        /// <returns></returns>
        public List<TPCatalog> FillAllInputsList(List<string> UsedCONames)
        {
            // Same catalog shape, but only for the definition names given; each name must resolve
            // through ItemByName.
            List<TPCatalog> retVal = new List<TPCatalog>();
            foreach (string name in UsedCONames)
            {
                CostObjectDefinition coDef = myApp.CostObjectDefinitions.ItemByName(name);
                TPCatalog catalog = new TPCatalog();
                catalog.Name = coDef.Name;
                catalog.InternalName = coDef.InternalName;
                foreach (InputDefinition iDef in coDef.InputDefinitions)
                {
                    TPInputDef def = new TPInputDef();
                    def.Name = iDef.Name;
                    def.InternalName = iDef.InternalName;
                    def.isSpread = iDef.IsTemporal;
                    if (def.isSpread)
                    {
                        if (iDef.SpreadType == SpreadTypes.Cumulative)
                        {
                            def.SpreadType = TPInputDef.TPInputDefSpreadType.Cumulative;
                        }
                        else if (iDef.SpreadType == SpreadTypes.Rate)
                        {
                            def.SpreadType = TPInputDef.TPInputDefSpreadType.Rate;
                        }
                        else if (iDef.SpreadType == SpreadTypes.Total)
                        {
                            def.SpreadType = TPInputDef.TPInputDefSpreadType.Total;
                        }
                        else
                        {
                            def.SpreadType = TPInputDef.TPInputDefSpreadType.Undefined;
                        }
                    }
                    def.Id = new Guid(iDef.Id);
                    catalog.inputs.Add(def);
                }
                retVal.Add(catalog);
            }
            return retVal;
        }

        
        /// <summary>
        /// Sets an instance for attribute catalog for 'System Folder' that contains all inputs in the loaded project.
        /// </summary>
        /// <returns></returns>
        public TPCatalog GetSystemFolderInputsForCurrentPBS()
        {
            // The catalog name and internal name come from the "System Folder" definition, but its
            // inputs come from the project's first cost-object instance, so the list shows the
            // inputs that instance actually has.
            CostObjectDefinition sysCODef = myApp.CostObjectDefinitions.ItemByInternalName("System Folder");

            TPCatalog catalog = new TPCatalog();
            catalog.Name = sysCODef.Name;
            catalog.InternalName = sysCODef.InternalName;
            foreach(Input inp in myProj.CostObjects[0].Inputs)
            {                
                InputDefinition iDef = inp.Definition;
                TPInputDef def = new TPInputDef();
                def.Name = iDef.Name;
                def.InternalName = iDef.InternalName;
                def.isSpread = iDef.IsTemporal;
                if (def.isSpread)
                {
                    if (iDef.SpreadType == SpreadTypes.Cumulative)
                    {
                        def.SpreadType = TPInputDef.TPInputDefSpreadType.Cumulative;
                    }
                    else if (iDef.SpreadType == SpreadTypes.Rate)
                    {
                        def.SpreadType = TPInputDef.TPInputDefSpreadType.Rate;
                    }
                    else if (iDef.SpreadType == SpreadTypes.Total)
                    {
                        def.SpreadType = TPInputDef.TPInputDefSpreadType.Total;
                    }
                    else
                    {
                        def.SpreadType = TPInputDef.TPInputDefSpreadType.Undefined;
                    }
                }
                def.Id = new Guid(iDef.Id);
                catalog.inputs.Add(def);
            }
            return catalog;
        }

        /// <summary>
        /// This method adds escalation sets to a TP project
        /// </summary>
        /// <param name="escList"></param>
        public void AddEscalations(List<TPEscalation> escList)
        {
            // Merges by escalation name: an existing project escalation is updated in place,
            // otherwise a new one is created. In both cases only the years present in YearData are
            // written.
            if (myProj == null)
            {
                throw new Exception("Add Escalations called when myProj is null");
            }
            foreach (TPEscalation esc in escList)
            {
                bool bFound = false;
                foreach (Escalation pEsc in myProj.Escalations)
                {
                    if (pEsc.Name == esc.Name)
                    {
                        bFound = true;
                        pEsc.YearOfEconomics = esc.YearOfEcon;
                        pEsc.StartOfFiscalYear = esc.StartOfFY;
                        // The country changes only when the names differ and a country of that
                        // name exists. The search has no break, so the last match wins.
                        if (pEsc.Country.Name != esc.Country)
                        {
                            Country cc = null;
                            foreach (Country c in myApp.Countries)
                            {
                                if (c.Name == esc.Country)
                                {
                                    cc = c;
                                }
                            }
                            if (cc != null)
                            {
                                pEsc.Country = cc;
                            }
                        }
                        foreach (KeyValuePair<int, double> ent in esc.YearData)
                        {
                            pEsc[ent.Key] = ent.Value;
                        }
                        break;
                    }
                }
                if (!bFound)
                {
                    // New escalations take their country by exact name through ItemByName.
                    Country c = myApp.Countries.ItemByName(esc.Country);
                    Escalation newEsc = myProj.Escalations.New(esc.Name, c, esc.YearOfEcon, esc.StartOfFY);
                    foreach (KeyValuePair<int, double> y in esc.YearData)
                    {
                        newEsc[y.Key] = y.Value;
                    }
                }
            }
        }
        /// <summary>
        /// This method adds CostObjects and their parents to a project maintaining all required linkages
        /// </summary>
        /// <param name="sysFolder"></param>
        public void CreateSysFolderAndChildrenInTP(ref TPCostObjectBase sysFolder)
        {
            // Rebuilds myCOs and myCOsOrderMap while creating the tree in the open project. The
            // project's first cost object is used as the root with order 0, and the root node's Id
            // is overwritten with its id. Descendants are created in pre-order and numbered 1, 2,
            // 3 and so on. Example: a root with children A (which has child A1) and B gives A=1,
            // A1=2, B=3.
            if (myProj == null)
            {
                throw new Exception("CreateCOsInTP called when project not open");
            }
            myCOs = new SortedDictionary<Guid, CostObject>();

            CostObject sysCO = myProj.CostObjects[0];
            myCOs.Add(new Guid(sysCO.Id), sysCO);
            sysFolder.Id = new Guid(sysCO.Id);
            int coOrder = 0;
            myCOsOrderMap = new SortedDictionary<int, Guid>();
            myCOsOrderMap.Add(coOrder, sysFolder.Id);

            if (sysFolder.isParent)
            {
                TPCostObjectNode tempNode = sysFolder as TPCostObjectNode;
                if (tempNode != null)
                {
                    // GetChildren is called again on every pass; each child's Id is rewritten by
                    // the recursive call.
                    for (int i = 0; i < Enumerable.Count(tempNode.GetChildren()); i++)
                    {
                        TPCostObjectBase child = tempNode.GetChildren()[i];
                        CreateCostObjectsInTP(sysFolder, ref child, ref coOrder);
                    }
                }
            }
        }
        /// <summary>
        /// This method adds CostObjectBase objects and their parents to a project maintaining all required linkages
        /// </summary>
        /// <param name="parentCO"></param>
        /// <param name="co"></param>
        /// <param name="coOrder"></param>
        private void CreateCostObjectsInTP(TPCostObjectBase parentCO, ref TPCostObjectBase co, ref int coOrder)
        {
            // The parent must already be in myCOs, which pre-order creation guarantees. The new
            // cost object is created as a child of the parent's TP object, and its Id is written
            // back to the tree node so later row and setter methods can find it.
            if (myProj == null)
            {
                throw new Exception("CreateCostObjectsInTP called when project not open");
            }
            if (!myCOs.Keys.Contains(parentCO.Id))
            {
                throw new Exception("CreateCostObjectsInTP called with a parent CO not in the list of COs already created");
            }
            CostObject tpCOParent = myCOs[parentCO.Id];
            // GetCODef returns null when no definition has this name, and that null is passed on
            // to New.
            CostObjectDefinition coDef = GetCODef(co.CODefName);
            CostObject curTPCO = tpCOParent.New(coDef, co.COCustName, InsertAs.Child);
            co.Id = new Guid(curTPCO.Id);
            myCOs.Add(co.Id, curTPCO);

            // coOrder is shared by ref across the whole recursion, so order numbers follow
            // creation order.
            ++coOrder;
            myCOsOrderMap.Add(coOrder, co.Id);

            if (co.isParent)
            {
                TPCostObjectNode tempNode = co as TPCostObjectNode;
                if (tempNode != null)
                {
                    for (int i = 0; i < Enumerable.Count(tempNode.GetChildren()); i++)
                    {
                        TPCostObjectBase child = tempNode.GetChildren()[i];
                        CreateCostObjectsInTP(co, ref child, ref coOrder);
                    }
                }
            }
        }
        /// <summary>
        /// This method adds worksheets to a project in TruePlanning.
        /// Note: This will NOT overwrite existing WorkSheetSets
        ///       This will NOT add WorkSheetSets where at least one CO type does not exist in the project
        /// </summary>
        /// <param name="values"></param>
        /// <param name="rowcnt"></param>
        /// <param name="colCnt"></param>
        /// <param name="headers"></param>
        public void AddWorksheetsToProject(object[,] values, int rowcnt, int colCnt, SortedDictionary<string, int> headers)
        {
            // Builds the list of definition names present in myCOs before anything else, so the
            // cost-object map must already exist.
            List<string> coTypes = new List<string>();
            foreach(var item in myCOs)
            {
                if (!coTypes.Contains(item.Value.Definition.Name))
                {
                    coTypes.Add(item.Value.Definition.Name);
                }
            }
            if (myProj == null)
            {
                throw new Exception("AddWorksheetsToProject called when Project not open");
            }
            // Starts from the existing worksheet set named "A". A new set is created whenever the
            // Worksheet Name cell differs from the current set's name, so rows for one set are
            // expected to be contiguous; returning to an earlier name creates another set.
            WorksheetSet lastSet = myProj.WorksheetSets.ItemByName("A");                        
            WorksheetActivity lastAct = null;            

            // Row 1 holds the headers and data starts at row 2. headers maps each header text to
            // the column index used with values.
            for (int row = 2; row <= rowcnt; ++row)
            {
                string wsName = GetValOrEmptyString(values, row, headers["Worksheet Name"]);
                
                double multiplier = 0.0;
                        WorksheetResource resource;
                        if( lastSet.Name != wsName)
                        {
                            // The new set's country and escalation come from this row; if either
                            // name fails to resolve, the method throws.
                            string country = GetValOrEmptyString(values, row, headers["Country"]);
                            Country c = GetCountryByName(country);
                            if (c == null)
                            {
                                throw new Exception("Country not found: " + country + " Please verify Worksheet data in the Excel file");   
                            }
                            string esc = GetValOrEmptyString(values, row, headers["Escalation"]);
                            Escalation e = GetEscalationByName(esc);
                            if (e == null)
                            {
                                throw new Exception("Escalation not found: " + esc + " Please verify Worksheet data in Excel file");   
                            }
                            //create WorkSheet
                            lastSet = myProj.WorksheetSets.New(wsName, c, e);
                        }
                        // From here wsName holds whichever cell is being read. Worksheet cost
                        // objects are named by definition name, and rows whose name is not a
                        // definition used in the project are skipped.
                        wsName = GetValOrEmptyString(values, row, headers["Cost Object Name"]);
                        if (coTypes.Contains(wsName))
                        {
                            //create CO
                            WorksheetCostObject lastCO = lastSet.WorksheetCostObjects.ItemByName(wsName);
                            wsName = GetValOrEmptyString(values, row, headers["Activity Name"]);
                            lastAct = lastCO.WorksheetActivities.ItemByName(wsName);
                            multiplier = 0.0;
                            wsName = GetValOrEmptyString(values, row, headers["Resource Name"]);
                            // An "Activity Multiplier" row sets only the activity multiplier; an
                            // unparseable value becomes 0.
                            if( wsName == "Activity Multiplier")
                            {
                                //set multiplier
                                wsName = GetValOrEmptyString(values, row, headers["Multiplier"]);
                                if (!double.TryParse(wsName, out multiplier))
                                {
                                    multiplier = 0.0;
                                }
                                lastAct.Multiplier = multiplier;
                            } 
                            else
                            {
                                // Resource rows: each field is written only when its cell is
                                // non-empty, and a non-numeric cell writes 0.0 rather than leaving
                                // the field unchanged.
                                resource = lastAct.WorksheetResources.ItemByName(wsName);
                                wsName = GetValOrEmptyString(values, row, headers["Multiplier"]);
                                if (wsName != string.Empty)
                                {
                                    if (!double.TryParse(wsName, out multiplier))
                                    {
                                        multiplier = 0.0;
                                    }
                                    resource.Multiplier = multiplier;
                                }
                                wsName = GetValOrEmptyString(values, row, headers["Unit Cost"]);
                                if (wsName != string.Empty)
                                {
                                    if (!double.TryParse(wsName, out multiplier))
                                    {
                                        multiplier = 0.0;
                                    }
                                    resource.UnitCost = multiplier;
                                }
                                wsName = GetValOrEmptyString(values, row, headers["Overhead"]);
                                if (wsName != string.Empty)
                                {
                                    if (!double.TryParse(wsName, out multiplier))
                                    {
                                        multiplier = 0.0;
                                    }
                                    resource.Overhead = multiplier;
                                }
                                wsName = GetValOrEmptyString(values, row, headers["Overtime"]);
                                if (wsName != string.Empty)
                                {
                                    if (!double.TryParse(wsName, out multiplier))
                                    {
                                        multiplier = 0.0;
                                    }
                                    resource.Overtime = multiplier;
                                }
                                wsName = GetValOrEmptyString(values, row, headers["Cost Of Money"]);
                                if (wsName != string.Empty)
                                {
                                    if (!double.TryParse(wsName, out multiplier))
                                    {
                                        multiplier = 0.0;
                                    }
                                    resource.CostOfMoney = multiplier;
                                }
                                wsName = GetValOrEmptyString(values, row, headers["Fee Or Profit"]);
                                if (wsName != string.Empty)
                                {
                                    if (!double.TryParse(wsName, out multiplier))
                                    {
                                        multiplier = 0.0;
                                    }
                                    resource.FeeOrProfit = multiplier;
                                }
                                wsName = GetValOrEmptyString(values, row, headers["General And Administrative"]);
                                if (wsName != string.Empty)
                                {
                                    if (!double.TryParse(wsName, out multiplier))
                                    {
                                        multiplier = 0.0;
                                    }
                                    resource.GeneralAndAdministrative = multiplier;
                                }
                                wsName = GetValOrEmptyString(values, row, headers["Escalation"]);
                                if (wsName != string.Empty)
                                {
                                    // An escalation name that matches nothing assigns null to the
                                    // resource.
                                    Escalation esc = GetEscalationByName(wsName);
                                    resource.Escalation = esc;
                                }
                                wsName = GetValOrEmptyString(values, row, headers["Economic Base Year"]);

                                if (wsName != string.Empty)
                                {
                                    int year = 0;
                                    // An integer cell is taken as an OLE Automation date serial,
                                    // the form Excel uses for dates. Otherwise the text is parsed
                                    // as a date, and text that parses as neither leaves the base
                                    // year unchanged.
                                    if (int.TryParse(wsName, out year))
                                    {
                                        DateTime dt = DateTime.FromOADate(year);
                                        resource.EconomicBaseYear = dt;
                                    }
                                    else
                                    {
                                        DateTime dt;
                                        if (DateTime.TryParse(wsName, out dt))
                                        {
                                            resource.EconomicBaseYear = dt;
                                        }
                                    }
                                }
                                wsName = GetValOrEmptyString(values, row, headers["Material Burden"]);
                                if (wsName != string.Empty)
                                {
                                    if (!double.TryParse(wsName, out multiplier))
                                    {
                                        multiplier = 0.0;
                                    }
                                    resource.MaterialBurden = multiplier;
                                }
                                wsName = GetValOrEmptyString(values, row, headers["Availability"]);
                                if (wsName != string.Empty)
                                {
                                    if (!double.TryParse(wsName, out multiplier))
                                    {
                                        multiplier = 0.0;
                                    }
                                    resource.Availability = multiplier;
                                }
                                wsName = GetValOrEmptyString(values, row, headers["Time Worked"]);
                                if (wsName != string.Empty)
                                {
                                    if (!double.TryParse(wsName, out multiplier))
                                    {
                                        multiplier = 0.0;
                                    }
                                    resource.TimeWorked = multiplier;
                                }
                                wsName = GetValOrEmptyString(values, row, headers["Time Worked Unit"]);
                                if (wsName != string.Empty)
                                {
                                    // Only the exact text "Hours Per Year" selects per year; any
                                    // other non-empty text selects per week.
                                    if (wsName == "Hours Per Year")
                                    {
                                        resource.TimeWorkedUnit = TimeWorkedUnits.HoursPerYear;
                                    }
                                    else
                                    {
                                        resource.TimeWorkedUnit = TimeWorkedUnits.HoursPerWeek;
                                    }
                                }
                                wsName = GetValOrEmptyString(values, row, headers["Distribution"]);
                                if (wsName != string.Empty)
                                {
                                    resource.Distribution = wsName;
                                }
                            }
                        }                        
            }
        }

        /// <summary>
        /// Process the values for the to set spread inputs.  Setting these requires that inputName be settable for a given cost obj.
        /// </summary>
        /// <param name="values"></param>
        /// <param name="rowCntValues"></param>
        /// <param name="colCntValues"></param>
        /// <param name="inputName"></param>
        /// <param name="usedCOs"></param>
        public void ProcessSpreadInput(object[,] values, int rowCntValues, int colCntValues, string inputName, SortedDictionary<string, List<string>> usedCOs)
        {

            // usedCOs maps temporal input names to the definitions that have them, as
            // GetTemporalInputByInProjectCODefList builds it. An input not in the map is ignored
            // entirely.
            if (!usedCOs.Keys.Contains(inputName))
            {
                return;
            }

            // Data rows start at 3, and row r is order key r - 3, so the first data row is order
            // 0, the system folder in CreateSysFolderAndChildrenInTP's numbering. Rows must follow
            // that same pre-order.
            for (int r = 3; r <= rowCntValues; ++r)
            {
                List<string> coUsed = usedCOs[inputName];
                // Column 3 holds the definition name, matching the third cell written by
                // FillExcelRowFromTPTemporalData; a null cell there throws.
                string coName = values[r, 3].ToString();
                if (coUsed.Contains(coName))
                {
                    List<Object> inValues = new List<Object>();
                    // Period values start at column 6. Null cells are skipped rather than kept as
                    // gaps, so later values shift left, and non-numeric text becomes 0.0.
                    for (int c = 6; c <= colCntValues; ++c)
                    {
                        if (values[r, c] != null)
                        {
                            double value = 0.0;
                            if( !double.TryParse(values[r, c].ToString(), out value))
                            {
                                value = 0.0;
                            }
                            inValues.Add(value);
                        }
                    }
                    // An order key that was never assigned makes this lookup throw
                    // KeyNotFoundException.
                    Input ipt = myCOs[myCOsOrderMap[r - 3]].Inputs.ItemByName(inputName);
                    // If the input can inherit, inheritance is turned off before any value is
                    // written.
                    if (ipt.IsInheritanceAvailable)
                    {
                        ipt.IsInherited = false;
                    }

                    // A row with no period values leaves the input's value untouched.
                    if (Enumerable.Count(inValues) > 0)
                    {
                        ipt.Value = inValues.ToArray();
                    }
                    
                    if (ipt.Definition.DataType == DataTypes.Currency)
                    {
                        // Column 5 carries the base year as an OLE Automation date serial; it is
                        // read only for currency inputs.
                        if (values[r, 5] != null)
                        {
                            double day = 0.0;
                            if (double.TryParse(values[r, 5].ToString(), out day))
                            {
                                ipt.EconomicBaseYear = DateTime.FromOADate(day);
                            }
                        }
                    }
                }
            }
        }


        /// <summary>
        /// This method will return the temporal input names found in a TruePlanning project, it returns a sorted list
        /// that maps temporal input names to a list of Cost Object Definition names. This method also performs the same task 
        /// for temporal inputs of the 'System Folder' CO type.
        /// </summary>
        /// <returns></returns>
        public SortedDictionary<string, List<string>> GetTemporalInputByInProjectCODefList()
        {
            // Inverse of GetCODefWithTemporalInputs: maps each temporal input name to the
            // definitions that have it, limited to definitions used in myCOs. A cost object with
            // internal name "System Folder" must be in myCOs, because its instance inputs are
            // added afterwards; with several, the last in Guid order is used.
            if (myProj == null)
            {
                throw new Exception("GetTemporalInputsFoundInProject called without an open project");
            }

            if (myCOs == null)
            {
                throw new Exception("GetTemporalInputsFoundInProject called with an empyt set of Cost Objects");
            }

            List<string> coTypes = new List<string>();
            CostObject sysCO = null;
            foreach(KeyValuePair<Guid, CostObject> kvp in myCOs)
            {
                if (kvp.Value.Definition.InternalName == "System Folder")
                {
                    sysCO = kvp.Value;
                }

                if (!coTypes.Contains(kvp.Value.Definition.Name))
                {
                    coTypes.Add(kvp.Value.Definition.Name);
                }
            }

            SortedDictionary<string, List<string>> retVal = new SortedDictionary<string,List<string>>();
            
            foreach (CostObjectDefinition coDef in myApp.CostObjectDefinitions)
            {
                if (coTypes.Contains(coDef.Name))
                {                    
                    foreach (InputDefinition ipDef in coDef.InputDefinitions)
                    {
                        if (ipDef.IsTemporal)
                        {
                            if (!retVal.Keys.Contains(ipDef.Name))
                            {
                                retVal.Add(ipDef.Name, new List<string>());
                            }
                            if (!retVal[ipDef.Name].Contains(coDef.Name))
                            {
                                retVal[ipDef.Name].Add(coDef.Name);
                            }
                        }
                    }
                }
            }

            foreach (Input input in sysCO.Inputs)
            {
                if (input.Definition.IsTemporal)
                {
                    if (!retVal.Keys.Contains(input.Name))
                    {
                        retVal.Add(input.Name, new List<string>());                        
                    }
                    // System-folder inputs are appended without a duplicate check, so a name
                    // already listed from its definition gets the folder's definition name twice.
                    retVal[input.Name].Add(sysCO.Definition.Name);
                }
            }
            return retVal;
        }

        /// <summary>
        /// Writes one sheet row back onto its cost object. rowId is an order key. inputList maps
        /// column ids to header names and inputData maps column ids to cell values.
        /// inputsInCatVersions maps definition names to the input names valid for them and must
        /// include this cost object's definition.
        /// </summary>
        public void SetInputs(int rowId, SortedDictionary<int, string> inputList, SortedDictionary<int, object> inputData, SortedDictionary<string, List<string>> inputsInCatVersions)
        {
            List<string> sysinputs = null;
        
            try
            {
                CostObject curCO = myCOs[myCOsOrderMap[rowId]];
                // For a system folder, only header names that match its instance inputs are
                // written; other cost objects have no filter beyond inputsInCatVersions.
                if (curCO.Definition.InternalName == "System Folder")
                {
                    sysinputs = new List<string>();
                    foreach (Input inp in curCO.Inputs)
                    {
                        sysinputs.Add(inp.Name);
                    }
                }
            
            foreach (KeyValuePair<int, object> kvp in inputData)
            {
                double num = 0.0;
                // isNum decides whether a value is written as a double or as text, and whether a
                // dotted currency column is taken as a base year.
                bool isNum = double.TryParse(kvp.Value.ToString(), out num);
                // Headers without a dot are plain inputs. Dotted headers are the unit columns
                // named by the catalog, and the part before the first dot is the input name.
                if (!inputList[kvp.Key].Contains('.'))
                {
                    if ((sysinputs == null || sysinputs.Contains(inputList[kvp.Key])) && inputsInCatVersions[curCO.Definition.Name].Contains(inputList[kvp.Key]))
                    {
                            Input input = curCO.Inputs.ItemByName(inputList[kvp.Key]);
                            if( !input.Definition.IsTemporal)
                            {
                                // Values are compared as strings, so an unchanged cell causes no
                                // write and no change to inheritance.
                                if (System.Convert.ToString(input.Value) != System.Convert.ToString(kvp.Value))
                                {
                                    if (input.IsInheritanceAvailable)
                                    {
                                        input.IsInherited = false;
                                    }
                                    try
                                    {
                                        if (isNum)
                                        {
                                            // Inputs with zero decimals get the number rounded
                                            // with Math.Round's default round-half-to-even rule:
                                            // 2.6 becomes 3 and 2.5 becomes 2.
                                            if (input.Definition.NumDecimals == 0)
                                            {
                                                num = Math.Round(num);
                                            }
                                            input.Value = num;
                                        }
                                        else
                                        {
                                            input.Value = kvp.Value.ToString();
                                        }
                                    }
                                    catch (Exception chkInner)
                                    {
                                        // API errors whose message contains "Invalid value" are
                                        // skipped so one bad cell does not stop the row; any other
                                        // error is rethrown.
                                        if (!chkInner.Message.Contains("Invalid value"))
                                        {
                                            throw;
                                        }
                                    }
                                }
                            }
                    }
                }
                else if (sysinputs == null || sysinputs.Contains(inputList[kvp.Key].Split('.')[0]))
                {
                    string[] parsedName = inputList[kvp.Key].Split('.');
                    if (inputsInCatVersions[curCO.Definition.Name].Contains(parsedName[0]))
                    {
                        Input inputA = curCO.Inputs.ItemByName(parsedName[0]);
                        if( !inputA.Definition.IsTemporal)
                        {
                            // A currency input with a numeric cell gets its economic base year
                            // from an OLE Automation date serial. Every other case compares and
                            // writes the unit text, breaking inheritance first when it is
                            // available.
                            if (inputA.Definition.DataType == DataTypes.Currency && isNum)
                            {
                                inputA.EconomicBaseYear = DateTime.FromOADate(num);
                            }
                            else if (Convert.ToString(inputA.Unit) != kvp.Value.ToString())
                            {
                                if (inputA.IsInheritanceAvailable)
                                {
                                    inputA.IsInherited = false;
                                }
                                inputA.Unit = kvp.Value.ToString();
                            }
                        }
                    }
                }
            }
        }
        catch (Exception ex)
        {
            ex.ToString();
            throw;
        }
        }

        /// <summary>
        /// This method will populate an activity schedule defined by the values array in the project. The project worksheet name for each CO will be used and NOT the
        /// TP default worksheet configuration. How the current worksheet distributes its budget will be used for the schedule.
        /// 
        /// The project should be loaded before calling this method
        /// The mappings and structure of the input values arrays is as follows (no column and no row headers): values[r,c]
        /// example: values.Length <3,6>
        /// values[1,1] - first cost object id
        /// values[1,2] - ATPName.Start Date
        /// values[1,3] - ATPName.End Date
        /// values[1,4] - BTPName.Start Date
        /// etc
        /// example: values.Length <4,6>
        /// values[1,1] - first cost object id
        /// values[1,2] - ATPName.Start Date
        /// values[1,3] - ATPName.End Date
        /// values[1,4] - BTPName.Start Date
        /// etc
        /// values[2,1] - second cost object id
        /// values[2,2] - ATPName.Start Date
        /// values[2,3] - ATPName.End Date
        /// values[2,4] - BTPName.Start Date
        /// etc
        /// 
        /// if 
        /// actList[1] = ATPName.Start Date
        /// actList[2] = ATPName.End Date
        /// actList[3] = BTPName.Start Date
        /// 
        /// ATPName = Activity PlaceHolder Name
        /// </summary>
        /// <param name="values">See comments</param>
        /// <param name="rowCnt">See comments</param>
        /// <param name="colCnt">See comments</param>
        public void SetSchedule(object[,] values, int rowCnt, int colCnt, SortedDictionary<int, string> actList)
        {
            // Row r is order key r - 2, so row 2 is order 0. Any numeric cell is read as an OLE
            // Automation date and triggers the cost-object lookup, so row 1 must hold no numeric
            // cells. actList[c] must split on dots into exactly three parts (definition, activity,
            // and "Start Date" or "End Date" in any case); a name containing a dot makes that
            // column throw.
            for (int r = 1; r <= rowCnt; ++r)
            {
                CostObject cOb = null;
                for (int c = 1; c <= colCnt; ++c)
                {
                    if (values[r, c] != null)
                    {
                        double dt = 0.0;
                        if (double.TryParse(values[r, c].ToString(), out dt))
                        {
                            DateTime dtNew = DateTime.FromOADate(dt);
                            if (cOb == null)
                            {
                                cOb = myCOs[myCOsOrderMap[r - 2]];
                            }
                            if (cOb == null)
                            {
                                throw new Exception("Row did not result in a valid Cost Object");
                            }
                            string[] splitString = actList[c].Split('.');
                            if (splitString.Length != 3)
                            {
                                throw new Exception(string.Format("Schedule column header for column: {0} invalid", c));
                            }
                            // Columns for other definitions are skipped for this row, which lets
                            // one sheet carry columns for several definitions.
                            if (cOb.Definition.Name == splitString[0])
                            {
                                Activity act = cOb.Activities.ItemByName(splitString[1]);
                                // A third part other than the two date names is ignored.
                                if (splitString[2].ToUpper() == "START DATE")
                                {
                                    act.StartDate = dtNew;
                                }
                                else if (splitString[2].ToUpper() == "END DATE")
                                {
                                    act.EndDate = dtNew;
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// This method will populate the worksheet names for the input Cost Objects. The project should be loaded before calling.
        /// the structure of values[r,c] is expected to have the COId's exactly as they are in the current project; that is
        /// row 1 - TP Project head
        /// row 2 - first child of TP Project head
        /// etc.
        /// 
        /// If the WS name in the input set values[r,c] != previous, then the WS will be updated to the set assinged for values[r,c2]
        /// </summary>
        /// <param name="values"></param>
        /// <param name="rowCnt"></param>
        /// <param name="colCnt"></param>
        public void SetWorksheetSet(object[,] values, int rowCnt, int colCnt)
        {
            // Reads the worksheet set name from the last column, colCnt. Row r is order key r - 2,
            // so row 2 is order 0, and a null cell leaves that cost object's set unchanged. The
            // name must resolve through ItemByName.
            for(int r = 2; r <= rowCnt; ++r)
            {
                if (values[r, colCnt] != null)
                {
                    string wsName = values[r, colCnt].ToString();
                    CostObject cob = myCOs[myCOsOrderMap[r - 2]];
                    WorksheetSet wsSet = myProj.WorksheetSets.ItemByName(wsName);
                    cob.WorksheetSet = wsSet;
                }
            }
        }

        /// <summary>
        /// data[0] must already hold the header row. Every definition input that has a calculator
        /// named calcName is recorded, "Input Name" is appended once, and each new calculator input
        /// name is appended with its header index stored in calcHeaderMap.
        /// </summary>
        public void GetCalculatorInputData(string calcName, TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList)
        {
            SortedDictionary<string, List<string>> coInputPairs = new SortedDictionary<string, List<string>>();
            SortedDictionary<string, int> calcHeaderMap = new SortedDictionary<string, int>();
            

            foreach (CostObjectDefinition coDef in myApp.CostObjectDefinitions)
            {
                foreach (InputDefinition input in coDef.InputDefinitions)
                {
                    CalculatorDefinitions cals = input.CalculatorDefinitions;
                    for (int z = 0; z < cals.Count; ++z)
                    {
                        CalculatorDefinition cal = cals[z];
                        if (cal.Name == calcName)
                        {
                            if (!coInputPairs.Keys.Contains(coDef.Name))
                            {
                                coInputPairs.Add(coDef.Name, new List<string> { input.Name });
                            }
                            else
                            {
                                coInputPairs[coDef.Name].Add(input.Name);
                            }

                            if (!data[0].Contains("Input Name"))
                            {
                                data[0].Add("Input Name");
                            }
                            // cnt is the header length at this point, which is the index the next
                            // appended name will take. Example: a five-cell header gets "Input
                            // Name" at 5, then the first calculator input at 6.
                            int cnt = Enumerable.Count(data[0]);
                            
                            foreach (CalculatorInputDefinition cInput in cal.CalculatorInputDefinitions)
                            {
                                if (!calcHeaderMap.Keys.Contains(cInput.Name))
                                {
                                    data[0].Add(cInput.Name);
                                    calcHeaderMap.Add(cInput.Name, cnt);
                                    ++cnt;
                                }
                            }

                        }
                    }
                }
            }

            // Rows are then written per node, in pre-order.
            GetCalculatorInputDataPerNode(calcName, coInputPairs, node, ref data, cList, calcHeaderMap);
        }


        private void GetCalculatorInputDataPerNode(string calcName, SortedDictionary<string, List<string>> coInputPairs, TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList, 
            SortedDictionary<string, int> calcHeaderMap)
        {
            if (!myCOs.Keys.Contains(node.Id))
            {
                throw new Exception("CostObject Id not found in CostObject list");
            }            

            // A cost object whose definition has no input with this calculator still gets one row.
            // After the five fixed cells, the loop adds header width minus five empty cells, so
            // the row matches the header width.
            if (!coInputPairs.Keys.Contains(node.CODefName))
            {
                List<string> row = new List<string>();
                CostObject co = myCOs[node.Id];
                row.Add(node.Order.ToString());
                row.Add(node.Indent.ToString());
                row.Add(node.CODefName);
                row.Add(node.COCustName);
                row.Add(co.WorksheetSet.Name);
                for (int i = 5; i < Enumerable.Count(data[0]); ++i)
                {
                    row.Add(string.Empty);
                }
                data.Add(row);
            }
            else
            {
                // One row per input that carries the calculator, with the input name in the sixth
                // cell.
                foreach (string inName in coInputPairs[node.CODefName])
                {
                    List<string> row = new List<string>();
                    CostObject co = myCOs[node.Id];
                    row.Add(node.Order.ToString());
                    row.Add(node.Indent.ToString());
                    row.Add(node.CODefName);
                    row.Add(node.COCustName);
                    row.Add(co.WorksheetSet.Name);
                    row.Add(inName);
                    // Resize row for Calculator input headers
                    for (int i = Enumerable.Count(row); i < Enumerable.Count(data[0]); ++i)
                    {
                        row.Add(string.Empty);
                    }

                    // Values are read only when the catalog lists the input for this definition;
                    // otherwise the padded row is written with blanks.
                    if (coInputPairs.Keys.Contains(node.CODefName) && cList.GetInputsForCatalog(node.CODefName).Contains(inName))
                    {
                        Input input = co.Inputs.ItemByName(inName);
                        for (int z = 0; z < input.calculators.Count; ++z)
                        {
                            Calculator cal = input.calculators[z];
                            if (cal.Name == calcName)
                            {
                                foreach (CalculatorInput calInput in cal.CalculatorInputs)
                                {
                                    // A null calculator value leaves its cell empty; a calculator
                                    // input missing from the header map throws.
                                    if (calInput.Value != null)
                                    {
                                        if (calcHeaderMap.Keys.Contains(calInput.Name))
                                        {
                                            int pos = calcHeaderMap[calInput.Name];
                                            row[pos] = GetStr(calInput.Value);
                                        }
                                        else
                                        {
                                            throw new Exception("Calculator defintion for: " + cal.Name + " contained an input not found in an instance of the calculator");
                                        }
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
        /// Writes edited calculator inputs back. Cost objects are numbered from 1 in project order,
        /// and that number must match column 0 of the sheet rows. A calculator is recalculated, and
        /// its outputs mapped to its input, only when at least one of its values changed. "Failed
        /// to set value" errors are collected per calculator instead of ending the run, and
        /// reported through LogMsgEvent at its end.
        /// </summary>
        public void UpdateCalcDataInProject(string projName, string projOwner, SortedDictionary<string, SortedDictionary<int, List<string>>> sheetData)
        {
            // sheetData maps each calculator name to rows keyed by row number, with key 1 as the
            // header row. The cells used are 2 for the definition name, 5 for the input name, and
            // the calculator values from 6 onward.
            List<string> calcNames = sheetData.Keys.ToList();
            SortedDictionary<string, List<int>> sheetsWithInputSetErrors = new SortedDictionary<string, List<int>>();

            int costOrder = 1;            
            foreach (CostObject co in myProj.CostObjects)
            {   
                foreach (string calcName in calcNames)
                {
                    // COContainsCalc passes a cost object only when its definition has at least
                    // one sheet row naming an input.
                    if (COContainsCalc(calcName, co.Definition.Name, sheetData))
                    {
                        int curOrder = costOrder;
                        foreach (Input input in co.Inputs)
                        {
                            List<Calculator> CalsToMap = new List<Calculator>();

                            foreach (Calculator cal in input.calculators)
                            {
                                bool bSetFalse = false;
                                if (cal.Name == calcName)
                                {                                    
                                    List<List<string>> rows = GetCalcDataForCOandInput(calcName, curOrder.ToString(), co.Definition.Name, input.Definition.Name, sheetData);
                                    // GetCalcDataForCOandInput returns either nothing or the
                                    // header plus exactly one row. With nothing, this calculator
                                    // is skipped for this input.
                                    if (Enumerable.Count(rows) < 2)
                                    {
                                        continue;
                                    }
                                    else if (Enumerable.Count(rows) > 2)
                                    {
                                        throw new Exception("Too many rows for Cost Object, Input, and a Calculator intersect found");
                                    }
                                    List<string> headers = rows[0];
                                    List<string> curRow = rows[1];
                                    for (int i = 6; i < Enumerable.Count(headers); ++i)
                                    {
                                        foreach (CalculatorInput calInput in cal.CalculatorInputs)
                                        {
                                            if (calInput.Name == headers[i])
                                            {
                                                string calValue = GetStr(calInput.Value);
                                                // Compared and written as text. bSetFalse is set
                                                // only after a write succeeds, so a calculator whose
                                                // writes all failed is not recalculated.
                                                if (calValue != curRow[i])
                                                {
                                                    try
                                                    {
                                                        calInput.Value = curRow[i];

                                                        bSetFalse = true;
                                                    }
                                                    catch (Exception ex)
                                                    {
                                                        // "Failed to set value" errors are recorded by
                                                        // cost-object order and the loop moves on; any other
                                                        // error ends the run.
                                                        if (ex.Message.ToUpper().Contains("FAILED TO SET VALUE"))
                                                        {
                                                            if (!sheetsWithInputSetErrors.Keys.Contains(calcName))
                                                            {
                                                                sheetsWithInputSetErrors.Add(calcName, new List<int>());
                                                            }
                                                            sheetsWithInputSetErrors[calcName].Add(curOrder);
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
                                if (bSetFalse)
                                {
                                    CalsToMap.Add(cal);
                                }
                            }

                            // Calculate runs before MapOutputs, after all of this input's changed
                            // values are written.
                            foreach (Calculator cal in CalsToMap)
                            {
                                try
                                {
                                    cal.Calculate();
                                    cal.MapOutputs();
                                }
                                catch (Exception ex)
                                {
                                    if (ex.Message.ToUpper().Contains("FAILED TO SET VALUE"))
                                    {
                                        if (!sheetsWithInputSetErrors.Keys.Contains(calcName))
                                        {
                                            sheetsWithInputSetErrors.Add(calcName, new List<int>());
                                        }
                                        sheetsWithInputSetErrors[calcName].Add(curOrder);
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
                costOrder++;
            }
            foreach (KeyValuePair<string, List<int>> kvp in sheetsWithInputSetErrors)
            {
                // Distinct reports each cost-object order once, even when several inputs or
                // calculators failed on it.
                LogMsg("TPData2016SR1.UpdateCalcDataInProject - Failed to set value for calculator: " + kvp.Key + " on cost objects: " + string.Join(", ", kvp.Value.Distinct()));
            }
        }

        /// <summary>
        /// This method creates a list of all CO Types and their inputs that can have a calculator
        /// attached to them. They are mapped as CO Name -> InputName -> List<string> containing all 
        /// calculators that the input can have attached to it.
        /// </summary>
        /// <returns></returns>
        public SortedDictionary<string, SortedDictionary<string, List<string>>> ListCalculators()
        {
            // Every input of every definition gets an entry, even one with no calculators;
            // calculators whose IsHtml is not 0 are left out.
            SortedDictionary<string, SortedDictionary<string, List<string>>> retVal = new SortedDictionary<string, SortedDictionary<string, List<string>>>(); 
            foreach (CostObjectDefinition coDef in myApp.CostObjectDefinitions)
            {

                if(!retVal.Keys.Contains(coDef.Name))
                {
                    retVal.Add(coDef.Name, new SortedDictionary<string,List<string>>());
                }
                SortedDictionary<string, List<string>> curCO = retVal[coDef.Name];

                foreach (InputDefinition c in coDef.InputDefinitions)
                {
                    if (!curCO.Keys.Contains(c.Name))
                    {
                        curCO.Add(c.Name, new List<string>());                        
                    }
                    foreach (CalculatorDefinition cal in c.CalculatorDefinitions)
                    {
                        if (cal.IsHtml == 0)
                        {
                            curCO[c.Name].Add(cal.Name);
                        }
                    }
                }
            }
            return retVal;
        }

        /// <summary>
        /// helper method gets calculator data from the parsed excel file.
        /// </summary>
        /// <param name="calcType"></param>
        /// <param name="Order"></param>
        /// <param name="coType"></param>
        /// <param name="InputName"></param>
        /// <param name="sheetData"></param>
        /// <returns></returns>
        private List<List<string>> GetCalcDataForCOandInput(string calcType, string Order, string coType, string InputName, SortedDictionary<string, SortedDictionary<int, List<string>>> sheetData)
        {
            // Scans only the sheet for calcType and returns the header row (key 1) followed by the
            // first row whose cells 0, 2 and 5 equal the order, definition and input name. With no
            // match it returns an empty list.
            int iOrder = 0;
            int coTypePos = 2;
            int inputPos = 5;
            List<List<string>> retVal = new List<List<string>>();
            foreach (KeyValuePair<string, SortedDictionary<int, List<string>>> kvp in sheetData)
            {
                if (kvp.Key == calcType)
                {
                    foreach (KeyValuePair<int, List<string>> sheet in kvp.Value)
                    {
                        if (sheet.Value[iOrder] == Order)
                        {
                            if (sheet.Value[coTypePos] == coType)
                            {
                                if (sheet.Value[inputPos] == InputName)
                                {
                                    if (Enumerable.Count(retVal) == 0)
                                    {
                                        retVal.Add(sheetData[kvp.Key][1]);
                                    }
                                    retVal.Add(sheet.Value);
                                    break;
                                }
                            }
                        }
                    }
                }
                if (Enumerable.Count(retVal) > 0)
                {
                    break;
                }
            }
            return retVal;
        }

        /// <summary>
        /// True when any row of calcType's sheet has this definition name in cell 2 and a non-empty
        /// cell 5.
        /// </summary>
        private bool COContainsCalc(string calcType, string coType, SortedDictionary<string, SortedDictionary<int, List<string>>> sheetData)
        {
            int coTypePos = 2;
            int inputPos = 5;
            foreach (KeyValuePair<string, SortedDictionary<int, List<string>>> kvp in sheetData)
            {
                if (kvp.Key == calcType)
                {
                    foreach (KeyValuePair<int, List<string>> sheet in kvp.Value)
                    {
                        if (sheet.Value[coTypePos] == coType)
                        {
                            if (!string.IsNullOrEmpty(sheet.Value[inputPos]))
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
        /// Opens fileName into myApp and myProj and adds the attribute attrName to every cost
        /// object that does not already have an attribute named "CLIN". It then saves, closes the
        /// project and closes the application. The first cost object creates the attribute with
        /// Attributes.New(attrName, "Text", ""); the others attach it by name with Attributes.Add.
        /// </summary>
        public void CreateAttribute(string fileName, string attrName, string attrType, string attrUnit, string attrValue)
        {
            myApp = new TruePlanningApi_16_1.Application();
            myProj = myApp.OpenProject(fileName, Type.Missing, Type.Missing);

            for (int i = 0; i < myProj.CostObjects.Count; ++i)
            {
                if (i == 0)
                {
                    bool bCreate = false;
                    foreach (TruePlanningApi_16_1.Attribute attr in myProj.CostObjects[i].Attributes)
                    {
                        if (attr.Name == "CLIN")
                        {
                            bCreate = true;
                        }
                    }
                    if (!bCreate)
                    {
                        myProj.CostObjects[i].Attributes.New(attrName, "Text", "");
                    }
                }
                else
                {
                    bool bCreate = false;
                    foreach (TruePlanningApi_16_1.Attribute attr in myProj.CostObjects[i].Attributes)
                    {
                        if (attr.Name == "CLIN")
                        {
                            bCreate = true;
                        }
                    }
                    if (!bCreate)
                    {
                        myProj.CostObjects[i].Attributes.Add(attrName);
                    }
                }
            }
            myProj.Save();
            myProj.Close();
            myApp.CloseApplication();
        }
        #endregion

        #region Private Helper Methods
        /// <summary>
        /// Scans all definitions without stopping, so the last name match wins; returns null when
        /// none matches.
        /// </summary>
        private CostObjectDefinition GetCODef(string defName)
        {
            CostObjectDefinition retVal = null;
            foreach (CostObjectDefinition coDef in myApp.CostObjectDefinitions)
            {
                if (coDef.Name == defName)
                {
                    retVal = coDef;
                }
            }
            return retVal;
        }

        /// <summary>
        /// Requires an open project; returns the first escalation with this exact name, or null.
        /// </summary>
        private Escalation GetEscalationByName(string name)
        {
            if (myProj == null)
            {
                throw new Exception("GetEsclationByName called when project not open");
            }
            Escalation esc = null;
            foreach (Escalation e in myProj.Escalations)
            {
                if (e.Name == name)
                {
                    esc = e;
                    break;
                }
            }
            return esc;
        }

        /// <summary>
        /// Returns the first country with this exact name, or null.
        /// </summary>
        private Country GetCountryByName(string name)
        {
            Country co = null;

            foreach (Country c in myApp.Countries)
            {
                if (c.Name == name)
                {
                    co = c;
                    break;
                }
            }

            return co;
        }

        /// <summary>
        /// Null cells become empty strings, so callers can test against string.Empty.
        /// </summary>
        private string GetValOrEmptyString(object[,] values, int row, int col)
        {
            string retVal = string.Empty;
            if (values[row, col] != null)
            {
                retVal = values[row, col].ToString();
            }
            return retVal;
        }

        /// <summary>
        /// Maps the API activity type to the domain enum; any other type becomes UNDEFINED.
        /// </summary>
        private TPActivity.TPActivityType SetActivityType(ActivityDefinition type)
        {
            TPActivity.TPActivityType retVal = TPActivity.TPActivityType.UNDEFINED;
            switch (type.ActivityType)
            {
                case ActivityTypeEnum.Development:
                    retVal = TPActivity.TPActivityType.DEVELOPMENT;
                    break;
                case ActivityTypeEnum.Production:
                    retVal = TPActivity.TPActivityType.PRODUCTION;
                    break;
                case ActivityTypeEnum.OperationAndSupport:
                    retVal = TPActivity.TPActivityType.OPERATION_SUPPORT;
                    break;
                default:
                    retVal = TPActivity.TPActivityType.UNDEFINED;
                    break;
            }
            return retVal;
        }

        /// <summary>
        /// Maps the API resource type to the domain enum; any other type becomes UNDEFINED.
        /// </summary>
        private TPResource.TPResourceType SetResourceType(ResourceTypes type)
        {
            TPResource.TPResourceType retVal = TPResource.TPResourceType.UNDEFINED;
            switch (type)
            {
                case ResourceTypes.Labor:
                    retVal = TPResource.TPResourceType.LABOR;
                    break;
                case ResourceTypes.Material:
                    retVal = TPResource.TPResourceType.MATERIAL;
                    break;
                case ResourceTypes.OtherCost:
                    retVal = TPResource.TPResourceType.OTHERCOST;
                    break;
                default:
                    retVal = TPResource.TPResourceType.UNDEFINED;
                    break;
            }
            return retVal;
        }
        
        /// <summary>
        /// Fiscal years that start in January to June are named by the calendar year they start in;
        /// those that start July to December are named by the year they end in. Examples:
        /// fiscalMonth 10 puts October Y in Y+1 and September Y in Y, while fiscalMonth 4 puts
        /// April Y in Y and March Y in Y-1. The four branches cover every combination, so the
        /// initial 0 is always replaced.
        /// </summary>
        private int GetFiscalYear(DateTime dt, int fiscalMonth)
        {
            int month = dt.Month;
            int year = dt.Year;
            int jan = 7;
            int retVal = 0;

            if (month >= fiscalMonth && fiscalMonth < jan)
            {
                retVal = year;
            }
            else if (month >= fiscalMonth && fiscalMonth >= jan)
            {
                retVal = year + 1;
            }
            else if (month < fiscalMonth && fiscalMonth < jan)
            {
                retVal = year - 1;
            }
            else if (month < fiscalMonth && fiscalMonth >= jan)
            {
                retVal = year;
            }
            return retVal;
        }

        /// <summary>
        /// Only CurrencyPerHour and CurrencyPerYear have codes; other units give an empty string.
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

        #region ConvertResult Type of Methods

        //Helper Methods to remove clutter
        private string GetStr(double val)
        {
            // Formatted with the current culture.
            return val.ToString();
        }

        private string GetStr(string val)
        {
            return val;
        }

        private string GetStr(DateTime val)
        {
            // Short date in the current culture, the same format the exported base-year cells use.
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

        private string GetStr(System.DBNull val)
        {
            // DBNull values export as empty cells.
            return string.Empty;
        }
        //End ConvertResult Helper Methods
        #endregion

        private object[,] ConvertTuplesToGrid(Object[,] v, int rowCnt, int colCnt)
        {
            // Each row of v is a (row, column, value) tuple with zero-based positions, and tuples
            // whose value is null or empty text are skipped. Positions outside rowCnt by colCnt
            // throw IndexOutOfRangeException.
            object[,] retVal = new object[rowCnt, colCnt];

            int count = v.GetLength(0);

            for (int i = 0; i < count; ++i)
            {
                if (v[i, 2] != null)
                {
                    if (!string.IsNullOrEmpty(v[i, 2].ToString()))
                    {
                        int x = Convert.ToInt32(v[i, 0]);
                        int y = Convert.ToInt32(v[i, 1]);
                        retVal[x, y] = v[i, 2];
                    }
                }
            }
            return retVal;
        }

        /// <summary>
        /// Header variant: colCnt comes from the headers' first dimension, and one extra row is
        /// added at the top.
        /// </summary>
        private object[,] ConvertTuplesToGrid(Object[,] v, int rowCnt, object[,] headers)
        {
            int colCnt = headers.GetLength(0);
            rowCnt = rowCnt + 1; // extra row for the headers
            object[,] retVal = new object[rowCnt, colCnt];
            for (int i = 0; i < colCnt; ++i)
            {   
                // Header cells come from the first column of the descriptor.
                retVal[0, i] = headers[i, 0];
            }

            int count = v.GetLength(0);

            for (int i = 0; i < count; ++i)
            {
                if (v[i, 2] != null)
                {
                    if (!string.IsNullOrEmpty(v[i, 2].ToString()))
                    {
                        int x = Convert.ToInt32(v[i, 0]);
                        int y = Convert.ToInt32(v[i, 1]);
                        // Tuple rows shift down by one below the header row: tuple (0, 2, x) lands
                        // at [1, 2].
                        int rowPos = x + 1;
                        retVal[rowPos, y] = v[i, 2];
                    }
                }
            }
            return retVal;
        }


        /// <summary>
        /// Run sensitivity analysis for Complexity Inputs.
        /// </summary>
        /// <param name="p">The project that is recalculated for each data point</param>
        /// <param name="ip">The input to be used for sensitivity analysis</param>
        /// <param name="curCO">Cost object whose estimated cost is charted; when null the activity cost is used</param>
        /// <param name="curTPAct">The project activity that corresponds to inAct</param>
        /// <param name="inAct">The activity that receives the chart data</param>
        /// <param name="inGS">Used to update UI through a worker thread in the calling process</param>
        /// <param name="inStatusMsg">Used to update UI through a worker thread in the calling process</param>
        private void RunSensitivityOld(Project p, Input ip, CostObject curCO, Activity curTPAct, ref TPBOEAct inAct, GenStatus inGS, string inStatusMsg)
        {
            // The input is varied between 50% and 150% of its current value,
            // bounded by the minimum and maximum of its definition.
            double curMin = ip.Definition.MinValue;
            // Single-activity form of RunSensitivity: the same clamped ten-point sweep, but one
            // chart for inAct, and the input's inheritance is left as it is.
            double curMax = ip.Definition.MaxValue;
            
            double curStart = 0.0;
            if( !double.TryParse(Convert.ToString(ip.Value), out curStart))
            {
                return;
            }

            double curMin2 = ip.Value * 0.5;
            double curMax2 = ip.Value * 1.5;

            if (curMin2 < curMin)
            {
                curMin2 = curMin;
            }

            if (curMax2 > curMax)
            {
                curMax2 = curMax;
            }
            int chartWidth = 10;
            double inc = (curMax2 - curMin2) / chartWidth;
            double curEC = curTPAct.EstimatedCost;

            ChartData curData = new ChartData();
            inAct.ChartInfoList.Add(curData);
            curData.DataPoints = new object[chartWidth, 2];
            if (curCO == null)
            {
                curData.YAxisName = "Estimated Cost\n(" + inAct.COName + ")";
            }
            else
            {
                curData.YAxisName = "Estimated Cost\n(" + curCO.Name + ")";
            }
            
            curData.InputName = ip.Definition.Name;
            curData.XAxisName = ip.Definition.Name + "\n(" + inAct.COName + ")";
            curData.ChartName = inAct.COOrder + "-" + inAct.COName + "-" + inAct.Name;
            curData.fileName = inAct.COOrder + "_" + inAct.COName + "_" + inAct.Name + "_" + ip.Name + ".jpg";
            for (int i = 0; i < chartWidth; ++i)
            {
                string outMsg = string.Format("{0} - RS: {1} {2}/{3}", inStatusMsg, curData.ChartName, i, chartWidth);
                inGS.SendStatus(outMsg);
                double curVal = curMin2 + (i * inc);
                ip.Value = curVal;
                p.Calculate();
                if (curCO == null)
                {
                    curEC = Convert.ToDouble(curTPAct.EstimatedCost);
                }
                else
                {
                    curEC = Convert.ToDouble(curCO.EstimatedCost);
                } 
                curData.DataPoints[i, 1] = curEC;
                curData.DataPoints[i, 0] = curVal;                
            }
            // The starting value is restored after the sweep; the project is not recalculated
            // afterwards.
            ip.Value = curStart;
        }


        /// <summary>
        /// Run sensitivity analysis for Complexity Inputs.
        /// </summary>
        /// <param name="p">The project that is recalculated for each data point</param>
        /// <param name="ip">The input to be used for sensitivity analysis</param>
        /// <param name="parentCO">Parent assembly whose estimated cost is charted; when null the activity costs are used</param>
        /// <param name="curTPActList">This is a list of current project activities that corresponds to the inActList; 
        ///                               Assuming the order of activities doesn't change curTPActlist[i] maps to inActList[i]</param>
        /// <param name="inActList">The activities that receive the chart data</param>
        /// <param name="inGS">Used to update UI through a worker thread in the calling process</param>
        /// <param name="inStatusMsg">Used to update UI through a worker thread in the calling process</param>
        private void RunSensitivity(Project p, Input ip, CostObject parentCO, List<Activity> curTPActList, ref List<TPBOEAct> inActList, GenStatus inGS, string inStatusMsg)
        {
            // The input is varied between 50% and 150% of its current value,
            // bounded by the minimum and maximum of its definition.
            string ipName = ip.Name;
            // Range example: value 4 with definition bounds 1 and 10 gives 2 to 6. A value of 1
            // gives 0.5, which is clamped up to 1.
            double curMin = ip.Definition.MinValue;
            double curMax = ip.Definition.MaxValue;

            double curStart = 0.0;
            // A non-numeric value produces no charts.
            if (!double.TryParse(Convert.ToString(ip.Value), out curStart))
            {
                return;
            }

            double curMin2 = curStart * 0.5;
            double curMax2 = curStart * 1.5;

            if (curMin2 < curMin)
            {
                curMin2 = curMin;
            }

            if (curMax2 > curMax)
            {
                curMax2 = curMax;
            }
            int chartWidth = 10;
            // Ten points run upward from curMin2 in steps of inc, and the upper bound itself is
            // not sampled. Example: 2 to 6 gives inc 0.4 and points 2.0, 2.4 and so on up to 5.6.
            double inc = (curMax2 - curMin2) / chartWidth;
            int curInActCount = Enumerable.Count(inActList);
            // Appends one new chart per activity. The sweep writes into ChartInfoList.Last(), so
            // nothing else may be added to those lists until it ends.
            for (int i = 0; i < curInActCount; ++i)
            {
                TPBOEAct curTPBOEAct = inActList[i];
                ChartData curData = new ChartData();
                curTPBOEAct.ChartInfoList.Add(curData);
                curData.DataPoints = new object[chartWidth, 2];
                if (parentCO == null)
                {
                    curData.YAxisName = "Estimated Cost\n(" + curTPBOEAct.COName + ")";
                }
                else
                {
                    curData.YAxisName = "Estimated Cost\n(" + parentCO.Name + ")";
                }

                curData.InputName = ip.Definition.Name;
                curData.XAxisName = ip.Definition.Name + "\n(" + curTPBOEAct.COName + ")";
                curData.ChartName = curTPBOEAct.COOrder + "-" + curTPBOEAct.COName + "-" + curTPBOEAct.Name;
                curData.fileName = curTPBOEAct.COOrder + "_" + curTPBOEAct.COName + "_" + curTPBOEAct.Name + "_" + ip.Name + ".jpg";
            }

            // An inherited input is detached for the sweep and reattached afterwards, which
            // restores its inheritance state.
            bool bSetInherited = false;
            if (ip.IsInheritanceAvailable && ip.IsInherited)
            {
                ip.IsInherited = false;
                bSetInherited = true;
            }

            for (int i = 0; i < chartWidth; ++i)
            {
                string outMsg = string.Format("{0} - RS: {1} {2}/{3}", inStatusMsg, ipName, i, chartWidth);
                inGS.SendStatus(outMsg);
                double curVal = curMin2 + (i * inc);
                ip.Value = curVal;
                // The whole project is recalculated at each of the ten points before any
                // activity's point is read. The value read is the parent assembly's cost when
                // parentCO is set, otherwise activity j's own cost from curTPActList, paired by
                // index with inActList.
                p.Calculate();
                for (int j = 0; j < curInActCount; ++j)
                {
                    double curEC = 0.0;
                    if (parentCO == null)
                    {
                        curEC = Convert.ToDouble(curTPActList[j].EstimatedCost);
                    }
                    else
                    {
                        curEC = Convert.ToDouble(parentCO.EstimatedCost);
                    }
                    inActList[j].ChartInfoList.Last().DataPoints[i, 1] = curEC;
                    inActList[j].ChartInfoList.Last().DataPoints[i, 0] = curVal;

                }
            }
            // The original value is restored, but the project is not recalculated here.
            ip.Value = curStart;
            if (bSetInherited)
            {
                ip.IsInherited = true;
            }
        }

        /// <summary>
        /// Walks levels from the deepest one below curLevel up toward the root and returns the
        /// first cost object with internal name "Assembly". If none of those levels holds an
        /// Assembly, the shallowest one examined is returned instead of null. Null comes back only
        /// when no level above curLevel has been recorded.
        /// </summary>
        private CostObject GetParentAssembly(SortedList<int, int> pList, Project inP, int curLevel)
        {
            CostObject retVal = null;

            List<int> keys = pList.Keys.ToList();
            for (int k = Enumerable.Count(keys) - 1; k >= 0; -- k)
            {
                if (keys[k] < curLevel)
                {
                    retVal = inP.CostObjects[pList[keys[k]]];
                    if (retVal.Definition.InternalName == "Assembly")
                    {
                        break;
                    }
                }
            }
            return retVal;
        }

        /// <summary>
        /// Appends a line to file, creating the file if absent; the using block closes it even on
        /// error.
        /// </summary>
        private void LogMsg(string msg, string file)
        {
            using (StreamWriter outfile = new StreamWriter(file, true))
            {
                outfile.WriteLine(msg);
                outfile.Flush();
                outfile.Close();
            }
        }

        #endregion

        private void SetIpValue(Input ip, double value)
        {
        }

        
        #endregion

        /// <summary>
        /// Requires an open project. Returns one entry per resource across all sets, cost objects
        /// and activities; unit cost, availability, overhead and overtime are filled only for
        /// labor.
        /// </summary>
        public List<TPWorksheetSetResource> GetWorksheetSetResources()
        {
            if (myProj == null)
            {
                throw new Exception("Project not open, can't get Cost Objects");
            }

            List<TPWorksheetSetResource> retVal = new List<TPWorksheetSetResource>();
            foreach (WorksheetSet sets in myProj.WorksheetSets)
            {
                foreach (WorksheetCostObject costObjects in sets.WorksheetCostObjects)
                {
                    foreach (WorksheetActivity activity in costObjects.WorksheetActivities)
                    {
                        foreach (WorksheetResource resources in activity.WorksheetResources)
                        {
                            TPWorksheetSetResource resource = new TPWorksheetSetResource();
                            resource.ActivityName = activity.Name;
                            resource.CostObjectName = costObjects.Name;
                            resource.CostOfMoney = resources.CostOfMoney;
                            resource.Distribution = resources.Distribution;
                            resource.EscalationSet = resources.Escalation.Name;
                            resource.FeeProfit = resources.FeeOrProfit;
                            resource.GandA = resources.GeneralAndAdministrative;
                            resource.Multiplier = resources.Multiplier;
                            resource.ResourceName = resources.Name;
                            resource.WorksheetSetName = sets.Name;
                            if (resources.ResourceType == ResourceTypes.Labor)
                            {
                                resource.UnitCost = resources.UnitCost;
                                resource.Availability = resources.Availability;
                                resource.Overhead = resources.Overhead;
                                resource.Overtime = resources.Overtime;
                            }
                            retVal.Add(resource);
                        }
                    }
                }
            }
            return retVal;
        }        

        /// <summary>
        /// Attaches activity lists to inBase and, for nodes with children, to all descendants in
        /// pre-order; every node must be in myCOs.
        /// </summary>
        public void FillActivityList(TPCostObjectBase inBase, int fiscalYear)
        {
            if (myProj == null)
            {
                throw new Exception("FillActivityList called without a project open");
            }
            if (!myCOs.Keys.Contains(inBase.Id))
            {
                throw new Exception("FillActivityList called with a TPCostObjectBase that isn't in the list of CO's from TP");
            }
            inBase.AddActivityList(GetActivityList(inBase.Id, fiscalYear));

            TPCostObjectNode node = inBase as TPCostObjectNode;
            if (node != null)
            {
                foreach (TPCostObjectBase child in node.GetChildren())
                {
                    FillActivityList(child, fiscalYear);
                }
            }
        }

        /// <summary>
        /// Uses the activities' calculated dates and numbers activities and resources from 1. Its
        /// fiscalYear argument is passed to FillTPResourcePeriods as the fiscal start month.
        /// </summary>
        private List<TPActivity> GetActivityList(Guid coId, int fiscalYear)
        {
            CostObject co = myProj.CostObjects.ItemById(coId.ToString());
            List<TPActivity> actList = new List<TPActivity>();
            int actOrder = 1;
            foreach (Activity act in co.Activities)
            {                    
                TPActivity tpAct = new TPActivity();
                tpAct.Name = act.Name;
                tpAct.DefinitionName = act.Definition.Name;
                tpAct.InternalName = act.Definition.InternalName;
                tpAct.COId = new Guid(co.Id);
                tpAct.ActId = new Guid(act.Id);
                tpAct.StartDate = act.CalculatedStartDate;
                tpAct.EndDate = act.CalculatedEndDate;
                tpAct.Type = SetActivityType(act.Definition);
                tpAct.Order = actOrder;
                ++actOrder;
                int resOrder = 1;
                foreach (Resource res in act.Resources) 
                {   
                    TPResource tpRes = new TPResource();
                    tpRes.Name = res.Name;
                    tpRes.DefinitionName = res.Definition.Name;
                    tpRes.InternalName = res.Definition.InternalName;
                    tpRes.COId = tpAct.COId;
                    tpRes.ActId = tpAct.ActId;
                    tpRes.ResId = new Guid(res.Id);
                    tpRes.EstimatedCost = System.Convert.ToDouble(res.EstimatedCost);
                    if (res.Definition.ResourceType == ResourceTypes.Labor)
                    {
                        // Non-labor resources report zero labor.
                        tpRes.LaborRequirement = res.LaborRequirement;
                    }
                    else
                    {
                        tpRes.LaborRequirement = 0.0;
                    }
                    tpRes.Type = SetResourceType(res.Definition.ResourceType);
                    // Period totals start from the activity's calculated start date.
                    List<SortedDictionary<int, double>> retItems = FillTPResourcePeriods(tpRes, tpAct.StartDate, fiscalYear);
                    tpRes.FillResourcePeriods(retItems);
                    
                    tpRes.Order = resOrder;
                    ++resOrder;
                    
                    tpAct.myRes.Add(tpRes);
                }
                actList.Add(tpAct);
            }
            return actList;
        }

        /// <summary>
        /// Looks the resource up again by the ids stored on tpRes and maps its type the same way as
        /// the private overload.
        /// </summary>
        public TPResource.TPResourceType SetResourceType(TPResource tpRes)
        {
            CostObject co = myProj.CostObjects.ItemById(tpRes.COId.ToString());
            Activity act = co.Activities.ItemById(tpRes.ActId.ToString());
            Resource res = act.Resources.ItemById(tpRes.ResId.ToString());

            TPResource.TPResourceType retVal = TPResource.TPResourceType.UNDEFINED;

            switch (res.Definition.ResourceType)
            {
                case ResourceTypes.Labor:
                    retVal = TPResource.TPResourceType.LABOR;
                    break;
                case ResourceTypes.Material:
                    retVal = TPResource.TPResourceType.MATERIAL;
                    break;
                case ResourceTypes.OtherCost:
                    retVal = TPResource.TPResourceType.OTHERCOST;
                    break;
                default:
                    retVal = TPResource.TPResourceType.UNDEFINED;
                    break;
            }
            return retVal;
        }

        /// <summary>
        /// Requires an open project; returns the fiscal year stored on the project.
        /// </summary>
        public int GetFiscalYear()
        {
            if (myProj == null)
            {
                throw new Exception("GetFiscalYear called when Project not open");
            }
            return myProj.FiscalYear;
        }

        /// <summary>
        /// Raised by LogMsg(string) for progress and error messages.
        /// </summary>
        public event EventHandler<TPData_LogMsgEvenArgs> LogMsgEvent;

        /// <summary>
        /// Messages are dropped when no handler is attached.
        /// </summary>
        private void LogMsg(string msg)
        {
            if (LogMsgEvent != null)
            {
                LogMsgEvent(this, new TPData_LogMsgEvenArgs(msg));
            }
        }
    }
}
