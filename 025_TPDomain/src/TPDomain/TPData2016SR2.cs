/*
 * Wraps a COM planning application (IApplication) and one open Project, and moves cost estimate
 * data between them and spreadsheet-style row lists, object grids and the TP* domain classes. A
 * typical session first opens or creates a project with LoadAndCalcProjectFromFile or
 * CreateProject. It then fills the shared maps myCOs and myCOsOrderMap through a GetCostObjectList
 * variant or CreateSysFolderAndChildrenInTP. After that it runs exporters that walk a
 * TPCostObjectBase tree depth first, or importers that map sheet rows back to cost objects through
 * an order number. The grid readers ask the application for a named data engine and unpack its
 * (row, column, value) tuples with ConvertTuplesToGrid. GetActResData, GetInputNoteDescriptionData
 * and CreateAttribute open a file in a fresh application instance and close it themselves.
 */
using System;
using System.Linq;
using System.Data;
using System.Collections.Generic;
using System.IO;
using System.Collections;
using System.Runtime.InteropServices;
using TruePlanningApi_16_2;


namespace TPDomain
{
    /// <summary>
    /// Holds the COM application and project handles in mutable fields, so calls are stateful and
    /// order dependent. Most readers and writers need myProj open, and many also need myCOs and
    /// myCOsOrderMap built from that same project beforehand. Several methods assign a new instance
    /// to myApp, and Dispose and the finalizer act on whichever instance myApp holds at that
    /// moment.
    /// </summary>
    public class TPData2016SR2 : ITPData, IDisposable
    {
        /// <summary>
        /// COM application instance created from a fixed class id. LoadAndCalcProjectFromFile,
        /// CreateProject, ReOpenProject and the file-based entry points replace it, and
        /// CloseSessionAndApp sets it to null.
        /// </summary>
        private TruePlanningApi_16_2.IApplication myApp;
        /// <summary>
        /// Currently open project; null means none is open, which the guard clauses at the top of
        /// most public methods test before using it.
        /// </summary>
        private TruePlanningApi_16_2.Project myProj;
        /// <summary>
        /// Lookup from cost object id to its live COM object for the current project. Each
        /// GetCostObjectList variant and CreateSysFolderAndChildrenInTP rebuild it from scratch,
        /// and the row writers, catalog builders and SetInputs read it. As a SortedDictionary it
        /// enumerates in Guid order, not in project order.
        /// </summary>
        private SortedDictionary<Guid, TruePlanningApi_16_2.CostObject> myCOs;
        /// <summary>
        /// Maps a sheet row's order number to a cost object id. The GetCostObjectList variants
        /// number cost objects from 1 in collection order. CreateSysFolderAndChildrenInTP gives the
        /// system folder 0 and numbers the created children depth first. Importers subtract a fixed
        /// header offset from the row index to get this key.
        /// </summary>
        private SortedDictionary<int, Guid> myCOsOrderMap;
        /// <summary>
        /// Set once the COM wrapper has been released, so Dispose does not release it a second
        /// time; CreateProject clears it again when it makes a new instance.
        /// </summary>
        private bool disposed;
        /// <summary>
        /// Random id per instance; it is only ever converted to text.
        /// </summary>
        private Guid myID;
        /// <summary>
        /// Input definition names that GetInputNoteDescriptionDataFromApp leaves out of the
        /// changed-input and sensitivity report.
        /// </summary>
        private List<string> I2S = new List<string> { "Year of Technology", "Completion Date of First Prototype", "Completion Date of First Production Unit" };
        /// <summary>
        /// Starts with no application and no project; nothing is created until a load, create or
        /// file-based call.
        /// </summary>
        public TPData2016SR2()
        {
            this.myApp = null;
            this.myProj = null;
            this.myCOs = null;
            this.myID = Guid.NewGuid();
            this.disposed = false;
        }
        /// <summary>
        /// Runs only when Dispose was not called, because Dispose suppresses finalization. It
        /// empties the lookup, closes any open project and releases the application instance.
        /// </summary>
        ~TPData2016SR2()
        {
            string myIDStr = this.myID.ToString();
            if (this.myCOs != null)
            {
                this.myCOs.Clear();
            }
            this.CloseProject();
            this.CloseSessionAndApp();
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Only the managed path (disposing true) releases the application. ReleaseComObject drops
        /// one reference and FinalReleaseComObject then brings the wrapper's count to zero. The
        /// disposed flag turns repeated calls into no-ops.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (this.disposed)
            {

                return;
            }

            if (disposing && this.myApp != null && Marshal.IsComObject(myApp))
            {
                Marshal.ReleaseComObject(myApp);
                Marshal.FinalReleaseComObject(myApp);
            }

            this.disposed = true;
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
            this.myApp = (IApplication)Activator.CreateInstance(Type.GetTypeFromCLSID(new Guid("975FB53E-09B1-46AF-9102-2665275F1BAC")));

            if (myApp.Connections.Count < 1)
            {
                LogMsg("TPData2016SR2.GetTPSession - No connections: so no projects in database, cannot continue");
                return;
            }
            this.disposed = false;

            LogMsg("TPData2016SR2.GetTPSession - about to get session");
            LogMsg("TPData2016SR2.GetTPSession - obtained sessoin");
                      
        }

        /// <summary>
        /// Creates a new application instance and overwrites myApp with it;
        /// LoadAndCalcProjectFromFile closes and releases the previous instance before calling
        /// this.
        /// </summary>
        private void GetTPApp()
        {
 
            LogMsg("TPData2016SR2.GetTPApp - Get just TPApp");
            this.myApp = (IApplication)Activator.CreateInstance(Type.GetTypeFromCLSID(new Guid("975FB53E-09B1-46AF-9102-2665275F1BAC")));
        }
        /// <summary>
        /// Errors from Close are swallowed and myProj is cleared in every case, so callers can
        /// always go on to CloseSessionAndApp or to opening another project.
        /// </summary>
        public void CloseProject()
        {
            try
            {
                if (this.myProj != null)
                {
                    LogMsg("TPData2016SR2.CloseProject - about to close project");
                    this.myProj.Close();
                    LogMsg("TPData2016SR2.CloseProject - CloseProject complete");
                }
            }
             
            catch { }
            this.myProj = null;
        }
        public void CloseSession()
        {
        }
        /// <summary>
        /// Releases the application's COM wrapper, marks the instance disposed, and always clears
        /// myApp. When myApp is already null, only the field assignment happens.
        /// </summary>
        public void CloseSessionAndApp()
        {
            string myId = this.myID.ToString();

            if (this.myApp != null && Marshal.IsComObject(myApp))
            {
                Marshal.ReleaseComObject(myApp);
                Marshal.FinalReleaseComObject(myApp);

                this.disposed = true;
            }
            this.myApp = null;
        }

        public void LoadAndCalcProject(string projectName)
        {
        }

        public void LoadAndCalcProject(string projectName, string projectOwner)
        {
        }
        /// <summary>
        /// Resets to a clean state before opening: the old project and application are closed and a
        /// fresh instance is created, so handles from an earlier file are never reused.
        /// </summary>
        public void LoadAndCalcProjectFromFile(string fileName)
        {
            CloseProject();
            CloseSessionAndApp();
            this.GetTPApp();

            try
            {
                this.myProj = this.myApp.OpenProject(fileName, Type.Missing, Type.Missing);
                // A null project is turned into an exception, so the catch below releases the new
                // application and rethrows to the caller.
                if (this.myProj == null)
                {
                    throw new Exception(String.Format("Project {0} not found", fileName));
                }
            }
            catch (Exception e1)
            {
                string msgStr = e1.Message;
                CloseSessionAndApp();
                throw;

            }
            // Calculation errors are ignored, so the project stays loaded and open even when it
            // does not calculate.
            try
            {
                myProj.Calculate();
            }
            catch { }
            
        }

        public void SaveProject()
        {
            if (myProj == null)
            {
                // Guards Save, which needs a project opened or created by this instance.
                throw new Exception("SaveProject called when project not open");
            }
            myProj.Save();
        }

        public void ExportProject(string fileName, string filePath)
        {
            myProj.Export(fileName, filePath);
        }
        /// <summary>
        /// Uses a separate application instance held only in a local, so myApp and myProj are
        /// untouched. Returns true when at least one connection is configured.
        /// </summary>
        public bool DBConnectionsExist()
        {
            IApplication testApp;
            testApp = (IApplication)Activator.CreateInstance(Type.GetTypeFromCLSID(new Guid("975FB53E-09B1-46AF-9102-2665275F1BAC")));


            if (testApp.Connections.Count > 0)
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// Ends the session: after calculating and saving under the new name, both the project and
        /// the application are closed.
        /// </summary>
        public void CalcAndSaveAs(string fileName)
        {
            myProj.Calculate();
            myProj.SaveAs(fileName);
            myProj.Close();
            myApp.CloseApplication();
        }
        /// <summary>
        /// Replaces the application with a new instance and reopens the file from disk, so unsaved
        /// changes are dropped. GetInputNoteDescriptionDataFromApp calls this periodically and
        /// afterwards fetches cost objects again by index.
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

            myApp = (IApplication)Activator.CreateInstance(Type.GetTypeFromCLSID(new Guid("975FB53E-09B1-46AF-9102-2665275F1BAC")));

            myProj = this.myApp.OpenProject(fileName, Type.Missing, Type.Missing);
        }
        /// <summary>
        /// Copies the project settings into a TPProject. EconBaseYear is filled from
        /// ExchangeRateYear, the same property CreateProject writes EconBaseYear into, so the value
        /// round-trips. Escalation takes the name of the first project escalation.
        /// </summary>
        public TPProject GetProjectData()
        {
            if (myProj == null)
            {
                throw new Exception("GetProjectData called without a project being open");
            }
            TPProject retProj = new TPProject();
            retProj.Country = myProj.Country.Name;
            retProj.EndDate = myProj.EndDate;
            retProj.FiscalYear = myProj.FiscalYear.ToString();
            retProj.IsApplyEscalation = myProj.IsApplyEscalation;
            retProj.ExchangeRateYear = myProj.ExchangeRateYear;
            retProj.EconBaseYear = myProj.ExchangeRateYear;
            retProj.Name = myProj.Name;
            retProj.OutputYear = myProj.OutputYear;
            retProj.StartDate = myProj.StartDate;
            
            retProj.Escalation = myProj.Escalations[0].Name;
            return retProj;
        }
        /// <summary>
        /// Copies every project escalation, including its rate for each year from 1900 through 2200
        /// inclusive (301 entries), read through the escalation's year indexer.
        /// </summary>
        public List<TPEscalation> GetEscalationData()
        {
            if (myProj == null)
            {
                throw new Exception("GetEsclationData called without an open project");
            }
            List<TPEscalation> retEsc = new List<TPEscalation>();
            foreach(Escalation esc in myProj.Escalations)
            {
                TPEscalation tEsc = new TPEscalation();
                tEsc.Country = esc.Country.Name;
                tEsc.Name = esc.Name;
                tEsc.StartOfFY = esc.StartOfFiscalYear;
                tEsc.YearOfEcon = esc.YearOfEconomics;
                for (int i = 1900; i <= 2200; i++)
                {
                    tEsc.YearData.Add(i, esc[i]);
                }
                
                retEsc.Add(tEsc);
                
            }
            return retEsc;
        }

        /// <summary>
        /// Builds one catalog per cost object definition name in myCOs, listing its non-temporal
        /// inputs plus a companion unit column for inputs that have units. Column ids start at
        /// CONumberingStart and are shared across catalogs. A name already in uniqueInputList
        /// reuses its id; otherwise the input takes the current listCounter, which then advances.
        /// Example with start 6: Weight gets 6, its unit column gets 7, and a later catalog that
        /// also has Weight reuses 6. Requires an open project and a built myCOs.
        /// </summary>
        public TPCatalogList FillNonTemporalUniqueInputsList(int CONumberingStart)
        {
            if (myProj == null)
            {
                throw new Exception("FillNonTemporalUniqueInputsList called when a project was not open");
            }
            if (myCOs == null)
            {
                throw new Exception("FillNonTemporalUniqueInputsList called when list of COs is empty");
            }
            int listCounter = CONumberingStart;
            TPCatalogList retList = new TPCatalogList();

            SortedDictionary<string, int> uniqueInputList = new SortedDictionary<string, int>();
            
            foreach (KeyValuePair<Guid, CostObject> kvp in this.myCOs)
            {
                CostObject curCO = kvp.Value;
                // Only the first cost object seen for each definition name shapes that catalog.
                // Because myCOs enumerates by Guid, which object comes first depends on id order.
                if (!retList.ContainsCatalog(curCO.Definition.Name))
                {
                    TPCatalog addCat = new TPCatalog();
                    addCat.Name = kvp.Value.Definition.Name;

                    foreach (TruePlanningApi_16_2.Input ip in curCO.Inputs)
                    {
                        if (!ip.Definition.IsTemporal)
                        {
                            TPInputDef addInp = new TPInputDef();
                            addInp.Name = ip.Definition.Name;
                            addInp.isSpread = ip.Definition.IsTemporal;
                            if (uniqueInputList.Keys.Contains<string>(addInp.Name))
                            {
                                addInp.ColId = uniqueInputList[addInp.Name];
                            }
                            else
                            {
                                addInp.ColId = listCounter;
                                uniqueInputList.Add(ip.Name, listCounter);
                                listCounter++;
                            }
                            addCat.inputs.Add(addInp);
                            // An input with a non-empty unit list gets an extra column named after
                            // the input plus a dot and a suffix. The suffix is Economic Base Year
                            // for currency inputs, and the data type name plus Unit otherwise.
                            // SetInputs recognises these headers by the dot.
                            if (ip.UnitList.Count > 0)
                            {
                                TPInputDef addIpUnit = new TPInputDef();
                                addIpUnit.ColId = listCounter;
                                addIpUnit.IsUnit = true;
                                string ipu = ip.Definition.Name + ".";
                                if (ip.Definition.DataType == DataTypes.Currency)
                                {
                                    ipu += "Economic Base Year";
                                }
                                else
                                {
                                    ipu += ip.Definition.DataType.ToString() + " Unit";
                                }
                                addIpUnit.Name = ipu;
                                addIpUnit.isSpread = ip.Definition.IsTemporal;
                                if (uniqueInputList.Keys.Contains<string>(addIpUnit.Name))
                                {
                                    addIpUnit.ColId = uniqueInputList[ipu];
                                }
                                else
                                {
                                    addIpUnit.ColId = listCounter;
                                    uniqueInputList.Add(addIpUnit.Name, addIpUnit.ColId);
                                    listCounter++;
                                }
                                addCat.inputs.Add(addIpUnit);
                            }
                        }
                    }
                    retList.AddCatalog(addCat);
                }
            }
            return retList;
        }

        /// <summary>
        /// Same numbering and unit-column scheme as FillNonTemporalUniqueInputsList, but temporal
        /// inputs are included too, giving the column layout the note exporters read.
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
            int listCounter = CONumberingStart;
            TPCatalogList retList = new TPCatalogList();

            SortedDictionary<string, int> uniqueInputList = new SortedDictionary<string, int>();

            foreach (KeyValuePair<Guid, CostObject> kvp in this.myCOs)
            {
                CostObject curCO = kvp.Value;
                if (!retList.ContainsCatalog(curCO.Definition.Name))
                {
                    TPCatalog addCat = new TPCatalog();
                    addCat.Name = kvp.Value.Definition.Name;

                    foreach (TruePlanningApi_16_2.Input ip in curCO.Inputs)
                    {
                        TPInputDef addInp = new TPInputDef();
                        addInp.Name = ip.Definition.Name;
                        addInp.isSpread = ip.Definition.IsTemporal;
                        if (uniqueInputList.Keys.Contains<string>(addInp.Name))
                        {
                            addInp.ColId = uniqueInputList[addInp.Name];
                        }
                        else
                        {
                            addInp.ColId = listCounter;
                            uniqueInputList.Add(ip.Name, listCounter);
                            listCounter++;
                        }
                        addCat.inputs.Add(addInp);
                        if (ip.UnitList.Count > 0)
                        {

                            TPInputDef addIpUnit = new TPInputDef();
                            addIpUnit.ColId = listCounter;
                            
                            string ipu = ip.Definition.Name + ".";
                            if (ip.Definition.DataType == DataTypes.Currency)
                            {
                                ipu += "Economic Base Year";
                            }
                            else
                            {
                                ipu += ip.Definition.DataType.ToString() + " Unit";
                            }
                            addIpUnit.Name = ipu;
                            addIpUnit.isSpread = ip.Definition.IsTemporal;
                            if (uniqueInputList.Keys.Contains<string>(addIpUnit.Name))
                            {
                                addIpUnit.ColId = uniqueInputList[addIpUnit.Name];
                            }
                            else
                            {
                                addIpUnit.ColId = listCounter;
                                uniqueInputList.Add(addIpUnit.Name, addIpUnit.ColId);
                                listCounter++;
                            }
                            addIpUnit.IsUnit = true;
                            addCat.inputs.Add(addIpUnit);
                        }
                    }
                    retList.AddCatalog(addCat);
                }
            }
            return retList;
        }

