/*
 * Wraps a COM cost-modelling API behind ITPData, turning its projects, cost objects, inputs,
 * calculators, escalations and worksheets into plain row lists and domain objects, and writing
 * sheet values back. One application object (myApp) and one open project (myProj) are held at a
 * time. LoadAndCalcProjectFromFile or CreateProject must open a project first, and most other
 * members throw or fail without one. GetCostObjectList* or CreateSysFolderAndChildrenInTP then
 * fill myCOs (Guid to cost object) and myCOsOrderMap (order number to Guid). The row-based readers
 * and writers resolve sheet rows and tree nodes to live cost objects through those two maps.
 * Progress and failures are reported through LogMsgEvent.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Diagnostics;
using System.Reflection;
using System.Globalization;
using TruePlanningApi_16_0;

namespace TPDomain
{
    /// <summary>
    /// Holds the COM session state for a single project at a time, so one instance should not be
    /// shared by callers that open different projects.
    /// </summary>
    public class TPData2016 : ITPData, IDisposable
    {
        /// <summary>
        /// Starts with no application, project or cost-object map, so each data call needs a load
        /// or create first. Every instance gets its own random Guid in myID.
        /// </summary>
        public TPData2016() 
        {
            myApp = null;
            myProj = null;
            myCOs = null;
            myID = System.Guid.NewGuid();
            disposed = false;
        }

        /// <summary>
        /// The finalizer clears the cost-object map, closes any open project and releases the COM
        /// application, reusing the same helpers as explicit callers.
        /// </summary>
        ~TPData2016()
        {
            string s = myID.ToString();
            if (myCOs != null)
                myCOs.Clear();
            CloseProject();
            CloseSessionAndApp();            
        }
        #region ITPData Members

        // Dispose() calls Dispose(true)
        public void Dispose()
        {
            // Runs the managed release path once. SuppressFinalize then keeps the finalizer from
            // repeating it.
            Dispose(true);
            // tell the GC not to finalize
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Releases the COM application wrapper only when called with disposing true, and sets the
        /// disposed flag in both cases. A second call returns at once because of that flag.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            // If you need thread safety, use a lock around these  
            // operations, as well as in your methods that use the resource. 
            if (disposed)
                return;

            // If disposing equals true, dispose all managed   
            // and unmanaged resources.  
            if (disposing)
            {
                // Release unmanaged resources. 
                if (myApp != null && Marshal.IsComObject(myApp))
                {
                    // ReleaseComObject drops one reference on the runtime callable wrapper.
                    // FinalReleaseComObject then sets its count to zero, so the underlying COM
                    // object is freed no matter how many references were taken.
                    Marshal.ReleaseComObject(myApp);
                    Marshal.FinalReleaseComObject(myApp);
                }

            }
            disposed = true;
        }

        public void SetProjectName(string pName)
        {
        }

        public DataTable GetProjectList()
        {
            return null;
        }

        private void GetTPSession()
        {
            myApp = new Application();
            if(myApp.Connections.Count < 1)
            {
                LogMsg("TPData2016.GetTPSession - No connections: so no projects in database, cannot continue");
                return;
            }
            disposed = false;
            LogMsg("TPData2016.GetTPSession - about to get session");

            LogMsg("TPData2016.GetTPSession - obtained sessoin");
        }

        /// <summary>
        /// Activates the COM class registered under the fixed CLSID through Type.GetTypeFromCLSID
        /// and Activator.CreateInstance, and casts the result to Application.
        /// LoadAndCalcProjectFromFile uses this route; CreateProject uses the interop constructor
        /// instead.
        /// </summary>
        void GetTPApp()
        {
            LogMsg("TPData2016.GetTPApp - Get just TPApp");
            Type type = Type.GetTypeFromCLSID(new Guid("A193BE8F-6B11-4F5D-BF86-9F220AB9805A"));
            myApp = (Application)Activator.CreateInstance(type);
        }

        /// <summary>
        /// Closes the open project if there is one. Any exception from Close is swallowed, so the
        /// method cannot fail.
        /// </summary>
        public void CloseProject()
        {
            try
            {              
                if (myProj != null)
                {
                    LogMsg("TPData2016.CloseProject - about to close project");
                    myProj.Close();
                    LogMsg("TPData2016.CloseProject - CloseProject complete");
                }
            }
            catch
            {
            }
            // Cleared outside the try, so myProj is reset even when Close threw. A later open
            // therefore never reuses a half-closed project.
            myProj = null;
        }

        public void CloseSession()
        { 
        }

        /// <summary>
        /// Fully releases the COM application wrapper, marks the instance disposed and nulls myApp.
        /// Code that needs the application afterwards must create a new one, as
        /// LoadAndCalcProjectFromFile and CreateProject do.
        /// </summary>
        public void CloseSessionAndApp()
        {
            string s=myID.ToString();
            if(myApp != null && Marshal.IsComObject(myApp))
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
        /// Loads a project file into a fresh application. The order is: close the current project,
        /// release the old application, activate a new one, open the file, then calculate. If the
        /// open step fails, the new application is released and the original exception propagates.
        /// If the calculation fails, the error is ignored and the project stays open but
        /// uncalculated.
        /// </summary>
        public void LoadAndCalcProjectFromFile(string fileName)
        {
            CloseProject();
            CloseSessionAndApp();

            GetTPApp();

            try
            {

                // Type.Missing fills the two optional COM parameters, so the API uses its own
                // defaults for them.
                myProj = myApp.OpenProject(fileName, Type.Missing, Type.Missing);
                // A null return is turned into an exception. The catch below handles it like any
                // other open failure: it releases the application and rethrows.
                if (myProj == null)
                {
                    throw new Exception(String.Format("Project {0} not found", fileName));
                }
            }
            catch (Exception e)
            {
                string msg = e.Message;
                CloseSessionAndApp();                
                // The bare throw keeps the original stack trace. At this point myApp has already
                // been released and nulled, and myProj holds whatever the open returned.
                throw;
            }
            try
            {
                // Calculation errors are swallowed here, so callers can read inputs from a project
                // whose results did not compute.
                myProj.Calculate();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Saves the open project in place. It throws a plain Exception when no project is loaded.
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
        /// Passes both arguments straight to the project's Export. There is no open-project check,
        /// so with myProj null this throws NullReferenceException.
        /// </summary>
        public void ExportProject(string fileName, string filePath)
        {
            myProj.Export(fileName, filePath);
        }

        /// <summary>
        /// Builds a separate application instance through the same CLSID and only inspects its
        /// Connections count. myApp and myProj are neither read nor changed. The result is true for
        /// one or more connections and false for zero.
        /// </summary>
        public bool DBConnectionsExist()
        {
            Type type = Type.GetTypeFromCLSID(new Guid("A193BE8F-6B11-4F5D-BF86-9F220AB9805A"));
            Application app = (Application)Activator.CreateInstance(type);

            if (app.Connections.Count > 0)
            {
                return true;
            }
            return false;
        }

        public void CalcAndSaveAs(string fileName)
        { 
        }

        /// <summary>
        /// Copies headline project settings into a new TPProject. EconBaseYear is filled from
        /// ExchangeRateYear, the same source as ExchangeRateYear, and FiscalYear is stored as text,
        /// which CreateProject parses back with Int32.TryParse. Escalation takes the name of the
        /// first entry, index 0, of the project's Escalations.
        /// </summary>
        public TPProject GetProjectData()
        {
            if (myProj == null)
            {
                throw new Exception("GetProjectData called without a project being open");
            }

            TPProject tpproj = new TPProject()
            {
                Country = myProj.Country.Name,
                EndDate = myProj.EndDate,
                FiscalYear = myProj.FiscalYear.ToString(),
                IsApplyEscalation = myProj.IsApplyEscalation,
                ExchangeRateYear = myProj.ExchangeRateYear,
                EconBaseYear=myProj.ExchangeRateYear,
                Name = myProj.Name,
                OutputYear = myProj.OutputYear,
                StartDate = myProj.StartDate,
                Escalation = myProj.Escalations[0].Name
            };

            return tpproj;
        }

        /// <summary>
        /// Copies every project escalation into a TPEscalation, including one value per year read
        /// through the escalation's integer indexer. AddEscalations writes the same YearData back
        /// through that indexer, so the two methods round-trip.
        /// </summary>
        public List<TPEscalation> GetEscalationData()
        {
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
                // The year range is inclusive at both ends, so each escalation yields 301 entries,
                // 1900 through 2200. The loop variable is unique, so the YearData adds never
                // collide.
                for (int i = 1900; i <= 2200; i++)
                {
                    double val = esc[i];
                    tpesc.YearData.Add(i, val);
                }
                escList.Add(tpesc);
            }
            
            return escList;
        }

        /// <summary>
        /// Builds the column layout for the non-temporal input sheet. It needs an open project and
        /// a myCOs map from one of the GetCostObjectList variants; it checks myCOs for null only,
        /// so an empty map yields an empty list. Column numbers start at CONumberingStart and are
        /// shared across catalogs by input name. The same input name therefore maps to the same
        /// column for every cost-object definition.
        /// </summary>
        public TPCatalogList FillNonTemporalUniqueInputsList(int CONumberingStart)
        {
            if(myProj == null)
            {
                throw new Exception("FillNonTemporalUniqueInputsList called when a project was not open");
            }

            if(myCOs == null)
            {
                throw new Exception("FillNonTemporalUniqueInputsList called when list of COs is empty");
            }

            int colNumStart=CONumberingStart;
            TPCatalogList catList = new TPCatalogList();
            // Maps each input or unit-column name already given a column to its column number. It
            // is shared across all catalogs so repeated names reuse one column.
            SortedDictionary<string, int> InputsAdded = new SortedDictionary<string, int>();

            // myCOs is sorted by Guid, so definitions are met in Guid order rather than project
            // order. The first cost object of each definition supplies that catalog's inputs.
            foreach(KeyValuePair<Guid, CostObject> kvp in myCOs)
            {
                CostObject co = kvp.Value;
                if(!catList.ContainsCatalog(co.Definition.Name))
                {
                    TPCatalog tpCat = new TPCatalog();
                    tpCat.Name = kvp.Value.Definition.Name;
                    foreach(Input input in co.Inputs)
                    {
                        // Temporal inputs are left out here. FillExcelRowFromTPTemporalData
                        // exports them, one sheet per input.
                        if (!input.Definition.IsTemporal)
                        {
                            TPInputDef tpinput = new TPInputDef();
                            tpinput.Name = input.Definition.Name;
                            // Only non-temporal inputs reach this point, so isSpread is always
                            // false here.
                            tpinput.isSpread = input.Definition.IsTemporal;
                            // Worked case with CONumberingStart 6: input A with no units gets 6;
                            // input B with units gets 7 and its unit column gets 8; a later
                            // definition that also has A reuses 6 and the counter stays at 9.
                            if (InputsAdded.Keys.Contains(tpinput.Name))
                            {
                                tpinput.ColId = InputsAdded[tpinput.Name];
                            }
                            else
                            {
                                tpinput.ColId = colNumStart;
                                InputsAdded.Add(input.Name, colNumStart);
                                colNumStart++;
                            }
                            tpCat.inputs.Add(tpinput);

                            // An input with a non-empty UnitList gets a companion column right
                            // after it. Its name is the input name, a dot, and a suffix.
                            if (input.UnitList.Count > 0)
                            {
                                TPInputDef tpUnitinput = new TPInputDef();
                                tpUnitinput.ColId = colNumStart;
                                tpUnitinput.IsUnit = true;

                                string unitInputName = input.Definition.Name + ".";
                                // Currency inputs carry an economic base year rather than a unit,
                                // so their companion column is named "<input>.Economic Base Year".
                                // Other types use "<input>.<DataType> Unit". SetInputs later
                                // splits these names at the dot to find the owning input.
                                if (input.Definition.DataType == DataTypes.Currency)
                                    unitInputName += "Economic Base Year";
                                else
                                    unitInputName += input.Definition.DataType.ToString() + " Unit";

                                tpUnitinput.Name = unitInputName;
                                tpUnitinput.isSpread = input.Definition.IsTemporal;
                                if (InputsAdded.Keys.Contains(tpUnitinput.Name))
                                {
                                    tpUnitinput.ColId = InputsAdded[unitInputName];
                                }
                                else
                                {
                                    tpUnitinput.ColId = colNumStart;
                                    InputsAdded.Add(tpUnitinput.Name, tpUnitinput.ColId);
                                    colNumStart++;
                                }
                                tpCat.inputs.Add(tpUnitinput);
                            }
                        }
                    }
                    // The catalog is added even when no input passed the filters, so every
                    // definition seen in myCOs gets an entry.
                    catList.AddCatalog(tpCat);
                }
            }
            return catList;
        }

        /// <summary>
        /// Builds the column layout for the notes export in the same way as
        /// FillNonTemporalUniqueInputsList. The difference is that temporal inputs are included,
        /// because every input can carry a note. Column numbering starts at CONumberingStart and is
        /// shared by name across catalogs.
        /// </summary>
        public TPCatalogList FillAllInputsListForNotes(int CONumberingStart)
        {
            if (myProj == null)
            {
                throw new Exception("FillNonTemporalUniqueInputsList called when a project was not open");
            }

            if (myCOs == null)
            {
                throw new Exception("FillNonTemporalUniqueInputsList called when list of COs is empty");
            }

            int colNumStart = CONumberingStart;
            TPCatalogList catList = new TPCatalogList();
            SortedDictionary<string, int> InputsAdded = new SortedDictionary<string, int>();

            foreach (KeyValuePair<Guid, CostObject> kvp in myCOs)
            {
                CostObject co = kvp.Value;
                if (!catList.ContainsCatalog(co.Definition.Name))
                {
                    TPCatalog tpCat = new TPCatalog();
                    tpCat.Name = kvp.Value.Definition.Name;
                    foreach (Input input in co.Inputs)
                    {
                        TPInputDef tpinput = new TPInputDef();
                        tpinput.Name = input.Definition.Name;
                        tpinput.isSpread = input.Definition.IsTemporal;
                        // Inputs are matched by name across definitions, so the same input name
                        // always lands in the same notes column.
                        if (InputsAdded.Keys.Contains(tpinput.Name))
                        {
                            tpinput.ColId = InputsAdded[tpinput.Name];
                        }
                        else
                        {
                            tpinput.ColId = colNumStart;
                            InputsAdded.Add(input.Name, colNumStart);
                            colNumStart++;
                        }
                        tpCat.inputs.Add(tpinput);

                        // Unit and base-year companion columns are reserved here too.
                        // FillExcelRowFromTPDataForNotes looks up only the plain input names, so
                        // these columns stay empty in that export.
                        if (input.UnitList.Count > 0)
                        {
                            TPInputDef tpUnitinput = new TPInputDef();
                            tpUnitinput.ColId = colNumStart;
                            string unitInputName = input.Definition.Name + ".";
                            if (input.Definition.DataType == DataTypes.Currency)
                                unitInputName += "Economic Base Year";
                            else
                                unitInputName += input.Definition.DataType.ToString() + " Unit";

                            tpUnitinput.Name = unitInputName;
                            tpUnitinput.isSpread = input.Definition.IsTemporal;
                            if (InputsAdded.Keys.Contains(tpUnitinput.Name))
                            {
                                tpUnitinput.ColId = InputsAdded[tpUnitinput.Name];
                            }
                            else
                            {
                                tpUnitinput.ColId = colNumStart;
                                InputsAdded.Add(tpUnitinput.Name, tpUnitinput.ColId);
                                colNumStart++;
                            }
                            tpUnitinput.IsUnit = true;
                            tpCat.inputs.Add(tpUnitinput);
                        }
                    }
                    catList.AddCatalog(tpCat);
                }
            }
            return catList;
        }



        /// <summary>
        /// Rebuilds both cost-object maps from the project and returns a flat list with activities
        /// and metrics. Order numbers run from 1 in the project's CostObjects enumeration order.
        /// UpdateCalcDataInProject counts cost objects with the same 1-based numbering. Any earlier
        /// contents of myCOs and myCOsOrderMap are discarded.
        /// </summary>
        public TPCostObjectList GetCostObjectList()
        {
            myCOs = new SortedDictionary<Guid, CostObject>();
            myCOsOrderMap = new SortedDictionary<int, Guid>();
            TPCostObjectList rootCOList = new TPCostObjectList();
            int row = 1;
            foreach (CostObject co in myProj.CostObjects)
            {
                // Add throws if two cost objects share an Id. Each Id string must parse as a Guid,
                // or the Guid constructor throws FormatException.
                myCOs.Add(new System.Guid(co.Id), co);
                TPCostObjectListElement tpco = new TPCostObjectListElement();
                tpco.COCustName = co.Name;
                tpco.CODefName = co.Definition.Name;
                tpco.COIntName = co.Definition.InternalName;
                tpco.Id = new System.Guid(co.Id);
                // Level is copied as Indent. The export methods write it as the second cell of
                // each row.
                tpco.Indent = co.Level;
                tpco.Order = row;
                tpco.WorksheetName = co.WorksheetSet.Name;
                foreach(Activity act in co.Activities)
                {
                    TPActivity tpact = new TPActivity();
                    tpact.Name = act.Name;
                    tpact.DefinitionName = act.Definition.Name;
                    tpact.InternalName = act.Definition.InternalName;
                    tpact.StartDate = act.StartDate;
                    tpact.EndDate = act.EndDate;
                    tpco.AddActivity(tpact);
                }
                // Metric values are turned to strings by TPUtility.GetString and keyed by metric
                // definition name. Two metrics with the same definition name make
                // SortedDictionary.Add throw.
                SortedDictionary<string, string> MetricsSD = new SortedDictionary<string, string>();
                foreach(Metric m in co.Metrics)
                {
                    MetricsSD.Add(m.Definition.Name, (string)TPUtility.GetString(m.Value));
                }
                tpco.SetMetricData(MetricsSD);

                // Records order number to Guid, which is how sheet rows are later turned back into
                // live cost objects.
                myCOsOrderMap.Add(row, tpco.Id);
                rootCOList.coList.Add(tpco);
                row++;
            }
            return rootCOList;
        }


        /// <summary>
        /// Same map rebuild and numbering as GetCostObjectList, but activities and metrics are not
        /// read. The returned elements carry only identity, hierarchy level and worksheet set,
        /// which needs fewer COM calls.
        /// </summary>
        public TPCostObjectList GetCostObjectListFast()
        {
            myCOs = new SortedDictionary<Guid, CostObject>();
            myCOsOrderMap = new SortedDictionary<int, Guid>();
            TPCostObjectList rootCOList = new TPCostObjectList();
            int row = 1;
            foreach (CostObject co in myProj.CostObjects)
            {
                myCOs.Add(new System.Guid(co.Id), co);
                TPCostObjectListElement tpco = new TPCostObjectListElement();
                tpco.COCustName = co.Name;
                tpco.CODefName = co.Definition.Name;
                tpco.COIntName = co.Definition.InternalName;
                tpco.Id = new System.Guid(co.Id);
                tpco.Indent = co.Level;
                tpco.Order = row;
                tpco.WorksheetName = co.WorksheetSet.Name;

                myCOsOrderMap.Add(row, tpco.Id);
                rootCOList.coList.Add(tpco);
                row++;
            }
            return rootCOList;
        }

        /// <summary>
        /// Same as GetCostObjectListFast, but each element also gets its activities with their
        /// entered start and end dates. Metrics are still skipped.
        /// </summary>
        public TPCostObjectList GetCostObjectAndActivitiesFast()
        {
            myCOs = new SortedDictionary<Guid, CostObject>();
            myCOsOrderMap = new SortedDictionary<int, Guid>();
            TPCostObjectList rootCOList = new TPCostObjectList();
            int row = 1;
            foreach (CostObject co in myProj.CostObjects)
            {
                myCOs.Add(new System.Guid(co.Id), co);
                TPCostObjectListElement tpco = new TPCostObjectListElement();
                tpco.COCustName = co.Name;
                tpco.CODefName = co.Definition.Name;
                tpco.COIntName = co.Definition.InternalName;
                tpco.Id = new System.Guid(co.Id);
                tpco.Indent = co.Level;
                tpco.Order = row;
                tpco.WorksheetName = co.WorksheetSet.Name;

                foreach (Activity act in co.Activities)
                {
                    TPActivity tpact = new TPActivity();
                    tpact.Name = act.Name;
                    tpact.DefinitionName = act.Definition.Name;
                    tpact.InternalName = act.Definition.InternalName;
                    tpact.StartDate = act.StartDate;
                    tpact.EndDate = act.EndDate;
                    tpco.AddActivity(tpact);
                }

                myCOsOrderMap.Add(row, tpco.Id);
                rootCOList.coList.Add(tpco);
                row++;
            }
            return rootCOList;
        }

        /// <summary>
        /// Appends one sheet row per cost object, walking the node and then its children
        /// depth-first. The row holds order, indent, definition name, custom name and worksheet set
        /// name, followed by non-temporal input values in the columns that cList assigned. node.Id
        /// must be in myCOs, so a GetCostObjectList variant or CreateSysFolderAndChildrenInTP must
        /// have run first.
        /// </summary>
        public void FillExcelRowFromTPData(TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList)
        {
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

            // Collects column id to cell text, then lays the values out in column order below.
            // Input order in the catalog therefore does not matter.
            SortedDictionary<int, string> ColIdStringMap = new SortedDictionary<int, string>();
            foreach (string inputName in cList.GetInputsForCatalog(co.Definition.Name))
            {
                Input input = co.Inputs.ItemByName(inputName);
                if (!input.Definition.IsTemporal)
                {
                    int colid = cList.GetColIdForInput(node.CODefName, input.Definition.Name);
                    // Only positive column ids are placed. An id of zero or less skips the value.
                    if (colid > 0)
                    {
                        // Values go through dynamic dispatch to the GetStr overload that matches
                        // the runtime type: double, string, DateTime, int, decimal or DBNull. Any
                        // other type, a failed read, or a duplicate column id throws inside this
                        // try. The exception is caught and that cell stays null.
                        try
                        {
                            object oVal = input.Value;
                            string val = GetStr((dynamic)oVal);
                            ColIdStringMap.Add(colid, val);
                        }
                        catch (Exception e)
                        {
                            string msg = e.Message + " " + input.Definition.Name;
                        }
                    }
                    if (input.UnitList.Count > 0)
                    {
                        string unitInputName = input.Name + ".";
                        if (input.Definition.DataType == DataTypes.Currency)
                            unitInputName += "Economic Base Year";
                        else
                            unitInputName += input.Definition.DataType.ToString() + " Unit";

                        colid = 0;
                        colid = cList.GetColIdForInput(node.CODefName, unitInputName);
                        if (colid > 0)
                        {
                            string val = String.Empty;
                            if (input.Definition.DataType == DataTypes.Currency)
                            {
                                // Base years before 1900 are written as an empty cell rather than
                                // a date.
                                if(input.EconomicBaseYear.Year >= 1900)
                                    val = input.EconomicBaseYear.ToShortDateString();
                                else
                                    val = null;
                            }
                            else
                            {
                                val = GetStr(input.Unit);
                            }                            
                            ColIdStringMap.Add(colid, val);
                        }
                    }
                }
            }
            // Pads the row so every input column exists. With five fixed cells already present,
            // column id i ends up at zero-based index i − 1, that is 1-based sheet column i. For
            // example, with 3 inputs, ids 6, 7 and 8 land in sheet columns 6, 7 and 8, and ids
            // outside 6 to 8 are dropped.
            int rowLength = cList.GetCountAllInputs();

            rowLength += 6;

            for (int i = 6; i < rowLength; i++)
            {
                if (ColIdStringMap.Keys.Contains(i))
                    row.Add(ColIdStringMap[i]);
                else
                    row.Add(null);
            }

            data.Add(row);

            // Recursion makes the rows come out in tree pre-order: a parent row, then all of its
            // descendants, then the next sibling.
            foreach (TPCostObjectBase child in node.GetChildren())
            {
                FillExcelRowFromTPData(child, ref data, cList);
            }
        }

        /// <summary>
        /// Maps each cost-object definition name to its temporal input names. The definitions come
        /// from the application's whole catalog, not just those used in the project. The inputs
        /// actually present on the project's system folder are then added. Definitions without
        /// temporal inputs get no key.
        /// </summary>
        public SortedDictionary<string, List<string>> GetCODefWithTemporalInputs()
        {
            if (myProj == null)
            {
                throw new Exception("GetCODefWithTemproalInputs called when project not open");
            }

            SortedDictionary<string, List<string>> retDict = new SortedDictionary<string, List<string>>();
            foreach (CostObjectDefinition cdd in myApp.CostObjectDefinitions)
            {
                foreach (InputDefinition indef in cdd.InputDefinitions)
                {
                    if (indef.IsTemporal)
                    {
                        if (retDict.Keys.Contains(cdd.Name))
                        {
                            retDict[cdd.Name].Add(indef.Name);
                            }
                        else
                        {
                            retDict.Add(cdd.Name, new List<string>());
                            retDict[cdd.Name].Add(indef.Name);
                        }
                    }
                }
            }


            //as post step - now explicitly add any temporals which may occur in system folder
            CostObject sysFolder = myProj.CostObjects[0];
            // CostObjects[0] is treated as the system folder, as CreateSysFolderAndChildrenInTP
            // also does. Names added here are not checked against those already listed from the
            // catalog, so a list can hold the same name twice.
            foreach (Input inp in sysFolder.Inputs)
            {
                if (inp.Definition.IsTemporal)
                {
                    string defName = sysFolder.Definition.Name;
                    if (retDict.Keys.Contains(defName))
                    {
                        retDict[defName].Add(inp.Name);
                    }
                    else
                    {
                        retDict.Add(defName, new List<string>());
                        retDict[defName].Add(inp.Name);
                    }
                }
            }

            return retDict;
        }

        /// <summary>
        /// Appends one row per cost object, depth-first, for the single temporal input inputName.
        /// Every row starts with order, indent, definition name and custom name. Rows whose
        /// definition carries the input per inputSD then get a base-year cell and one cell per
        /// element of the input's value array. Other rows stop after the four fixed cells, so row
        /// lengths vary.
        /// </summary>
        public void FillExcelRowFromTPTemporalData(TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList, string inputName, SortedDictionary<string, List<string>> inputSD)
        {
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

            if (inputSD.Keys.Contains(node.CODefName) && inputSD[node.CODefName].Contains(inputName))
            {
                Input input = co.Inputs.ItemByName(inputName);
                // Only currency inputs fill the base-year cell; other types leave it null. The
                // cell always occupies the fifth position, so period values start in the sixth.
                // ProcessSpreadInput reads the base year from column 5 and values from column 6
                // on.
                if (input.Definition.DataType == DataTypes.Currency)
                {
                    if (input.EconomicBaseYear.Year >= 1900)
                        row.Add(input.EconomicBaseYear.ToShortDateString());
                    else
                        row.Add(null);
                }
                else
                    row.Add(null);

                // The comparison ignores case. Either way, each element of the value array is
                // converted with GetStr through dynamic dispatch and written as one cell.
                if (String.Compare(input.SpreadDistribution, "Custom", true) == 0)
                {
                    foreach (dynamic dval in input.Value)
                    {
                        string val = GetStr((dynamic)dval);
                        row.Add(val);
                    }
                }
                else 
                {
                    foreach (dynamic dval in input.Value)
                    {
                        string val = GetStr((dynamic)dval);
                        row.Add(val);
                    }
                }
            }
            data.Add(row);
            foreach (TPCostObjectBase child in node.GetChildren())
            {
                FillExcelRowFromTPTemporalData(child, ref data, cList, inputName,inputSD);
            }
        }

        /// <summary>
        /// For each catalog definition whose name is in coTypesUsed, lists its activity definition
        /// names. Names in coTypesUsed with no matching catalog definition are left out of the
        /// result.
        /// </summary>
        public SortedDictionary<string, List<string>> GetActivityDefNamesByCODef(List<string> coTypesUsed)
        {
            SortedDictionary<string, List<string>> retDict = new SortedDictionary<string, List<string>>();
            foreach (CostObjectDefinition cdd in myApp.CostObjectDefinitions)
            {
                if (coTypesUsed.Contains(cdd.Name))
                {
                    List<string> acts = new List<string>();
                    foreach (ActivityDefinition actdef in cdd.ActivityDefinitions)
                    {
                        acts.Add(actdef.Name);
                    }
                    retDict.Add(cdd.Name, acts);
                }
            }
            return retDict;
        }

        /// <summary>
        /// Flattens every worksheet set into 21-cell rows. The columns are: set, cost object,
        /// activity, resource, multiplier, unit cost, unit-cost unit, overhead, overtime, cost of
        /// money, fee, G&amp;A, escalation, base year, material burden, availability, availability
        /// unit, time worked, time-worked unit, distribution and country. Before the first resource
        /// of each activity, an "Activity Multiplier" row carries the activity multiplier in the
        /// multiplier column. AddWorksheetsToProject reads this layout back by header name.
        /// </summary>
        public List<List<string>> GetWorkSheetDataDump()
        {
            if (myProj == null)
            {
                throw new Exception("GetWorksheetDataDump called when Project not open");
            }

            List<List<string>> dataout = new List<List<string>>();

            foreach (WorksheetSet wss in myProj.WorksheetSets)
            {
                string nom = wss.Name;
                foreach (WorksheetCostObject coval in wss.WorksheetCostObjects)
                {
                    foreach (WorksheetActivity wsact in coval.WorksheetActivities)
                    {
                        List<string> ret = new List<string>();
                        ret.Add(nom);
                        ret.Add(coval.Name);
                        ret.Add(wsact.Name);
                        ret.Add("Activity Multiplier");
                        ret.Add(wsact.Multiplier.ToString());
                        // Makes sure the activity-multiplier row is emitted once per activity,
                        // just before its first resource. An activity with no resources produces
                        // no rows at all, not even the multiplier row.
                        bool dn = false;
                        foreach (WorksheetResource wsres in wsact.WorksheetResources)
                        {
                            try
                            {
                                if (!dn)
                                {
                                    //Add 7 empty spaces
                                    ret.Add(string.Empty);
                                    // With these blanks the activity row's escalation lands at the
                                    // same index, 12, as the escalation in the resource rows.
                                    ret.Add(string.Empty);
                                    ret.Add(string.Empty);
                                    ret.Add(string.Empty);
                                    ret.Add(string.Empty);
                                    ret.Add(string.Empty);
                                    ret.Add(string.Empty);

                                    //Escalation
                                    ret.Add(wsres.Escalation.Name);

                                    //Economic Base Year - empty
                                    ret.Add(string.Empty);

                                    //Material Burden - empty
                                    ret.Add(string.Empty);

                                    //Availability - empty
                                    ret.Add(string.Empty);

                                    //Availability Unit - empty
                                    ret.Add(string.Empty);

                                    //Time Worked - empty
                                    ret.Add(string.Empty);

                                    //Time Worked Units - empty
                                    ret.Add(string.Empty);

                                    //Distrubution - empty
                                    ret.Add(string.Empty);

                                    //Country
                                    ret.Add(wss.Country.Name);

                                    dataout.Add(ret);
                                    dn = true;
                                }

                                // Resource rows fill labor-only cells (unit cost and its unit,
                                // overhead, overtime, base year, availability, time worked) only
                                // for labor resources. Material burden is filled only for material
                                // resources. Every other type gets null in those cells so the
                                // column positions never shift.
                                List<string> newr = new List<string>();
                                newr.Add(nom);
                                newr.Add(coval.Name);
                                newr.Add(wsact.Name);
                                newr.Add(wsres.Name);
                                newr.Add(wsres.Multiplier.ToString());

                                if (wsres.ResourceType == ResourceTypes.Labor)
                                {
                                    newr.Add(wsres.UnitCost.ToString());

                                    // The unit-cost unit is written as the code returned by
                                    // UnitCostUnitString, not as the enum name.
                                    newr.Add(UnitCostUnitString(wsres.UnitCostUnit));

                                    newr.Add(wsres.Overhead.ToString());
                                    newr.Add(wsres.Overtime.ToString());

                                }
                                //Blank for other data types
                                else
                                {
                                    newr.Add(null);
                                    newr.Add(null);
                                    newr.Add(null);
                                    newr.Add(null);
                                }
                                
                                newr.Add(wsres.CostOfMoney.ToString());
                                newr.Add(wsres.FeeOrProfit.ToString());
                                newr.Add(wsres.GeneralAndAdministrative.ToString());

                                newr.Add(wsres.Escalation.Name);
                                
                                if (wsres.ResourceType == ResourceTypes.Labor)
                                {
                                    // ToShortDateString uses the current culture.
                                    // AddWorksheetsToProject reads this column first as an integer
                                    // date serial and then with DateTime.TryParse.
                                    newr.Add(wsres.EconomicBaseYear.ToShortDateString());
                                }
                                else
                                {
                                    newr.Add(null);
                                }

                                if (wsres.ResourceType == ResourceTypes.Material)
                                    newr.Add(wsres.MaterialBurden.ToString());
                                else
                                    newr.Add(null);

                                if (wsres.ResourceType == ResourceTypes.Labor)
                                {
                                    newr.Add(wsres.Availability.ToString());
                                    newr.Add(wsres.AvailabilityUnit);
                                    newr.Add(wsres.TimeWorked.ToString());
                                    string tunit = "Hours Per Year";
                                    // Any unit other than HoursPerWeek is labelled "Hours Per
                                    // Year". On import, the exact text "Hours Per Year" maps back
                                    // to per-year and any other non-empty text to per-week.
                                    if (wsres.TimeWorkedUnit == TimeWorkedUnits.HoursPerWeek)
                                        tunit = "Hours Per Week";
                                    newr.Add(tunit);
                                }
                                else
                                {
                                    newr.Add(null);
                                    newr.Add(null);
                                    newr.Add(null);
                                    newr.Add(null);
                                }

                                newr.Add(wsres.Distribution.ToString());
                                newr.Add(wss.Country.Name);


                                dataout.Add(newr);

                            }
                            catch (Exception e)
                            {
                                string msg = wsres.Name + " : " + e.Message;
                                // The bare throw keeps the original exception and stack; the first
                                // failing resource aborts the whole dump.
                                throw;
                            }
                        }
                    }
                }
            }
            return dataout;
        }

        /// <summary>
        /// Builds a notes row per cost object, depth-first. It holds the five identity cells and
        /// the cost object's own note, then each input's note in its assigned column. The sixth
        /// fixed cell shifts the layout: column id i lands at zero-based index i, one place right
        /// of FillExcelRowFromTPData.
        /// </summary>
        public void FillExcelRowFromTPDataForNotes(TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList)
        {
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

            SortedDictionary<int, string> ColIdStringMap = new SortedDictionary<int, string>();
            foreach (string inputName in cList.GetInputsForCatalog(co.Definition.Name))
            {
                Input input = co.Inputs.ItemByName(inputName);
                    // Notes are looked up by input definition name only, so the unit companion
                    // columns reserved by FillAllInputsListForNotes are padded as null.
                    int colid = cList.GetColIdForInput(node.CODefName, input.Definition.Name);
                    if (colid > 0)
                    {
                        // The note goes through dynamic GetStr. A failing conversion or a
                        // duplicate column id is caught, and the cell stays null.
                        try
                        {
                            string val = GetStr((dynamic)input.Note);
                            ColIdStringMap.Add(colid, val);
                        }
                        catch (Exception e)
                        {
                            string msg = e.Message + " " + input.Definition.Name;
                        }
                    }
            }
            int rowLength = cList.GetCountAllInputs();

            rowLength += 6;

            for (int i = 6; i < rowLength; i++)
            {
                if (ColIdStringMap.Keys.Contains(i))
                    row.Add(ColIdStringMap[i]);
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
        /// Writes notes vertically instead of across columns. First comes a seven-cell row for the
        /// cost object, with an empty sixth cell and its note in the seventh. Then, for each
        /// catalog input that has a note, a row with five blanks, the input name and the note, so
        /// the input name sits under the empty cell and its note under the cost object's note. The
        /// node's children follow recursively.
        /// </summary>
        public void FillExcelRowFromTPDataForNotesTransposed(TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList)
        {
        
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
            row.Add("");
            row.Add(co.Note);

            data.Add(row);

            SortedDictionary<int, string> ColIdStringMap = new SortedDictionary<int, string>();
            foreach (string inputName in cList.GetInputsForCatalog(co.Definition.Name))
            {
                List<string> rowInput = new List<string>();
                Input input = co.Inputs.ItemByName(inputName);
                // Inputs with a null or empty note produce no row, so only annotated inputs
                // appear.
                if (!String.IsNullOrEmpty(input.Note))
                {
                    rowInput.Add(string.Empty);
                    rowInput.Add(string.Empty);
                    rowInput.Add(string.Empty);
                    rowInput.Add(string.Empty);
                    rowInput.Add(string.Empty);
                    rowInput.Add(input.Definition.Name);
                    rowInput.Add(input.Note);
                    data.Add(rowInput);
                }
            }

            foreach (TPCostObjectBase child in node.GetChildren())
            {
                FillExcelRowFromTPDataForNotesTransposed(child, ref data, cList);
            }
        }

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
        }

        /// <summary>
        /// Creates a new project in a fresh application and applies the settings from newProj. The
        /// country must match a name exactly or an exception is thrown. An unmatched escalation
        /// name is passed to NewProject as null. Any current project and application are closed and
        /// released first.
        /// </summary>
        public void CreateProject(ref TPProject newProj)
        {
            CloseProject();
            CloseSessionAndApp();
            
            myApp = new Application();
            // Cleared so the fresh application counts as live again after CloseSessionAndApp set
            // the flag.
            disposed = false;
            
            Country country = null;
            foreach (Country c in myApp.Countries)
            {
                if (c.Name == newProj.Country)
                {
                    country = c;
                    break;
                }
            }
            if (country == null)
            {
                throw new Exception("Country: " + newProj.Country + " not found");
            }

            GlobalEscalation globalEscalation = null;
            foreach (GlobalEscalation ge in myApp.GlobalEscalations)
            {
                if (ge.Name == newProj.Escalation)
                {
                    globalEscalation = ge;
                    break;
                }
            }
            

            // Type.Missing leaves the last optional COM argument at its default. The name the API
            // actually assigned is copied back through the ref parameter.
            myProj = myApp.NewProject(newProj.Name, country, globalEscalation, Type.Missing);
            newProj.Name = myProj.Name;
            myProj.StartDate = newProj.StartDate;
            myProj.EndDate = newProj.EndDate;
            myProj.IsApplyEscalation = newProj.IsApplyEscalation;
            // ExchangeRateYear is taken from EconBaseYear, the reverse of GetProjectData, which
            // fills both from ExchangeRateYear.
            myProj.ExchangeRateYear = newProj.EconBaseYear;
            int fy = 0;
            // A fiscal year that does not parse as an integer leaves the project's own value
            // untouched.
            if (Int32.TryParse(newProj.FiscalYear, out fy))
                myProj.FiscalYear = fy;
            myProj.OutputYear = newProj.OutputYear;
            
        }

        /// <summary>
        /// Sums a resource's monthly vectors into yearly totals, with one vector element per month
        /// from startDate onward. The returned list is, in order: calendar-year cost, calendar-year
        /// labor, fiscal-year cost, fiscal-year labor. The two labor dictionaries are filled only
        /// for labor resources and are empty otherwise. fiscalMonth is the month a fiscal year
        /// starts, passed to GetFiscalYear.
        /// </summary>
        public List<SortedDictionary<int, double>> FillTPResourcePeriods(TPResource tpRes, DateTime startDate, int fiscalMonth)
        {
            //Fill the periods dictionary, assume it is one year from start
            SortedDictionary<int, double> retDict = new SortedDictionary<int, double>();
            SortedDictionary<int, double> retFSDict = new SortedDictionary<int, double>();
            SortedDictionary<int, double> moneyDict = new SortedDictionary<int, double>();
            SortedDictionary<int, double> moneyFSDict = new SortedDictionary<int, double>();
            
            CostObjects cos = myProj.CostObjects;
            // Finds the live resource through its three Guids: cost object, then activity, then
            // resource. Each id must still exist in the open project.
            Resource res = cos.ItemById(tpRes.COId.ToString()).Activities.ItemById(tpRes.ActId.ToString()).Resources.ItemById(tpRes.ResId.ToString());

            retDict = new SortedDictionary<int, double>();
            //Calendar Year
            int month = startDate.Month - 1; //with start date moved back so 2010/08/01 looks like 2010/07/01 start month should be -1 not zero
            int year = startDate.Year;
            double sum = 0;
            // Calendar bucketing: month is advanced before each element, and passing 12 flushes
            // the running year. For example, a November 2010 start puts elements 1 and 2 (Nov,
            // Dec) into 2010 and element 3 into 2011.
            foreach (var dval in res.EstimatedCostVector)
            {
                month++;
                if (month > 12)
                {
                    month = 1;
                    retDict.Add(year, sum);
                    year++;
                    sum = 0;
                }
  
                sum += Convert.ToDouble(dval);
            }
            // Flushes the last, possibly partial, year. An empty vector still yields one entry:
            // startDate's year with 0.
            retDict.Add(year, sum);
            
            sum = 0;

            moneyDict = new SortedDictionary<int, double>();
            //Fiscal Year            
            DateTime dt = startDate;
            int fisYear = GetFiscalYear(dt, fiscalMonth);

            // Fiscal bucketing: each element is labelled with the fiscal year of its month date,
            // dt, and the running sum is flushed whenever the label increases. With fiscalMonth 10
            // and an August 2010 start, August and September go to 2010 and October onward to
            // 2011.
            foreach (var dval in res.EstimatedCostVector)
            {
                year = GetFiscalYear(dt, fiscalMonth);
                if (year > fisYear)
                {
                    moneyDict.Add(fisYear, sum);
                    month = 1;
                    fisYear = year;
                    sum = 0;
                }
                
                sum += Convert.ToDouble(dval);

                dt = dt.AddMonths(1);
            }
            // year holds the label of the last month processed, so the final partial fiscal year
            // is written under that label.
            moneyDict.Add(year, sum);
            sum = 0;

            retFSDict = new SortedDictionary<int, double>();
            //Calendar Year LULC
            double manSum = 0;
            // Non-labor resources skip both labor passes. Their two labor dictionaries are
            // returned empty, not filled with zeros.
            if (res.Definition.ResourceType == ResourceTypes.Labor)
            {
                month = startDate.Month -1;
                year = startDate.Year;
                foreach (var hval in res.LaborRequirementVector)
                {
                    month++;
                    if (month > 12)
                    {
                        month = 1;
                        retFSDict.Add(year, manSum);
                        year++;
                        manSum = 0;
                    }
                    manSum += Convert.ToDouble(hval);
                }
                retFSDict.Add(year, manSum);                
                

                //Fiscal Year LULC
                manSum = 0;
                moneyFSDict = new SortedDictionary<int, double>();
                dt = startDate;
                fisYear = GetFiscalYear(dt, fiscalMonth);
                foreach (var hval in res.LaborRequirementVector)
                {
                    year = GetFiscalYear(dt, fiscalMonth);
                    if (year > fisYear)
                    {
                        moneyFSDict.Add(fisYear, manSum);
                        month = 1;
                        fisYear = year;
                        manSum = 0;
                    }

                    manSum += Convert.ToDouble(hval);

                    dt = dt.AddMonths(1);
                }
                moneyFSDict.Add(year, manSum);
            }
            return new List<SortedDictionary<int, double>>() { retDict, retFSDict, moneyDict, moneyFSDict };
        }

        /// <summary>
        /// Builds a catalog entry for every cost-object definition in the application, listing
        /// every input definition. Temporal inputs get the matching TPInputDef spread type, and any
        /// other spread type becomes Undefined; non-temporal inputs keep the default. Each input's
        /// Id string must parse as a Guid.
        /// </summary>
        public List<TPCatalog> FillAllInputsList()
        {
            List<TPCatalog> catList = new List<TPCatalog>();
            foreach (CostObjectDefinition coDef in myApp.CostObjectDefinitions)
            {
                TPCatalog tpCat = new TPCatalog();
                tpCat.Name = coDef.Name;
                tpCat.InternalName = coDef.InternalName;
                foreach (InputDefinition inDef in coDef.InputDefinitions)
                {
                    TPInputDef tmpInDef = new TPInputDef();
                    tmpInDef.Name = inDef.Name;
                    tmpInDef.InternalName = inDef.InternalName;
                    tmpInDef.isSpread = inDef.IsTemporal;
                    if (tmpInDef.isSpread)
                    {
                        if (inDef.SpreadType == SpreadTypes.Cumulative)
                            tmpInDef.SpreadType = TPInputDef.TPInputDefSpreadType.Cumulative;
                        else if (inDef.SpreadType == SpreadTypes.Rate)
                            tmpInDef.SpreadType = TPInputDef.TPInputDefSpreadType.Rate;
                        else if (inDef.SpreadType == SpreadTypes.Total)
                            tmpInDef.SpreadType = TPInputDef.TPInputDefSpreadType.Total;
                        else
                            tmpInDef.SpreadType = TPInputDef.TPInputDefSpreadType.Undefined;

                    }
                    tmpInDef.Id = new System.Guid(inDef.Id);
                    tpCat.inputs.Add(tmpInDef);
                }
                catList.Add(tpCat);
            }
            return catList;
        }

        /// <summary>
        /// Same mapping as the other FillAllInputsList overload, but only for the definition names
        /// given, in the given order. A repeated name produces a repeated catalog entry.
        /// </summary>
        public List<TPCatalog> FillAllInputsList(List<string> UsedCONames)
        {
            List<TPCatalog> catList = new List<TPCatalog>();
            foreach(string s in UsedCONames)
            {
                CostObjectDefinition coDef = myApp.CostObjectDefinitions.ItemByName(s);
                TPCatalog tpCat = new TPCatalog();
                tpCat.Name = coDef.Name;
                tpCat.InternalName = coDef.InternalName;
                foreach (InputDefinition inDef in coDef.InputDefinitions)
                {
                    TPInputDef tmpInDef = new TPInputDef();
                    tmpInDef.Name = inDef.Name;
                    tmpInDef.InternalName = inDef.InternalName;
                    tmpInDef.isSpread = inDef.IsTemporal;
                    if (tmpInDef.isSpread)
                    {
                        if (inDef.SpreadType == SpreadTypes.Cumulative)
                            tmpInDef.SpreadType = TPInputDef.TPInputDefSpreadType.Cumulative;
                        else if (inDef.SpreadType == SpreadTypes.Rate)
                            tmpInDef.SpreadType = TPInputDef.TPInputDefSpreadType.Rate;
                        else if (inDef.SpreadType == SpreadTypes.Total)
                            tmpInDef.SpreadType = TPInputDef.TPInputDefSpreadType.Total;
                        else
                            tmpInDef.SpreadType = TPInputDef.TPInputDefSpreadType.Undefined;

                    }
                    tmpInDef.Id = new System.Guid(inDef.Id);
                    tpCat.inputs.Add(tmpInDef);
                }
                catList.Add(tpCat);
            }
            return catList;
        }

        /// <summary>
        /// Names the catalog after the definition whose internal name is "System Folder". The
        /// inputs, however, come from the project's first cost object, so only inputs present on
        /// the actual system folder are listed.
        /// </summary>
        public TPCatalog GetSystemFolderInputsForCurrentPBS()
        {
            var systemFolderDef = myApp.CostObjectDefinitions.ItemByInternalName("System Folder");
            TPCatalog tpCatList = new TPCatalog();
            tpCatList.Name = systemFolderDef.Name;
            tpCatList.InternalName = systemFolderDef.InternalName;

            foreach (var sysVal in myProj.CostObjects[0].Inputs)
            {
                InputDefinition sysDefVal = ((Input)sysVal).Definition;
                TPInputDef tpInputVal = new TPInputDef();
                tpInputVal.Name = sysDefVal.Name;
                tpInputVal.InternalName = sysDefVal.InternalName;
                tpInputVal.isSpread = sysDefVal.IsTemporal;
                if (tpInputVal.isSpread)
                {
                    if (sysDefVal.SpreadType == SpreadTypes.Cumulative)
                        tpInputVal.SpreadType = TPInputDef.TPInputDefSpreadType.Cumulative;
                    else if (sysDefVal.SpreadType == SpreadTypes.Rate)
                        tpInputVal.SpreadType = TPInputDef.TPInputDefSpreadType.Rate;
                    else if (sysDefVal.SpreadType == SpreadTypes.Total)
                        tpInputVal.SpreadType = TPInputDef.TPInputDefSpreadType.Total;
                    else
                        tpInputVal.SpreadType = TPInputDef.TPInputDefSpreadType.Undefined;

                }
                tpInputVal.Id = new System.Guid(sysDefVal.Id);
                tpCatList.inputs.Add(tpInputVal);
            }
            return tpCatList;
        }

        /// <summary>
        /// Merges escalations into the open project by name. A matching escalation has its base
        /// year, fiscal start and yearly values overwritten, and its country replaced when the
        /// names differ. An unmatched one is created with the given country and then filled year by
        /// year. Years missing from YearData keep their current values.
        /// </summary>
        public void AddEscalations(List<TPEscalation> escList)
        {
            if (myProj == null)
            {
                throw new Exception("Add Escalations called when myProj is null");
            }

            foreach (TPEscalation ce in escList)
            {
                bool escFound = false;                
                foreach (Escalation se in myProj.Escalations)
                {
                    if (se.Name == ce.Name)
                    {
                        escFound = true;
                        se.YearOfEconomics = ce.YearOfEcon;
                        se.StartOfFiscalYear = ce.StartOfFY;
                        if (se.Country.Name != ce.Country)
                        {
                            Country CustCountry = null;
                            // The scan does not stop at a match, so with duplicate country names
                            // the last one wins. If no country matches, the escalation keeps its
                            // existing country.
                            foreach (Country tc in myApp.Countries)
                            {
                                if (tc.Name == ce.Country)
                                    CustCountry = tc;
                            }
                            if (CustCountry != null)
                                se.Country = CustCountry;
                        }
                        foreach (KeyValuePair<int, double> kvp in ce.YearData)
                        {
                            se[kvp.Key] = kvp.Value;
                        }
                        break;
                    }
                }
                if (escFound == false)
                {
                    Country cnt = myApp.Countries.ItemByName(ce.Country);

                    Escalation esc = myProj.Escalations.New(ce.Name, cnt, ce.YearOfEcon, ce.StartOfFY);
                    foreach (KeyValuePair<int, double> kvp in ce.YearData)
                    {
                        esc[kvp.Key] = kvp.Value;
                    }
                }
            }           

        }

        /// <summary>
        /// Writes a tree of cost objects into the open project under its existing system folder,
        /// CostObjects[0]. Both maps are reset. The root takes order number 0, and every created
        /// cost object takes the next number in depth-first pre-order, so order numbers match the
        /// tree's row order. Each new COM Id is written back into its tree node, which lets later
        /// row and node lookups find the live object.
        /// </summary>
        public void CreateSysFolderAndChildrenInTP(ref TPCostObjectBase sysFolder)
        {
            if (myProj == null)
            {
                throw new Exception("CreateCOsInTP called when project not open");
            }

            myCOs = new SortedDictionary<Guid, CostObject>();
            CostObject SysFolderCO = myProj.CostObjects[0];
            myCOs.Add(new Guid(SysFolderCO.Id), SysFolderCO);
            // The root node takes the existing system folder's Id instead of getting a new cost
            // object.
            sysFolder.Id = new Guid(SysFolderCO.Id);
            

            int coOrder = 0;
            myCOsOrderMap = new SortedDictionary<int, Guid>();
            myCOsOrderMap.Add(coOrder, sysFolder.Id);
            if (sysFolder.isParent)
            {
                TPCostObjectNode node = sysFolder as TPCostObjectNode;
                if (node != null)
                {
                    for (int iter = 0; iter < node.GetChildren().Count(); iter++)
                    {
                        TPCostObjectBase child = node.GetChildren()[iter];
                        // coOrder is passed by reference so numbering continues across siblings
                        // and their subtrees.
                        CreateCostObjectsInTP(sysFolder, ref child, ref coOrder);
                    }
                }
            }
        }
    
        /// <summary>
        /// Creates one cost object as a child of an already created parent, then recurses into its
        /// children. The parent's Id must already be in myCOs, which the depth-first order
        /// guarantees.
        /// </summary>
        private void CreateCostObjectsInTP(TPCostObjectBase parentCO, ref TPCostObjectBase co, ref int coOrder)
        {
            if(myProj == null)
            {
                throw new Exception("CreateCostObjectsInTP called when project not open");
            }

            if(!myCOs.Keys.Contains(parentCO.Id))
            {
                throw new Exception("CreateCostObjectsInTP called with a parent CO not in the list of COs already created");
            }

            CostObject myTPParent = myCOs[parentCO.Id];
            // GetCODef returns the last catalog definition whose name matches, or null when none
            // does.
            CostObjectDefinition def = GetCODef(co.CODefName);
            CostObject myTP = myTPParent.New(def, co.COCustName, InsertAs.Child);
            // The Guid of the newly created COM object replaces the node's Id, so the node now
            // points at the live cost object.
            co.Id = new System.Guid(myTP.Id);
            myCOs.Add(co.Id, myTP);

            // Pre-increment keeps the root at 0 and gives this node the next free number.
            coOrder = coOrder + 1;
            myCOsOrderMap.Add(coOrder, co.Id);

            if (co.isParent)
            {
                TPCostObjectNode node = co as TPCostObjectNode;
                if(node != null)
                {
                    for (int iter = 0; iter < node.GetChildren().Count(); iter++)
                    {
                        TPCostObjectBase child = node.GetChildren()[iter];
                        CreateCostObjectsInTP(co, ref child, ref coOrder);
                    }
                }
            }
        }

        /// <summary>
        /// Applies worksheet rows to the project. Row 1 holds the headers, and headers maps each
        /// header text to its column, so every header named below must be present or a
        /// KeyNotFoundException is thrown. Rows are read top to bottom against the current
        /// worksheet set. Only rows whose Cost Object Name equals a definition name used in myCOs
        /// are applied. In a resource row an empty cell leaves the field alone, and an unparseable
        /// number is written as 0.
        /// </summary>
        public void AddWorksheetsToProject(object[,] values, int rowcnt, int colCnt, SortedDictionary<string, int> headers)
        {
            // Collects the distinct definition names among the mapped cost objects. Worksheet cost
            // objects are matched against these names.
            List<string> coTypes = new List<string>();
            foreach (KeyValuePair<Guid, CostObject> entry in myCOs)
            {
                if (!coTypes.Contains(entry.Value.Definition.Name))
                {
                    coTypes.Add(entry.Value.Definition.Name);
                }
            }

            if (myProj == null)
            {
                throw new Exception("AddWorksheetsToProject called when Project not open");
            }

            //Update Worksheets
            //get set and worksheet, against which we add rows, initial default
            WorksheetSet currWSSet = myProj.WorksheetSets.ItemByName("A");
            WorksheetActivity currActWS = null;
            // Processing starts from the worksheet set named "A". A new set is created through
            // WorksheetSets.New whenever the Worksheet Name differs from the previous row, so a
            // name that comes back after a different one is created again rather than reused.
            for (int row = 2; row <= rowcnt; row++)
            {
                string strVal = GetValOrEmptyString(values, row, headers["Worksheet Name"]);
                if (currWSSet.Name != strVal)
                {
                    string countryVal = GetValOrEmptyString(values, row, headers["Country"]);
                    Country selCountry = GetCountryByName(countryVal);
                    if (selCountry == null)
                    {
                        throw new Exception("Country not found: " + countryVal + " Please verify Worksheet data in the Excel file");
                    }
                    string escVal = GetValOrEmptyString(values, row, headers["Escalation"]);
                    Escalation currentEscVal = GetEscalationByName(escVal);
                    if (currentEscVal == null)
                    {
                        throw new Exception("Escalation not found: " + escVal + " Please verify Worksheet data in Excel file");
                    }
                    currWSSet = myProj.WorksheetSets.New(strVal, selCountry, currentEscVal);
                }
                strVal = GetValOrEmptyString(values, row, headers["Cost Object Name"]);
                if (coTypes.Contains(strVal))
                {
                    WorksheetCostObject currCOWS = currWSSet.WorksheetCostObjects.ItemByName(strVal);

                    strVal = GetValOrEmptyString(values, row, headers["Activity Name"]);
                    currActWS = currCOWS.WorksheetActivities.ItemByName(strVal);

                    double value = 0.0;

                    strVal = GetValOrEmptyString(values, row, headers["Resource Name"]);
                    // The marker text written by GetWorkSheetDataDump identifies an activity
                    // multiplier row. Here even an empty cell is parsed, so a blank multiplier
                    // sets the activity multiplier to 0.
                    if (strVal == ("Activity Multiplier"))
                    {
                        strVal = GetValOrEmptyString(values, row, headers["Multiplier"]);
                        if (!Double.TryParse(strVal, out value))
                        {
                            value = 0.0;
                        }
                        currActWS.Multiplier = value;
                    }
                    else
                    {
                        WorksheetResource currResWS = currActWS.WorksheetResources.ItemByName(strVal);
                        strVal = GetValOrEmptyString(values, row, headers["Multiplier"]);
                        if (strVal != String.Empty)
                        {
                            if (!Double.TryParse(strVal, out value))
                            {
                                value = 0.0;
                            }
                            currResWS.Multiplier = value;
                        }
                        strVal = GetValOrEmptyString(values, row, headers["Unit Cost"]);
                        if (strVal != string.Empty)
                        {
                            if (!Double.TryParse(strVal, out value))
                            {
                                value = 0.0;
                            }
                            currResWS.UnitCost = value;
                        }
                        strVal = GetValOrEmptyString(values, row, headers["Overhead"]);
                        if (strVal != string.Empty)
                        {
                            if (!Double.TryParse(strVal, out value))
                            {
                                value = 0.0;
                            }
                            currResWS.Overhead = value;
                        }
                        strVal = GetValOrEmptyString(values, row, headers["Overtime"]);
                        if (strVal != string.Empty)
                        {
                            if (!Double.TryParse(strVal, out value))
                            {
                                value = 0.0;
                            }
                            currResWS.Overtime = value;
                        }
                        strVal = GetValOrEmptyString(values, row, headers["Cost Of Money"]);
                        if (strVal != string.Empty)
                        {
                            if (!Double.TryParse(strVal, out value))
                            {
                                value = 0.0;
                            }
                            currResWS.CostOfMoney = value;
                        }
                        strVal = GetValOrEmptyString(values, row, headers["Fee Or Profit"]);
                        if (strVal != string.Empty)
                        {
                            if (!Double.TryParse(strVal, out value))
                            {
                                value = 0.0;
                            }
                            currResWS.FeeOrProfit = value;
                        }
                        strVal = GetValOrEmptyString(values, row, headers["General And Administrative"]);
                        if (strVal != string.Empty)
                        {
                            if (!Double.TryParse(strVal, out value))
                            {
                                value = 0.0;
                            }
                            currResWS.GeneralAndAdministrative = value;
                        }
                        strVal = GetValOrEmptyString(values, row, headers["Escalation"]);
                        if (strVal != string.Empty)
                        {
                            Escalation newEsc = GetEscalationByName(strVal);
                            // An escalation name not found in the project assigns null.
                            currResWS.Escalation = newEsc;
                        }

                        
                        strVal = GetValOrEmptyString(values, row, headers["Economic Base Year"]);
                        if (strVal != string.Empty)
                        {
                            int intval = 0;
                            // A whole number is read as a date serial through FromOADate, so 2
                            // becomes 1 January 1900. Other text is tried with DateTime.TryParse,
                            // and text that fails both leaves the base year unchanged.
                            if (Int32.TryParse(strVal, out intval))
                            {
                                //Reading in DataExchange worksheet already mapped from Excel serial number to integer, we must do the same to write back as DateTime
                                DateTime dt = DateTime.FromOADate(intval);
                                currResWS.EconomicBaseYear = dt;
                            }
                            else
                            {
                                DateTime dt = DateTime.MinValue;
                                if (DateTime.TryParse(strVal, out dt))
                                {
                                    currResWS.EconomicBaseYear = dt;
                                }
                            }
                        }
                    
                        strVal = GetValOrEmptyString(values, row, headers["Material Burden"]);
                        if (strVal != string.Empty)
                        {
                            if (!Double.TryParse(strVal, out value))
                            {
                                value = 0.0;
                            }
                            currResWS.MaterialBurden = value;
                        }
                        strVal = GetValOrEmptyString(values, row, headers["Availability"]);
                        if (strVal != string.Empty)
                        {
                            if (!Double.TryParse(strVal, out value))
                            {
                                value = 0.0;
                            }
                            currResWS.Availability = value;
                        }

                        strVal = GetValOrEmptyString(values, row, headers["Time Worked"]);
                        if (strVal != string.Empty)
                        {
                            if (!Double.TryParse(strVal, out value))
                            {
                                value = 0.0;
                            }
                            currResWS.TimeWorked = value;
                        }
                        strVal = GetValOrEmptyString(values, row, headers["Time Worked Unit"]);
                        if (strVal != string.Empty)
                        {
                            // Only the exact text "Hours Per Year" selects per-year; any other
                            // non-empty text selects per-week.
                            if (strVal == "Hours Per Year")
                                currResWS.TimeWorkedUnit = TimeWorkedUnits.HoursPerYear;
                            else
                                currResWS.TimeWorkedUnit = TimeWorkedUnits.HoursPerWeek;
                        }
                        strVal = GetValOrEmptyString(values, row, headers["Distribution"]);
                        if (strVal != string.Empty)
                        {
                            currResWS.Distribution = strVal;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Writes one temporal input's period values from a 1-based sheet array back into the
        /// project. usedCOs maps input name to the definition names that carry it, as
        /// GetTemporalInputByInProjectCODefList builds it. If the input is not a key there, nothing
        /// is done.
        /// </summary>
        public void ProcessSpreadInput(object[,] values, int rowCntValues, int colCntValues, string inputName, SortedDictionary<string, List<string>> usedCOs)
        {    
            if (usedCOs.Keys.Contains(inputName) == false)
                return;
            
            for (int row = 3; row <= rowCntValues; row++)//Skip column headers and order column
            {
                List<string> usedCOValList = usedCOs[inputName];
            
                // Column 3 holds the definition name, matching the layout
                // FillExcelRowFromTPTemporalData writes. A null cell here makes ToString throw.
                string COVal = values[row, 3].ToString();
                if(usedCOValList.Contains(COVal))
                {
                    int rowCntColumn = colCntValues;
                    List<object> valList = new List<object>();
                    // Non-null cells from column 6 onward become doubles, and text that does not
                    // parse becomes 0.0. Null cells are skipped rather than stored, so a gap
                    // shifts the later values to earlier periods.
                    for (int column = 6; column <= rowCntColumn; column++)
                    {
                        if (values[row, column] != null)
                        {
                            double val = 0.0;
                            if (!Double.TryParse(values[row, column].ToString(), out val))
                            {
                                val = 0.0;
                            }
                            valList.Add(val);
                        }
                    }

                    // Sheet row 3 maps to order number 0, so sheet row r resolves through
                    // myCOsOrderMap[r − 3].
                    CostObject tmpCO = myCOs[myCOsOrderMap[row - 3]];
                    Input tmpInp = tmpCO.Inputs.ItemByName(inputName);
                    // Inheritance is switched off before writing so the explicit values take
                    // effect. This happens even when no values follow.
                    if (tmpInp.IsInheritanceAvailable)
                        tmpInp.IsInherited = false;
                    if (valList.Count() > 0)                            
                        tmpInp.Value = valList.ToArray();

                    // For currency inputs, a numeric column 5 is read as a date serial and becomes
                    // the economic base year.
                    if (tmpInp.Definition.DataType == DataTypes.Currency && values[row,5] != null)
                    {
                        double eby = 0.0;
                        if (Double.TryParse(values[row, 5].ToString(), out eby))
                        {
                            DateTime dt = DateTime.FromOADate(eby);
                            tmpInp.EconomicBaseYear = dt;
                        }
                    }
                }
            }
            
        }

        /// <summary>
        /// Builds the reverse of GetCODefWithTemporalInputs, limited to the project: temporal input
        /// name to the definition names in myCOs that define it. The system folder's actual
        /// temporal inputs are then added under its definition name. myCOs must contain a cost
        /// object whose definition has the internal name "System Folder"; if several do, the last
        /// in Guid order is used.
        /// </summary>
        public SortedDictionary<string, List<string>> GetTemporalInputByInProjectCODefList()
        {
            if(myProj == null)
            {
                throw new Exception("GetTemporalInputsFoundInProject called without an open project");
            }

            if(myCOs == null)
            {
                throw new Exception("GetTemporalInputsFoundInProject called with an empyt set of Cost Objects");
            }

            List<string> CODefTypes = new List<string>();
            CostObject SysFolderCO = null;
            foreach (KeyValuePair<Guid, CostObject> entry in myCOs)
            {
                if(entry.Value.Definition.InternalName == "System Folder")
                {
                    SysFolderCO = entry.Value;
                }
                if (!CODefTypes.Contains(entry.Value.Definition.Name))
                {
                    CODefTypes.Add(entry.Value.Definition.Name);
                }
            }

            SortedDictionary<string, List<string>> tempMap = new SortedDictionary<string, List<string>>();
            foreach (CostObjectDefinition cod in myApp.CostObjectDefinitions)
            {
                if(CODefTypes.Contains(cod.Name))
                {
                    foreach(InputDefinition input in cod.InputDefinitions)
                    {
                        if(input.IsTemporal)
                        {
                            if (!tempMap.Keys.Contains(input.Name))
                            {
                                tempMap.Add(input.Name, new List<string>());
                            }
                            if (!tempMap[input.Name].Contains(cod.Name))
                            {
                                tempMap[input.Name].Add(cod.Name);
                            }
                        }
                    }
                }
            }
            // The system folder's definition name is added without a duplicate check, so it can
            // appear twice in a list if the catalog pass already added it.
            foreach (Input sysInput in SysFolderCO.Inputs)
            {
                if(sysInput.Definition.IsTemporal)
                {
                    if (!tempMap.Keys.Contains(sysInput.Name))
                    {
                        tempMap.Add(sysInput.Name, new List<string>());
                    }
                    tempMap[sysInput.Name].Add(SysFolderCO.Definition.Name);
                }
            }
            return tempMap;
        }

        /// <summary>
        /// Writes one sheet row of scalar inputs to the cost object at order number rowId.
        /// inputList maps each column key to its header and inputData maps the key to its cell
        /// value. A header with no dot names an input. A header "&lt;input&gt;.&lt;suffix&gt;" is a
        /// unit or base-year companion column. Only inputs listed for the definition in
        /// inputsInCatVersions, and only non-temporal ones, are changed. inputsInCatVersions must
        /// have a key for the definition name.
        /// </summary>
        public void SetInputs(int rowId, SortedDictionary<int, string> inputList, SortedDictionary<int, object> inputData, SortedDictionary<string, List<string>> inputsInCatVersions)
        {
            List<string> SysFolderInputs = null;
            try
            {
            CostObject tmpCO = myCOs[myCOsOrderMap[rowId]];                
                // For the system folder, updates are limited to inputs actually present on it. For
                // other cost objects SysFolderInputs stays null, which lets every catalog input
                // through.
                if(tmpCO.Definition.InternalName == "System Folder")
                {
                    SysFolderInputs = new List<string>();
                    foreach (Input input in tmpCO.Inputs)
                    {
                        SysFolderInputs.Add(input.Name);
                    }
                }

                foreach (KeyValuePair<int, object> kvp in inputData)
                {
                    double dval = 0.0;
                    // Parsed once per cell. The numeric branch writes a double, and the other
                    // branch writes the text as a string.
                    bool numeric = double.TryParse(kvp.Value.ToString(), out dval);

                    if (inputList[kvp.Key].Contains('.') == false) //This is a regular input
                    {
                        if ((SysFolderInputs == null || SysFolderInputs.Contains(inputList[kvp.Key])) && inputsInCatVersions[tmpCO.Definition.Name].Contains(inputList[kvp.Key]))
                        {
                            Input inp = tmpCO.Inputs.ItemByName(inputList[kvp.Key]);

                            if (inp.Definition.IsTemporal == false)
                            {
                                // Values that already match as strings are not written, so
                                // unchanged cells do not clear inheritance or trigger validation.
                                if (Convert.ToString(inp.Value) != Convert.ToString(kvp.Value))
                                {
                                    //makes this if to handle inherited-value error
                                    if (inp.IsInheritanceAvailable)
                                        inp.IsInherited = false;
                                    try
                                    {
                                        if (numeric)
                                        {
                                            // Inputs with zero decimals get a rounded value.
                                            // Math.Round defaults to round-half-to-even, so 3.5
                                            // becomes 4 and 2.5 becomes 2.
                                            if (inp.Definition.NumDecimals == 0)
                                            {
                                                dval = Math.Round(dval);
                                            }
                                            inp.Value = dval;
                                        }
                                        else
                                            inp.Value = kvp.Value.ToString();
                                    }
                                    catch (Exception e)
                                    {
                                        // API errors whose message contains "Invalid value" are
                                        // ignored, leaving the old value in place. Every other
                                        // error propagates.
                                        if(!e.Message.Contains("Invalid value"))
                                            throw;
                                    }
                                }
                            }                            
                        }
                    }
                    else if (SysFolderInputs == null || SysFolderInputs.Contains(inputList[kvp.Key].Split('.')[0]))
                    {
                        string[] split = inputList[kvp.Key].Split('.');
                        if (inputsInCatVersions[tmpCO.Definition.Name].Contains(split[0]))
                        {
                            Input inp = tmpCO.Inputs.ItemByName(split[0]);
                            if (!inp.Definition.IsTemporal)
                            {
                                // For a currency input, a numeric cell in its companion column is
                                // a date serial written as the economic base year. Any other
                                // companion column value sets Unit, but only when it differs.
                                if (inp.Definition.DataType == DataTypes.Currency && numeric)
                                {
                                    DateTime setDT = DateTime.FromOADate(dval);
                                    inp.EconomicBaseYear = setDT;
                                }
                                else
                                {
                                    if (Convert.ToString(inp.Unit) != kvp.Value.ToString())
                                    {
                                        if (inp.IsInheritanceAvailable)
                                            inp.IsInherited = false;
                                        inp.Unit = kvp.Value.ToString();
                                    }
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
        /// Sets activity start and end dates from a 1-based sheet array. actList maps each column
        /// to a header of the form "&lt;definition&gt;.&lt;activity&gt;.Start Date" or "... .End
        /// Date". Sheet row r resolves through myCOsOrderMap[r − 2]. Only cells that parse as
        /// numbers are used, each read as a date serial.
        /// </summary>
        public void SetSchedule(object[,] values, int rowCnt, int colCnt, SortedDictionary<int, string> actList)
        {
            for (int row = 1; row <= rowCnt; row++)
            {
                CostObject tmpCO = null;
                for (int col = 1; col <= colCnt; col++)
                {
                    if (values[row, col] != null)
                    {
                        double dval = 0.0;
                        if (Double.TryParse(values[row, col].ToString(), out dval))
                        {
                            DateTime dvalDT = DateTime.FromOADate(dval);
                            if (tmpCO == null)
                            {
                                // The cost object is resolved at the first numeric cell of the
                                // row, so rows with no numeric cells never touch the order map.
                                tmpCO = myCOs[myCOsOrderMap[row - 2]];
                            }
                            if(tmpCO == null)
                            {
                                throw new Exception("Row did not result in a valid Cost Object");
                            }
                            string[] actTokens = actList[col].Split('.');
                            // A header that does not split at dots into exactly three parts aborts
                            // the import with an exception naming the column.
                            if (actTokens.Length != 3)
                            {
                                throw new Exception(String.Format("Schedule column header for column: {0} invalid", col));
                            }
                            // Columns belonging to other definitions are skipped, because one
                            // sheet carries schedule columns for every definition.
                            if(tmpCO.Definition.Name != actTokens[0])
                            {
                                continue;
                            }
                            Activity tmpAct = tmpCO.Activities.ItemByName(actTokens[1]);
                            // The date kind is compared without regard to case. A third part other
                            // than START DATE or END DATE leaves the activity unchanged.
                            if(actTokens[2].ToUpper() == "START DATE")
                            {
                                tmpAct.StartDate = dvalDT;
                            }
                            else if (actTokens[2].ToUpper() == "END DATE")
                            {
                                tmpAct.EndDate = dvalDT;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Reassigns each cost object's worksheet set from the last column of a 1-based sheet
        /// array, starting at row 2. Sheet row r resolves through myCOsOrderMap[r − 2]. A null cell
        /// leaves that cost object's set unchanged.
        /// </summary>
        public void SetWorksheetSet(object[,] values , int rowCnt, int colCnt)
        {
            for(int row = 2; row <= rowCnt; row++)
            {
                if (values[row, colCnt] != null)
                {
                    string wsName = values[row, colCnt].ToString();
                    CostObject tmpCO = myCOs[myCOsOrderMap[row - 2]];
                    WorksheetSet wsSet = myProj.WorksheetSets.ItemByName(wsName);
                    tmpCO.WorksheetSet = wsSet;
                }
            }
        }

        /// <summary>
        /// Exports the inputs of calculator calcName as rows. It first scans the whole catalog for
        /// input definitions that offer the calculator. On the existing header row data[0] it
        /// appends "Input Name" once and each calculator input name once, recording each name's
        /// column index. data must already hold the header row, and GetCalculatorInputDataPerNode
        /// then fills the rows.
        /// </summary>
        public void GetCalculatorInputData(string calcName, TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList)
        {
            #region Define Calculator Input List
            SortedDictionary<string, List<string>> newDict = new SortedDictionary<string, List<string>>();
            SortedDictionary<string, int> calcHeaderMap = new SortedDictionary<string, int>();
            foreach (CostObjectDefinition cdd in myApp.CostObjectDefinitions)
            {
                foreach (InputDefinition indef in cdd.InputDefinitions)
                {
                    CalculatorDefinitions calcDefs = indef.CalculatorDefinitions;
                    for (int i = 0; i < calcDefs.Count; ++i)
                    {
                        CalculatorDefinition calcDef = calcDefs[i];
                        if (calcDef.Name == calcName)
                        {
                            if (!newDict.Keys.Contains(cdd.Name))
                                newDict.Add(cdd.Name, new List<string>() { indef.Name });
                            else
                                newDict[cdd.Name].Add(indef.Name);

                            if(!data[0].Contains("Input Name"))
                            {
                                data[0].Add("Input Name");
                            }                            
                            // New headers are appended at the current header width. For example,
                            // with five identity headers, "Input Name" sits at index 5 and the
                            // first calculator input at 6, which is where UpdateCalcDataInProject
                            // starts reading.
                            int len = data[0].Count();
                            foreach (CalculatorInputDefinition calcInpDef in calcDef.CalculatorInputDefinitions)
                            {
                                if(!calcHeaderMap.Keys.Contains(calcInpDef.Name))
                                {
                                    data[0].Add(calcInpDef.Name);
                                    calcHeaderMap.Add(calcInpDef.Name, len);
                                    len++;
                                }
                            }
                        }
                    }
                }
            }
            #endregion
            GetCalculatorInputDataPerNode(calcName, newDict, node, ref data, cList, calcHeaderMap);
        }

        /// <summary>
        /// Writes rows for one node and then its children, depth-first. A node whose definition has
        /// no input offering the calculator gets a single identity row padded to the header width.
        /// Otherwise it gets one row per such input, with the input name at index 5 and the
        /// calculator's non-null input values placed in the columns recorded in calcHeaderMap.
        /// </summary>
        void GetCalculatorInputDataPerNode(string calcName, SortedDictionary<string, List<string>> coInputPairs, TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList, SortedDictionary<string, int> calcHeaderMap)
        {
            if (!myCOs.Keys.Contains(node.Id))
            {
                throw new Exception("CostObject Id not found in CostObject list");
            }
            if (!coInputPairs.Keys.Contains(node.CODefName))
            {
                List<string> row = new List<string>();
                CostObject co = myCOs[node.Id];
                row.Add(node.Order.ToString());
                row.Add(node.Indent.ToString());
                row.Add(node.CODefName);
                row.Add(node.COCustName);
                row.Add(co.WorksheetSet.Name);
                for (int i = 5; i < data[0].Count(); i++)
                {
                    row.Add(string.Empty);
                }
                data.Add(row);
            }
            else
            {
                foreach (string inpName in coInputPairs[node.CODefName])
                {
                    List<string> row = new List<string>();
                    CostObject co = myCOs[node.Id];
                    row.Add(node.Order.ToString());
                    row.Add(node.Indent.ToString());
                    row.Add(node.CODefName);
                    row.Add(node.COCustName);
                    row.Add(co.WorksheetSet.Name);
                    row.Add(inpName);


                    for (int i = row.Count(); i < data[0].Count(); i++)
                    {
                        row.Add(string.Empty);
                    }
                    

                    // Values are read only for inputs that cList also lists for this definition;
                    // other rows keep their empty padding.
                    if (coInputPairs.Keys.Contains(node.CODefName) && cList.GetInputsForCatalog(node.CODefName).Contains(inpName))
                    {
                        Input input = co.Inputs.ItemByName(inpName);
                        for (int calcIter = 0; calcIter < input.calculators.Count; ++calcIter)
                        {
                            Calculator calc = input.calculators[calcIter];
                            if (calc.Name == calcName)
                            {
                                foreach (CalculatorInput calcInp in calc.CalculatorInputs)
                                {
                                    if (calcInp.Value != null)
                                    {
                                        // A calculator input name missing from the header map
                                        // means the live calculator differs from its catalog
                                        // definition, and the export stops with an exception.
                                        if (!calcHeaderMap.Keys.Contains(calcInp.Name))
                                        {
                                            throw new Exception("Calculator defintion for: " + calc.Name + " contained an input not found in an instance of the calculator");
                                        }
                                        row[calcHeaderMap[calcInp.Name]] = GetStr((dynamic)calcInp.Value);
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
        /// Pushes edited calculator inputs from sheetData back into the project and recalculates
        /// the calculators that changed. sheetData maps calculator name to sheet rows keyed by row
        /// number, and row 1 is the header. Cost objects are counted from 1 in project order, the
        /// numbering GetCostObjectList gives Order, and that count is matched against each row's
        /// first cell. Failures whose message contains "FAILED TO SET VALUE" are collected and
        /// logged; any other error propagates.
        /// </summary>
        public void UpdateCalcDataInProject(string projName, string projOwner,SortedDictionary<string, SortedDictionary<int, List<string>>> sheetData)
        {
            List<string> calcTypes = sheetData.Keys.ToList();
            SortedDictionary<string, List<int>> calcErrList = new SortedDictionary<string, List<int>>();

            int cnt = 1;
            foreach (CostObject costOb in myProj.CostObjects)
            {
                foreach (string calcName in calcTypes)
                {
                    if (COContainsCalc(calcName, costOb.Definition.Name, sheetData))
                    {
                        /** Found an block of items to update, let's sift through them all to see if there is information present to use to set something */
                        int order = cnt;

                        foreach (Input input in costOb.Inputs)
                        {
                            List<Calculator> recalcCalcList = new List<Calculator>();

                            foreach (Calculator calc in input.calculators)
                            {
                                bool recalcNeeded = false;
                                if (calc.Name == calcName)
                                {
                                    // Returns the header row plus the one row matching this order,
                                    // definition and input, or nothing. With fewer than two rows,
                                    // this calculator has no data to apply.
                                    List<List<string>> calcSheetValues = GetCalcDataForCOandInput(calcName, order.ToString(), costOb.Definition.Name, input.Definition.Name, sheetData);
                                    if (calcSheetValues.Count() < 2)
                                    {
                                        continue;
                                    }
                                    else if (calcSheetValues.Count() > 2)
                                    {
                                        throw new Exception("Too many rows for Cost Object, Input, and a Calculator intersect found");
                                    }

                                    List<string> calcHeaderRow = calcSheetValues[0];
                                    List<string> calcValueRow = calcSheetValues[1];

                                    // Cells from index 6 onward are calculator inputs, matched to
                                    // live calculator inputs by header text. Only values that
                                    // differ as strings are written.
                                    for (int calcSheetHeaderColIter = 6; calcSheetHeaderColIter < calcHeaderRow.Count(); calcSheetHeaderColIter++)
                                    {
                                        foreach (CalculatorInput calcSheetHeader in calc.CalculatorInputs)
                                        {
                                            if (calcSheetHeader.Name == calcHeaderRow[calcSheetHeaderColIter])
                                            {
                                                if (GetStr((dynamic)calcSheetHeader.Value) != calcValueRow[calcSheetHeaderColIter])
                                                {
                                                    try
                                                    {
                                                        calcSheetHeader.Value = calcValueRow[calcSheetHeaderColIter];
                                                        recalcNeeded = true;
                                                    }
                                                    catch(Exception e)
                                                    {
                                                        if (e.Message.ToUpper().Contains("FAILED TO SET VALUE"))
                                                        {
                                                            if (!calcErrList.Keys.Contains(calcName))
                                                                calcErrList.Add(calcName, new List<int>());
                                                            calcErrList[calcName].Add(order);
                                                        }
                                                        else
                                                            throw;
                                                    }

                                                }
                                            }
                                        }
                                    }
                                }
                                if (recalcNeeded)
                                {
                                    recalcCalcList.Add(calc);
                                }
                            }

                            // Recalculation runs after all of this input's calculator values are
                            // set, so each changed calculator is computed once. MapOutputs then
                            // pushes the results back to the input.
                            foreach (Calculator recalc in recalcCalcList)
                            {
                                try
                                {
                                    recalc.Calculate();
                                    recalc.MapOutputs();
                                }
                                catch (Exception e)
                                {
                                    if (e.Message.ToUpper().Contains("FAILED TO SET VALUE"))
                                    {
                                        if (!calcErrList.Keys.Contains(calcName))
                                            calcErrList.Add(calcName, new List<int>());
                                        calcErrList[calcName].Add(order);
                                    }
                                    else
                                        throw;
                                }
                            }
                        }
                    }
                }
                cnt++;
            }
            foreach (KeyValuePair<string, List<int>> kvp in calcErrList)
            {
                // One log line per calculator, listing each failing cost-object order number once.
                LogMsg("TPData2016.UpdateCalcDataInProject - Failed to set value for calculator: " + kvp.Key + " on cost objects: " + string.Join(", ", kvp.Value.Distinct()));
            }
        }
        /** Helper function to list calculators in project */
        public SortedDictionary<string, SortedDictionary<string, List<string>>> ListCalculators()
        {
            SortedDictionary<string, SortedDictionary<string, List<string>>> retDict = new SortedDictionary<string, SortedDictionary<string, List<string>>>();
            foreach (CostObjectDefinition cdd in myApp.CostObjectDefinitions)
            {
                if (!retDict.Keys.Contains(cdd.Name))
                {
                    retDict.Add(cdd.Name, new SortedDictionary<string, List<string>>());
                }
                SortedDictionary<string, List<string>> tmpInDict = retDict[cdd.Name];
                foreach (InputDefinition indef in cdd.InputDefinitions)
                {
                    if (!tmpInDict.Keys.Contains(indef.Name))
                        tmpInDict.Add(indef.Name, new List<string>());
                    foreach (CalculatorDefinition calcDef in indef.CalculatorDefinitions)
                    {
                        if(calcDef.IsHtml == 0)//HTML calcs skip
                            tmpInDict[indef.Name].Add(calcDef.Name);
                    }
                }
            }
            return retDict;
        }
        #endregion

        #region Helper Methods

        public void CreateAttribute(string fileName, string attrName, string attrType, string attrUnit, string attrValue)
        { 
            
        }

        /// <summary>
        /// Finds the row for one cost object and input in one calculator's sheet. ROS, RB and IAR
        /// are the cell indexes 0, 2 and 5, compared with the order text, the definition name and
        /// the input name. On a match it returns the header row (the entry keyed 1) followed by the
        /// first matching row. Otherwise it returns an empty list.
        /// </summary>
        List<List<string>> GetCalcDataForCOandInput(string calcType, string Order, string coType, string InputName, SortedDictionary<string, SortedDictionary<int, List<string>>> sheetData)
        {
            int ROS = 0;
            int RB = 2;
            int IAR = 5;
            List<List<string>> retList = new List<List<string>>();
            foreach (KeyValuePair<string, SortedDictionary<int, List<string>>> calcRow in sheetData)
            {
                if (calcRow.Key == calcType)
                {
                    foreach (KeyValuePair<int, List<string>> calcSheetRow in calcRow.Value)
                    {
                        if ((calcSheetRow.Value[ROS] == Order) && (calcSheetRow.Value[RB] == coType) && (calcSheetRow.Value[IAR] == InputName))
                        {
                            if (retList.Count() == 0)
                                retList.Add(sheetData[calcRow.Key][1]);
                            retList.Add(calcSheetRow.Value);
                            break;
                        }
                    }
                }
                if (retList.Count() > 0)
                    break;
            }
            return retList;
        }
        /** Determines if CO is relavant to calculator updates */
        bool COContainsCalc(string calcType, string coType, SortedDictionary<string, SortedDictionary<int, List<string>>> sheetData)
        {            
            int RB = 2;
            int IAR = 5;
            foreach (KeyValuePair<string, SortedDictionary<int, List<string>>> calcRow in sheetData)
            {
                if (calcRow.Key == calcType)
                {
                    foreach (KeyValuePair<int, List<string>> calcSheetRow in calcRow.Value)
                    {
                        if ((calcSheetRow.Value[RB] == coType) && (!String.IsNullOrEmpty(calcSheetRow.Value[IAR])))
                        {
                            return true;
                        }
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Searches the application catalog by display name. The loop does not stop at a match, so
        /// the last match wins, and null means no definition has that name.
        /// </summary>
        CostObjectDefinition GetCODef(string defName)
        {
            CostObjectDefinition retDef = null;

            foreach (CostObjectDefinition coDef in myApp.CostObjectDefinitions)
            {
                if (coDef.Name == defName)
                {
                    retDef = coDef;
                }
            }
            return retDef;
        }

        /// <summary>
        /// Returns the first project escalation with exactly this name, or null. It needs an open
        /// project.
        /// </summary>
        Escalation GetEscalationByName(string name)
        {
            if (myProj == null)
            {
                throw new Exception("GetEsclationByName called when project not open");
            }

            Escalation retEsc = null;
            foreach (Escalation escData in myProj.Escalations)
            {
                if (escData.Name == name)
                {
                    retEsc = escData;
                    break;
                }
            }
            return retEsc;
        }

        /// <summary>
        /// Returns the first application country with exactly this name, or null.
        /// AddWorksheetsToProject turns null into an error.
        /// </summary>
        Country GetCountryByName(string name)
        {
            Country retVal = null;            

            foreach (Country country in myApp.Countries)
            {
                if (country.Name == name)
                {
                    retVal = country;
                    break;
                }
            }

            return retVal;
        }

        /// <summary>
        /// Turns a null cell into an empty string so callers can test for blanks with a single
        /// comparison. An index outside the array still throws.
        /// </summary>
        string GetValOrEmptyString(object[,] values, int row, int col)
        {
            string retVal = String.Empty; ;

            if (values[row, col] != null)
            {
                retVal = values[row, col].ToString();
            }

            return retVal;
        }

        TPActivity.TPActivityType SetActivityType(ActivityDefinition type)
        {
            TPActivity.TPActivityType retType = TPActivity.TPActivityType.UNDEFINED;

            switch (type.ActivityType)
            {
                case ActivityTypeEnum.Development:
                    retType = TPActivity.TPActivityType.DEVELOPMENT;
                    break;
                case ActivityTypeEnum.Production:
                    retType = TPActivity.TPActivityType.PRODUCTION;
                    break;
                case ActivityTypeEnum.OperationAndSupport:
                    retType = TPActivity.TPActivityType.OPERATION_SUPPORT;
                    break;
                default:
                    retType = TPActivity.TPActivityType.UNDEFINED;
                    break;
            }

            return retType;
        }

        TPResource.TPResourceType SetResourceType(ResourceTypes type)
        {
            TPResource.TPResourceType retType = TPResource.TPResourceType.UNDEFINED;

            switch (type)
            {
                case ResourceTypes.Labor:
                    retType = TPResource.TPResourceType.LABOR;
                    break;
                case ResourceTypes.Material:
                    retType = TPResource.TPResourceType.MATERIAL;
                    break;
                case ResourceTypes.OtherCost:
                    retType = TPResource.TPResourceType.OTHERCOST;
                    break;
                default:
                    retType = TPResource.TPResourceType.UNDEFINED;
                    break;
            }
            
            return retType;
        }

        /// <summary>
        /// Labels a month with its fiscal year, given the fiscal start month. For a start month
        /// before July, months on or after the start keep the calendar year and earlier months take
        /// the year before. For a start month of July or later, months on or after the start take
        /// the next year and earlier months keep the calendar year. For example, with start 4,
        /// March 2011 gives 2010 and April 2011 gives 2011; with start 10, September 2010 gives
        /// 2010 and October 2010 gives 2011. The four branches cover every case, so 0 is never
        /// returned.
        /// </summary>
        int GetFiscalYear(DateTime dt, int fiscalMonth)
        {
            int month = dt.Month;
            int year = dt.Year;
            int monthBranch = 7;
            int fiscalYearLabel = 0;

            if(month >= fiscalMonth && fiscalMonth < monthBranch)
            {
                fiscalYearLabel = year;
            }
            else if(month >= fiscalMonth && fiscalMonth >= monthBranch)
            {
                fiscalYearLabel = year + 1;
            }
            else if(month < fiscalMonth && fiscalMonth < monthBranch)
            {
                fiscalYearLabel = year - 1;
            }
            else if(month < fiscalMonth && fiscalMonth >= monthBranch)
            {
                fiscalYearLabel = year;
            }
            return fiscalYearLabel;
        }

        /// <summary>
        /// Turns the unit-cost unit into the code written in the worksheet dump; units other than
        /// the two listed give an empty string.
        /// </summary>
        string UnitCostUnitString(UnitCostUnits unit)
        {
            string retVal = string.Empty;
            switch (unit)
            {
                case UnitCostUnits.CurrencyPerHour: retVal = "1"; break;
                case UnitCostUnits.CurrencyPerYear: retVal = "2"; break;
            }
            return retVal;
        }

        /// <summary>
        /// The GetStr overloads are the targets of the dynamic calls elsewhere: the runtime type of
        /// a COM value picks the overload. Numbers and dates are formatted with the current
        /// culture.
        /// </summary>
        string GetStr(double val)
        {
            return val.ToString();
        }

        string GetStr(string val)
        {
            return val;
        }

        string GetStr(DateTime val)
        {
            return val.ToShortDateString();
        }

        string GetStr(Int32 val)
        {
            return val.ToString();
        }

        string GetStr(decimal val)
        {
            return val.ToString();
        }

        /// <summary>
        /// DBNull becomes an empty cell rather than the text of DBNull.
        /// </summary>
        string GetStr(System.DBNull val)
        {
            return String.Empty;
        }

        /// <summary>
        /// Flattens every worksheet resource in the open project into a TPWorksheetSetResource.
        /// Unit cost, availability, overhead and overtime are copied only for labor resources, so
        /// other types keep the class defaults.
        /// </summary>
        public List<TPWorksheetSetResource> GetWorksheetSetResources()
        {
            if (myProj == null)
            {
                throw new Exception("Project not open, can't get Cost Objects");
            }

            List<TPWorksheetSetResource> retList = new List<TPWorksheetSetResource>();

            foreach (WorksheetSet wss in myProj.WorksheetSets)
            {
                foreach (WorksheetCostObject wcs in wss.WorksheetCostObjects)
                {
                    foreach (WorksheetActivity waact in wcs.WorksheetActivities)
                    {
                        foreach (WorksheetResource wsres in waact.WorksheetResources)
                        {
                            TPWorksheetSetResource tpres = new TPWorksheetSetResource();
                            tpres.ActivityName = waact.Name;
                            tpres.CostObjectName = wcs.Name;
                            tpres.CostOfMoney = wsres.CostOfMoney;
                            tpres.Distribution = wsres.Distribution;
                            tpres.EscalationSet = wsres.Escalation.Name;
                            tpres.FeeProfit = wsres.FeeOrProfit;
                            tpres.GandA = wsres.GeneralAndAdministrative;
                            tpres.Multiplier = wsres.Multiplier;
                            tpres.ResourceName = wsres.Name;
                            tpres.WorksheetSetName = wss.Name;
                            if (wsres.ResourceType == ResourceTypes.Labor)
                            {
                                tpres.UnitCost = wsres.UnitCost;
                                tpres.Availability = wsres.Availability;
                                tpres.Overhead = wsres.Overhead;
                                tpres.Overtime = wsres.Overtime;
                            }
                            retList.Add(tpres);
                        }
                    }
                }
            }
            return retList;
        }

        /// <summary>
        /// Attaches calculated activities and resources to a node and then, recursively, to its
        /// children. Every node's Id must be in myCOs. The value passed as fiscalYear is forwarded
        /// to FillTPResourcePeriods, where it is used as the fiscal start month.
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

            TPCostObjectNode inNode = inBase as TPCostObjectNode;
            if (inNode != null)
            {
                foreach (TPCostObjectBase child in inNode.GetChildren())
                {
                    FillActivityList(child, fiscalYear);
                }
            }
        }

        /// <summary>
        /// Reads a cost object's activities with their calculated, not entered, dates. Activities
        /// and their resources are numbered from 1 in enumeration order. Each resource also gets
        /// yearly cost and labor totals bucketed from the activity's calculated start date.
        /// </summary>
        List<TPActivity> GetActivityList(Guid coId, int fiscalYear)
        {
            CostObject local = myProj.CostObjects.ItemById(coId.ToString());
            List<TPActivity> retActList = new List<TPActivity>();

            int actOrder = 1;
            foreach (Activity act in local.Activities)
            {
                TPActivity tpAct = new TPActivity();
                tpAct.Name = act.Name;
                tpAct.DefinitionName = act.Definition.Name;
                tpAct.InternalName = act.Definition.InternalName;
                tpAct.COId = new Guid(local.Id);
                tpAct.ActId = new Guid(act.Id);
                tpAct.StartDate = act.CalculatedStartDate;
                tpAct.EndDate = act.CalculatedEndDate;
                tpAct.Type = SetActivityType(act.Definition);
                tpAct.Order = actOrder;
                actOrder++;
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
                    tpRes.EstimatedCost = Convert.ToDouble(res.EstimatedCost);                    
                    // Labor requirement is read only for labor resources and set to 0 for every
                    // other type.
                    if (res.Definition.ResourceType == ResourceTypes.Labor)
                        tpRes.LaborRequirement = res.LaborRequirement;
                    else
                        tpRes.LaborRequirement = 0;
                    tpRes.Type = SetResourceType(res.Definition.ResourceType);
                    List<SortedDictionary<int, double>> dict = FillTPResourcePeriods(tpRes, tpAct.StartDate, fiscalYear);
                    tpRes.FillResourcePeriods(dict);
                    tpRes.Order = resOrder;
                    resOrder++;
                    tpAct.myRes.Add(tpRes);
                }
                retActList.Add(tpAct);
            }            
            return retActList;
        }

        /// <summary>
        /// Looks up the live resource through its three Guids and maps its API resource type. Types
        /// other than labor, material and other cost map to UNDEFINED.
        /// </summary>
        public TPResource.TPResourceType SetResourceType(TPResource tpRes)
        {
            CostObject local = myProj.CostObjects.ItemById(tpRes.COId.ToString());
            Activity act = local.Activities.ItemById(tpRes.ActId.ToString());
            Resource res = act.Resources.ItemById(tpRes.ResId.ToString());
            TPResource.TPResourceType retType = TPResource.TPResourceType.UNDEFINED;
            switch (res.Definition.ResourceType)
            {
                case ResourceTypes.Labor:
                    retType = TPResource.TPResourceType.LABOR;
                    break;
                case ResourceTypes.Material:
                    retType = TPResource.TPResourceType.MATERIAL;
                    break;
                case ResourceTypes.OtherCost:
                    retType = TPResource.TPResourceType.OTHERCOST;
                    break;
                default:
                    retType = TPResource.TPResourceType.UNDEFINED;
                    break;
            }
            return retType;
        }

        /// <summary>
        /// Returns the open project's fiscal year, and throws when no project is loaded.
        /// </summary>
        public int GetFiscalYear()
        {
            if (myProj == null)
            {
                throw new Exception("GetFiscalYear called when Project not open");
            }
            return myProj.FiscalYear;
        }

        #endregion

        #region Member Variables

        /// <summary>
        /// The COM application. It is null before a load or create and after CloseSessionAndApp,
        /// and most catalog lookups go through it.
        /// </summary>
        IApplication myApp;
        /// <summary>
        /// The single open project. It is null until LoadAndCalcProjectFromFile or CreateProject
        /// succeeds and after CloseProject.
        /// </summary>
        Project myProj;
        /// <summary>
        /// Live cost objects keyed by Guid. The dictionary is sorted by Guid, so enumerating it
        /// does not follow project order.
        /// </summary>
        SortedDictionary<Guid, CostObject> myCOs;
        /// <summary>
        /// Order number to cost-object Guid. This is the only bridge from sheet row numbers to live
        /// cost objects, and callers apply row offsets of 2 or 3 before indexing it.
        /// </summary>
        SortedDictionary<int, Guid> myCOsOrderMap;

        #endregion

        /// <summary>
        /// Set once the COM application has been released, and cleared when a new one is created.
        /// </summary>
        bool disposed;

        Guid myID;

        #region log handling

        public event EventHandler<TPData_LogMsgEvenArgs> LogMsgEvent;

        /// <summary>
        /// Raises LogMsgEvent with the message. With no subscribers the message is dropped.
        /// </summary>
        private void LogMsg(string msg)
        {
            if (LogMsgEvent != null)
            {
                LogMsgEvent.Invoke(this, new TPData_LogMsgEvenArgs(msg));
            }
        }        
        #endregion 
    }
}
