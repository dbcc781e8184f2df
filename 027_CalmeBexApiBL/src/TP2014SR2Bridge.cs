/*
 * Builds a TruePlanning project through its COM API from capability data and parsed form inputs,
 * then calibrates it against hours taken from form activities. CreateTPProjectForCap logs in,
 * creates worksheet sets, and maps form input names to internal API names. It then adds a folder
 * with one assembly per capability and one software component per language, and fills in inputs
 * and worksheet activity multipliers. Next it exports and calculates the project. For each
 * capability it bisects the Functional Complexity input of every component, and then of the
 * assembly, until their hours land near a target share of the form's total. Finally the project is
 * exported again under a calibrated name, closed, and the per-cost-object results are returned.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TPDomain;

namespace CalmeBexApiBL
{
    /// <summary>
    /// Has no fields, so no state carries over between calls; each CreateTPProjectForCap call opens
    /// and closes its own session.
    /// </summary>
    public class TP2014SR2Bridge : ITruePlanningBridge
    {
        /// <summary>
        /// inputData is keyed by cost object definition display name, and each entry maps form
        /// input or activity names to values. The result maps each capability key to a list: the
        /// assembly record first, then one record per language component. Throws if caps is empty,
        /// if inputData lacks the Assembly or Software Component entry, or if a language has no
        /// name.
        /// </summary>
        public SortedDictionary<string, List<CalibrationAttemptData>> CreateTPProjectForCap(string fileSavePath, string projName, ref SortedDictionary<string, Capability> caps, SortedDictionary<string, SortedDictionary<string, object>> inputData, ISrrCailbrationEngine calibrationEngine, List<SrrTPActivity> devActs)
        {
            // The application is created from a fixed COM class id, and the session logs in
            // through the first configured connection.
            Type tpType = Type.GetTypeFromCLSID(new Guid("2B763B2C-9F4C-4A65-8F47-338CB685D759"));
            TruePlanningApi_14_2.Application tp = (TruePlanningApi_14_2.Application)Activator.CreateInstance(tpType);
            TruePlanningApi_14_2.Session ses = tp.Login(tp.Connections[0]);

            // The project and every worksheet set share this escalation table and country; the
            // sets look the table up by ge.Name inside the project.
            TruePlanningApi_14_2.GlobalEscalation ge = ses.GlobalEscalations.ItemByName("United States Escalation Table (2013)");
            TruePlanningApi_14_2.Country cont = ses.Countries.ItemByName("United States");
            TruePlanningApi_14_2.Project proj = ses.Projects.New(projName, cont, ge);
            SortedDictionary<string, List<TruePlanningApi_14_2.CostObject>> coAssignments = new SortedDictionary<string, List<TruePlanningApi_14_2.CostObject>>();
            SortedDictionary<string, List<CalibrationAttemptData>> calibData = new SortedDictionary<string, List<CalibrationAttemptData>>();

            // Maps each worksheet set name to the definition names placed in it. Only Assembly and
            // Software Component can join a set, but a set is still created for any definition
            // whose form section names one.
            SortedDictionary<string, List<string>> setAssignments = new SortedDictionary<string, List<string>>();
            string setKey = "WorksheetSet Name";
            List<string> validCostObjectsForSets = new List<string>() { "Assembly", "Software Component" };

            foreach(KeyValuePair<string, SortedDictionary<string, object>> CO in inputData)
            {
                if (CO.Value.ContainsKey(setKey))
                {
                    string setName = GetStr( CO.Value[setKey]);
                    if (!setAssignments.ContainsKey(setName))
                    {
                        setAssignments.Add(setName, new List<string>());
                    }
                    if (!setAssignments[setName].Contains(CO.Key)&& validCostObjectsForSets.Contains(CO.Key))
                    {
                        setAssignments[setName].Add(CO.Key);
                    }
                }
            }

            // The sets must exist before cost objects are built, because cost objects are attached
            // to them by name further down.
            foreach (KeyValuePair<string, List<string>> setToMake in setAssignments)
            {
                proj.WorksheetSets.New(setToMake.Key, proj.Country, proj.Escalations.ItemByName(ge.Name));
            }

            //Build up Cost Object and Input Enumerations for lookup from both TP and the excel form
            SortedDictionary<string, SortedDictionary<string, string>> inputLookup = new SortedDictionary<string, SortedDictionary<string, string>>();
            SortedDictionary<string, List<string>> actLookup = new SortedDictionary<string, List<string>>();

            // Only definitions the form supplies are kept. inputLookup maps each form input name
            // to its internal name. actLookup keeps only activity names that are also keys in the
            // definition's form section, so reading inputData[coName][act] later always finds a
            // value.
            foreach (TruePlanningApi_14_2.CostObjectDefinition coInput in ses.CostObjectDefinitions)
            {
                if (!inputData.ContainsKey(coInput.Name))
                {
                    continue;
                }

                if (!inputLookup.ContainsKey(coInput.Name))
                    inputLookup.Add(coInput.Name, new SortedDictionary<string, string>());

                WriteToFile("\"CO\",\"" + coInput.InternalName + "\",\"\",\"\"");

                foreach (TruePlanningApi_14_2.InputDefinition inputInput in coInput.InputDefinitions)
                {
                    if (inputData[coInput.Name].ContainsKey(inputInput.Name))
                    {
                        if (!inputLookup[coInput.Name].ContainsKey(inputInput.Name))
                        {
                            inputLookup[coInput.Name].Add(inputInput.Name, inputInput.InternalName);
                        }
                    }

                    WriteToFile("\"" + inputInput.Name + "\",\"" + inputInput.InternalName + "\"");
                }

                if (!actLookup.ContainsKey(coInput.Name))
                    actLookup.Add(coInput.Name, new List<string>());

                var acts = coInput.ActivityDefinitions;
                foreach (TruePlanningApi_14_2.ActivityDefinition actIn in acts)
                {
                    if (inputData[coInput.Name].ContainsKey(actIn.Name))
                        actLookup[coInput.Name].Add(actIn.Name);
                }
            }

            //Begin to add Cost Objects based on the processed SRR form

            TruePlanningApi_14_2.CostObjectDefinition coDef = ses.CostObjectDefinitions.ItemByInternalName("Folder");
            // The top folder is named after the first capability's "Release Number (Text)"
            // attribute; caps.First() throws if caps is empty.
            TruePlanningApi_14_2.CostObject parent = proj.CostObjects[0].New(coDef, caps.First().Value.GetValueByAttribute("Release Number (Text)"), TruePlanningApi_14_2.InsertAs.Child);
            int wbRow = 1;

            foreach (KeyValuePair<string, Capability> cap in caps)
            {
                //Add the Top level assembly
                //The assembly is named after the capability
                coDef = ses.CostObjectDefinitions.ItemByInternalName("Assembly");
                TruePlanningApi_14_2.CostObject topCo = parent.New(coDef, cap.Value.Name, TruePlanningApi_14_2.InsertAs.Child);
                // Add throws if two capabilities share a Name. The calibration loop finds this
                // list by capability key, so the capability's Name must equal its key.
                coAssignments.Add(topCo.Name, new List<TruePlanningApi_14_2.CostObject>() { topCo });
                // coDef.Name is the display name, so the form's Assembly section is looked up by
                // that name.
                string coName = coDef.Name;

                // A worksheet set named in the form replaces the inherited one.
                if (inputData[coName].ContainsKey(setKey))
                {
                    topCo.IsWorksheetSetInherited = false;
                    topCo.WorksheetSet= proj.WorksheetSets.ItemByName(GetStr(inputData[coName][setKey]));
                }

                // Only numeric values are applied to the assembly; text values are skipped here,
                // unlike for components.
                foreach(KeyValuePair<string, string> inputAssign in inputLookup[coName])
                {
                    string internalInputName = inputAssign.Value;
                    string val = GetStr(inputData[coName][inputAssign.Key]);
                    double temp = 0;
                    if(double.TryParse(val, out temp))
                        SetTPInput(ref topCo, coName, internalInputName, ses, temp);
                }
                //Setup COs for sub assemblies based on language
                //Add any applicable rows

                coDef = ses.CostObjectDefinitions.ItemByName("Software Component");
                coName = coDef.Name;
                foreach(ProgLang cl in cap.Value.langs)
                {
                    // Throws before anything is created for this language, so the project is left
                    // partly built.
                    if(cl.LanguageName == null)
                    {
                        throw new Exception(string.Format("The SRR form is malformed. Please correct the formatting. Please examine the following capability: {0}",cap.Key));
                    }
                    // The component is named "<capability name> <language>", and the back-link to
                    // ProgLang after calibration matches on this same pattern.
                    TruePlanningApi_14_2.CostObject tempCO = topCo.New(coDef, cap.Value.Name +" "+ cl.LanguageName, TruePlanningApi_14_2.InsertAs.Child);
                    coAssignments[topCo.Name].Add(tempCO);

                    if (inputData[coName].ContainsKey(setKey))
                    {
                        tempCO.IsWorksheetSetInherited = false;
                        tempCO.WorksheetSet = proj.WorksheetSets.ItemByName(GetStr(inputData[coName][setKey]));
                    }

                    double reusedCode = 0;
                    reusedCode = cl.NewCode + cl.ModifiedCode + Math.Round(cl.UnmodifiedCode * 0.05);
                    reusedCode = reusedCode < 1.0 ? 1.0 : Math.Round(cl.UnmodifiedCode * 0.05, 0);

                    // The adapted size is modified plus deleted code; for example, 120 modified
                    // and 30 deleted lines give 150.
                    SetTPInput(ref tempCO, coName, "New_Code_Size", ses, cl.NewCode);
                    SetTPInput(ref tempCO, coName, "Adapted_Code_Size", ses, cl.ModifiedCode + cl.DeletedCode);
                    SetTPInput(ref tempCO, coName, "Reused_Code_Size", ses, reusedCode);
                    SetTPInput(ref tempCO, coName, "Deleted_Code_Size", ses, cl.DeletedCode);
                    // The language is set only when a selection's name matches LanguageName
                    // exactly.
                    SetTPInputFromSelectionList(ref tempCO, "Software Component", "Language", ses, cl.LanguageName);

                    foreach (KeyValuePair<string,string> inputAssign in inputLookup[coName])
                    {
                        string internalInputName = inputAssign.Value;
                        string val = GetStr(inputData[coName][inputAssign.Key]);
                        double temp = 0;

                        // Each form value is handled one of three ways: a number is written
                        // directly, text containing ";" holds a general value and a
                        // language-specific value, and any other text is chosen from the input's
                        // selection list.
                        if (double.TryParse(val, out temp))
                        {
                            SetTPInput(ref tempCO, coName, internalInputName, ses, temp);
                        }
                        else if (val.Contains(";"))
                        {
                            // Expects "general; specific (lang, lang)". '(' becomes a separator
                            // and the last character is dropped. For example, "10%; 20% (Java,
                            // C#)" gives "10%", "20%" and "Java, C#". Without a language list the
                            // general value applies to every language.
                            string[] baseVal = (val.Contains("(") ? val.Replace('(', ';').Remove(val.Length-1) : val).Split(';');
                            // Split always yields at least two parts here because val contains
                            // ";", so index 1 exists.
                            string nonSpec = baseVal[0].Trim();
                            string spec = baseVal[1].Trim();

                            // Drops the last character to remove a trailing "%", so "10%" becomes
                            // "10".
                            if(nonSpec.Contains("%"))
                                nonSpec = nonSpec.Remove(nonSpec.Length - 1);
                            if(spec.Contains("%"))
                                spec = spec.Remove(spec.Length - 1);

                            // With no language list, this gives a single empty entry that a
                            // language name does not match, so the general value is used.
                            string[] languageGroup = (baseVal.Length > 2 ? baseVal[2] : string.Empty).Trim().Split(',');
                            List<string> langs = languageGroup.ToList();
                            for (int i = 0; i < langs.Count(); i++)
                                langs[i] = langs[i].Trim().ToLower();

                            temp = 0;
                            // Names are compared in lower case. For "10%; 20% (Java, C#)", a Java
                            // component gets 20 and any other language gets 10.
                            if (langs.Contains(cl.LanguageName.ToLower()))
                            {
                                if (double.TryParse(spec, out temp))
                                    SetTPInput(ref tempCO, coName, internalInputName, ses, temp);
                            }
                            else
                            {
                                if (double.TryParse(nonSpec, out temp))
                                    SetTPInput(ref tempCO, coName, internalInputName, ses, temp);
                            }
                        }
                        else
                        {
                            SetTPInputFromSelectionList(ref tempCO, coName, internalInputName, ses, val);
                        }
                    }
                }

                wbRow++;
            }

            // For each worksheet set, sets the multiplier of each numeric form activity on the
            // same-named worksheet cost object. Text values leave the multiplier untouched.
            foreach(KeyValuePair<string, List<string>> setToPop in setAssignments)
            {
                string setToPopName = setToPop.Key;
                TruePlanningApi_14_2.WorksheetSet curSet = proj.WorksheetSets.ItemByName(setToPopName);

                foreach(string coName in setToPop.Value)
                {
                    if(actLookup.ContainsKey(coName))
                    {
                        List<string> acts = actLookup[coName];
                        foreach(string act in acts)
                        {
                            double val = 0;
                            string temp = GetStr(inputData[coName][act]);
                            if(double.TryParse(temp,out val))
                            {
                                TruePlanningApi_14_2.WorksheetCostObject wco = curSet.WorksheetCostObjects.ItemByName(coName);
                                TruePlanningApi_14_2.WorksheetActivity wa = wco.WorksheetActivities.ItemByName(act);
                                wa.Multiplier = val;
                            }
                        }
                    }
                }
            }

            // Exports the uncalibrated project as "\<project>_<timestamp>" in fileSavePath.
            string ts = GetDateTimeForFileName();
            string exportedProjName = @"\" + projName + "_" + ts;
            proj.Export(exportedProjName, fileSavePath);
            // Calculate must run before the metrics and labor requirements read during calibration
            // hold values.
            proj.Calculate();

            // A tolerance of 0.005 accepts results within 0.5% of the target hours.
            int iterations = 100;
            double tolerance = 0.005;
            double totalCalcdHours = 0;
            // Adds up the "Hours" cells of every form activity, resource and entry; this total is
            // split among capabilities by their build percentage.
            foreach(SrrTPActivity tpact in devActs)
            {
                double numHours = tpact.GetTotalByCellName("Hours");
                totalCalcdHours+=(numHours);
            }
            //Perform the calibration work

            foreach(KeyValuePair<string,Capability> cap in caps)
            {
                string key = cap.Key;
                calibData.Add(key, new List<CalibrationAttemptData>());
                // This first record is always the assembly's; component records are appended after
                // it.
                calibData[key].Add(new CalibrationAttemptData()
                {
                    CapabilityName = key,
                    CostObjectName = key,
                    InputName = "Functional Complexity",
                    MaxIteraions = iterations,
                    Tolerance = tolerance
                });

                Capability curCap = cap.Value;
                var percentTotalBuildAttr = curCap.CapAttributes.Where(z => z.Name == "Percent of Total Build (Number)");

                // A capability without the build-percentage attribute keeps only this commented
                // record and is not calibrated.
                if (percentTotalBuildAttr.Count() == 0)
                {
                    calibData[key].First().Comment = "Cabablity data malformed, could not find precent of total build";
                    continue;
                }
                double percentTotalBuild = 0;
                // If the value doesn't parse, the record is commented and nothing is calibrated;
                // the loop then moves to the next capability.
                if(!double.TryParse(percentTotalBuildAttr.First().Value.ToString(), out percentTotalBuild))
                {
                    calibData[key].First().Comment = "Capability's Percent of build not found";
                }
                else
                {
                    if (!coAssignments.ContainsKey(key))
                        throw new Exception(string.Format("Assembly {0} not found in list of assemblies when performing calculations",key));

                    TruePlanningApi_14_2.CostObject assembly = coAssignments[key].First();
                    double TPHours = assembly.Metrics.ItemByName("Total Labor Hours").Value;
                    // Stops here because the shares computed below divide by TPHours.
                    if (TPHours == 0)
                    {
                        calibData[key].First().Comment = "TruePlanning Hours = 0, cannot calibrate";
                        continue;
                    }

                    TruePlanningApi_14_2.CostObject calib_assembly = null;
                    CalibrationAttemptData assemblyLevelData = null;
                    foreach (TruePlanningApi_14_2.CostObject curCO in coAssignments[key])
                    {
                        bool isAssembly = false;
                        CalibrationAttemptData curCalibData = null;

                        // Example: a build share of 0.2 and 10,000 form hours give 2,000
                        // capability hours. If the assembly's activities sum to 300 of 1,200 total
                        // hours, its share is 0.25 and its target is 500.
                        if (curCO.Name == key)
                        {
                            isAssembly = true;
                            curCalibData = calibData[key].First();
                            curCalibData.CapabilityHours = percentTotalBuild * totalCalcdHours;
                            calib_assembly = curCO;
                            assemblyLevelData = curCalibData;
                            double countHours = 0;
                            foreach (TruePlanningApi_14_2.Activity act in curCO.Activities)
                                countHours += act.LaborRequirement;
                            curCalibData.StartHours = countHours;
                            curCalibData.CalculatedPercent = countHours / TPHours;
                            curCalibData.TargetHours = curCalibData.CalculatedPercent * curCalibData.CapabilityHours;
                            curCalibData.TotalAssemblyHours = TPHours;
                            // The assembly is only recorded here. It is calibrated after all its
                            // components, so its search runs with their calibrated inputs already
                            // in place.
                            continue;
                        }
                        else
                        {
                            // Each component's target is its own share of the assembly's Total
                            // Labor Hours, applied to the same capability hours.
                            curCalibData = new CalibrationAttemptData()
                            {
                                CapabilityName = key,
                                CostObjectName = curCO.Name,
                                InputName = "Functional Complexity",
                                MaxIteraions = iterations,
                                Tolerance = tolerance
                            };
                            calibData[key].Add(curCalibData);
                            curCalibData.CapabilityHours = percentTotalBuild * totalCalcdHours;
                            curCalibData.StartHours = curCO.LaborRequirement;
                            curCalibData.CalculatedPercent = curCalibData.StartHours / TPHours;
                            curCalibData.TargetHours = curCalibData.CalculatedPercent * curCalibData.CapabilityHours;
                            curCalibData.TotalAssemblyHours = TPHours;
                            // Each calibration recalculates the whole project, so later components
                            // start from values already shifted by earlier ones.
                            PerformCalibration(isAssembly, tolerance, iterations, curCO, proj, ref curCalibData);

                            // Stores the calibrated input on the ProgLang whose name pattern
                            // matches this component, if there is one.
                            var progLangResult = cap.Value.langs.Where(z => z.Name + " " + z.LanguageName == curCO.Name);
                            if (progLangResult.Count() > 0)
                            {
                                ProgLang prog = progLangResult.First();
                                prog.CalibratedInput = curCalibData.EndInputValue;
                            }
                        }
                    }

                    if(calib_assembly != null && assemblyLevelData != null)
                    {
                        // Calibrates the assembly by the sum of its own activity hours rather than
                        // by the Total Labor Hours metric.
                        PerformCalibration(true, tolerance, iterations, calib_assembly, proj, ref assemblyLevelData);
                    }
                }
            }

            // A fresh timestamp and the "_Calibrated_" infix keep the second export apart from the
            // first.
            ts = GetDateTimeForFileName();
            exportedProjName = @"\" + projName + "_Calibrated_" + ts;
            string certainlyNotDuplicateName = proj.CostObjects[1].Name;
            certainlyNotDuplicateName += "_Calibrated";
            proj.CostObjects[1].Name = certainlyNotDuplicateName;//give us a fake "change" so that we can bypass the TP export "bug"
            proj.Export(exportedProjName, fileSavePath);
            // The project is closed and the session logged out only on this path; an exception
            // thrown earlier leaves both open.
            proj.Close();
            ses.Logout();
            return calibData;
        }

        /// <summary>
        /// Bisects Functional Complexity over [0.5, 50], assuming hours rise with the input. It
        /// records the start value, end value, hours, iterations used and a status in curCalibData.
        /// </summary>
        private void PerformCalibration(bool isAssembly, double tolerance, int iterations, 
                    TruePlanningApi_14_2.CostObject curCO, TruePlanningApi_14_2.Project p, ref CalibrationAttemptData curCalibData)
        {
            TruePlanningApi_14_2.Input curInput = curCO.Inputs.ItemByName("Functional Complexity");
            TruePlanningApi_14_2.Metric curMetric = curCO.Metrics.ItemByName("Total Labor Hours");
            TruePlanningApi_14_2.Activities acts = curCO.Activities;
            double target_hours = curCalibData.TargetHours;
            // Example: a target of 500 with tolerance 0.005 accepts hours from 497.5 to 502.5.
            double maxTarget = target_hours + (tolerance * target_hours);
            double minTarget = target_hours - (tolerance * target_hours);
            double curMin = 0.5;
            double curMax = 50.0;
            // The first probe is (50 - 0.5) / 2 = 24.75.
            double curCheck = (curMax - curMin) / 2;
            double Hours = 0;
            int iteration = 0;
            // The start value is saved before the first probe overwrites it.
            curCalibData.StartInputValue = curInput.Value;
            curInput.Value = curCheck;
            p.Calculate();

            // An assembly is measured by its activities' labor; a component is measured by its
            // Total Labor Hours metric.
            if (isAssembly)
            {
                Hours = 0;
                foreach (TruePlanningApi_14_2.Activity act in acts)
                    Hours += act.LaborRequirement;
            }
            else
            {
                Hours = curMetric.Value;
            }


            // Each pass halves the interval and recalculates the project. The first probe is not
            // counted, so at most 100 further probes run.
            while ((Hours < minTarget || Hours > maxTarget) && iteration < iterations)
            {
                // Too many hours lowers the upper bound; too few raises the lower bound.
                if (Hours > maxTarget)
                {
                    curMax = curCheck;
                    curCheck = (curMax + curMin) / 2;
                }
                else
                {
                    curMin = curCheck;
                    curCheck = (curMax + curMin) / 2;
                }
                curInput.Value = curCheck;
                p.Calculate();
                if (isAssembly)
                {
                    Hours = 0;
                    foreach (TruePlanningApi_14_2.Activity act in acts)
                        Hours += act.LaborRequirement;
                }
                else
                {
                    Hours = curMetric.Value;
                }
                iteration++;
            }
            // The final hours are read again from the same source that the search used.
            curCalibData.UsedIterations = iteration;
            curCalibData.EndInputValue = curInput.Value;

            if (isAssembly)
            {
                curCalibData.EndHours = 0;
                foreach (TruePlanningApi_14_2.Activity act in acts)
                    curCalibData.EndHours += act.LaborRequirement;
            }
            else
            {
                curCalibData.EndHours = curMetric.Value;
            }

            // The status is "OK" only if the loop ended before using every iteration.
            if (iteration == iterations)
                curCalibData.Comment = "Calbiratation was not successfull";
            else
                curCalibData.Comment = "OK";
            return;
        }


        /// <summary>
        /// Returns "year_MM_dd_HHmmss" with zero-padded parts, for use in export file names.
        /// </summary>
        private string GetDateTimeForFileName()
        {
            string month = DateTime.Now.Month.ToString();
            if (DateTime.Now.Month < 10)
                month = "0" + DateTime.Now.Month.ToString();
            string day = DateTime.Now.Day.ToString();
            if (DateTime.Now.Day < 10)
                day = "0" + DateTime.Now.Day.ToString();
            string hour = DateTime.Now.Hour.ToString();
            if (DateTime.Now.Hour < 10)
                hour = "0" + DateTime.Now.Hour.ToString();
            string minute = DateTime.Now.Minute.ToString();
            if (DateTime.Now.Minute < 10)
                minute = "0" + DateTime.Now.Minute.ToString();
            string second = DateTime.Now.Second.ToString();
            if (DateTime.Now.Second < 10)
                second = "0" + DateTime.Now.Second.ToString();
            string retVal = string.Format("{0}_{1}_{2}_{3}{4}{5}", DateTime.Now.Year, month, day, hour, minute, second);
            return retVal;
        }

        /// <summary>
        /// Resolves the internal input name to its display name through the definition, because a
        /// cost object's inputs are looked up by display name. Inheritance is switched off where
        /// available before the value is set.
        /// </summary>
        private void SetTPInput(ref TruePlanningApi_14_2.CostObject co, string coDefInternalName, string inputInternalName, TruePlanningApi_14_2.Session ses, double val)
        {
            TruePlanningApi_14_2.CostObjectDefinition cod = ses.CostObjectDefinitions.ItemByInternalName(coDefInternalName);
            TruePlanningApi_14_2.InputDefinition ind = cod.InputDefinitions.ItemByInternalName(inputInternalName);
            TruePlanningApi_14_2.Input inp = co.Inputs.ItemByName(ind.Name);
            if (inp.IsInheritanceAvailable)
            {
                inp.IsInherited = false;
            }
            inp.Value = val;
        }

        /// <summary>
        /// The value is set only on an exact, case-sensitive selection name match; otherwise the
        /// input keeps its value, although inheritance has already been switched off.
        /// </summary>
        private void SetTPInputFromSelectionList(ref TruePlanningApi_14_2.CostObject co, string coDefInternalName, string inputInternalName, TruePlanningApi_14_2.Session ses, string val)
        {
            TruePlanningApi_14_2.CostObjectDefinition cod = ses.CostObjectDefinitions.ItemByInternalName(coDefInternalName);
            TruePlanningApi_14_2.InputDefinition ind = cod.InputDefinitions.ItemByInternalName(inputInternalName);
            TruePlanningApi_14_2.Input inp = co.Inputs.ItemByName(ind.Name);
            if (inp.IsInheritanceAvailable)
            {
                inp.IsInherited = false;
            }

            foreach (TruePlanningApi_14_2.Selection sel in inp.Selections)
            {
                if (sel.Name == val)
                {
                    inp.Value = sel.Name;
                }
            }
        }

        private void WriteToFile(string msg)
        {
        }

        string GetStr(string val)
        {
            return val;
        }

        string GetStr(int val)
        {
            return val.ToString();
        }

        string GetStr(double val)
        {
            return val.ToString();
        }

        /// <summary>
        /// The form values are typed object, so calls on them resolve to this overload; a null
        /// value throws here.
        /// </summary>
        string GetStr(object val)
        {
            return val.ToString();
        }
        /// <summary>
        /// The worksheet view of the file, read through the same 14.2 API as TP2014Bridge reads it.
        /// </summary>
        public Tuple<object[,], object[,], object[,]> GetWorksheetData(string fileName)
        {
            return new TP2014Bridge().GetWorksheetData(fileName);
        }
    }
}