        /// <summary>
        /// Rebuilds myCOs and myCOsOrderMap from the project's cost objects in collection order,
        /// numbering them from 1. Returns one element per cost object with its activities and
        /// metrics. Later row-based readers and writers key on these order numbers, so this must
        /// run against the same project first. Requires an open project.
        /// </summary>
        public TPCostObjectList GetCostObjectList()
        {
            this.myCOs = new SortedDictionary<Guid, CostObject>();
            this.myCOsOrderMap = new SortedDictionary<int,Guid>();
            TPCostObjectList retList = new TPCostObjectList();
            int celoOrder = 1;
            foreach (CostObject co in myProj.CostObjects)
            {
                myCOs.Add(new Guid(co.Id), co);
                TPCostObjectListElement curCO = new TPCostObjectListElement();
                curCO.COCustName = co.Name;
                curCO.CODefName = co.Definition.Name;
                curCO.COIntName = co.Definition.InternalName;
                curCO.Id = new Guid(co.Id);
                curCO.Indent = co.Level;
                curCO.Order = celoOrder;
                curCO.WorksheetName = co.WorksheetSet.Name;
                foreach (TruePlanningApi_16_2.Activity ac in co.Activities)
                {
                    TPActivity curAc = new TPActivity();
                    curAc.Name = ac.Name;
                    curAc.DefinitionName = ac.Definition.Name;
                    curAc.InternalName = ac.Definition.InternalName;
                    curAc.StartDate = ac.StartDate;
                    curAc.EndDate = ac.EndDate;
                    curCO.AddActivity(curAc);
                }
                SortedDictionary<string, string> tpMetric = new SortedDictionary<string, string>();
                foreach (TruePlanningApi_16_2.Metric met in co.Metrics)
                {
                    // Metric values are keyed by definition name; two metrics with the same name
                    // on one cost object make SortedDictionary.Add throw.
                    tpMetric.Add(met.Definition.Name, TPUtility.GetString(met.Value));
                }
                curCO.SetMetricData(tpMetric);
                this.myCOsOrderMap.Add(celoOrder, curCO.Id);
                retList.coList.Add(curCO);
                celoOrder++;
            }
            return retList;
        }
        /// <summary>
        /// Same bookkeeping as GetCostObjectList, but activities and metrics are not read, so fewer
        /// calls go into the COM object model.
        /// </summary>
        public TPCostObjectList GetCostObjectListFast()
        {
            this.myCOs = new SortedDictionary<Guid, CostObject>();
            this.myCOsOrderMap = new SortedDictionary<int, Guid>();

            TPCostObjectList retList = new TPCostObjectList();

            int celoOrder = 1;
            foreach (CostObject co in myProj.CostObjects)
            {
                myCOs.Add(new Guid(co.Id), co);
                TPCostObjectListElement curCO = new TPCostObjectListElement();
                curCO.COCustName = co.Name;
                curCO.CODefName = co.Definition.Name;
                curCO.COIntName = co.Definition.InternalName;
                curCO.Id = new Guid(co.Id);
                curCO.Indent = co.Level;
                curCO.Order = celoOrder;
                curCO.WorksheetName = co.WorksheetSet.Name;
                this.myCOsOrderMap.Add(celoOrder, curCO.Id);
                retList.coList.Add(curCO);
                celoOrder++;
            }
            return retList;

        }
        /// <summary>
        /// Middle variant: activities are read but metrics are not, and myCOs and myCOsOrderMap are
        /// rebuilt exactly as in GetCostObjectList.
        /// </summary>
        public TPCostObjectList GetCostObjectAndActivitiesFast()
        {

            this.myCOs = new SortedDictionary<Guid, CostObject>();
            this.myCOsOrderMap = new SortedDictionary<int, Guid>();

            TPCostObjectList retList = new TPCostObjectList();


            int celoOrder = 1;
            foreach (CostObject co in myProj.CostObjects)
            {
                myCOs.Add(new Guid(co.Id), co);
                TPCostObjectListElement curCO = new TPCostObjectListElement();
                curCO.COCustName = co.Name;
                curCO.CODefName = co.Definition.Name;
                curCO.COIntName = co.Definition.InternalName;
                curCO.Id = new Guid(co.Id);
                curCO.Indent = co.Level;
                curCO.Order = celoOrder;
                curCO.WorksheetName = co.WorksheetSet.Name;
                foreach (TruePlanningApi_16_2.Activity ac in co.Activities)
                {

                    TPActivity curAc = new TPActivity();
                    curAc.Name = ac.Name;
                    curAc.DefinitionName = ac.Definition.Name;
                    curAc.InternalName = ac.Definition.InternalName;
                    curAc.StartDate = ac.StartDate;
                    curAc.EndDate = ac.EndDate;
                    curCO.AddActivity(curAc);
                }
                this.myCOsOrderMap.Add(celoOrder, curCO.Id);
                retList.coList.Add(curCO);
                celoOrder++;
            }

            return retList;

        }

        //Fast Output
        public void FillExcelRowFromTPData(TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList)
        {

            // Appends one row for node, then recurses into its children, so rows come out depth
            // first in tree order. The row starts with five identifying cells, followed by one
            // cell for each catalog column id from 6 up to GetCountAllInputs plus 5; a column with
            // no value gets null. Example: with three columns in cList the loop visits ids 6, 7
            // and 8, and the row ends with 8 cells.
            List<string> curRow = new List<string>();
            // node must belong to the current myCOs, built from the same project; otherwise the
            // export stops here.
            if (!myCOs.Keys.Contains<Guid>(node.Id))
            {
                throw new Exception("Cost Object Node ID not found in TruePlanning project");
            }

            CostObject curCO = myCOs[node.Id];
            curRow.Add(node.Order.ToString());
            curRow.Add(node.Indent.ToString());
            curRow.Add(node.CODefName);
            curRow.Add(node.COCustName);
            curRow.Add(curCO.WorksheetSet.Name);
            // Values are first gathered in a map keyed by column id, so the order in which catalog
            // inputs are visited does not affect where cells land.
            SortedDictionary<int, string> inputVals = new SortedDictionary<int, string>();
            foreach (string inputN in cList.GetInputsForCatalog(curCO.Definition.Name))
            {
                TruePlanningApi_16_2.Input curIp = curCO.Inputs.ItemByName(inputN);
                if (!curIp.Definition.IsTemporal)
                {
                    int ipCol = cList.GetColIdForInput(node.CODefName, curIp.Definition.Name);
                    // A column id of 0 or less means the input has no column in this catalog, and
                    // it is skipped.
                    if (ipCol > 0)
                    {
                        try
                        {
                            // Input values arrive as dynamic COM variants, so the runtime picks
                            // the GetStr overload from the actual type. Any failure here,
                            // including a second value for the same column, is swallowed and
                            // leaves the cell null.
                            string nextIpVal = GetStr(curIp.Value);
                            inputVals.Add(ipCol, nextIpVal);
                        }
                        catch (Exception ipexp)
                        {
                            string msg = ipexp.Message + " " + curIp.Definition.Name;
                        }
                        
                    }
                    if (curIp.UnitList.Count > 0)
                    {
                        // The unit column name is rebuilt exactly as the catalog builders build
                        // it, so GetColIdForInput can find it.
                        string ipu = curIp.Name + ".";
                        if (curIp.Definition.DataType == DataTypes.Currency)
                        {
                            ipu += "Economic Base Year";
                        }
                        else
                        {
                            ipu += curIp.Definition.DataType.ToString() + " Unit";
                        }
                        ipCol = 0;
                        ipCol = cList.GetColIdForInput(node.CODefName, ipu);
                        if (ipCol > 0)
                        {
                            string ipUInfo = string.Empty;
                            if (curIp.Definition.DataType == DataTypes.Currency)
                            {
                                // Base years before 1900 are written as null rather than as a
                                // date.
                                if (curIp.EconomicBaseYear.Year >= 1900)
                                {
                                    ipUInfo = curIp.EconomicBaseYear.ToShortDateString();
                                }
                                else
                                {
                                    ipUInfo = null;
                                }
                            }
                            else
                            {
                                ipUInfo = this.GetStr(curIp.Unit);
                            }
                            inputVals.Add(ipCol, ipUInfo);
                        }
                    }
                }
            }
            int inputCOLCnt = cList.GetCountAllInputs();
            inputCOLCnt += 6; //The first 6 rows are for indexing the cost object and do not belong to the input data
            for(int i = 6; i < inputCOLCnt; i++)
            {
                if (inputVals.Keys.Contains<int>(i))
                {
                    curRow.Add(inputVals[i]);
                }
                else
                {
                    curRow.Add(null);
                }
            }
            data.Add(curRow);
            foreach(TPCostObjectBase kid in node.GetChildren())
            {
                FillExcelRowFromTPData(kid, ref data, cList);
            }
        }

        /// <summary>
        /// Maps each application cost object definition name to its temporal input names, keeping
        /// only definitions that have at least one. The first project cost object's temporal inputs
        /// are then appended under its own definition name, which brings in inputs that exist only
        /// on that instance. Requires an open project with at least one cost object.
        /// </summary>
        public SortedDictionary<string, List<string>> GetCODefWithTemporalInputs()
        {
            if (myProj == null)
            {
                throw new Exception("GetCODefWithTemproalInputs called when project not open");
            }
            SortedDictionary<string, List<string>> retDef = new SortedDictionary<string, List<string>>();
            foreach (TruePlanningApi_16_2.CostObjectDefinition cod in this.myApp.CostObjectDefinitions)
            {
                foreach (InputDefinition ipdef in cod.InputDefinitions)
                {
                    if (ipdef.IsTemporal)
                    {
                        if (retDef.Keys.Contains<string>(cod.Name))
                        {
                            retDef[cod.Name].Add(ipdef.Name);
                        }
                        else
                        {
                            retDef.Add(cod.Name, new List<string>());
                            retDef[cod.Name].Add(ipdef.Name);
                        }
                    }
                }
            }

            CostObject chkCO = myProj.CostObjects[0];
            foreach(Input ip in chkCO.Inputs)
            {
                if(ip.Definition.IsTemporal)
                {
                    string coTypeName = chkCO.Definition.Name;
                    if (retDef.Keys.Contains<string>(coTypeName))
                    {
                        retDef[coTypeName].Add(ip.Name);
                    }
                    else
                    {
                        retDef.Add(coTypeName, new List<string>());
                        retDef[coTypeName].Add(ip.Name);
                    }
                }
            }
            return retDef;
        }
        /// <summary>
        /// Writes one row per node for a single temporal input, then recurses into the children.
        /// Each row holds order, indent, definition name and custom name. When inputSD lists
        /// inputName for the node's definition, the row continues with an economic base year cell
        /// and one cell per element of the spread value. In a one-based sheet that puts the base
        /// year in column 5 and the spread from column 6, which is what ProcessSpreadInput reads
        /// back.
        /// </summary>
        public void FillExcelRowFromTPTemporalData(TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList, string inputName, SortedDictionary<string, List<string>> inputSD)
        {
            List<string> curRow = new List<string>();
            if (!myCOs.Keys.Contains<Guid>(node.Id))
            {
                throw new Exception("CostObject Id not found in CostObject list");
            }

            CostObject curCO = myCOs[node.Id];
            //Not required on output, but probably useful information to the user.  This information will not be read on import
            curRow.Add(node.Order.ToString());
            curRow.Add(node.Indent.ToString());
            curRow.Add(node.CODefName);
            curRow.Add(node.COCustName);
            // Nodes whose definition lacks the input still get a four-cell row, so row positions
            // stay aligned with cost object order.
            if ((inputSD.Keys.Contains(node.CODefName)) && (inputSD[node.CODefName].Contains(inputName)))
            {

                TruePlanningApi_16_2.Input curIP = curCO.Inputs.ItemByName(inputName);

                //Handle Unit and Unit type
                if (curIP.Definition.DataType == DataTypes.Currency)
                {
                    if (curIP.EconomicBaseYear.Year >= 1900)
                    {
                        curRow.Add(curIP.EconomicBaseYear.ToShortDateString());
                    }
                    else
                    {
                        curRow.Add(null);
                    }
                }
                else
                {
                    curRow.Add(null);
                }
                #region Custom Section
                if (String.Compare(curIP.SpreadDistribution, "Custom", true) == 0)
                {
                    string curStr = string.Empty;
                    // The spread value is enumerated and each element goes through the dynamic
                    // GetStr dispatch.
                    foreach (dynamic myO in (IEnumerable)curIP.Value)
                    {
                        curStr = this.GetStr(myO);
                        curRow.Add(curStr);
                    }
                }
                #endregion
                else
                {
                    string curStr = string.Empty;
                    foreach (dynamic myO in (IEnumerable)curIP.Value)
                    {
                        curStr = this.GetStr(myO);
                        curRow.Add(curStr);
                    }
                 }
            }
            data.Add(curRow);
            
            foreach(TPCostObjectBase co in node.GetChildren())
            {
                FillExcelRowFromTPTemporalData(co, ref data, cList, inputName, inputSD);
            }

        }

