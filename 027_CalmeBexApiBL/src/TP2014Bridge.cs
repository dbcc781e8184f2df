/*
 * Builds and reads estimating projects through the TpAPI COM automation interface.
 * CreateTPProjectForCap logs in on the first connection and creates a project. It groups worksheet
 * set names from inputData and maps input and activity display names to the session's internal
 * names. It then builds a Folder, one Assembly per capability and one Software Component per
 * language, and sets their inputs through SetTPInput and SetTPInputFromSelectionList before
 * writing activity multipliers, saving, closing and logging out. GetWorksheetData imports a file,
 * calculates it and reads the worksheet grid. Neither method keeps state between calls: each
 * creates its own application object and session.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using TpAPI = TruePlanningApi_14_2;

namespace CalmeBexApiBL
{
    /// <summary>
    /// Holds no fields, so every public call starts from a fresh COM application and session.
    /// </summary>
    public class TP2014Bridge : ITruePlanningBridge
    {
        /// <summary>
        /// inputData is keyed by cost object definition name, then by attribute, input or activity
        /// name. It must contain "Assembly" and "Software Component" entries, because those are
        /// indexed directly further down. Each capability in caps becomes an Assembly under one
        /// Folder, and the method returns null after the project is saved.
        /// </summary>
        public SortedDictionary<string, List<CalibrationAttemptData>>
            CreateTPProjectForCap(string fileSavePath,
                               string projName, 
                               ref SortedDictionary<string, Capability> caps, 
                               SortedDictionary<string, SortedDictionary<string,object>> inputData,
                               ISrrCailbrationEngine calibrationEngine,
                               List<SrrTPActivity> devActs)
        {
            // Create a session and a project create options object.
            var tpApp = (TpAPI.Application)Activator.CreateInstance(
                Marshal.GetTypeFromCLSID(new Guid(@"2B763B2C-9F4C-4A65-8F47-338CB685D759")));
            // Uses the first entry in Connections, so the session is bound to whichever connection
            // the application lists first.
            var ses = tpApp.Login(tpApp.Connections[0]);

            // Country and escalation table are looked up by fixed names, and the worksheet sets
            // created below reuse this escalation by name.
            var globalEscalation = ses.GlobalEscalations.ItemByName("United States Escalation Table (2013)");
            var country = ses.Countries.ItemByName("United States");
            var project = ses.Projects.New(projName, country, globalEscalation);

            // Build a list of Worksheet Set Names and
            // association with the cost object names
            var wsSetNameToCoList = new SortedDictionary<string, List<string>>();
            string wsSetAttName = "WorksheetSet Name";
            // Only these two definitions are added to a set's list, but the set key is added
            // first. For example, a Folder entry with WorksheetSet Name "X" still creates set "X"
            // with an empty list.
            List<string> coWithWsSetNames = new List<string> { "Assembly", "Software Component" };
            foreach(var co in inputData)
            {
                if (!co.Value.ContainsKey(wsSetAttName))
                {
                    // The cost object does not have the set name attribute
                    // so, we will not enter that cost object's data into the
                    // worksheet.
                    continue;
                }
                // co.Value is typed object, so this binds to GetStr(object) at compile time, and a
                // null value throws NullReferenceException.
                var wsSetNameVal = GetStr(co.Value[wsSetAttName]);
                if (!wsSetNameToCoList.ContainsKey(wsSetNameVal))
                {
                    wsSetNameToCoList.Add(wsSetNameVal, new List<string>());
                }
                if (!wsSetNameToCoList[wsSetNameVal].Contains(co.Key) && coWithWsSetNames.Contains(co.Key))
                {
                    wsSetNameToCoList[wsSetNameVal].Add(co.Key);
                }
            }

            // Create the worksheet sets.
            foreach(var wsSet in wsSetNameToCoList)
            {
                project.WorksheetSets.New(wsSet.Key, project.Country, project.Escalations.ItemByName(globalEscalation.Name));
            }

            // Create a list of the input internal names in the TruePlanning database.
            var coInputs = new SortedDictionary<string, SortedDictionary<string, string>>();
            var coActvts = new SortedDictionary<string, List<string>>();
            // Walks every definition in the session and keeps only those whose Name is a key in
            // inputData. coInputs maps an input's display name to its internal name, and coActvts
            // lists the activity names that inputData also supplies.
            foreach (TpAPI.CostObjectDefinition cod in ses.CostObjectDefinitions)
            {
                if (!inputData.ContainsKey(cod.Name)) continue;

                if (!coInputs.ContainsKey(cod.Name))
                    coInputs.Add(cod.Name, new SortedDictionary<string, string>());

                foreach (TpAPI.InputDefinition inputDef in cod.InputDefinitions)
                {
                    if (inputData[cod.Name].ContainsKey(inputDef.Name))
                    {
                        if (!coInputs[cod.Name].ContainsKey(inputDef.Name))
                        {
                            coInputs[cod.Name].Add(inputDef.Name, inputDef.InternalName);
                        }
                    }
                }
                if (!coActvts.ContainsKey(cod.Name))
                    coActvts.Add(cod.Name, new List<string>());

                TpAPI.ActivityDefinitions acts = cod.ActivityDefinitions;


                foreach (TpAPI.ActivityDefinition act in acts)
                {
                    // Inputs and activities are matched against the same dictionary, so a key
                    // naming both lands in coInputs and coActvts.
                    if (inputData[cod.Name].ContainsKey(act.Name))
                        coActvts[cod.Name].Add(act.Name);
                }
            }

            TpAPI.CostObjectDefinition codef = ses.CostObjectDefinitions.ItemByInternalName("Folder");
            // The Folder goes directly under the project's first cost object and is named from the
            // first capability in key order. An empty caps throws InvalidOperationException from
            // First().
            TpAPI.CostObject rtCost = project.CostObjects[0].New(codef, caps.First().Value.GetValueByAttribute("Release Number (Text)"), TpAPI.InsertAs.Child);

            int coi = 1;

            // First create cost objects with inputs driving other cost objects.
            foreach (var kvp in caps) { 

                // For the Product Architecture Drivers, put the inputs into the cost object
                codef = ses.CostObjectDefinitions.ItemByInternalName("Assembly");
                // One Assembly per capability, named by Capability.Name.
                TpAPI.CostObject paCo = rtCost.New(codef, kvp.Value.Name, TpAPI.InsertAs.Child);
                string coDefName = codef.Name;

                // Inheritance is switched off before the set is assigned, so every Assembly takes
                // the set named in inputData rather than its parent's.
                if (inputData[coDefName].ContainsKey(wsSetAttName))
                {
                    paCo.IsWorksheetSetInherited = false;
                    paCo.WorksheetSet = project.WorksheetSets.ItemByName(GetStr(inputData[coDefName][wsSetAttName]));
                }


                foreach (var inp in coInputs[coDefName])
                {

                    string internalName = inp.Value;
                    string val = GetStr(inputData[coDefName][inp.Key]);

                    double dblVal = 0;
                    // Only numeric values reach the Assembly. Non-numeric Assembly inputs are
                    // skipped, unlike the Software Component loop, which tries them as selections.
                    if (double.TryParse(val, out dblVal))
                        SetTPInput(ref paCo, coDefName, internalName, ses, dblVal);
                }

                // Now add the code cost objects
                codef = ses.CostObjectDefinitions.ItemByName("Software Component");
                coDefName = codef.Name;

                foreach (ProgLang prog in kvp.Value.langs)
                {
                    // One Software Component per language, named capability plus language, e.g.
                    // "Nav Java".
                    TpAPI.CostObject sc_co = paCo.New(codef, kvp.Value.Name + " " + prog.LanguageName, TpAPI.InsertAs.Child);

                    if (inputData[coDefName].ContainsKey(wsSetAttName))
                    {
                        sc_co.IsWorksheetSetInherited = false;
                        sc_co.WorksheetSet = project.WorksheetSets.ItemByName(GetStr(inputData[coDefName][wsSetAttName]));
                    }

                    SetTPInput(ref sc_co, coDefName, "New_Code_Size", ses, prog.NewCode);
                    // Adapted size is modified plus deleted, e.g. 200 + 50 = 250, while deleted
                    // code is also written on its own below.
                    SetTPInput(ref sc_co, coDefName, "Adapted_Code_Size", ses, prog.ModifiedCode + prog.DeletedCode);
                    // Math.Round(x, 0) rounds half to even: 1234.6 gives 1235 but 1234.5 gives
                    // 1234.
                    SetTPInput(ref sc_co, coDefName, "Reused_Code_Size", ses, Math.Round(prog.UnmodifiedCode, 0));
                    SetTPInput(ref sc_co, coDefName, "Deleted_Code_Size", ses, prog.DeletedCode);
                    // The language is set only if a selection name equals LanguageName exactly.
                    // Otherwise the input keeps its value, though inheritance has already been
                    // switched off.
                    SetTPInputFromSelectionList(ref sc_co, "Software Component", "Language", ses, prog.LanguageName);

                    // Need to handle Multiple-Select and Integer list inputs here.
                    foreach (var inp in coInputs[coDefName])
                    {
                        string internalName = inp.Value;
                        string val = GetStr(inputData[coDefName][inp.Key]);
                    
                        double dblVal = 0;
                        if (double.TryParse(val, out dblVal))
                        {
                            SetTPInput(ref sc_co, coDefName, internalName, ses, dblVal);
                        }
                        else if (val.Contains(';')) // multiple select, so take multiple select and the numeric value for the current prog src lang
                        {
                            // Example: val "10%;20%(c, java)". The char-for-char replace keeps the
                            // length at 16, and Remove(15) drops ")", giving "10%;20%;c, java".
                            // The split gives ["10%", "20%", "c, java"], the trailing "%" is
                            // stripped to "10" and "20", and the list becomes ["c", "java"]. Java
                            // therefore gets 20 and other languages get 10.
                            string msels = val.Replace('(', ';');
                            if (val.Contains('(')) msels = msels.Remove(val.Length - 1);
                            var vals = msels.Split(';');
                            msels = vals[0].Trim();
                            var multselVal = vals[1].Trim();
                            if (msels.Contains('%')) msels = msels.Remove(msels.Length - 1);
                            if (multselVal.Contains('%')) multselVal = multselVal.Remove(multselVal.Length - 1);
                            // Without a language list the general value applies to every
                            // language.
                            var multSels = vals.Length > 2 ? vals[2].Trim() : string.Empty;
                            List<string> msls = multSels.Split(',').ToList();
                            for (int i = 0; i < msls.Count; i++) msls[i] = msls[i].Trim().ToLower();
                            dblVal = 0;

                            // Both sides are lowercased, so "Java" matches "java".
                            if (msls.Contains(prog.LanguageName.ToLower()))
                            {
                                if (double.TryParse(multselVal, out dblVal))
                                    SetTPInput(ref sc_co, coDefName, internalName, ses, dblVal);
                            }
                            else
                            {
                                if (double.TryParse(msels, out dblVal))
                                    SetTPInput(ref sc_co, coDefName, internalName, ses, dblVal);
                            }
                        }
                        else
                        {
                            // Any other text is tried as a selection name on the input.
                            SetTPInputFromSelectionList(ref sc_co, coDefName, internalName, ses, val);
                        }
                    }
                }

                ++coi;
            }

            // Now we set the activity multipliers for the cost objects.
            foreach (var wsSetName in wsSetNameToCoList)
            {
                // Runs only after every cost object exists, because the worksheet rows being
                // changed belong to sets created at the start.
                var curWsSetName = wsSetName.Key;
                var tpWsSet = project.WorksheetSets.ItemByName(curWsSetName);

                foreach (var coName in wsSetName.Value)
                {
                    if (coActvts.ContainsKey(coName))
                    {
                        var listOfCoActivities = coActvts[coName];
                        foreach (var aName in listOfCoActivities)
                        {
                            double dblVal = 0;
                            var strVal = GetStr(inputData[coName][aName]);
                            if (double.TryParse(strVal, out dblVal))
                            {
                                // Worksheet cost objects are looked up by definition name such as
                                // "Assembly", not by instance name, so the multiplier applies to
                                // that row of the set.
                                var coInWS = tpWsSet.WorksheetCostObjects.ItemByName(coName);
                                var actInWS = coInWS.WorksheetActivities.ItemByName(aName);
                                // Only numeric activity values become multipliers, and non-numeric
                                // ones are skipped.
                                actInWS.Multiplier = dblVal;
                            }
                        }
                    }
                }
            }

            // Saved before Close, and the session is logged out last.
            project.Save();
            project.Close();            
            ses.Logout();

            return null;
        }

        /// <summary>
        /// This function sets an input attribute value to a cost object
        /// </summary>
        /// <param name="co">Cost object to change the input from</param>
        /// <param name="coDefInternalName">Cost object definition name</param>
        /// <param name="inputInternalName">Input attribute internal name</param>
        /// <param name="ses">TP session to use to look up the definition</param>
        /// <param name="val">double value to set</param>
        private void SetTPInput(ref TpAPI.CostObject co, string coDefInternalName, string inputInternalName, TpAPI.Session ses, double val)
        {
            // Resolves the input's display name from internal names, because co.Inputs is indexed
            // by display name here.
            var cod = ses.CostObjectDefinitions.ItemByInternalName(coDefInternalName);
            var inputDef = cod.InputDefinitions.ItemByInternalName(inputInternalName);
            var input = co.Inputs.ItemByName(inputDef.Name);
            // Turning inheritance off makes the value the cost object's own rather than one taken
            // from its parent.
            if (input.IsInheritanceAvailable)
            {
                input.IsInherited = false;
            }
            input.Value = val;
        }

        /// <summary>
        /// This function sets an input attribute's value via name
        /// </summary>
        /// <param name="co">Cost object to change the input from</param>
        /// <param name="coDefInternalName">Cost object definition internal name</param>
        /// <param name="inputInternalName">Input attribute internal name</param>
        /// <param name="ses">TP session to user to look up the definition</param>
        /// <param name="val">string value to set</param>
        private void SetTPInputFromSelectionList(ref TpAPI.CostObject co, string coDefInternalName, string inputInternalName, TpAPI.Session ses, string val)
        {
            var cod = ses.CostObjectDefinitions.ItemByInternalName(coDefInternalName);
            var inputDef = cod.InputDefinitions.ItemByInternalName(inputInternalName);
            var input = co.Inputs.ItemByName(inputDef.Name);
            if (input.IsInheritanceAvailable)
            {
                input.IsInherited = false;
            }
            // Assigns only on an exact, case-sensitive name match, and no match leaves the value
            // unchanged.
            foreach(TpAPI.Selection sel in input.Selections)
            {
                if (sel.Name == val)
                {
                    input.Value = sel.Name;
                }
            }
        }
        
        private void WriteToFile(string msg)
        {
        }

        #region Get TruePlanning input values

        /// <summary>
        /// The overload is chosen by the argument's static type, and values read from inputData are
        /// typed object, so they bind to GetStr(object).
        /// </summary>
        private string GetStr(string val)
        {
            return val;
        }
        private string GetStr(int val)
        {
            return val.ToString();
        }
        private string GetStr(double val)
        {
            return val.ToString();
        }
        /// <summary>
        /// Throws NullReferenceException on a null value.
        /// </summary>
        private string GetStr(object val)
        {
            return val.ToString();
        }
        #endregion
        /// <summary>
        /// Imports the file into a 14.2 session, calculates it and reads the worksheet view:
        /// rows, columns and grid, in the order the other bridges return them.
        /// </summary>
        public Tuple<object[,], object[,], object[,]> GetWorksheetData(string fileName)
        {
            // Each call creates a new application object and logs in on the first connection.
            var tpApp = (TpAPI.Application)Activator.CreateInstance(
                Marshal.GetTypeFromCLSID(new Guid(@"2B763B2C-9F4C-4A65-8F47-338CB685D759")));
            var ses = tpApp.Login(tpApp.Connections[0]);
            var project = ses.Projects.Import(fileName);
            // Calculation comes before the dataset is read, so the grid holds computed values.
            project.Calculate();

            // The options object is created for the worksheet data view, then filled by
            // GetGridOptions before GetDataSet uses it.
            var gridOptions = tpApp.NewGridOptions("CWorksheetDataViewLogic");
            tpApp.GetGridOptions(gridOptions);
            var data = tpApp.GetDataSet(gridOptions);
            // Descriptors and grid are read at index 0 of the dataset.
            object[,] columns = (object[,])data.GetColumnDescriptor(0);
            object[,] rows = (object[,])data.GetRowDescriptor(0);
            object[,] grid = (object[,])data.GetGrid(0);

            // The imported project is closed without a Save call.
            project.Close();
            ses.Logout();
            return new Tuple<object[,], object[,], object[,]>(rows, columns, grid);
        }
    }
}
