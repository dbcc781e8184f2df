/*
 * Builds a TruePlanning project from capability data and template inputs, exports it, calibrates
 * it against target labor hours and exports the calibrated copy, and also reads the worksheet grid
 * of a saved project. The public CreateTPProjectForCap starts the COM application and closes it in
 * a finally block, while a private overload does the work. That overload maps template sections to
 * cost object and input definitions, then creates a folder, one assembly per capability and one
 * software component per language. It sets inputs and worksheet multipliers, then calibrates.
 * PerformCalibration bisects each object's Functional Complexity input until its hours fall within
 * tolerance of a target.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TruePlanningApi_16_2;
using System.Runtime.InteropServices;

namespace CalmeBexApiBL
{
    /// <summary>
    /// Bridge for the 16_2 API that TPBridgeFactory returns for "TP2016SR2". It keeps no state
    /// between calls, so every public call starts its own application instance.
    /// </summary>
    public class TP2016SR2Bridge : ITruePlanningBridge
    {
        /// <summary>
        /// Returns, per capability key, the calibration record of its assembly followed by one
        /// record per software component. caps is passed by ref, and its language entries receive
        /// CalibratedInput values during calibration.
        /// </summary>
        public SortedDictionary<string, List<CalibrationAttemptData>> CreateTPProjectForCap(string fileSavePath, string projName, ref SortedDictionary<string, Capability> caps, SortedDictionary<string, SortedDictionary<string, object>> inputData, ISrrCailbrationEngine calibrationEngine, List<SrrTPActivity> devActs)
        {
            // Creates the TruePlanning application through COM by class id.
            Type TPAppType = Type.GetTypeFromCLSID(new Guid("975FB53E-09B1-46AF-9102-2665275F1BAC"));
            // The instance lives only for this call: it is handed to the private overload and shut
            // down below.
            Application TPApp = (Application)Activator.CreateInstance(TPAppType) as Application;
            try
            {
                return CreateTPProjectForCap(TPApp, fileSavePath, projName, ref caps, inputData, calibrationEngine, devActs);
            }
            finally
            {
                // Runs whether the build succeeds or throws, so a failed build does not leave the
                // application running.
                TPApp.CloseApplication();
            }
        }

        /// <summary>
        /// CreateTPProjectForCap's steps in the TruePlanning application it started.
        /// </summary>
        private SortedDictionary<string, List<CalibrationAttemptData>> CreateTPProjectForCap(Application TPApp, string fileSavePath, string projName, ref SortedDictionary<string, Capability> caps, SortedDictionary<string, SortedDictionary<string, object>> inputData, ISrrCailbrationEngine calibrationEngine, List<SrrTPActivity> devActs)
        {
            // The escalation table and country are looked up by exact display name.
            GlobalEscalation ge = TPApp.GlobalEscalations.ItemByName("United States Escalation Table (2013)");
            Country c = TPApp.Countries.ItemByName("United States");
            // Every worksheet set created later copies this project's country and the escalation
            // table whose name matches ge.
            Project p = TPApp.NewProject(projName, c, ge);

            //setup worksheetsets
            SortedDictionary<string, List<TruePlanningApi_16_2.CostObject>> dictCOtoAsss = new SortedDictionary<string, List<CostObject>>();
            SortedDictionary<string, List<CalibrationAttemptData>> returnedData = new SortedDictionary<string, List<CalibrationAttemptData>>();
            SortedDictionary<string, List<string>> dictWorkSheetSetToCO = new SortedDictionary<string, List<string>>();
            string worksheetSetTerm = "WorksheetSet Name";
            // Only sections with these two keys are recorded under a worksheet set, and only their
            // activities later receive multipliers.
            List<string> listCreateCapForWorksheet = new List<string> { "Assembly", "Software Component" };//which part of the template need a worksheet set
            //find if have worksheet set need to create
            //get list of all worksheetset and assoc cost object types
            //use it to bound as we look at the capability info
            foreach (KeyValuePair<string, SortedDictionary<string, Object>> curTemplateSectionPair in inputData)
            {
                // Example: an "Assembly" section whose "WorksheetSet Name" is "WS1" yields WS1 ->
                // [Assembly]. A section of another type with the same set name still creates the
                // WS1 key but adds nothing to its list.
                if (!curTemplateSectionPair.Value.ContainsKey(worksheetSetTerm))
                    continue;
                string ws = GetStr(curTemplateSectionPair.Value[worksheetSetTerm]);
                if (!dictWorkSheetSetToCO.ContainsKey(ws))
                    dictWorkSheetSetToCO.Add(ws, new List<string>());
                if (!dictWorkSheetSetToCO[ws].Contains(curTemplateSectionPair.Key)
                    && listCreateCapForWorksheet.Contains(curTemplateSectionPair.Key))
                    dictWorkSheetSetToCO[ws].Add(curTemplateSectionPair.Key);
            }
            //create worksheet for the sets
            foreach (KeyValuePair<string, List<string>> wksSetPair in dictWorkSheetSetToCO)
            {
                // Creates one set per distinct name found above, even when its section list is
                // empty.
                p.WorksheetSets.New(wksSetPair.Key, p.Country, p.Escalations.ItemByName(ge.Name));
            }

            /*create dictoinary of
             * key CO Name
             * val dict of key IN Name, vol internal name
             * 
             * 
             *We need this b/c
             * user inputs will have a CO name and the input name
             * we need to be able to find the CO in TP that the user spefied, as well as the
             * input we should change
             * 
             * 
             * */
            SortedDictionary<string, SortedDictionary<string, string>> dictCoToDictInAndInternalName = new SortedDictionary<string, SortedDictionary<string, string>>();
            SortedDictionary<string, List<string>> dictCoToActs = new SortedDictionary<string, List<string>>();
            // Only definitions whose display name is a template section are mapped. For each,
            // user-supplied inputs map display name to internal name, and user-supplied activity
            // names are listed.
            foreach (CostObjectDefinition curCoDef in TPApp.CostObjectDefinitions)
            {

                if (!inputData.ContainsKey(curCoDef.Name))
                    continue;

                if (!dictCoToDictInAndInternalName.ContainsKey(curCoDef.Name))
                    dictCoToDictInAndInternalName.Add(curCoDef.Name, new SortedDictionary<string, string>());

                this.WriteToFile("\"CO\",\"" + curCoDef.InternalName + "\",\"\",\"\"");

                foreach (InputDefinition curIn in curCoDef.InputDefinitions)
                {
                    //if its not in the list of user input, dont add it
                    if (inputData[curCoDef.Name].ContainsKey(curIn.Name))
                    {
                        // If two input definitions share a display name, the first internal name
                        // seen is kept.
                        if (!dictCoToDictInAndInternalName[curCoDef.Name].ContainsKey(curIn.Name))
                        {
                            dictCoToDictInAndInternalName[curCoDef.Name].Add(curIn.Name, curIn.InternalName);
                        }
                    }
                    WriteToFile("\"" + curIn.Name + "\",\"" + curIn.InternalName + "\"");
                }
                if (!dictCoToActs.ContainsKey(curCoDef.Name))
                    dictCoToActs.Add(curCoDef.Name, new List<string>());
                ActivityDefinitions curActDef = curCoDef.ActivityDefinitions;
                foreach (ActivityDefinition curAct in curActDef)
                {
                    // An activity is listed only when the section has a value under its name;
                    // these are the activities that later get multipliers.
                    if (inputData[curCoDef.Name].ContainsKey(curAct.Name))
                        dictCoToActs[curCoDef.Name].Add(curAct.Name);
                }                
            }

            // The folder sits under the project's first cost object and is named from the first
            // capability's release number. caps.First() throws InvalidOperationException when caps
            // is empty.
            CostObjectDefinition coDef = TPApp.CostObjectDefinitions.ItemByInternalName("Folder");
            CostObject coFolder = p.CostObjects[0].New(coDef, caps.First().Value.GetValueByAttribute("Release Number (Text)"));
            foreach (KeyValuePair<string, Capability> curCap in caps)
            {
                //add assembly

                coDef = TPApp.CostObjectDefinitions.ItemByInternalName("Assembly");
                CostObject assm = coFolder.New(coDef, curCap.Value.Name);
                // Add throws ArgumentException when two capabilities produce the same assembly
                // name.
                dictCOtoAsss.Add(assm.Name, new List<CostObject> { assm });

                string cotd = coDef.Name;
                // The template must hold a section named after the assembly definition's display
                // name, otherwise this lookup throws KeyNotFoundException.
                if (inputData[cotd].ContainsKey(worksheetSetTerm))
                {
                    // Inheritance is turned off before assigning the set, so the assembly uses the
                    // named set rather than its parent's.
                    assm.IsWorksheetSetInherited = false;
                    assm.WorksheetSet = p.WorksheetSets.ItemByName(GetStr(inputData[cotd][worksheetSetTerm]));
                }

                foreach (KeyValuePair<string, string> curKeyValuePairInDef in dictCoToDictInAndInternalName[cotd])
                {

                    string curIName = curKeyValuePairInDef.Value;
                    string curIdataByUser = GetStr(inputData[cotd][curKeyValuePairInDef.Key]);
                    double val = 0;
                    // Assembly inputs are written only when the user value parses as a number.
                    // Text values are skipped here, unlike for software components below.
                    if (Double.TryParse(curIdataByUser, out val))
                        SetTPInput(ref assm, cotd, curIName, TPApp, val);
                }

                //this part is maybe finickerty, maybe there was a default name
                var coName = "Software Component";
                // Resolved by display name, while SetTPInput below receives this same name as an
                // internal name.
                coDef = TPApp.CostObjectDefinitions.ItemByName(coName);
                cotd = coDef.Name;

                foreach (var progLangs in curCap.Value.langs)
                {
                    // A language entry without a name aborts the whole build, with the capability
                    // key in the message.
                    if (progLangs.LanguageName == null) throw new Exception(String.Format(("The SRR form is malformed. Please correct the formatting. Please examine the following capability: {0}"), curCap.Key));
                    // Component names follow "<capability name> <language>", and the calibration
                    // loop rebuilds this form to find the language entry.
                    CostObject swComp = assm.New(coDef, curCap.Value.Name + " " + progLangs.LanguageName);
                    dictCOtoAsss[assm.Name].Add(swComp);
                    if (inputData[cotd].ContainsKey(worksheetSetTerm))
                    {
                        swComp.IsWorksheetSetInherited = false;
                        swComp.WorksheetSet = p.WorksheetSets.ItemByName(GetStr(inputData[cotd][worksheetSetTerm]));
                    }
                    double reused = 0.0;
                    // Only whether this sum reaches 1 matters. Below 1 the reused size is forced
                    // to 1; otherwise it is 5% of the unmodified code, rounded. Example: new 0,
                    // modified 0 and unmodified 8 give 0 + 0 + 0 = 0, so 1 is used; unmodified
                    // 1000 gives 50.
                    reused = progLangs.NewCode + progLangs.ModifiedCode + Math.Round(progLangs.UnmodifiedCode * .05);
                    if (reused < 1) reused = 1;
                    else reused = Math.Round(progLangs.UnmodifiedCode * .05, 0);

                    SetTPInput(ref swComp, cotd, "New_Code_Size", TPApp, progLangs.NewCode);
                    // Adapted size counts modified plus deleted lines, and deleted lines are also
                    // written on their own below.
                    SetTPInput(ref swComp, cotd, "Adapted_Code_Size", TPApp, progLangs.ModifiedCode + progLangs.DeletedCode);
                    SetTPInput(ref swComp, cotd, "Reused_Code_Size", TPApp, reused);
                    SetTPInput(ref swComp, cotd, "Deleted_Code_Size", TPApp, progLangs.DeletedCode);
                    // The language is chosen from the input's selection list by exact name; an
                    // unmatched name leaves the previous selection in place.
                    SetTPInputFromSelectionList(ref swComp, "Software Component", "Language", TPApp, progLangs.LanguageName);

                    foreach (KeyValuePair<string, string> curKeyValuePairInDef in dictCoToDictInAndInternalName[cotd])
                    {

                        string curIName = curKeyValuePairInDef.Value;
                        string curIdataByUser = GetStr(inputData[cotd][curKeyValuePairInDef.Key]);
                        double val = 0;
                        //if it is not a number, the string value is used below
                        if (Double.TryParse(curIdataByUser, out val))
                        {
                            SetTPInput(ref swComp, cotd, curIName, TPApp, val);
                        }
                        else if (curIdataByUser.Contains(';'))
                        {
                            //found urban field which is text comonsed of number or number per language
                            //A123 % (A123 % (C++, Ada))
                            var u = curIdataByUser.Replace('(', ';');
                            if (curIdataByUser.Contains('('))
                                u = u.Remove(curIdataByUser.Length - 1);
                            var uarr = u.Split(';');


                            u = uarr[0].Trim();
                            string p3 = uarr[1].Trim();
                            if (u.Contains("%"))
                                u = u.Remove(u.Length - 1);
                            if (p3.Contains("%"))
                                p3 = p3.Remove(p3.Length - 1);
                            // Without a language part, as in "10;20", the list holds one empty
                            // string, no named language matches, and the first number applies.
                            string langText = uarr.Length > 2 ? uarr[2].Trim() : string.Empty;
                            List<string> listOfIncludedLangs = langText.Split(',').ToList<string>();
                            for (int i = 0; i < listOfIncludedLangs.Count(); i++)
                                listOfIncludedLangs[i] = listOfIncludedLangs[i].Trim().ToLower();
                            double doubUrban = 0d;
                            // Matching is case-insensitive because both sides are lowercased.
                            if (listOfIncludedLangs.Contains(progLangs.LanguageName.ToLower()))
                            {
                                
                                if (Double.TryParse(p3, out doubUrban))
                                    SetTPInput(ref swComp, cotd, curIName, TPApp, doubUrban);
                            }
                            else
                            {
                                if (Double.TryParse(u, out doubUrban))
                                    SetTPInput(ref swComp, cotd, curIName, TPApp, doubUrban);
                            }

                        }
                        else
                        {
                            //try to find it in list of urban options
                            SetTPInputFromSelectionList(ref swComp, cotd, curIName, TPApp, curIdataByUser);
                        }


                    }
                }
            }
            // Multipliers are set per worksheet set on the worksheet activity of each qualifying
            // section type. Values that do not parse as numbers are skipped.
            foreach (KeyValuePair<string, List<string>> curWsPair in dictWorkSheetSetToCO)
            {
                string worksheetSetName = curWsPair.Key;
                WorksheetSet curWsSet = p.WorksheetSets.ItemByName(worksheetSetName);
                foreach (var CO in curWsPair.Value)
                {
                    if (dictCoToActs.ContainsKey(CO))
                    {
                        List<string> listOfAct = dictCoToActs[CO];
                        foreach (var act in listOfAct)
                        {
                            double x = 0;
                            string u = GetStr(inputData[CO][act]);
                            if (Double.TryParse(u, out x))
                            {
                                // The worksheet cost object is looked up by the section key
                                // itself.
                                WorksheetCostObject wCO = curWsSet.WorksheetCostObjects.ItemByName(CO);
                                WorksheetActivity workA = wCO.WorksheetActivities.ItemByName(act);
                                workA.Multiplier = x;
                            }
                        }
                    }
                }
            }
            string dateTime = GetDateTimeForFileName();
            string projectFilePath = "\\" + projName + "_" + dateTime;
            // The first export holds the inputs before any calibration; Calculate then fills the
            // metrics that calibration reads.
            p.Export(projectFilePath, fileSavePath);
            p.Calculate();

            // Calibration 
            int globaliterations = 100;
            double globaltol = 0.005;
            double totalTPTargetHours = 0;

            // The target pool is the sum of "Hours" across all development activities, and every
            // capability shares it.
            foreach (SrrTPActivity curTPAct in devActs)
            {
                double res = curTPAct.GetTotalByCellName("Hours");
                totalTPTargetHours += res;
            }

            foreach (KeyValuePair<string, Capability> curCapibility in caps)
            {
                string name = curCapibility.Key;
                // Every capability gets this first record even if it is skipped below, so a
                // skipped capability reports its reason in Comment.
                returnedData.Add(name, new List<CalibrationAttemptData>());
                returnedData[name].Add(new CalibrationAttemptData { CapabilityName = name, CostObjectName = name, InputName = "Functional Complexity", MaxIteraions = globaliterations, Tolerance = globaltol });
                Capability curCol = curCapibility.Value;

                //only one should be found
                var coValue_for_caability_percent_assm_obj = curCol.CapAttributes.Where(z => z.Name == "Percent of Total Build (Number)");
                if (coValue_for_caability_percent_assm_obj.Count() == 0)
                {
                    returnedData[name].First().Comment = "Cabablity data malformed, could not find precent of total build";
                    continue;
                }
                double capabilityAssemblyPercentOfTotalBuild = 0;
                if (!double.TryParse(coValue_for_caability_percent_assm_obj.First().Value.ToString(), out capabilityAssemblyPercentOfTotalBuild))
                {
                    returnedData[name].First().Comment = "Capability's Percent of build not found";
                    continue;
                }

                // The capability key must equal the Name its assembly was created with, otherwise
                // this throws.
                if (!dictCOtoAsss.ContainsKey(name))
                    throw new Exception(string.Format("Assembly {0} not found in list of assemblies when performing calculations", name));
                CostObject assemblyComp = dictCOtoAsss[name].First();
                //get TP current value for assembly
                double asmTotalLaborVal = 0;

                asmTotalLaborVal = assemblyComp.Metrics.ItemByName("Total Labor Hours").Value;
                // A zero total would make every share below a division by zero, so the capability
                // is skipped.
                if (asmTotalLaborVal == 0)
                {
                    returnedData[name].First().Comment = "TruePlanning Hours = 0, cannot calibrate";
                    continue;
                }

                CostObject assemblyCOForCalc = null;
                CalibrationAttemptData assemblyCalibData = null;
                foreach (CostObject curCO in dictCOtoAsss[name])
                {
                    bool isAssembly = false;
                    CalibrationAttemptData curCalibData = null;
                    // Only the assembly carries the bare capability name; components have a
                    // language suffix.
                    if (curCO.Name == name)
                    {
                        isAssembly = true;
                        curCalibData = returnedData[name].First();
                        // Example: a value of 0.2 with 10000 total target hours gives 2000
                        // capability hours.
                        curCalibData.CapabilityHours = capabilityAssemblyPercentOfTotalBuild * totalTPTargetHours;
                        assemblyCOForCalc = curCO;
                        assemblyCalibData = curCalibData;
                        //also need to find the target value of the assembly, for add for lol
                        double totalLabrAssm = 0;
                        // The assembly's own share is the sum of its activities' labor, not its
                        // total metric. For example, 300 hours out of a 1200-hour total gives
                        // 0.25, which is a target of 500 when capability hours are 2000.
                        foreach (Activity act in curCO.Activities)
                            totalLabrAssm += act.LaborRequirement;
                        curCalibData.StartHours = totalLabrAssm;
                        curCalibData.CalculatedPercent = totalLabrAssm / asmTotalLaborVal;
                        curCalibData.TargetHours = curCalibData.CalculatedPercent * curCalibData.CapabilityHours;
                        curCalibData.TotalAssemblyHours = asmTotalLaborVal;
                    }
                    else
                    {

                        curCalibData = new CalibrationAttemptData
                        {
                            CapabilityName = name,
                            CostObjectName = curCO.Name,
                            InputName = "Functional Complexity",
                            MaxIteraions = globaliterations,
                            Tolerance = globaltol
                        };
                        returnedData[name].Add(curCalibData);
                        curCalibData.CapabilityHours = capabilityAssemblyPercentOfTotalBuild * totalTPTargetHours;
                        //also need to find the target value of the assembly, for add for lol                        
                        curCalibData.StartHours = curCO.LaborRequirement;
                        curCalibData.CalculatedPercent = curCalibData.StartHours / asmTotalLaborVal;
                        curCalibData.TargetHours = curCalibData.CalculatedPercent * curCalibData.CapabilityHours;
                        curCalibData.TotalAssemblyHours = asmTotalLaborVal;
                    }

                    // Components are calibrated as they are reached, and the assembly only after
                    // the loop, so the assembly's search runs with the components' calibrated
                    // inputs already set.
                    if (!isAssembly)
                    {
                        PerformCalibration(isAssembly, globaltol, globaliterations, curCO, p, ref curCalibData);
                        //lets save the results from calibration
                        var curLang = curCapibility.Value.langs.Where(z => (z.Name + " " + z.LanguageName) == curCO.Name);
                        if (curLang.Count() > 0)
                        {
                            var cur = curLang.First();
                            cur.CalibratedInput = curCalibData.EndInputValue;
                        }
                    }
                }
                if (assemblyCOForCalc != null && assemblyCalibData != null)
                {
                    PerformCalibration(true, globaltol, globaliterations, assemblyCOForCalc, p, ref assemblyCalibData);
                }
            }



            dateTime = GetDateTimeForFileName();
            projectFilePath = "\\" + projName + "_Calibrated_" + dateTime;
            // The cost object at index 1 is renamed with "_Calibrated" before the second export,
            // so the two exported projects differ in that name as well as in file name.
            string newCOname = p.CostObjects[1].Name;
            newCOname += "_Calibrated";
            p.CostObjects[1].Name = newCOname;
            p.Export(projectFilePath, fileSavePath);
            // The project is closed here; the application itself is closed by the public caller.
            p.Close();
            return returnedData;
        }
        /// <summary>
        /// The application started here is closed by the private overload once the data has been
        /// read.
        /// </summary>
        public Tuple<object[,], object[,], object[,]> GetWorksheetData(string fileName)
        {

            Type TPAppType = Type.GetTypeFromCLSID(new Guid("975FB53E-09B1-46AF-9102-2665275F1BAC"));
            Application TPApp = (Application)Activator.CreateInstance(TPAppType) as Application;
            return GetWorksheetData(TPApp, fileName);
        }

        /// <summary>
        /// GetWorksheetData's steps in the TruePlanning application it started.
        /// </summary>
        private Tuple<object[,], object[,], object[,]> GetWorksheetData(Application TPApp, string fileName)
        {
            // The project is recalculated before reading, so the grid reflects current results.
            Project p = TPApp.OpenProject(fileName);
            p.Calculate();

            string dataViewName = "CWorksheetDataViewLogic";
            GridOptions gOpt = TPApp.NewGridOptions(dataViewName);
            // The data view is bound to the opened project through its id before the options are
            // used to fetch the dataset.
            gOpt.SetFeatureValue("ProjectToken", p.Id);
            TPApp.GetGridOptions(gOpt);
            DataSet data = TPApp.GetDataSet(gOpt);


            // Only table 0 of each descriptor and of the grid is read.
            object[,] colD = (object[,])data.GetColumnDescriptor(0);
            object[,] rowD = (object[,])data.GetRowDescriptor(0);
            object[,] dor = (object[,])data.GetGrid(0);

            p.Close();
            TPApp.CloseApplication();
            // Items come back as rows, columns, then grid values, which is not the order in which
            // they were read.
            return new Tuple<object[,], object[,], object[,]>(rowD, colD, dor);
        }


        /// <summary>
        /// Searches Functional Complexity between 0.5 and 50, recalculating the whole project each
        /// step. It moves down when hours are too high, so it converges only if hours rise with the
        /// input. It fills the start and end values, iteration count and comment of curCalibData.
        /// </summary>
        private void PerformCalibration(bool isAssembly, double tolerance, int iterations, CostObject curCO, Project p, ref CalibrationAttemptData curCalibData)
        {
            Input functionalComplexity = curCO.Inputs.ItemByName("Functional Complexity");
            Metric metric = curCO.Metrics.ItemByName("Total Labor Hours");
            Activities activities = curCO.Activities;
            double totalTargetLabor = curCalibData.TargetHours;

            // Example: a 1000-hour target with tolerance 0.005 accepts 995 to 1005 hours.
            double max = totalTargetLabor + tolerance * totalTargetLabor;
            double min = totalTargetLabor - tolerance * totalTargetLabor;
            double order = .5;
            double orderStart = 50;            
            // order is the lower bound and orderStart the upper bound; the first probe is (50 -
            // 0.5) / 2 = 24.75.
            var c = (orderStart - order) / 2;

            double val = 0;
            int loopCountFinal = 0;
            curCalibData.StartInputValue = functionalComplexity.Value;
            functionalComplexity.Value = c;
            p.Calculate();
            // Assemblies are measured by the sum of their own activities' labor, which matches how
            // their target was derived; components use their Total Labor Hours metric.
            if (isAssembly)
            {
                val = 0;
                foreach (Activity act in activities)
                    val += act.LaborRequirement;
            }
            else
                val = metric.Value;
            while ((val < min || val > max) && (loopCountFinal < iterations))
            {
                // Too many hours moves the upper bound down to c, and too few moves the lower
                // bound up to c. For example, if 24.75 gives too many hours, the next probe is
                // (24.75 + 0.5) / 2 = 12.625.
                if (val > max)
                {
                    orderStart = c;
                    c = (orderStart + order) / 2;
                }
                else
                {
                    order = c;
                    c = (orderStart + order) / 2;
                }
                functionalComplexity.Value = c;
                p.Calculate();
                if (isAssembly)
                {
                    val = 0;
                    foreach (Activity act in activities)
                        val += act.LaborRequirement;
                }
                else
                    val = metric.Value;

                ++loopCountFinal;
            }
            curCalibData.UsedIterations = loopCountFinal;
            curCalibData.EndInputValue = functionalComplexity.Value;
            if (isAssembly)
            {
                curCalibData.EndHours = 0;
                foreach (Activity act in activities)
                    curCalibData.EndHours += act.LaborRequirement;
            }
            else
                curCalibData.EndHours = metric.Value;

            // Reaching the iteration cap is reported as unsuccessful; any earlier exit reports
            // "OK".
            if (loopCountFinal == iterations)
                curCalibData.Comment = "Calbiratation was not successfull";
            else
                curCalibData.Comment = "OK";

        }

        /// <summary>
        /// Builds year_month_day_hhmmss, with every part after the year zero-padded to two digits;
        /// for example, month 3 becomes "03".
        /// </summary>
        private string GetDateTimeForFileName()
        {
            string dateTime = DateTime.Now.Month.ToString();
            if (DateTime.Now.Month < 10) dateTime = "0" + DateTime.Now.Month.ToString();
            string dayTime = DateTime.Now.Day.ToString();
            if (DateTime.Now.Day < 10) dayTime = "0" + DateTime.Now.Day.ToString();

            string hourTime = DateTime.Now.Hour.ToString();
            if (DateTime.Now.Hour < 10) hourTime = "0" + DateTime.Now.Hour.ToString();
            string minTime = DateTime.Now.Minute.ToString();
            if (DateTime.Now.Minute < 10) minTime = "0" + DateTime.Now.Minute.ToString();
            string secTime = DateTime.Now.Second.ToString();
            if (DateTime.Now.Second < 10) secTime = "0" + DateTime.Now.Second.ToString();

            string timeStamp = string.Format("{0}_{1}_{2}_{3}{4}{5}", DateTime.Now.Year, dateTime, dayTime, hourTime, minTime, secTime);
            return timeStamp;
        }

        /// <summary>
        /// Resolves the input's internal name to its display name through the definition named by
        /// coDefInternalName, then writes the value on that object's input. Inheritance is cleared
        /// first where the input allows it, so this object holds the value.
        /// </summary>
        private void SetTPInput(ref CostObject co, string coDefInternalName, string inputInternalName, Application inApp, double val)
        {
            CostObjectDefinition cod = inApp.CostObjectDefinitions.ItemByInternalName(coDefInternalName);
            InputDefinition indef = cod.InputDefinitions.ItemByInternalName(inputInternalName);
            Input input = co.Inputs.ItemByName(indef.Name);
            if (input.IsInheritanceAvailable)
            {
                input.IsInherited = false;
            }
            input.Value = val;
        }
        private void SetTPInputFromSelectionList(ref CostObject co, string coDefInternalName, string inputInternalName, Application inApp, string val)
        {
            CostObjectDefinition cod = inApp.CostObjectDefinitions.ItemByInternalName(coDefInternalName);
            InputDefinition indef = cod.InputDefinitions.ItemByInternalName(inputInternalName);
            Input input = co.Inputs.ItemByName(indef.Name);
            if (input.IsInheritanceAvailable)
            {
                input.IsInherited = false;
            }
            
            
            // Only an exact, case-sensitive name match is written; otherwise the input keeps its
            // value.
            foreach (Selection v in input.Selections)
            {
                
                if (v.Name == val)
                {
                    input.Value = v.Name;
                    break;
                }
            }
        }
        void WriteToFile(string msg)
        {
        }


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
        /// inputData values are typed object, so calls on them bind to this overload, and a null
        /// value throws NullReferenceException.
        /// </summary>
        private string GetStr(object val)
        {
            return val.ToString();
        }
    }
}