        /// <summary>
        /// Returns activity definition names for each application cost object definition whose name
        /// is in coTypesUsed; other definitions are left out entirely.
        /// </summary>
        public SortedDictionary<string, List<string>> GetActivityDefNamesByCODef(List<string> coTypesUsed)
        {
            SortedDictionary<string, List<string>> retCoActDef = new SortedDictionary<string, List<string>>();
            foreach (TruePlanningApi_16_2.CostObjectDefinition cod in this.myApp.CostObjectDefinitions)
            {
                if (coTypesUsed.Contains(cod.Name))
                {
                    List<string> curActNames = new List<string>();
                    foreach(ActivityDefinition ad in cod.ActivityDefinitions)
                    {
                        curActNames.Add(ad.Name);
                    }
                    retCoActDef.Add(cod.Name, curActNames);
                }
            }
            return retCoActDef;
        }
        /// <summary>
        /// Flattens every worksheet set, worksheet cost object, activity and resource into text
        /// rows of 21 cells. Each activity that has resources first gets an activity row: the set,
        /// cost object and activity names, the literal Activity Multiplier in the resource-name
        /// cell, and the multiplier. Then comes one row per resource. Activities without resources
        /// produce no rows. AddWorksheetsToProject reads these rows back and treats Activity
        /// Multiplier as a marker.
        /// </summary>
        public List<List<string>> GetWorkSheetDataDump()
        {

            if (myProj == null)
            {
                throw new Exception("GetWorksheetDataDump called when Project not open");
            }

            List<List<string>> retData = new List<List<string>>();

            foreach (WorksheetSet wsSet in myProj.WorksheetSets)
            {
                string wsSName = wsSet.Name;
                foreach (WorksheetCostObject wCO in wsSet.WorksheetCostObjects)
                {
                    foreach (WorksheetActivity wAct in wCO.WorksheetActivities)
                    {
                        List<string> actRow = new List<string>();
                        //Workset info
                        actRow.Add(wsSName);

                        //CO Info
                        actRow.Add(wCO.Name);

                        //Activity Info
                        actRow.Add(wAct.Name); 

                        actRow.Add("Activity Multiplier");
                        actRow.Add(wAct.Multiplier.ToString());

                        // firstRun flips after the first resource, so the activity row is added
                        // once, just before that resource's row. It is built inside the loop
                        // because it needs a resource's escalation name.
                        bool firstRun = false;
                        foreach (WorksheetResource wRes in wAct.WorksheetResources)
                        {
                            try
                            {
                                if (!firstRun)
                                {
                                    // Seven blanks pad the activity row so the escalation lands at
                                    // index 12, as in resource rows. Seven more blanks put the
                                    // country at index 20, the last cell of a resource row.
                                    actRow.Add(String.Empty);
                                    actRow.Add(String.Empty);
                                    actRow.Add(String.Empty);
                                    actRow.Add(String.Empty);
                                    actRow.Add(String.Empty);
                                    actRow.Add(String.Empty);
                                    actRow.Add(String.Empty);
                                    actRow.Add(wRes.Escalation.Name);
                                    actRow.Add(String.Empty);
                                    actRow.Add(String.Empty);
                                    actRow.Add(String.Empty);
                                    actRow.Add(String.Empty);
                                    actRow.Add(String.Empty);
                                    actRow.Add(String.Empty);
                                    actRow.Add(String.Empty);
                                    actRow.Add(wsSet.Country.Name);
                                    retData.Add(actRow);
                                    
                                    firstRun = true;
                                }

                                List<string> curRow = new List<string>();
                                //Workset info
                                curRow.Add(wsSName);

                                //CO Info
                                curRow.Add(wCO.Name);

                                //Activity Info
                                curRow.Add(wAct.Name);

                                //res info
                                curRow.Add(wRes.Name);
                                curRow.Add(wRes.Multiplier.ToString());
                                // Labor-only fields (unit cost, unit cost unit code, overhead and
                                // overtime) are null for other resource types, so later columns
                                // keep their positions.
                                if (wRes.ResourceType == ResourceTypes.Labor)
                                {
                                    curRow.Add(wRes.UnitCost.ToString());
                                    curRow.Add(UnitCostUnitString(wRes.UnitCostUnit));
                                    curRow.Add(wRes.Overhead.ToString());
                                    curRow.Add(wRes.Overtime.ToString());
                                }
                                else
                                {
                                    curRow.Add(null);
                                    curRow.Add(null);
                                    curRow.Add(null);
                                    curRow.Add(null);
                                }
                                curRow.Add(wRes.CostOfMoney.ToString());
                                curRow.Add(wRes.FeeOrProfit.ToString());
                                curRow.Add(wRes.GeneralAndAdministrative.ToString());
                                curRow.Add(wRes.Escalation.Name);
                                if (wRes.ResourceType == ResourceTypes.Labor)
                                {
                                    curRow.Add(wRes.EconomicBaseYear.ToShortDateString());
                                }
                                else
                                {
                                    curRow.Add(null);
                                }
                                // Material burden is filled only for material resources and is
                                // null otherwise, holding index 14.
                                if (wRes.ResourceType == ResourceTypes.Material)
                                {
                                    curRow.Add(wRes.MaterialBurden.ToString());
                                }
                                else
                                {
                                    curRow.Add(null);
                                }
                                if (wRes.ResourceType == ResourceTypes.Labor)
                                {
                                    
                                    curRow.Add(wRes.Availability.ToString());
                                    curRow.Add(wRes.AvailabilityUnit);
                                    curRow.Add(wRes.TimeWorked.ToString());
                                    // Anything other than hours per week is written as Hours Per
                                    // Year; AddWorksheetsToProject maps the text back with the
                                    // reverse rule.
                                    string twUnit = "Hours Per Year";
                                    if (wRes.TimeWorkedUnit == TimeWorkedUnits.HoursPerWeek)
                                    {
                                        twUnit = "Hours Per Week";
                                    }
                                    curRow.Add(twUnit);
                                }
                                else
                                {
                                    curRow.Add(null);
                                    curRow.Add(null);
                                    curRow.Add(null);
                                    curRow.Add(null);
                                }
                                curRow.Add(wRes.Distribution.ToString());
                                curRow.Add(wsSet.Country.Name);

                                retData.Add(curRow);
                            }
                            catch (Exception exp)
                            {
                                string myS = wRes.Name + " : " + exp.Message;
                                throw;
                            }
                        }

                    }
                }
            }
            return retData;
        }

        /// <summary>
        /// Asks the application for the worksheet data view as a data set tied to this project,
        /// then rebuilds a grid from its tuples. The options object is created by engine name and
        /// given the ProjectToken feature. It is then passed to GetGridOptions and to GetDataSet,
        /// in that order. The grid takes its row count from the row descriptor and its column count
        /// from the column descriptor, with no header row.
        /// </summary>
        public object[,] GetWorksheetDataDumpFast()
        {
            if (myProj == null)
            {
                throw new Exception("GetWorksheetDataDump called when Project not open");
            }

            string dOpt = "CWorksheetDataViewLogic";

            TruePlanningApi_16_2.GridOptions dGo = myApp.NewGridOptions(dOpt);
            dGo.SetFeatureValue("ProjectToken", myProj.Id);
            myApp.GetGridOptions(dGo);
            TruePlanningApi_16_2.DataSet dDSet = myApp.GetDataSet(dGo);



            object[,] colDesc = (object[,])dDSet.GetRowDescriptor(0);
            object[,] rowDesc = (object[,])dDSet.GetColumnDescriptor(0);
            object[,] tupleData = (object[,])dDSet.GetGrid(0);
            int tupleLength = tupleData.GetLength(0);
            return ConvertTuplesToGrid(tupleData, colDesc.GetLength(0), rowDesc.GetLength(0));
        }
        
        //Notes Begin
        public void FillExcelRowFromTPDataForNotes(TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList)
        {

            // Note counterpart of FillExcelRowFromTPData, using columns from
            // FillAllInputsListForNotes. The row has six leading cells, the sixth being the cost
            // object's own note, followed by input notes placed by column id. Because six cells
            // already exist when the loop starts at 6, column id n lands at index n. Unit columns
            // exist in the catalog but are never looked up here, so they stay null.
            List<string> curRow = new List<string>();
            if (!myCOs.Keys.Contains<Guid>(node.Id))
            {
                throw new Exception("Cost Object Node ID not found in TruePlanning project");
            }

            CostObject curCO = myCOs[node.Id];
            curRow.Add(node.Order.ToString());
            curRow.Add(node.Indent.ToString());
            curRow.Add(node.CODefName);
            curRow.Add(node.COCustName);
            curRow.Add(curCO.WorksheetSet.Name);
            curRow.Add(curCO.Note);
            SortedDictionary<int, string> inputVals = new SortedDictionary<int, string>();
            foreach (string inputN in cList.GetInputsForCatalog(curCO.Definition.Name))
            {
                TruePlanningApi_16_2.Input curIp = curCO.Inputs.ItemByName(inputN);
                int ipCol = cList.GetColIdForInput(node.CODefName, curIp.Definition.Name);
                if (ipCol > 0)
                {
                    try
                    {
                        // Notes also go through the dynamic GetStr dispatch; a failure is
                        // swallowed and leaves that column null.
                        string nextIpVal = GetStr(curIp.Note);
                        inputVals.Add(ipCol, nextIpVal);
                    }
                    catch (Exception ipexp)
                    {
                        string msg = ipexp.Message + " " + curIp.Definition.Name;
                    }

                }

            }
            int inputCOLCnt = cList.GetCountAllInputs();
            inputCOLCnt += 6; //The first 6 rows are for indexing the cost object and do not belong to the input data
            for (int i = 6; i < inputCOLCnt; i++)
            {
                if (inputVals.Keys.Contains<int>(i))
                {
                    curRow.Add(inputVals[i]);
                }
                else
                {
                    curRow.Add(null);
                }
            }
            data.Add(curRow);
            foreach (TPCostObjectBase kid in node.GetChildren())
            {
                FillExcelRowFromTPDataForNotes(kid, ref data, cList);
            }
        }


        public void FillExcelRowFromTPDataForNotesTransposed(TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList)
        {

            // Writes notes vertically. Each cost object gets a seven-cell row ending with its own
            // note. Then each catalog input with a non-empty note gets a row of five blanks, the
            // input name and the note. The rows of each child follow. Inputs with empty notes
            // produce no row, so the row count per node varies.
            List<string> curRow = new List<string>();
            if (!myCOs.Keys.Contains<Guid>(node.Id))
            {
                throw new Exception("Cost Object Node ID not found in TruePlanning project");
            }

            CostObject curCO = myCOs[node.Id];
            curRow.Add(node.Order.ToString());
            curRow.Add(node.Indent.ToString());
            curRow.Add(node.CODefName);
            curRow.Add(node.COCustName);
            curRow.Add(curCO.WorksheetSet.Name);
            // The blank sixth cell keeps the cost object note in the seventh column, the same
            // column input notes use below.
            curRow.Add("");
            curRow.Add(curCO.Note);
            data.Add(curRow);
            foreach (string inputN in cList.GetInputsForCatalog(curCO.Definition.Name))
            {
                List<string> curInputRow = new List<string>();

                TruePlanningApi_16_2.Input curIp = curCO.Inputs.ItemByName(inputN);
                if (!string.IsNullOrEmpty(curIp.Note))
                {
                    curInputRow.Add(string.Empty);
                    curInputRow.Add(string.Empty);
                    curInputRow.Add(string.Empty);
                    curInputRow.Add(string.Empty);
                    curInputRow.Add(string.Empty);
                    curInputRow.Add(curIp.Definition.Name);
                    String ipNote = curIp.Note;
                    curInputRow.Add(ipNote);
                    data.Add(curInputRow);
                }
            }
            foreach (TPCostObjectBase kid in node.GetChildren())
            {
                FillExcelRowFromTPDataForNotesTransposed(kid, ref data, cList);
            }
        }
        //Notes End

        public object[,] GetActResData(string fileName)
        {
            // Uses a new application instance held only in a local, leaving myApp and myProj
            // untouched; the private overload opens, calculates, reads and closes it.
            IApplication appFromFile = (IApplication)Activator.CreateInstance(Type.GetTypeFromCLSID(new Guid("975FB53E-09B1-46AF-9102-2665275F1BAC")));
            return GetActResData(appFromFile, fileName);
        }

        /// <summary>
        /// Opens and calculates the file, then reads the activity/resource detail data engine for
        /// that project. Converts the data to a grid whose header row comes from the column
        /// descriptor. The project and application are closed before the grid is returned.
        /// </summary>
        private object[,] GetActResData(IApplication appFromFile, string fileName)
        {
            Project projFromFile = appFromFile.OpenProject(fileName, Type.Missing, Type.Missing);
            projFromFile.Calculate();

            string dGoName = "CProjectElementActResDetailDataEngine";
            GridOptions dGo = appFromFile.NewGridOptions(dGoName);
            dGo.SetFeatureValue("ProjectToken", projFromFile.Id);
            appFromFile.GetGridOptions(dGo);
            TruePlanningApi_16_2.DataSet dDSet = appFromFile.GetDataSet(dGo);
            object[,] colDesc = (object[,])dDSet.GetRowDescriptor(0);
            object[,] rowDesc = (object[,])dDSet.GetColumnDescriptor(0);
            object[,] tupleData = (object[,])dDSet.GetGrid(0);
            int tupleLength = colDesc.GetLength(0);
            int colCnt = rowDesc.GetLength(0);
            object[,] retData = ConvertTuplesToGrid(tupleData, tupleLength, rowDesc);
            projFromFile.Close();
            appFromFile.CloseApplication();
            return retData;
        }

        /// <summary>
        /// Same request sequence as GetWorksheetDataDumpFast, but against the attribute data
        /// engine. The result gets a header row: row 0 holds the first column of the column
        /// descriptor, and every tuple row is shifted down by one.
        /// </summary>
        public object[,] GetAttributeData()
        {
            if (myProj == null)
            {
                throw new Exception("GetWorksheetDataDump called when Project not open");
            }

            string dGoName = "CProjectElementAttributeDataEngine";
            TruePlanningApi_16_2.GridOptions dGo = myApp.NewGridOptions(dGoName);
            dGo.SetFeatureValue("ProjectToken", myProj.Id);
            myApp.GetGridOptions(dGo);
            TruePlanningApi_16_2.DataSet dDSet = myApp.GetDataSet(dGo);

            object[,] rowDesc = (object[,])dDSet.GetRowDescriptor(0);
            object[,] colDesc = (object[,])dDSet.GetColumnDescriptor(0);
            object[,] tupleData = (object[,])dDSet.GetGrid(0);
            int tupleLength = rowDesc.GetLength(0);
            int colCnt = colDesc.GetLength(0);
            return ConvertTuplesToGrid(tupleData, tupleLength, colDesc);
        }

        /// <summary>
        /// Escalation data engine read the same way as GetAttributeData, with a header row from the
        /// column descriptor.
        /// </summary>
        public object[,] GetEscalationDataFast()
        {
            if (myProj == null)
            {
                throw new Exception("GetWorksheetDataDump called when Project not open");
            }

            string dGoName = "CProjectEscalationDataEngine";
            TruePlanningApi_16_2.GridOptions dGo = myApp.NewGridOptions(dGoName);
            dGo.SetFeatureValue("ProjectToken", myProj.Id);
            myApp.GetGridOptions(dGo);
            TruePlanningApi_16_2.DataSet dDSet = myApp.GetDataSet(dGo);

            object[,] rowDesc = (object[,])dDSet.GetRowDescriptor(0);
            object[,] colDesc = (object[,])dDSet.GetColumnDescriptor(0);
            object[,] tupleData = (object[,])dDSet.GetGrid(0);
            int tupleLength = rowDesc.GetLength(0);
            int colCnt = colDesc.GetLength(0);
            return ConvertTuplesToGrid(tupleData, tupleLength, colDesc);
        }

        /// <summary>
        /// Note data engine read the same way; rows are sized from the row descriptor and headers
        /// come from the column descriptor.
        /// </summary>
        public object[,] GetNoteDataFast()
        {
            if (myProj == null)
            {
                throw new Exception("GetWorksheetDataDump called when Project not open");
            }

            string dGoName = "CProjectNoteDataEngine";
            TruePlanningApi_16_2.GridOptions dGo = myApp.NewGridOptions(dGoName);
            dGo.SetFeatureValue("ProjectToken", myProj.Id);
            myApp.GetGridOptions(dGo);
            TruePlanningApi_16_2.DataSet dDSet = myApp.GetDataSet(dGo);

            object[,] colDesc = (object[,])dDSet.GetRowDescriptor(0);
            object[,] rowDesc = (object[,])dDSet.GetColumnDescriptor(0);
            object[,] tupleData = (object[,])dDSet.GetGrid(0);
            int tupleLength = colDesc.GetLength(0);
            int colCnt = rowDesc.GetLength(0);
            return ConvertTuplesToGrid(tupleData, tupleLength, rowDesc);
        }

        public void GetInputNoteDescriptionData(string fileName, ref List<TPBOEAct> actList, GenStatus inGS)
        {
            // Creates a fresh application in myApp. From the file, each TPBOEAct in actList gets
            // schedule dates, a description, changed inputs and sensitivity charts. The helper
            // closes the project and application when done.
            myApp = (IApplication)Activator.CreateInstance(Type.GetTypeFromCLSID(new Guid("975FB53E-09B1-46AF-9102-2665275F1BAC")));
            GetInputNoteDescriptionDataFromApp(fileName, actList, inGS);
        }

        /// <summary>
        /// GetInputNoteDescriptionData in the application that myApp holds.
        /// </summary>
        private void GetInputNoteDescriptionDataFromApp(string fileName, List<TPBOEAct> actList, GenStatus inGS)
        {
            // Opens the file in the application now in myApp. From here on, ReOpenProject may swap
            // both handles, and the finally block closes whichever project and application are
            // current at the end.
            myProj = myApp.OpenProject(fileName, Type.Missing, Type.Missing);

            try
            {
                // cNotesTotC is the zero-based position of the current cost object: it starts at
                // -1 and is incremented before use, so the first cost object has order 0. An
                // actList entry matches only when its COOrder text equals this position and its
                // COName equals the cost object name.
                int cNotesTotC = -1;
                int costObjectCount = myProj.CostObjects.Count;
                // parentList maps a level to the index of the most recent cost object seen at that
                // level. In depth-first collection order, the latest entry at each shallower level
                // is the current object's ancestor, which GetParentAssembly relies on. Storing
                // indexes rather than objects keeps the map usable after ReOpenProject.
                SortedList<int, int> parentList = new SortedList<int, int>();
                int resCounter = 0;
                
                for (int i = 0; i < costObjectCount; i++)
                {
                    // resCounter reaches 6 after cost objects 0 to 5, so the project and
                    // application are reloaded just before objects 6, 12, 18 and so on.
                    if (resCounter > 5)
                    {
                        ReOpenProject(fileName);
                        resCounter = 0;
                    }
                    // The cost object is fetched by index after any reload, so it always comes
                    // from the current application.
                    CostObject curCO = myProj.CostObjects[i];
                    resCounter++;
                    cNotesTotC++;
                    string curCOName = curCO.Name;
                    parentList[curCO.Level] = i;
                    List<TPBOEAct> curActTPBOECat = new List<TPBOEAct>();

                    foreach (TPBOEAct tpBOEAct in actList)
                    {
                        if ((tpBOEAct.COName == curCOName)&&(tpBOEAct.COOrder == cNotesTotC.ToString()))
                        {
                            curActTPBOECat.Add(tpBOEAct);
                        }

                    }

                    // Cost objects with no matching activities are skipped entirely, including all
                    // of their inputs.
                    if (curActTPBOECat.Count() !=0)
                    {
                        foreach (TPBOEAct act in curActTPBOECat)
                        {
                            string actName = act.Name;
                            TruePlanningApi_16_2.Activity curTPAct = curCO.Activities.ItemByName(actName);
                            foreach (TPBOERes res in act.myRes)
                            {
                                // Dates are written as month/day/year without zero padding; month
                                // 3 and day 5, for instance, give 3/5 followed by the year.
                                res.StartDate = String.Format("{0}/{1}/{2}", curTPAct.CalculatedStartDate.Month, curTPAct.CalculatedStartDate.Day, curTPAct.CalculatedStartDate.Year);
                                res.EndDate = String.Format("{0}/{1}/{2}", curTPAct.CalculatedEndDate.Month, curTPAct.CalculatedEndDate.Day, curTPAct.CalculatedEndDate.Year);
                            }
                            act.Description = curTPAct.Definition.Description;
                        }

                        foreach (Input ip in curCO.Inputs)
                        {
                            string statusMsg = string.Format("CO: {0} ({1}/{2}) -  Input: {3}", curCOName, cNotesTotC, costObjectCount, ip.Name);
                            inGS.SendStatus(statusMsg);

                            // Temporal and yearly inputs are left out, because the comparison
                            // below needs a single scalar value.
                            if ((!ip.Definition.IsTemporal) && (!ip.Definition.IsYearly))
                            {
                                //Do not process inputs named in I2S
                                string ipDefName = ip.Definition.Name;
                                if (!I2S.Contains(ipDefName))
                                {
                                    string defVal = GetStr(ip.DefaultValue);
                                    string ipVal = GetStr(ip.Value);

                                    double ipValNum;
                                    double defValNum;
                                    bool ipValIsValue = double.TryParse(ipVal, out ipValNum);
                                    bool defValIsValue = double.TryParse(defVal, out defValNum);

                                    // An input is kept only when its value and its default both
                                    // parse as numbers and the numbers differ. If exactly one
                                    // parses, or neither does (TryParse then leaves both at 0),
                                    // the input is skipped. Example: value 4 against default 3.5
                                    // continues; 3.5 against 3.50 is skipped as equal; two text
                                    // values are always skipped.
                                    bool testDoub = (ipValIsValue == defValIsValue);

                                    if ((!testDoub) || (ipValNum == defValNum)) continue;


                                    ipVal = ipVal.Trim();
                                    defVal = defVal.Trim();
                                    if ((ipVal != defVal) || (!String.IsNullOrEmpty(ip.Note)))
                                    {
                                        TPBOEInput curInput = new TPBOEInput();
                                        curInput.Name = ip.Definition.Name;
                                        curInput.DefaultValue = GetStr(ip.DefaultValue);
                                        curInput.Value = GetStr(ip.Value);
                                        curInput.Description = GetStr(ip.Definition.Description);
                                        // tmpIP is the same object as curInput. When the cost
                                        // object has a note, that note is appended to the input
                                        // note after a newline.
                                        TPBOEInput tmpIP = curInput;
                                        tmpIP.Note = ip.Note;
                                        if (!string.IsNullOrEmpty(curCO.Note))
                                        {
                                            tmpIP.Note += " \nCost Object Note: " + curCO.Note;
                                        }
                                        
                                        List<TruePlanningApi_16_2.Activity> curTPActList = new List<TruePlanningApi_16_2.Activity>();

                                        //This does not take into account that the same input might be used in different schedules.  Could fix with winnowing the inputs by schedule.
                                        for (int j=0; j < curActTPBOECat.Count(); j++)
                                        {
                                            // The same TPBOEInput object is added to every
                                            // matching activity. curTPActList is filled in the
                                            // same order as curActTPBOECat, and RunSensitivity
                                            // pairs each TPBOEAct with its live activity by that
                                            // index.
                                            TPBOEAct tmpAct = curActTPBOECat[j];
                                            curTPActList.Add(curCO.Activities.ItemByName(tmpAct.Name));
                                            tmpAct.inputs.Add(tmpIP);
                                        }

                                        // Inputs whose definition name contains COMPLEXITY, in any
                                        // letter case, get a sensitivity run. For a cost object
                                        // whose internal type is Hardware COTS, cost is measured
                                        // on an ancestor found through parentList. A missing
                                        // ancestor stops the whole report with an exception.
                                        if (ip.Definition.Name.ToUpper().Contains("COMPLEXITY"))
                                        {
                                            CostObject pCO = null;
                                            if (curCO.Definition.InternalName == "Hardware COTS")
                                            {
                                                pCO = GetParentAssembly(parentList, myProj, curCO.Level);
                                                if (pCO == null)
                                                {
                                                    throw new Exception(string.Format(@"Cost Object: {0} is of type: {1}. This type should have its sensitivity analsys performed against a parent assembly, but one was not found in the PBS", curCO.Name, curCO.Definition.InternalName));
                                                }

                                            }
                                            try
                                            {
                                                RunSensitivity(myProj, ip, pCO, curTPActList, ref curActTPBOECat, inGS, statusMsg);
                                            }
                                            catch (Exception excp2)
                                            {
                                                // A failed sensitivity run is appended to
                                                // BOE_Error_Log.txt beside the project file, and
                                                // processing moves on to the next input.
                                                string logFile = Path.GetDirectoryName(fileName);
                                                logFile = Path.Combine(logFile, "BOE_Error_Log.txt");
                                                LogMsg("GetNoteDescriptionData.RunSensitivity Error: " + curCO.Name + "-" + ip.Name + " - " + excp2.ToString(), logFile);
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
                if (myProj != null)
                {
                    myProj.Close();
                }

                if (myApp != null)
                {
                    myApp.CloseApplication();
                }
            }
        }
        
        /// <summary>
        /// Starts a new session and project from newProj. The country must match an application
        /// country by exact name, or an exception is thrown. The escalation is matched the same
        /// way, but an unmatched name passes null to NewProject. newProj.Name is overwritten with
        /// the name the application assigned. FiscalYear is written only when its text parses as an
        /// integer.
        /// </summary>
        public void CreateProject(ref TPProject newProj)
        {
            this.CloseProject();
            this.CloseSessionAndApp();
            this.myApp = (IApplication)Activator.CreateInstance(Type.GetTypeFromCLSID(new Guid("975FB53E-09B1-46AF-9102-2665275F1BAC")));
            // Clears the flag CloseSessionAndApp set, so Dispose will release this new instance.
            this.disposed = false;


            Country proCountry = null;
            foreach(Country countr in this.myApp.Countries)
            {
                if (countr.Name == newProj.Country)
                {
                    proCountry = countr;
                    break;
                }
            }
            if (proCountry == null)
            {
                throw new Exception("Country: " + newProj.Country + " not found");
            }


            GlobalEscalation gEsc = null;
            foreach (GlobalEscalation gE in this.myApp.GlobalEscalations)
            {
                if (gE.Name == newProj.Escalation)
                {
                    gEsc = gE;
                    break;
                }
            }

            myProj = this.myApp.NewProject(newProj.Name, proCountry, gEsc, Type.Missing, 0);
            newProj.Name = myProj.Name;
            myProj.StartDate = newProj.StartDate;
            myProj.EndDate = newProj.EndDate;
            myProj.IsApplyEscalation = newProj.IsApplyEscalation;
            // Written from EconBaseYear, matching GetProjectData, which reads ExchangeRateYear
            // back into EconBaseYear.
            myProj.ExchangeRateYear = newProj.EconBaseYear;
            int fiscalYear = 0;
            if (Int32.TryParse(newProj.FiscalYear, out fiscalYear))
            {
                myProj.FiscalYear = fiscalYear;
            }
            myProj.OutputYear = newProj.OutputYear;

        }

        /// <summary>
        /// Sums a resource's monthly cost vector into totals per calendar year and per fiscal year,
        /// and does the same with its monthly hours vector for labor. The result list is ordered
        /// calendar costs, calendar hours, fiscal costs, fiscal hours; the hour maps stay empty for
        /// other resource types. The first vector element is the month of startDate. The resource
        /// is found by the three ids in tpRes, which must belong to the open project.
        /// </summary>
        public List<SortedDictionary<int, double>> FillTPResourcePeriods(TPResource tpRes, DateTime startDate, int fiscalMonth)
        {
            SortedDictionary<int, double> cyCosts = new SortedDictionary<int, double>();
            SortedDictionary<int, double> cyHours = new SortedDictionary<int, double>();
            SortedDictionary<int, double> fyCosts = new SortedDictionary<int, double>();
            SortedDictionary<int, double> fyHours = new SortedDictionary<int, double>();


            CostObjects cList = myProj.CostObjects;
            CostObject tpCO = cList.ItemById(tpRes.COId.ToString());
            Activities acList = tpCO.Activities;
            Activity curAct = acList.ItemById(tpRes.ActId.ToString());
            Resources resList = curAct.Resources;
            Resource curRes = resList.ItemById(tpRes.ResId.ToString());

            #region Calender Year
            cyCosts = new SortedDictionary<int, double>();
            // In these loops year counts the month within the calendar year and mon holds the
            // calendar year used as the key. Example: a start in October of year Y sets year to 9;
            // elements one to three are October to December. The fourth pushes year past 12, so Y
            // receives three months and the fourth starts Y+1. The last partial year is added
            // after the loop.
            int year = startDate.Month - 1;
            int mon = startDate.Year;
            double runTotal = 0.0;
            foreach (object o in (IEnumerable)curRes.EstimatedCostVector)
            {
                year++;
                if (year > 12)
                {
                    year = 1;
                    cyCosts.Add(mon, runTotal);
                    
                    mon++;
                    runTotal = 0.0;
                }
                runTotal += Convert.ToDouble(o);
            }
            cyCosts.Add(mon, runTotal);
            #endregion
            #region FiscalYear
            runTotal = 0.0;
            fyCosts = new SortedDictionary<int, double>();
            DateTime dt1 = startDate;
            // Each element's month is mapped to a fiscal year with GetFiscalYear, and a total is
            // closed whenever that year increases. Example: with fiscal month 10 and a start in
            // September of Y, September maps to Y and October to Y+1, so Y receives one month.
            int curFiscYear = GetFiscalYear(dt1, fiscalMonth);
            foreach (object o in (IEnumerable)curRes.EstimatedCostVector)
            {
                mon = GetFiscalYear(dt1, fiscalMonth);
                if (mon > curFiscYear)
                {
                    fyCosts.Add(curFiscYear, runTotal);
                    year = 1;
                    curFiscYear = mon;
                    runTotal = 0.0;
                }
                runTotal += Convert.ToDouble(o);
                dt1 = dt1.AddMonths(1);
            }
            // The final running total is stored under the fiscal year of the last month processed.
            fyCosts.Add(mon, runTotal);
            #endregion

            #region Calender Year Labor Hours
            runTotal = 0.0;
            cyHours = new SortedDictionary<int, double>();
            // Hours are only read for labor resources; other types leave both hour maps empty but
            // still in the returned list.
            if (curRes.Definition.ResourceType == ResourceTypes.Labor)
            {
                year = startDate.Month - 1;
                mon = startDate.Year;
                runTotal = 0.0;
                foreach (object o in (IEnumerable)curRes.LaborRequirementVector)
                {
                    year++;
                    if (year > 12)
                    {
                        year = 1;
                        cyHours.Add(mon, runTotal);
                        mon++;
                        runTotal = 0.0;
                    }
                    runTotal += Convert.ToDouble(o);
                }
                cyHours.Add(mon, runTotal);
                #endregion
                #region FiscalYear Labor Hours
                runTotal = 0.0;
                fyHours = new SortedDictionary<int, double>();
                dt1 = startDate;
                curFiscYear = GetFiscalYear(dt1, fiscalMonth);
                foreach (object o in (IEnumerable)curRes.LaborRequirementVector)
                {
                    mon = GetFiscalYear(dt1, fiscalMonth);
                    if (mon > curFiscYear)
                    {
                        fyHours.Add(curFiscYear, runTotal);
                        year = 1;
                        curFiscYear = mon;
                        runTotal = 0;
                    }
                    runTotal += Convert.ToDouble(o);
                    dt1 = dt1.AddMonths(1);
                }
                fyHours.Add(mon, runTotal);
            }

            #endregion

            List<SortedDictionary<int, double>> retList = new List<SortedDictionary<int, double>>();
            retList.Add(cyCosts);
            retList.Add(cyHours);
            retList.Add(fyCosts);
            retList.Add(fyHours);
                         
            return retList;
        }

        /// <summary>
        /// Builds a catalog for every cost object definition in the application, independent of the
        /// open project. Spread type is mapped only for temporal inputs; non-temporal inputs keep
        /// TPInputDef's default SpreadType.
        /// </summary>
        public List<TPCatalog> FillAllInputsList()
        {
            List<TPCatalog> retList = new List<TPCatalog>();
            foreach (TruePlanningApi_16_2.CostObjectDefinition cod in this.myApp.CostObjectDefinitions)
            {
                TPCatalog catLog = new TPCatalog();
                catLog.Name = cod.Name;
                catLog.InternalName = cod.InternalName;
                
                foreach (InputDefinition ipDef in cod.InputDefinitions)
                {
                    TPInputDef inpDef = new TPInputDef();
                    inpDef.Name = ipDef.Name;
                    inpDef.InternalName = ipDef.InternalName;
                    inpDef.isSpread = ipDef.IsTemporal;
                    if (inpDef.isSpread)
                    {
                        if (ipDef.SpreadType == SpreadTypes.Cumulative)
                        {
                            inpDef.SpreadType = TPInputDef.TPInputDefSpreadType.Cumulative;
                        }
                        else if (ipDef.SpreadType == SpreadTypes.Rate)
                        {
                            inpDef.SpreadType = TPInputDef.TPInputDefSpreadType.Rate;
                        }
                        else if (ipDef.SpreadType == SpreadTypes.Total)
                        {
                            inpDef.SpreadType = TPInputDef.TPInputDefSpreadType.Total;
                        }
                        else
                        {
                            inpDef.SpreadType = TPInputDef.TPInputDefSpreadType.Undefined;
                        }
                    }
                    inpDef.Id = new Guid(ipDef.Id);

                    catLog.inputs.Add(inpDef);
                }

                retList.Add(catLog);
            }
            return retList;
        }
        /// <summary>
        /// Same as the parameterless overload, but limited to the definitions named in UsedCONames,
        /// looked up with ItemByName and returned in the list's order.
        /// </summary>
        public List<TPCatalog> FillAllInputsList(List<string> UsedCONames)
        {
            List<TPCatalog> retList = new List<TPCatalog>();
            foreach(string curName in UsedCONames)
            {
                TruePlanningApi_16_2.CostObjectDefinition cod = this.myApp.CostObjectDefinitions.ItemByName(curName);
                TPCatalog catLog = new TPCatalog();
                catLog.Name = cod.Name;
                catLog.InternalName = cod.InternalName;

                foreach (InputDefinition ipDef in cod.InputDefinitions)
                {
                    TPInputDef inpDef = new TPInputDef();
                    inpDef.Name = ipDef.Name;
                    inpDef.InternalName = ipDef.InternalName;
                    inpDef.isSpread = ipDef.IsTemporal;
                    if (inpDef.isSpread)
                    {
                        if (ipDef.SpreadType == SpreadTypes.Cumulative)
                        {
                            inpDef.SpreadType = TPInputDef.TPInputDefSpreadType.Cumulative;
                        }
                        else if (ipDef.SpreadType == SpreadTypes.Rate)
                        {
                            inpDef.SpreadType = TPInputDef.TPInputDefSpreadType.Rate;
                        }
                        else if (ipDef.SpreadType == SpreadTypes.Total)
                        {
                            inpDef.SpreadType = TPInputDef.TPInputDefSpreadType.Total;
                        }
                        else
                        {
                            inpDef.SpreadType = TPInputDef.TPInputDefSpreadType.Undefined;
                        }
                    }
                    inpDef.Id = new Guid(ipDef.Id);

                    catLog.inputs.Add(inpDef);
                }

                retList.Add(catLog);
            }
            return retList;
        }
        /// <summary>
        /// Names the catalog after the System Folder definition but lists the inputs of the
        /// project's first cost object, so it shows what that instance actually carries rather than
        /// the definition's input list.
        /// </summary>
        public TPCatalog GetSystemFolderInputsForCurrentPBS()
        {
            CostObjectDefinition cod = this.myApp.CostObjectDefinitions.ItemByInternalName("System Folder");
            TPCatalog catLog = new TPCatalog();
            catLog.Name = cod.Name;
            catLog.InternalName = cod.InternalName;

            foreach (Input inpD in this.myProj.CostObjects[0].Inputs)
            {
                TruePlanningApi_16_2.InputDefinition ipDef = inpD.Definition;
                TPInputDef inpDef = new TPInputDef();
                inpDef.Name = ipDef.Name;
                inpDef.InternalName = ipDef.InternalName;
                inpDef.isSpread = ipDef.IsTemporal;
                if (inpDef.isSpread)
                {
                    if (ipDef.SpreadType == SpreadTypes.Cumulative)
                    {
                        inpDef.SpreadType = TPInputDef.TPInputDefSpreadType.Cumulative;
                    }
                    else if (ipDef.SpreadType == SpreadTypes.Rate)
                    {
                        inpDef.SpreadType = TPInputDef.TPInputDefSpreadType.Rate;
                    }
                    else if (ipDef.SpreadType == SpreadTypes.Total)
                    {
                        inpDef.SpreadType = TPInputDef.TPInputDefSpreadType.Total;
                    }
                    else
                    {
                        inpDef.SpreadType = TPInputDef.TPInputDefSpreadType.Undefined;
                    }
                }
                inpDef.Id = new Guid(ipDef.Id);

                catLog.inputs.Add(inpDef);
            }

            return catLog;
        }
        /// <summary>
        /// Merges escList into the project's escalations by exact name. An existing escalation gets
        /// its economics year, fiscal year start and year rates overwritten. Its country is
        /// replaced when a country of that name exists; the last match wins, and an unknown name
        /// leaves it unchanged. Names not present are created with the country found by ItemByName
        /// and then given every year rate from YearData.
        /// </summary>
        public void AddEscalations(List<TPEscalation> escList)
        {
            if (myProj == null)
            {
                throw new Exception("Add Escalations called when myProj is null");
            }

            foreach(TPEscalation tpe in escList)
            {
                bool enExists = false;
                foreach (Escalation esc in myProj.Escalations)
                {
                    if (esc.Name == tpe.Name)
                    {
                        enExists = true;

                        esc.YearOfEconomics = tpe.YearOfEcon;
                        esc.StartOfFiscalYear = tpe.StartOfFY;
                        if (esc.Country.Name != tpe.Country)
                        {
                            Country nCountry = null;
                            foreach(Country tpC in this.myApp.Countries)
                            {
                                if (tpC.Name == tpe.Country)
                                {
                                    nCountry = tpC;
                                }
                            }
                            if (nCountry != null)
                            {
                                esc.Country = nCountry;
                            }
                        }
                        foreach(KeyValuePair<int, double> kvp in tpe.YearData)
                        {
                            esc[kvp.Key] = kvp.Value;
                        }
                        break;
                    }
                }

                if (!enExists)
                {
                    Country curC = myApp.Countries.ItemByName(tpe.Country);
                    Escalation nEsc = myProj.Escalations.New(tpe.Name, curC, tpe.YearOfEcon, tpe.StartOfFY);
                    foreach(KeyValuePair<int, double> kr in tpe.YearData)
                    {
                        nEsc[kr.Key] = kr.Value;
                    }
                }
            }
        }


        /// <summary>
        /// Creates the children of the system folder, and their children recursively, in the open project and records their ids and creation order
        /// </summary>
        /// <param name="sysFolder"></param>
        public void CreateSysFolderAndChildrenInTP(ref TPCostObjectBase sysFolder)
        {
            // Requires an open project. myCOs and myCOsOrderMap are reset here, so any lookup a
            // GetCostObjectList variant built earlier is discarded.
            if (myProj == null)
            {
                throw new Exception("CreateCOsInTP called when project not open");
            }
            this.myCOs = new SortedDictionary<Guid, CostObject>();

            /*Assumes that the system folder object has already been created ... it is the first element of the project's cost objects.
             * Each child is created right after its parent, all the way out to arbitrary depth
             */
            CostObject curCO = myProj.CostObjects[0];
            myCOs.Add(new Guid(curCO.Id), curCO);
            sysFolder.Id = new Guid(curCO.Id);
            // coOrder is passed by reference through the recursion, so numbers continue across
            // subtrees. The system folder is 0 and each created cost object takes the next number
            // depth first: folder 0, first child 1, its child 2, second child 3.
            int coOrder = 0;

            //need to order this now, since the populated PBS will not be created such that the children are in order
            myCOsOrderMap = new SortedDictionary<int, Guid>();
            myCOsOrderMap.Add(coOrder, sysFolder.Id);
            if (sysFolder.isParent)
            {
                TPCostObjectNode sysFolderAsParent = sysFolder as TPCostObjectNode;
                if (sysFolderAsParent != null)
                {
                    // Children are read by index on each pass; the recursive call receives the
                    // element by ref and writes its new Id into it.
                    int curCnt = sysFolderAsParent.GetChildren().Count();
                    for (int i = 0; i < curCnt; i++)
                    {
                        
                        TPCostObjectBase host = sysFolderAsParent.GetChildren()[i];
                        CreateCostObjectsInTP(sysFolder, ref host, ref coOrder);
                    }
                }
            }
        }
        /// <summary>
        /// Creates co as a child of parentCO's live cost object, stores the assigned id back into
        /// co, and registers it in myCOs and myCOsOrderMap. It then creates co's children the same
        /// way. parentCO is always in myCOs here, because a parent is registered before its
        /// children are created. The definition is found by display name through GetCODef.
        /// </summary>
        private void CreateCostObjectsInTP(TPCostObjectBase parentCO, ref TPCostObjectBase co, ref int coOrder)
        {

            //At this point we have a TP project open and the current list of TP Cost Objects contained within the project are stored in the internal member: myCOs 
            //The id in the TP Cost objects will correspond to the id in the TPCostObjectBase objects
            if (myProj == null)
            {
                throw new Exception("CreateCostObjectsInTP called when project not open");
            }
            if (!myCOs.Keys.Contains<Guid>(parentCO.Id))
            {
                throw new Exception("CreateCostObjectsInTP called with a parent CO not in the list of COs already created");
            }

            //get the projectObject representing the parent object and create the appropriate child type as defined in the TPCostObjectBase object co
            CostObject projParentObj = myCOs[parentCO.Id];
            CostObjectDefinition codChild = GetCODef(co.CODefName);
            CostObject tpnew = projParentObj.New(codChild, co.COCustName, InsertAs.Child);
            //The TP co Id needs to be set in the TPCO
            co.Id = new Guid(tpnew.Id);
            myCOs.Add(co.Id, tpnew);
            coOrder++;
            myCOsOrderMap.Add(coOrder, co.Id);
            if (co.isParent)
            {
                TPCostObjectNode curCONode = co as TPCostObjectNode;
                if (curCONode != null)
                {
                    int curCnt = curCONode.GetChildren().Count();
                    for (int i = 0; i < curCnt; i++)
                    {
                        TPCostObjectBase host = curCONode.GetChildren()[i];
                        CreateCostObjectsInTP(co, ref host, ref coOrder);
                    }
                }
            }
        }
        /// <summary>
        /// Applies worksheet rows laid out as GetWorkSheetDataDump writes them, with columns
        /// located through headers. values is one-based with headers in row 1. A row is applied
        /// only when its Cost Object Name is a definition name in use in myCOs, so myCOs must be
        /// built first. Starting from the set named A, a row whose Worksheet Name differs from the
        /// current set's name creates a new set. Rows of one set must therefore be consecutive.
        /// </summary>
        public void AddWorksheetsToProject(object[,] values, int rowcnt, int colCnt, SortedDictionary<string, int> headers)
        {
            //These are the cost objects types that are being used in the project
            List<string> projensUsed = new List<string>();
            // Definition names, not custom names, are collected, because worksheet cost objects
            // are looked up by those names below.
            foreach(KeyValuePair<Guid, CostObject> kvp in this.myCOs)
            {
                if (!projensUsed.Contains(kvp.Value.Definition.Name))
                {
                    projensUsed.Add(kvp.Value.Definition.Name);
                }
            }
            if (myProj == null)
            {
                throw new Exception("AddWorksheetsToProject called when Project not open");
            }
            WorksheetSet wsSet = myProj.WorksheetSets.ItemByName("A");
            WorksheetActivity currWa = null; 
            for (int i = 2; i <= rowcnt; i++) //start at row 2 due to the headers
            {
                string curCountry = GetValOrEmptyString(values, i, headers["Worksheet Name"]);
                if (wsSet.Name != curCountry)
                {
                    string checkVal = GetValOrEmptyString(values, i, headers["Country"]);
                    TruePlanningApi_16_2.Country nextCountry = GetCountryByName(checkVal);
                    if (nextCountry == null)
                    {
                        throw new Exception("Country not found: " + checkVal + " Please verify Worksheet data in the Excel file");
                    }
                    string checkVal1 = GetValOrEmptyString(values, i, headers["Escalation"]);
                    Escalation nextEscal = GetEscalationByName(checkVal1);
                    if (nextEscal == null)
                    {
                        throw new Exception("Escalation not found: " + checkVal1 + " Please verify Worksheet data in Excel file");
                    }
                    wsSet = myProj.WorksheetSets.New(curCountry, nextCountry, nextEscal);
                }
                //Doing this check because the worksheet set can be created without any cost objects and so we should not
                //rely on the ones that are in a fully set up project
                curCountry = GetValOrEmptyString(values, i, headers["Cost Object Name"]);

                if (projensUsed.Contains(curCountry))
                {
                    WorksheetCostObject curWCO = wsSet.WorksheetCostObjects.ItemByName(curCountry);
                    curCountry = GetValOrEmptyString(values, i, headers["Activity Name"]);
                    // Activities are sorted by the calling code such that the module that
                    //references them are guaranteed to appear consecutively
                    currWa = curWCO.WorksheetActivities.ItemByName(curCountry);
                    double dVal = 0.0;
                    curCountry = GetValOrEmptyString(values, i, headers["Resource Name"]);
                    // The Activity Multiplier marker row sets the activity's multiplier; an empty
                    // or non-numeric cell sets it to 0.
                    if (curCountry == "Activity Multiplier")
                    {
                        curCountry = GetValOrEmptyString(values, i, headers["Multiplier"]);
                        if (!Double.TryParse(curCountry, out dVal))
                        {
                            dVal = 0.0;
                        }
                        currWa.Multiplier = dVal;
                    }
                    else
                    {
                        WorksheetResource currWr = currWa.WorksheetResources.ItemByName(curCountry);

                        // For resource cells, an empty value leaves the property unchanged, while
                        // non-numeric text sets it to 0.
                        curCountry = GetValOrEmptyString(values, i, headers["Multiplier"]);
                        if (!String.IsNullOrEmpty(curCountry))
                        {
                            if (!Double.TryParse(curCountry, out dVal))
                            {
                                dVal = 0.0;
                            }
                            currWr.Multiplier = dVal;
                        }

                        curCountry = GetValOrEmptyString(values, i, headers["Unit Cost"]);
                        if (!String.IsNullOrEmpty(curCountry))
                        {
                            if (!Double.TryParse(curCountry, out dVal))
                            {
                                dVal = 0.0;
                            }

                            currWr.UnitCost = dVal;
                        }

                        curCountry = GetValOrEmptyString(values, i, headers["Overhead"]);
                        if (!String.IsNullOrEmpty(curCountry))
                        {
                            if (!Double.TryParse(curCountry, out dVal))
                            {
                                dVal = 0.0;
                            }

                            currWr.Overhead = dVal;
                        }

                        curCountry = GetValOrEmptyString(values, i, headers["Overtime"]);
                        if (!String.IsNullOrEmpty(curCountry))
                        {
                            if (!Double.TryParse(curCountry, out dVal))
                            {
                                dVal = 0.0;
                            }
                            currWr.Overtime = dVal;
                        }

                        curCountry = GetValOrEmptyString(values, i, headers["Cost Of Money"]);
                        if (!String.IsNullOrEmpty(curCountry))
                        {

                            if (!Double.TryParse(curCountry, out dVal))
                            {
                                dVal = 0.0;
                            }
                            currWr.CostOfMoney = dVal;
                        }

                        curCountry = GetValOrEmptyString(values, i, headers["Fee Or Profit"]);
                        if (!String.IsNullOrEmpty(curCountry))
                        {
                            if (!Double.TryParse(curCountry, out dVal))
                            {
                                dVal = 0.0;
                            }
                            currWr.FeeOrProfit = dVal;
                        }

                        curCountry = GetValOrEmptyString(values, i, headers["General And Administrative"]);
                        if (!String.IsNullOrEmpty(curCountry))
                        {
                            if (!Double.TryParse(curCountry, out dVal))
                            {
                                dVal = 0.0;
                            }
                            currWr.GeneralAndAdministrative = dVal;
                        }

                        curCountry = GetValOrEmptyString(values, i, headers["Escalation"]);
                        if (!String.IsNullOrEmpty(curCountry))
                        {
                            
                            TruePlanningApi_16_2.Escalation nextEscal = GetEscalationByName(curCountry);
                            currWr.Escalation = nextEscal;
                        }

                        curCountry = GetValOrEmptyString(values, i, headers["Economic Base Year"]);
                        if (!String.IsNullOrEmpty(curCountry))
                        {
                            //Excel stores the date as an OA date number, otherwise the text is parsed as a date
                            int intVal = 0;
                            // A whole number such as 43831 is read as an OA serial day number.
                            // Other text goes through DateTime.TryParse, and text that parses as
                            // neither is ignored.
                            if (Int32.TryParse(curCountry, out intVal))
                            {
                                
                                DateTime ebyear = DateTime.FromOADate(intVal);
                                currWr.EconomicBaseYear = ebyear;
                            }
                            else
                            {
                                DateTime ebyear;
                                if (DateTime.TryParse(curCountry, out ebyear))
                                {
                                    currWr.EconomicBaseYear = ebyear;
                                }
                            }
                        }

                        curCountry = GetValOrEmptyString(values, i, headers["Material Burden"]);
                        if (!String.IsNullOrEmpty(curCountry))
                        {
                            if (!Double.TryParse(curCountry, out dVal))
                            {
                                dVal = 0.0;
                            }
                            currWr.MaterialBurden = dVal;
                        }

                        curCountry = GetValOrEmptyString(values, i, headers["Availability"]);
                        if (!String.IsNullOrEmpty(curCountry))
                        {
                            if (!Double.TryParse(curCountry, out dVal))
                            {
                                dVal = 0.0;
                            }
                            currWr.Availability = dVal;
                        }

                        curCountry = GetValOrEmptyString(values, i, headers["Time Worked"]);
                        if (!String.IsNullOrEmpty(curCountry))
                        {
                            if (!Double.TryParse(curCountry, out dVal))
                            {
                                dVal = 0.0;
                            }
                            currWr.TimeWorked = dVal;
                            
                        }

                        curCountry = GetValOrEmptyString(values, i, headers["Time Worked Unit"]);
                        if (!String.IsNullOrEmpty(curCountry))
                        {
                            // Only the exact text Hours Per Year selects hours per year; any other
                            // non-empty text selects hours per week.
                            if (curCountry == "Hours Per Year")
                            {
                                currWr.TimeWorkedUnit = TimeWorkedUnits.HoursPerYear;
                            }
                            else
                            {
                                currWr.TimeWorkedUnit = TimeWorkedUnits.HoursPerWeek;
                            }
                        }

                        curCountry = GetValOrEmptyString(values, i, headers["Distribution"]);
                        if (!String.IsNullOrEmpty(curCountry))
                        {
                            currWr.Distribution = curCountry;
                        }
                    }
                }
            }
        }
        public void ProcessSpreadInput(object[,] values, int rowCntValues, int colCntValues, string inputName, SortedDictionary<string, List<string>> usedCOs)
        {
            //In the following loop the input should be set for each Cost Object used at least once with the values in each row.
            //there will be a row for each order in which that cost object appears

            //the First and Second Rows are headers.

            //If this input is not one of interest, then returns.
            if (!usedCOs.Keys.Contains<string>(inputName)) return;

            /*use the row in the table as a pivot, in the case that the value is indeed a double save the double value - using the value in order of the COs indexed by order
            within the valid values for each row, set the input*/
            for (int i = 3; i <= rowCntValues; i++)
            {
                // usedCOs maps an input name to the definition names that carry it, as
                // GetTemporalInputByInProjectCODefList returns. Row i maps to order i-3 in
                // myCOsOrderMap, so row 3 is the system folder at order 0. Column 3 holds the
                // definition name, column 5 the base year and columns 6 onward the spread, as
                // FillExcelRowFromTPTemporalData writes them.
                List<string> myCOkeys = usedCOs[inputName];
                string coType = values[i, 3].ToString();

                if (myCOkeys.Contains(coType))
                {
                    List<Object> spreadValues = new List<object>();
                    //Iterate through the columns - all columns starting with 6 contain double values (the other colunms contain info/metadata) - if the cell contains a double value,
                    // add the value into the list.
                    for (int j = 6; j <= colCntValues; j++)
                    {
                        // Empty cells are left out, so later values move left, and non-numeric
                        // text becomes 0. Cells 5, empty, x, 7 give the array 5, 0, 7.
                        if ((values[i, j] != null))
                        {
                            double val = 0.0;
                            if (!Double.TryParse(values[i, j].ToString(), out val))
                            {
                                val = 0.0;
                            }
                            spreadValues.Add(val);
                        }
                    }
                    Input curIp = myCOs[myCOsOrderMap[i - 3]].Inputs.ItemByName(inputName);
                    // Inheritance is switched off first, so the value set below applies to this
                    // cost object itself.
                    if (curIp.IsInheritanceAvailable)
                    {
                        curIp.IsInherited = false;
                    }
                    //Don't let something that's a null, 0 or an empty string go into this, or the tool will fail out
                    if (spreadValues.Count() > 0)
                    {
                        curIp.Value = spreadValues.ToArray();
                    }
                    // For currency inputs, a numeric column 5 is read as an OA date and becomes
                    // the economic base year.
                    if ((curIp.Definition.DataType == DataTypes.Currency)&&(values[i, 5]!= null))
                    {
                        double ebv = 0.0;
                        if (Double.TryParse(values[i, 5].ToString(), out ebv))
                        {
                            curIp.EconomicBaseYear = DateTime.FromOADate(ebv);
                        }

                    }
                }
            }
            
         }
        /// <summary>
        /// Returns, for each temporal input name, the names of definitions in myCOs that carry it.
        /// This is input-to-definitions, the reverse of GetCODefWithTemporalInputs. The system
        /// folder's own temporal inputs are added under its definition name. Requires an open
        /// project, a built myCOs and a system folder among its entries.
        /// </summary>
        public SortedDictionary<string, List<string>> GetTemporalInputByInProjectCODefList()
        {
            if (myProj == null)
            {
                throw new Exception("GetTemporalInputsFoundInProject called without an open project");
            }
            if (myCOs == null)
            {
                throw new Exception("GetTemporalInputsFoundInProject called with an empyt set of Cost Objects");
            }


            //Iterate through the Cost Objects and add them to a list of the unique cost object types
            List<string> coTypes = new List<string>();
            CostObject sysO = null;
            foreach (KeyValuePair<Guid, CostObject> kvp in this.myCOs)
            {
                if (kvp.Value.Definition.InternalName == "System Folder")
                {
                    sysO = kvp.Value;
                }
                if (!coTypes.Contains(kvp.Value.Definition.Name))
                {
                    coTypes.Add(kvp.Value.Definition.Name);
                }
            }

            SortedDictionary<string, List<string>> retVal = new SortedDictionary<string, List<string>>();
            //For each cost object type, if the cost object type is in the list, check all of the input definitions to see if any are temporal inputs
            foreach (TruePlanningApi_16_2.CostObjectDefinition coDef in this.myApp.CostObjectDefinitions)
            {
                if (coTypes.Contains(coDef.Name))
                {
                    foreach (InputDefinition ipDef in coDef.InputDefinitions)
                    {
                        if (ipDef.IsTemporal)
                        {
                            //In the name list are keys
                            if (!retVal.Keys.Contains<string>(ipDef.Name))
                                retVal.Add(ipDef.Name, new List<string>());
                            //Each input definition key has a list of Cost Object names assocaited
                            if(!retVal[ipDef.Name].Contains(coDef.Name))
                                retVal[ipDef.Name].Add(coDef.Name);
                        }
                    }
                }
            }

            //grabbing up the temporal inputs from the system folder
            foreach (Input ip in sysO.Inputs)
            {
                if (ip.Definition.IsTemporal)
                {
                    if (!retVal.Keys.Contains<string>(ip.Name))
                        retVal.Add(ip.Name, new List<string>());

                    retVal[ip.Name].Add(sysO.Definition.Name);
                } 
            }
            return retVal;
        }
        /// <summary>
        /// Writes one sheet row's scalar inputs to the cost object at order rowId. inputList maps a
        /// column to its header, and inputData maps the same column to the cell value. A header
        /// without a dot names an input. A header with a dot is a companion unit or Economic Base
        /// Year column from the catalog builders, and only its part before the first dot is used.
        /// </summary>
        public void SetInputs(int rowId, SortedDictionary<int, string> inputList, SortedDictionary<int, object> inputData, SortedDictionary<string, List<string>> inputsInCatVersions)
        {
            List<string> sysInputs = null;
            try
            {
                CostObject curCO = myCOs[myCOsOrderMap[rowId]];

                // For the system folder, only inputs that the folder instance actually has are
                // written; for other cost objects sysInputs stays null and this test passes.
                if(curCO.Definition.InternalName == "System Folder")
                {
                     sysInputs = new List<string>();
                    foreach(Input ip in curCO.Inputs)
                    {
                        sysInputs.Add(ip.Name);
                    }
                }
                foreach(KeyValuePair<int, object> kvp in inputData)
                {
                    //First we need to grab the value we need to transform into  a double (maybe)
                    double val = 0.0;
                    // isNumeric decides whether the value is written as a double or as text.
                    bool isNumeric = Double.TryParse(kvp.Value.ToString(), out val);
                    if (!inputList[kvp.Key].Contains('.'))
                    {
                        //This test verifies that the System Folder Cost Object acutally has this input
                        if((sysInputs == null)||( sysInputs.Contains(inputList[kvp.Key])))
                        {
                            //Here the dataset needs to check if the Co contains the input
                            if (inputsInCatVersions[curCO.Definition.Name].Contains(inputList[kvp.Key]))
                            {

                                Input curIp = curCO.Inputs.ItemByName(inputList[kvp.Key]);
                                if (!curIp.Definition.IsTemporal)
                                {

                                    // A value whose text already matches is skipped, leaving
                                    // inheritance as it was.
                                    if (Convert.ToString(curIp.Value) == Convert.ToString(kvp.Value)) continue;

                                    if (curIp.IsInheritanceAvailable)
                                    {
                                        curIp.IsInherited = false;

                                    }
                                    try
                                    {
                                        if (isNumeric)
                                        {
                                            // Inputs defined with zero decimals are rounded with
                                            // Math.Round's default to-even rule: 3.6 becomes 4 and
                                            // 2.5 becomes 2.
                                            if (curIp.Definition.NumDecimals == 0)
                                            {
                                                val = System.Math.Round(val);
                                            }

                                            curIp.Value = (double)val;

                                        }
                                        else
                                        {
                                            curIp.Value = kvp.Value.ToString();

                                        }
                                    }
                                    //Check for an invalid value exception thrown from TP .... other exceptions are fatal see below
                                    catch (Exception ex)
                                    {
                                        if (!ex.Message.Contains("Invalid value"))
                                        {
                                            throw;
                                        }
                                    }
                                }

                            }
                        }
                    }
                    else if((sysInputs == null) || sysInputs.Contains(inputList[kvp.Key].Split('.')[0]))
                    {
                        //Grab up the useful part of the overloaded Unit or Econ Base Year
                        string[] iTypName = inputList[kvp.Key].Split('.');
                        if (inputsInCatVersions[curCO.Definition.Name].Contains(iTypName[0]))
                        {
                            Input curIp = curCO.Inputs.ItemByName(iTypName[0]);
                            if (!curIp.Definition.IsTemporal)
                            {
                                // For currency inputs, a numeric cell is an OA date for the
                                // economic base year. Otherwise, including text in a currency
                                // column, the cell is compared with the unit and written to it
                                // when different.
                                if (curIp.Definition.DataType == DataTypes.Currency & isNumeric)
                                {
                                    
                                    DateTime envImYear = DateTime.FromOADate((double)val);
                                    curIp.EconomicBaseYear = envImYear;
                                    
                                }
                                else if (Convert.ToString(curIp.Unit) != kvp.Value.ToString())
                                {
                                    if (curIp.IsInheritanceAvailable)
                                    {
                                        curIp.IsInherited = false;
                                    }
                                    curIp.Unit = kvp.Value.ToString();
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception excp)
            {
                excp.ToString();
                throw;
            }
        }
        

        /// <summary>
        /// Writes activity start and end dates from a one-based grid. Row i maps to order i-2 in
        /// myCOsOrderMap. actList maps a column to a header of three dot-separated parts:
        /// definition name, activity name, and Start Date or End Date in any letter case. Only
        /// numeric cells are used, read as OA dates. Columns for another definition are skipped,
        /// and a header without exactly three parts throws.
        /// </summary>
        public void SetSchedule(object[,] values, int rowCnt, int colCnt, SortedDictionary<int,string> actList)
        {
            for(int i = 1; i <= rowCnt; i++)
            {
                CostObject curCo = null;
                for(int j = 1; j <= colCnt; j++)
                {
                    if (values[i, j] != null)
                    {
                        double val = 0.0;
                        if (double.TryParse(values[i, j].ToString(), out val))
                        {
                            DateTime cval = DateTime.FromOADate(val);
                            if (curCo == null)
                            {
                                curCo = myCOs[myCOsOrderMap[i - 2]];
                            }
                            if(curCo == null)
                            {
                                throw new Exception("Row did not result in a valid Cost Object");
                            }
                            string[] pName = actList[j].Split('.');
                            if (pName.Length != 3)
                            {
                                throw new Exception(string.Format("Schedule column header for column: {0} invalid", j));
                            }
                            if(curCo.Definition.Name != pName[0])
                            {
                                continue;
                            }
                            Activity curAct = curCo.Activities.ItemByName(pName[1]);
                            if(pName[2].ToUpper() == "START DATE")
                            {
                                curAct.StartDate = cval;
                            }
                            else if (pName[2].ToUpper() == "END DATE")
                            {
                                curAct.EndDate = cval;
                            }
                            
                        }
                    }
                }
            }
        }


        /// <summary>
        /// Assigns each cost object the worksheet set named in the last column of its row. Row i
        /// maps to order i-2, and an empty cell leaves the current set.
        /// </summary>
        public void SetWorksheetSet(object[,] values, int rowCnt, int colCnt)
        {
            for (int i = 2; i <= rowCnt; i++) // Start from the Values being entered in the second row
            {
                if (values[i, colCnt] != null)
                {
                    string curWSName = values[i, colCnt].ToString();
                    CostObject curProCO = this.myCOs[myCOsOrderMap[i-2]];
                    WorksheetSet curWS = myProj.WorksheetSets.ItemByName(curWSName);
                    curProCO.WorksheetSet = curWS;
                }
            }
        }

        /// <summary>
        /// Exports the inputs of every calculator named calcName as rows appended to data, whose
        /// first row must already hold the header cells. Every application definition is scanned,
        /// and inputs offering that calculator are recorded per definition in coInputPairs. Input
        /// Name is appended to the header once, and each calculator input name gets one header
        /// column whose index is kept in calcHeaderMap. Example: with five headers, Input Name
        /// becomes index 5 and the first calculator input index 6.
        /// </summary>
        public void GetCalculatorInputData(string calcName,TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList)
        {
            //collect the cost objects and inputs that refer to our calculator name, then proceed down the heirarchy storing the Cost Object names, inputs in the same names as the data
            //originally stored, and then create columns for the inputs found that import this calculator type

            //Pass over the cost objects and inputs and collect the ones that have the rule we're interested in
            SortedDictionary<string, List<string>> coInputPairs = new SortedDictionary<string, List<string>>();
            SortedDictionary<string, int> calcHeaderMap = new SortedDictionary<string, int>();
            foreach (CostObjectDefinition coDef in this.myApp.CostObjectDefinitions)
            {
                foreach (InputDefinition ipDef in coDef.InputDefinitions)
                {
                    CalculatorDefinitions cddef = ipDef.CalculatorDefinitions;
                    for(int i = 0; i <cddef.Count; i++)
                    {
                        CalculatorDefinition curCalcDef = cddef[i];
                        if(curCalcDef.Name == calcName)
                        {
                            if(!coInputPairs.Keys.Contains(coDef.Name))
                            {
                                coInputPairs.Add(coDef.Name, new List<string>() { ipDef.Name });
                            }
                            else
                            {
                                coInputPairs[coDef.Name].Add(ipDef.Name);
                            }
                            //Here the calculator is being defined (the calculator definition).
                            if (!data[0].Contains("Input Name"))
                            {
                                data[0].Add("Input Name");
                            }
                            // curCol is the index the next appended header will take, which is
                            // what calcHeaderMap records.
                            int curCol = data[0].Count();
                            foreach(CalculatorInputDefinition calcInp in curCalcDef.CalculatorInputDefinitions)
                            {
                                if(!calcHeaderMap.Keys.Contains(calcInp.Name))
                                {
                                    data[0].Add(calcInp.Name);
                                    calcHeaderMap.Add(calcInp.Name, curCol);
                                    curCol += 1;
                                }

                            }
                        }
                    }
                }
            }

            GetCalculatorInputDataPerNode(calcName, coInputPairs, node, ref data, cList, calcHeaderMap);
        }
        /// <summary>
        /// Appends rows for node, then for each child, depth first. A node whose definition offers
        /// no such input gets one row of five identifying cells, padded with blanks to the header
        /// width. Otherwise it gets one row per input name, with the name in the sixth cell, and
        /// each calculator input value goes to the column calcHeaderMap gives. A calculator input
        /// missing from the header map stops the export.
        /// </summary>
        private void GetCalculatorInputDataPerNode(string calcName, SortedDictionary<string, List<string>> coInputPairs, TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList, SortedDictionary<string, int> calcHeaderMap)
        {
            if (!myCOs.Keys.Contains<Guid>(node.Id))
            {
                throw new Exception("CostObject Id not found in CostObject list");
            }
            if(!coInputPairs.Keys.Contains<string>(node.CODefName))
            {
                //Don't bother to do the unnecessary work for these Cost tObjects
                List<string> curRow = new List<string>();

                CostObject curCO = myCOs[node.Id];
                //Not required on output, but probably useful information to the user.  This information will not be read on import
                curRow.Add(node.Order.ToString());
                curRow.Add(node.Indent.ToString());
                curRow.Add(node.CODefName);
                curRow.Add(node.COCustName);
                curRow.Add(curCO.WorksheetSet.Name);
                // Padding starts at 5 because five cells are already present, so the row ends
                // exactly as wide as the header.
                int curRCnt = data[0].Count();
                for (int i = 5; i < curRCnt; i++)
                {
                    curRow.Add(string.Empty);
                }
                data.Add(curRow);

            }
            else
            {
               
                foreach (string coName in coInputPairs[node.CODefName])
                {
                    List<string> curRow = new List<string>();
                
                    CostObject curCO = myCOs[node.Id];
                    //Not required on output, but probably useful information to the user.  This information will not be read on import
                    curRow.Add(node.Order.ToString());
                    curRow.Add(node.Indent.ToString());
                    curRow.Add(node.CODefName);
                    curRow.Add(node.COCustName);
                    curRow.Add(curCO.WorksheetSet.Name);
                    curRow.Add(coName);
                    int curRCnt = curRow.Count();
                    for (int i = curRCnt; i < data[0].Count(); i++)
                    {
                        curRow.Add(string.Empty);
                    }
                            //Here we are going to obtain the calculator and store it in the column that we are trying to fill
                    

                    if((coInputPairs.Keys.Contains<string>(node.CODefName) && (cList.GetInputsForCatalog(node.CODefName).Contains(coName))))
                    {
                        Input curIp = curCO.Inputs.ItemByName(coName);
                        for(int j = 0; j < curIp.calculators.Count; j++)
                        {
                            Calculator curCalc = curIp.calculators[j];
                            if(curCalc.Name == calcName)
                            {
                                foreach(CalculatorInput calcInp in curCalc.CalculatorInputs)
                                {
                                        if (calcInp.Value != null)
                                        {
                                            if (!calcHeaderMap.Keys.Contains<string>(calcInp.Name))
                                            {
                                                throw new Exception("Calculator defintion for: " + curCalc.Name + " contained an input not found in an instance of the calculator");
                                            }
                                            curRow[calcHeaderMap[calcInp.Name]] = GetStr(calcInp.Value);
                                        }
                                }
                            }
                        }
                    }
                    data.Add(curRow);

                    
                }
                
            }
            foreach (TPCostObjectBase kid in node.GetChildren())
            {
                GetCalculatorInputDataPerNode(calcName, coInputPairs, kid, ref data, cList, calcHeaderMap);
            }
        }


        #region Calculators

        /// <summary>
        /// Imports calculator inputs from sheetData, keyed by calculator name and then by row
        /// number, with row 1 the header. Within a row, cell 0 is the cost object order, 2 the
        /// definition name, 5 the input name, and 6 onward the calculator input values. Cost
        /// objects are numbered from 1 in collection order to match cell 0. Errors containing
        /// FAILED TO SET VALUE are collected and logged once at the end; other errors propagate.
        /// </summary>
        public void UpdateCalcDataInProject(string projName, string projOwner, SortedDictionary<string, SortedDictionary<int, List<string>>> sheetData)
        {
            //Get the key set for Available calculators - and convert the keyset to a list to cehck for inclusion into the COs Order number
            List<string> availCalc = sheetData.Keys.ToList();

            //The Lists of int has a key that is the Order that fails to set for a given calculator named as its key
            SortedDictionary<string, List<int>> failCalcList = new SortedDictionary<string, List<int>>();

            //Keep track of the Cost Orders - which is consistantly ordered.
            int coOrder = 1;

            //Start looping through the cost objects that are a part of the project to match
            foreach (CostObject curCO in myProj.CostObjects)
            {
                //Match the Cost Object with the String - if the String Containg the COType is in the available list of sheets, we continue
                // The String contains the order that the cost objects are in the collection of cost objects
                foreach(string coNameKey in availCalc)
                {
                    // COContainsCalc only checks that the sheet has some row for this definition
                    // with an input name; the exact row for this order and input is found below.
                    if(COContainsCalc(coNameKey, curCO.Definition.Name, sheetData))
                    {
                        //we found a cost object that corresponds to a cost object with data
                        
                        //protect the incrementor that we need, by creating a copy of it
                        int curCOOrder = coOrder;
                        foreach(Input curIP in curCO.Inputs)
                        {
                            List<Calculator> altCalcState = new List<Calculator>();
                            //First we find if the Column that we're looking for is in the list of available calcs for the CO that we're on for the sake of performance
                            foreach(Calculator curCalc in curIP.calculators)
                            {
                                //we need to reset our tracking registers
                                bool upCalled = false;

                                if(curCalc.Name == coNameKey)
                                {
                                    //Next we get the data for the Input Name + Order match - item 1 should be the column titles and item 2 should be the data row - 
                                    //if the count of the returned list is greater than 2, we couldn't have found a complete name parse - throw an exception
                                    List<List<string>> curCalData = GetCalcDataForCOandInput(coNameKey, curCOOrder.ToString(), curCO.Definition.Name, curIP.Definition.Name, sheetData);
                                    // Fewer than two rows means no row matched this order,
                                    // definition and input, so this calculator is left alone.
                                    if (curCalData.Count() < 2) continue;
                                    if (curCalData.Count() > 2)
                                    {
                                        throw new Exception("Too many rows for Cost Object, Input, and a Calculator intersect found");
                                    }
                                    //Iterate through the names in the first row and by index set the value of the CalculatorInput for the Calculator in the projects CalculatorInputs
                                    List<string> colHeads = curCalData[0]; //Column Names
                                    List<string> dataVals = curCalData[1]; //Data Values for the given Calculator instance
                                    for (int i = 6; i < colHeads.Count(); i++)
                                    {
                                        //iterater through the input names to choose the input names that we know about
                                        foreach (CalculatorInput cinp in curCalc.CalculatorInputs)
                                        {
                                            
                                            if(cinp.Name == colHeads[i])
                                            {
                                                // Only values whose text differs from the current
                                                // value are written, so calculators with no changes
                                                // are not recalculated.
                                                if ((string)GetStr(cinp.Value) != dataVals[i])
                                                {

                                                    try
                                                    {
                                                        cinp.Value = dataVals[i];
                                                        upCalled = true;
                                                    }

                                                    //Check for an invalid value exception thrown from TP .... other exceptions are fatal
                                                    catch (Exception ex)
                                                    {
                                                        if (ex.Message.ToUpper().Contains("FAILED TO SET VALUE"))
                                                        {
                                                            if (!failCalcList.Keys.Contains<string>(coNameKey))
                                                            {
                                                                failCalcList.Add(coNameKey, new List<int>());
                                                            }
                                                            failCalcList[coNameKey].Add(curCOOrder);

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
                                if (upCalled)
                                {
                                    altCalcState.Add(curCalc);
                                }

                            }
                            // Changed calculators are calculated and mapped back only after all
                            // their inputs are set, so each is recalculated once per input rather
                            // than once per value.
                            foreach(Calculator calcToUp in altCalcState)
                            {
                                //Only the calculators whose inputs were changed are calculated and mapped back
                                try
                                {
                                    calcToUp.Calculate();
                                    calcToUp.MapOutputs();
                                }
                                catch (Exception ex)
                                {
                                    if (ex.Message.ToUpper().Contains("FAILED TO SET VALUE"))
                                    {
                                        if (!failCalcList.Keys.Contains<string>(coNameKey))
                                        {
                                            failCalcList.Add(coNameKey, new List<int>());
                                        }
                                        failCalcList[coNameKey].Add(curCOOrder);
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
                coOrder++;
            }
            foreach (KeyValuePair<string, List<int>> kvp in failCalcList)
            {
                // Each calculator is logged once, with the distinct order numbers of the cost
                // objects that failed.
                LogMsg("TPData2016SR2.UpdateCalcDataInProject - Failed to set value for calculator: " + kvp.Key + " on cost objects: " + string.Join(", ", kvp.Value.Distinct()));
            }
        }
        /// <summary>
        /// Lists, for every application definition and each of its input definitions, the names of
        /// non-HTML calculators. Every input definition gets an entry, empty when it offers none.
        /// </summary>
        public SortedDictionary<string, SortedDictionary<string, List<string>>> ListCalculators()
        {
            SortedDictionary<string, SortedDictionary<string, List<string>>> retV = new SortedDictionary<string, SortedDictionary<string, List<string>>>();
            foreach(CostObjectDefinition coDef in this.myApp.CostObjectDefinitions)
            {
                if(!retV.Keys.Contains<string>(coDef.Name))
                {
                    retV.Add(coDef.Name, new SortedDictionary<string, List<string>>());
                }
                SortedDictionary<string, List<string>> curInput = retV[coDef.Name];
                foreach(InputDefinition ipDef in coDef.InputDefinitions)
                {
                    if(!curInput.Keys.Contains<string>(ipDef.Name))
                    {
                        curInput.Add(ipDef.Name, new List<string>());
                    }
                    foreach(CalculatorDefinition calcDef in ipDef.CalculatorDefinitions)
                    {
                        if (!calcDef.IsHtml)
                        {
                            curInput[ipDef.Name].Add(calcDef.Name);
                        }
                    }
                }
            }
            return retV;
        }
        

        #endregion
        /// <summary>
        /// Returns the header row followed by the first row under calcType whose order, definition
        /// and input cells match, or an empty list when none does. The header is
        /// sheetData[calcType][1], so the rows must include key 1.
        /// </summary>
        private List<List<string>> GetCalcDataForCOandInput(string calcType, string Order, string coType, string InputName, SortedDictionary<string, SortedDictionary<int, List<string>>> sheetData)
        {
            int idxOrder = 0;
            int idxCOName = 2;
            int idxInpName = 5;
            //check each of the rows in the sheet data for the order, cost object type and input name
            //the header row is returned first, followed by the matching row
            List<List<string>> retV = new List<List<string>>();
            foreach(KeyValuePair<string, SortedDictionary<int, List<string>>> kvp in sheetData)
            {
                if(kvp.Key == calcType)
                {
                    foreach (KeyValuePair<int, List<string>> curData in kvp.Value)
                    {
                        if(curData.Value[idxOrder] == Order && curData.Value[idxCOName] == coType && curData.Value[idxInpName] == InputName)
                        {
                            if (retV.Count() == 0)
                            {
                                retV.Add(sheetData[kvp.Key][1]);
                            }
                            retV.Add(curData.Value);
                            break;
                        }
                    }
                }
                if(retV.Count() > 0)
                {
                    break;
                }
            }
            return retV;
        }

        /// <summary>
        /// True when any row under calcType has the definition name in cell 2 and a non-empty cell
        /// 5.
        /// </summary>
        private bool COContainsCalc(string calcType, string coType, SortedDictionary<string, SortedDictionary<int, List<string>>> sheetData)
        {

            //The Key is the calculator name, 
            int idxCOTyp = 2;
            int idxFlag = 5;
            foreach(KeyValuePair<string, SortedDictionary<int, List<string>>> kvp in sheetData)
            {
                if(kvp.Key == calcType)
                {
                    foreach(KeyValuePair<int, List<string>> lstData in kvp.Value)
                    {
                        if(lstData.Value[idxCOTyp] == coType && !string.IsNullOrEmpty(lstData.Value[idxFlag]))
                        {
                            return true;
                        }
                    }
                }
            }
            return false;
        }


        public void CreateAttribute(string fileName, string attrName, string attrType, string attrUnit, string attrValue)
        {
            // Replaces myApp with a new instance; the helper opens the file, adds the attribute,
            // saves, and closes both the project and the application.
            myApp = (IApplication)Activator.CreateInstance(Type.GetTypeFromCLSID(new Guid("975FB53E-09B1-46AF-9102-2665275F1BAC")));
            CreateAttributeInApp(fileName, attrName);
        }

        /// <summary>
        /// CreateAttribute in the application that myApp holds.
        /// </summary>
        private void CreateAttributeInApp(string fileName, string attrName)
        {
            // The first cost object gets the attribute created through Attributes.New with type
            // Text, and the others have it added by name. On each cost object, the existence test
            // looks for an attribute named CLIN.
            myProj = myApp.OpenProject(fileName, Type.Missing, Type.Missing);

            //The attribute is created on the first cost Object in the collection - which is the system cost object - and added to the others
            for (int i = 0; i < myProj.CostObjects.Count; i++ )
            {
                if (i == 0)
                {
                    bool attrExists = false;
                    foreach (TruePlanningApi_16_2.Attribute atr in myProj.CostObjects[i].Attributes)
                    {
                        if (atr.Name == "CLIN")
                        {
                            attrExists = true;
                        }
                    }
                    if (!attrExists)
                    {
                        myProj.CostObjects[i].Attributes.New(attrName, "Text", "");
                    }
                }
                else
                {
                    bool attrExists = false;
                    foreach (TruePlanningApi_16_2.Attribute atr in myProj.CostObjects[i].Attributes)
                    {
                        if (atr.Name == "CLIN")
                        {
                            attrExists = true;
                        }
                    }
                    if (!attrExists)
                    {
                        myProj.CostObjects[i].Attributes.Add(attrName);
                    }

                }
            }
            myProj.Save();
            myProj.Close();
            myApp.CloseApplication();
        }

        /// <summary>
        /// Linear scan by display name: returns the last match, or null when no definition has that
        /// name.
        /// </summary>
        private CostObjectDefinition GetCODef(string defName)
        {
            CostObjectDefinition retObj = null;
            foreach (CostObjectDefinition temCobj in myApp.CostObjectDefinitions)
            {
                if (temCobj.Name == defName)
                {
                    retObj = temCobj;
                }
            }
            return retObj;
        }
        /// <summary>
        /// Returns the first project escalation with exactly this name, or null when none matches;
        /// requires an open project.
        /// </summary>
        private TruePlanningApi_16_2.Escalation GetEscalationByName(string name)
        {
            if (myProj == null)
            {
                throw new Exception("GetEsclationByName called when project not open");
            }
            TruePlanningApi_16_2.Escalation esc = null;
            foreach (TruePlanningApi_16_2.Escalation tpesc in myProj.Escalations)
            {
                if (tpesc.Name == name)
                {
                    esc = tpesc;
                    break;
                }
            }
            return esc;
        }
        /// <summary>
        /// Returns the first application country with exactly this name, or null.
        /// </summary>
        private TruePlanningApi_16_2.Country GetCountryByName(string name)
        {
            TruePlanningApi_16_2.Country retC = null;
            foreach (TruePlanningApi_16_2.Country tpc in myApp.Countries)
            {
                if (tpc.Name == name)
                {
                    retC = tpc;
                    break;
                }
            }
            return retC;
        }
        /// <summary>
        /// Null cells become an empty string, so callers can test them with IsNullOrEmpty.
        /// </summary>
        private string GetValOrEmptyString(object[,] values, int row, int col)
        {
            string retStr = string.Empty;
            if (values[row, col] != null)
            {
                retStr = values[row, col].ToString();
            }
            return retStr;
        }
        /// <summary>
        /// Maps the three known activity types; any other value becomes UNDEFINED.
        /// </summary>
        private TPActivity.TPActivityType SetActivityType(TruePlanningApi_16_2.ActivityDefinition type)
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
        /// <summary>
        /// Maps labor, material and other-cost types; any other value becomes UNDEFINED.
        /// </summary>
        private TPResource.TPResourceType SetResourceType(TruePlanningApi_16_2.ResourceTypes type)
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
        /// A fiscal month below 7 labels the fiscal year by the calendar year it starts in; 7 or
        /// later labels it by the year it ends in. With fiscal month 10, November of Y gives Y+1
        /// and March of Y gives Y. With fiscal month 4, May of Y gives Y and February of Y gives
        /// Y-1.
        /// </summary>
        private int GetFiscalYear(DateTime dt, int fiscalMonth)
        {
            int month = dt.Month;
            int year = dt.Year;
            int startMonth = 7;
            int fiscalYear = 0;
            if ((month >= fiscalMonth) && (fiscalMonth < startMonth))
            {
                fiscalYear = year;
            }
            else if ((month >= fiscalMonth) && (fiscalMonth >= startMonth))
            {
                fiscalYear = year + 1;
            }
            else if ((month < fiscalMonth) && (fiscalMonth < startMonth))
            {
                fiscalYear = year - 1;
            }
            else if ((month < fiscalMonth) && (fiscalMonth >= startMonth))
            {
                fiscalYear = year;
            }
            return fiscalYear;
        }
        /// <summary>
        /// Encodes unit cost units as 1 for per hour and 2 for per year; any other unit becomes an
        /// empty string.
        /// </summary>
        private string UnitCostUnitString(UnitCostUnits unit)
        {
            string retStr = string.Empty;
            switch (unit)
            {
                case UnitCostUnits.CurrencyPerHour:
                    retStr = "1";
                    break;
                case UnitCostUnits.CurrencyPerYear:
                    retStr = "2";
                    break;
                default:
                    break;
            }
            return retStr;
        }
        /// <summary>
        /// These overloads are targets of dynamic dispatch from COM values. DBNull becomes an empty
        /// string, DateTime its short date text, and numbers their default text.
        /// </summary>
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
        private string GetStr(DBNull val)
        {
            return string.Empty;
        }
        /// <summary>
        /// Each tuple row holds a row index, a column index and a value. Values that are null or
        /// have empty text are dropped, and the rest are placed at their zero-based cell. The grid
        /// is sized by the counts given, so every index must fall within them.
        /// </summary>
        private object[,] ConvertTuplesToGrid(object[,] v, int rowCnt, int colCnt)
        {
            object[,] retGrid = new object[rowCnt, colCnt];
            int tupCnt = v.GetLength(0);
            for (int i = 0; i < tupCnt; i++)
            {
                if (v[i, 2] != null)
                {
                    if (!String.IsNullOrEmpty(v[i, 2].ToString()))
                    {
                        int rowNum = Convert.ToInt32(v[i, 0]);
                        int colNum = Convert.ToInt32(v[i, 1]);
                        retGrid[rowNum, colNum] = v[i, 2];
                    }
                }
            }
            return retGrid;
        }

        //Need to account for the headers in the presentation ordering of the tuple date given now, so we add 1 to the row values coming in
        private object[,] ConvertTuplesToGrid(object[,] v, int rowCnt, object[,] headers)
        {
            // Row 0 receives the first column of each header entry, and tuple rows move down by
            // one: a tuple (0, 2, x) lands at [1, 2]. rowCnt grows by one to make room for that
            // header row.
            int colCnt = headers.GetLength(0);
            rowCnt += 1;
            object[,] retGrid = new object[rowCnt, colCnt];
            
            for (int i = 0; i < colCnt; i++)
            {
                retGrid[0, i] = headers[i, 0];
            }

            int tupCnt = v.GetLength(0);
            for (int i = 0; i < tupCnt; i++)
            {
                if (v[i, 2] != null)
                {
                    if (!String.IsNullOrEmpty(v[i, 2].ToString()))
                    {
                        int rowNum = Convert.ToInt32(v[i, 0]) +1;
                        int colNum = Convert.ToInt32(v[i, 1]);
                        retGrid[rowNum, colNum] = v[i, 2];
                    }
                }
            }
            return retGrid;
        }
        private void RunSensitivityOld(TruePlanningApi_16_2.Project p, TruePlanningApi_16_2.Input ip, TruePlanningApi_16_2.CostObject curCO, TruePlanningApi_16_2.Activity curTPAct, 
            ref TPBOEAct inAct, GenStatus inGS, string inStatusMsg)
        {
            //Must get the numeric value of the input from its value
            double curVal = 0.0;
            if (double.TryParse((string)Convert.ToString(ip.Value), out curVal))
            {
                double minRuleValue = ip.Value * 0.5;
                if (minRuleValue < ip.Definition.MinValue)
                {
                    minRuleValue = ip.Definition.MinValue;
                }
                double maxRuleValue = ip.Value * 1.5;
                if (maxRuleValue > ip.Definition.MaxValue)
                {
                    maxRuleValue = ip.Definition.MaxValue;
                }

                int dataPoints = 10;
                double rangeVal = (maxRuleValue - minRuleValue) / dataPoints;

                ChartData curCD = new ChartData();
                inAct.ChartInfoList.Add(curCD);

                curCD.DataPoints = new object[dataPoints, 2];
                
                if (curCO == null)
                {
                    curCD.YAxisName = "Estimated Cost\n(" + inAct.COName + ")";
                }
                else
                {
                    curCD.YAxisName = "Estimated Cost\n(" + curCO.Name + ")";

                }
                curCD.InputName = ip.Definition.Name;
                curCD.XAxisName = ip.Definition.Name + "\n(" + inAct.COName + ")";
                curCD.ChartName = inAct.COOrder + "-" + inAct.COName + "-" + inAct.Name;
                curCD.fileName = inAct.COOrder + "_" + inAct.COName + "_" + inAct.Name + "_" + ip.Name + ".jpg";

                for (int i = 0; i < dataPoints; i++)
                {
                    string perfStatus = string.Format("{0} - RS: {1} {2}/{3}", inStatusMsg, curCD.ChartName, i, dataPoints);
                    inGS.SendStatus(perfStatus);
                    double curRunVal = minRuleValue + (i * rangeVal);
                    ip.Value = curRunVal;
                    p.Calculate();
                    double tpval = 0.0;
                    if (curCO == null)
                    {
                        tpval = Convert.ToDouble(curTPAct.EstimatedCost);
                    }
                    else
                    {
                        tpval = Convert.ToDouble(curCO.EstimatedCost);
                    }
                    curCD.DataPoints[i, 1] = tpval;
                    curCD.DataPoints[i, 0] = curRunVal;
                    
                }
                ip.Value = curVal;
            }
        }
        /// <summary>
        /// Varies ip over ten evenly spaced values, recalculates the whole project for each, and
        /// records the resulting cost as one chart per activity. The range runs from half to one
        /// and a half times the current value, clamped to the definition's minimum and maximum. The
        /// step is a tenth of that span, so the top end is never sampled. Example: current 1.2 with
        /// maximum 1.6 gives 0.6 to 1.6, step 0.1, points 0.6 to 1.5.
        /// </summary>
        private void RunSensitivity(TruePlanningApi_16_2.Project p, TruePlanningApi_16_2.Input ip, TruePlanningApi_16_2.CostObject parentCO, List<TruePlanningApi_16_2.Activity> curTPActList,
            ref List<TPBOEAct> inActList, GenStatus inGS, string inStatusMsg)
        {
            //Must get the numeric value of the input from its value
            string ipName = ip.Name;
            double curVal = 0.0;
            if (double.TryParse((string)Convert.ToString(ip.Value), out curVal))
            {
                double minRuleValue = curVal * 0.5;
                if (minRuleValue < ip.Definition.MinValue)
                {
                    minRuleValue = ip.Definition.MinValue;
                }
                double maxRuleValue = curVal * 1.5;
                if (maxRuleValue > ip.Definition.MaxValue)
                {
                    maxRuleValue = ip.Definition.MaxValue;
                }

                int dataPoints = 10;
                double rangeVal = (maxRuleValue - minRuleValue) / dataPoints;

                int actCnt = inActList.Count();

                // A chart is added to each activity before the runs; the loop below fills it
                // through ChartInfoList.Last, so nothing else may add charts to these lists in the
                // meantime.
                for (int actIdx = 0; actIdx < actCnt; actIdx++)
                {
                    TPBOEAct curAct = inActList[actIdx];
                    ChartData curCD = new ChartData();
                    curAct.ChartInfoList.Add(curCD);

                    curCD.DataPoints = new object[dataPoints, 2];

                    if (parentCO == null)
                    {
                        curCD.YAxisName = "Estimated Cost\n(" + curAct.COName + ")";
                    }
                    else
                    {
                        curCD.YAxisName = "Estimated Cost\n(" + parentCO.Name + ")";

                    }
                    curCD.InputName = ip.Definition.Name;
                    curCD.XAxisName = ip.Definition.Name + "\n(" + curAct.COName + ")";
                    curCD.ChartName = curAct.COOrder + "-" + curAct.COName + "-" + curAct.Name;
                    curCD.fileName = curAct.COOrder + "_" + curAct.COName + "_" + curAct.Name + "_" + ip.Name + ".jpg";
                    
                }

                //Handling Inherited Inputs - the inheritance is switched off for the run and restored afterwards
                bool isInherited = false;
                if ((ip.IsInheritanceAvailable) && (ip.IsInherited))
                {
                    ip.IsInherited = false;
                    isInherited = true;
                }

                for (int i = 0; i < dataPoints; i++)
                {
                    string perfStatus = string.Format("{0} - RS: {1} {2}/{3}", inStatusMsg, ipName, i, dataPoints);
                    inGS.SendStatus(perfStatus);
                    double curRunVal = minRuleValue + (i * rangeVal);
                    ip.Value = curRunVal;
                    p.Calculate();
                    for (int ir = 0; ir < actCnt; ir++)
                    {
                        double tpval = 0.0;
                        // With a parent assembly every chart plots that assembly's cost; otherwise
                        // each chart plots its own activity's cost, paired by index with
                        // curTPActList.
                        if (parentCO == null)
                        {
                            tpval = Convert.ToDouble(curTPActList[ir].EstimatedCost);
                        }
                        else
                        {
                            tpval = Convert.ToDouble(parentCO.EstimatedCost);
                        }
                        inActList[ir].ChartInfoList.Last<ChartData>().DataPoints[i, 1] = tpval;
                        inActList[ir].ChartInfoList.Last<ChartData>().DataPoints[i, 0] = curRunVal;
                    }
                }
                // The original value and inheritance state are restored after the tenth run; the
                // project is not recalculated here.
                ip.Value = curVal;
                if (isInherited)
                {
                    ip.IsInherited = true;
                }
            }
        }
        
        /// <summary>
        /// Walks the recorded levels from deepest to shallowest, visiting only those shallower than
        /// curLevel, and stops at the first cost object whose internal type is Assembly. When none
        /// is an Assembly, the shallowest visited object is returned. It returns null only when no
        /// shallower level is recorded.
        /// </summary>
        private TruePlanningApi_16_2.CostObject GetParentAssembly(SortedList<int, int> pList, TruePlanningApi_16_2.Project inP, int curLevel)
        {
            List<int> parentList = pList.Keys.ToList();
            TruePlanningApi_16_2.CostObject retVal = null;
            for (int i = parentList.Count() - 1; i >= 0; i--)
            {

                if (parentList[i] < curLevel)
                {
                    retVal = inP.CostObjects[pList[parentList[i]]];
                    if (retVal.Definition.InternalName == "Assembly")
                    {
                        break;
                    }
                }
            }

            return retVal;
        }
        /// <summary>
        /// Appends one line to file, creating the file if needed.
        /// </summary>
        private void LogMsg (string msg, string file)
        {
            using (StreamWriter sw = new StreamWriter(file, true))
            {
                sw.WriteLine(msg);
                sw.Flush();
                sw.Close();
            }
        }

        #region Variable Change Unit
        private void SetIpValue(TruePlanningApi_16_2.Input ip, double value)
        {
        }
        #endregion

        /// <summary>
        /// Flattens worksheet resources into TPWorksheetSetResource objects. Unit cost,
        /// availability, overhead and overtime are filled only for labor resources and keep their
        /// defaults otherwise.
        /// </summary>
        public List<TPWorksheetSetResource> GetWorksheetSetResources()
        {
            if (myProj == null)
            {
                throw new Exception("Project not open, can't get Cost Objects");
            }
            List<TPWorksheetSetResource> resList = new List<TPWorksheetSetResource>();
            //iterate across worksheetSets
            foreach (WorksheetSet wSE in myProj.WorksheetSets)
            {
                foreach (WorksheetCostObject wCE in wSE.WorksheetCostObjects)
                {
                    foreach (WorksheetActivity wAC in wCE.WorksheetActivities)
                    {
                        foreach (WorksheetResource wRE in wAC.WorksheetResources)
                        {
                            TPWorksheetSetResource tpRes = new TPWorksheetSetResource();
                            tpRes.ActivityName = wAC.Name;
                            tpRes.CostObjectName = wCE.Name;
                            tpRes.CostOfMoney = wRE.CostOfMoney;
                            tpRes.Distribution = wRE.Distribution;
                            tpRes.EscalationSet = wRE.Escalation.Name;
                            tpRes.FeeProfit = wRE.FeeOrProfit;
                            tpRes.GandA = wRE.GeneralAndAdministrative;
                            tpRes.Multiplier = wRE.Multiplier;
                            tpRes.ResourceName = wRE.Name;
                            tpRes.WorksheetSetName = wSE.Name;
                            //labor only values
                            if (wRE.ResourceType == ResourceTypes.Labor)
                            {
                                tpRes.UnitCost = wRE.UnitCost;
                                tpRes.Availability = wRE.Availability;
                                tpRes.Overhead = wRE.Overhead;
                                tpRes.Overtime = wRE.Overtime;
                            }
                            resList.Add(tpRes);
                        }
                    }
                }
            }
            return resList;
            
            
        }

        #region Schedule Handling


        /// <summary>
        /// Attaches activity lists, with resources and period totals, to inBase and then
        /// recursively to every descendant. Each node must be in myCOs. The fiscalYear argument is
        /// passed on as the fiscal month used for fiscal-year totals.
        /// </summary>
        public void FillActivityList(TPCostObjectBase inBase, int fiscalYear)
        {
            if (myProj == null)
            {
                throw new Exception("FillActivityList called without a project open");
            }
            if (!myCOs.Keys.Contains<Guid>(inBase.Id))
            {
                throw new Exception("FillActivityList called with a TPCostObjectBase that isn't in the list of CO's from TP");
            }
            inBase.AddActivityList(this.GetActivityList(inBase.Id, fiscalYear));
            TPCostObjectNode curChild = inBase as TPCostObjectNode;
            if (curChild != null)
            {
                foreach (TPCostObjectBase ch in curChild.GetChildren())
                {
                    this.FillActivityList(ch, fiscalYear);
                }
            }
        }

        /// <summary>
        /// Reads the cost object by id from the project and numbers its activities, and each
        /// activity's resources, from 1. The activity's calculated start date is used as the first
        /// month of every resource's period vectors.
        /// </summary>
        private List<TPActivity> GetActivityList(Guid coId, int fiscalYear)
        {
            CostObject curCO = myProj.CostObjects.ItemById(coId.ToString());
            List<TPActivity> tpActLst = new List<TPActivity>();
            int actOrder = 1;
            foreach (TruePlanningApi_16_2.Activity curAct in curCO.Activities)
            {
                TPActivity curTPAct = new TPActivity();
                curTPAct.Name = curAct.Name;
                curTPAct.DefinitionName = curAct.Definition.Name;
                curTPAct.InternalName = curAct.Definition.InternalName;
                curTPAct.COId = new Guid(curCO.Id);
                curTPAct.ActId = new Guid(curAct.Id);
                curTPAct.StartDate = curAct.CalculatedStartDate;
                curTPAct.EndDate = curAct.CalculatedEndDate;
                curTPAct.Type = SetActivityType(curAct.Definition);
                curTPAct.Order = actOrder;
                actOrder++;
                int resOrder = 1;
                foreach(TruePlanningApi_16_2.Resource curRes in curAct.Resources)
                {
                    TPResource curTPRes = new TPResource();
                    curTPRes.Name = curRes.Name;
                    curTPRes.DefinitionName = curRes.Definition.Name;
                    curTPRes.InternalName = curRes.Definition.InternalName;
                    curTPRes.COId = curTPAct.COId;
                    curTPRes.ActId = curTPAct.ActId;
                    curTPRes.ResId = new Guid(curRes.Id);
                    curTPRes.EstimatedCost = Convert.ToDouble(curRes.EstimatedCost);
                    if(curRes.Definition.ResourceType == ResourceTypes.Labor)
                    {
                        curTPRes.LaborRequirement = curRes.LaborRequirement;
                    }
                    else
                    {
                        curTPRes.LaborRequirement = 0.0;
                    }
                    curTPRes.Type = SetResourceType(curRes.Definition.ResourceType);
                    List<SortedDictionary<int, double>> resPeriods = this.FillTPResourcePeriods(curTPRes, curTPAct.StartDate, fiscalYear);
                    curTPRes.FillResourcePeriods(resPeriods);
                    curTPRes.Order = resOrder;
                    resOrder++;
                    curTPAct.myRes.Add(curTPRes);
                }
                tpActLst.Add(curTPAct);
            }
            return tpActLst;
        }

        /// <summary>
        /// Looks the resource up by its three ids in the open project and maps its type the same
        /// way as the private overload.
        /// </summary>
        public TPResource.TPResourceType SetResourceType(TPResource tpRes)
        {
            TruePlanningApi_16_2.Resource curRes = myProj.CostObjects.ItemById(tpRes.COId.ToString()).Activities.ItemById(tpRes.ActId.ToString()).Resources.ItemById(tpRes.ResId.ToString());
            TPResource.TPResourceType retType = TPResource.TPResourceType.UNDEFINED;
            switch (curRes.Definition.ResourceType)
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

        public int GetFiscalYear()
        {
            if (myProj == null)
            {
                throw new Exception("GetFiscalYear called when Project not open");
            }
            return myProj.FiscalYear;
        }
        #endregion


        public event EventHandler<TPData_LogMsgEvenArgs> LogMsgEvent;

        /// <summary>
        /// Raises LogMsgEvent only when a handler is attached; with no handler the message is
        /// dropped.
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
