/*
 * Builds a TruePlanning project from capability SRR data, calibrates it, and exports it before and
 * after calibration; it can also read worksheet grid data back from a saved project.
 * CreateTPProjectForCap maps the input dictionary onto worksheet sets, input definitions and
 * activities. It then creates a folder with one assembly per capability and one software component
 * per language. PerformCalibration then bisects each object's Functional Complexity toward its
 * share of the estimated hours. SetTPInput and SetTPInputFromSelectionList write single inputs
 * after breaking inheritance, and each public method opens its own Application and closes it
 * before returning.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TruePlanningApi_16_1;

namespace CalmeBexApiBL
{
	public class TP2016SR1Bridge : ITruePlanningBridge
	{
		/// <summary>
		/// Create a TruePlanning Project to be calibrated based on Capability SRR Data   assume the SRR fields are at the top
		/// </summary>
		public SortedDictionary<string, List<CalibrationAttemptData>> CreateTPProjectForCap(string fileSavePath, string projName, ref SortedDictionary<string, Capability> caps, SortedDictionary<string, SortedDictionary<string, object>> inputData, ISrrCailbrationEngine calibrationEngine, List<SrrTPActivity> devActs)
		{
			Application app = new Application();

			// Create a project
			GlobalEscalation e = app.GlobalEscalations.ItemByName("United States Escalation Table (2013)");
			Country c = app.Countries.ItemByName("United States");
			Project p = app.NewProject(projName, c, e);
			try
			{

			// Keyed by assembly name, each list holds the assembly first and then its software
			// components in creation order; the calibration loop relies on that order and looks
			// entries up by the caps key, so the assembly name must equal that key.
			SortedDictionary<string, List<CostObject>> capCosts = new SortedDictionary<string, List<CostObject>>();
			SortedDictionary<string, List<CalibrationAttemptData>> retObj = new SortedDictionary<string, List<CalibrationAttemptData>>();


			// Maps each worksheet set name to the cost object names that use it, so activity
			// multipliers can later be written into the matching worksheet set.
			SortedDictionary<string, List<string>> worksheetCostObjectDataMap = new SortedDictionary<string, List<string>>();
			string worksheetAssemblyAttrName = "WorksheetSet Name";

			List<string> relevantCOs = new List<string>() { "Assembly", "Software Component" };
			foreach (var item in inputData)
			{
				if(!item.Value.ContainsKey(worksheetAssemblyAttrName))
				{
					continue;
				}

				string worksheetName = GetStr(item.Value[worksheetAssemblyAttrName]);

				if (!worksheetCostObjectDataMap.ContainsKey(worksheetName))
				{
					worksheetCostObjectDataMap.Add(worksheetName, new List<string>());
				}

				// Only Assembly and Software Component entries are kept, and each only once per
				// worksheet, but a worksheet name read from any other entry still gets an empty
				// list and therefore a worksheet set.
				if(!worksheetCostObjectDataMap[worksheetName].Contains(item.Key) && relevantCOs.Contains(item.Key))
				{
					worksheetCostObjectDataMap[worksheetName].Add(item.Key);
				}
			}

			foreach(var item in worksheetCostObjectDataMap)
			{
				// One worksheet set is created per distinct name, using the project's country and
				// its copy of the chosen escalation table.
				p.WorksheetSets.New(item.Key, p.Country, p.Escalations.ItemByName(e.Name));
			}

			SortedDictionary<string, SortedDictionary<string,string>> costObjInputMap = new SortedDictionary<string, SortedDictionary<string, string>>();
			
			SortedDictionary<string, List<string>> costObjActMap = new SortedDictionary<string, List<string>>();


			// build cost objects inputs as defined in the inputData
            foreach (CostObjectDefinition curCoDef in app.CostObjectDefinitions)
            {
                // ignore any Cost Object that isn't in the set of supported Cost Objects
                if (!inputData.ContainsKey(curCoDef.Name))
                    continue;

				if (!costObjInputMap.ContainsKey(curCoDef.Name)) costObjInputMap.Add(curCoDef.Name, new SortedDictionary<string, string>());
                // add the name of the Cost Object
                WriteToFile($"\"CO\",\"{curCoDef.InternalName}\",\"\",\"\"");

                // add all the inputs
                foreach (InputDefinition curInput in curCoDef.InputDefinitions)
                {
                    // determine if we want to change calibration input
                    if (inputData[curCoDef.Name].ContainsKey(curInput.Name))
                    {
						if(!costObjInputMap[curCoDef.Name].ContainsKey(curInput.Name))
						{
							// Maps the input's display name, which is the key used in inputData,
							// to its internal name, which SetTPInput expects.
							costObjInputMap[curCoDef.Name].Add(curInput.Name, curInput.InternalName);
						}
                    }

                    // always add input
                    WriteToFile($"\"{curInput.Name}\",\"{curInput.InternalName}\"");
                }


				// start adding activities
				if (!costObjActMap.ContainsKey(curCoDef.Name)) costObjActMap.Add(curCoDef.Name, new List<string>());
				ActivityDefinitions aDefs = curCoDef.ActivityDefinitions;
				foreach (ActivityDefinition aDef in aDefs)
				{
					// Only activities that have a value in inputData are recorded; their
					// multipliers are applied to the worksheet sets further down.
					if(inputData[curCoDef.Name].ContainsKey(aDef.Name)) costObjActMap[curCoDef.Name].Add(aDef.Name);
				}
            }



			CostObjectDefinition curCoDefCap = app.CostObjectDefinitions.ItemByInternalName("Folder");
			// caps must not be empty, because First throws on an empty dictionary; the folder
			// takes its name from the first capability's release number.
			CostObject Cap = p.CostObjects[0].New(curCoDefCap, caps.First().Value.GetValueByAttribute("Release Number (Text)"), InsertAs.Child);

			int counter = 1;
			// create a project rooted in the CAP with a bunch of copies of the Inputs with constants already assigned
			foreach (var item in caps)
			{
				CostObjectDefinition curCoDef = app.CostObjectDefinitions.ItemByInternalName("Assembly");
				CostObject asCo = Cap.New(curCoDef, item.Value.Name, InsertAs.Child);

				capCosts.Add(asCo.Name, new List<CostObject>(){
						asCo
					});

				string inputDefName = curCoDef.Name;
				// When the Assembly entry names a worksheet set, inheritance is turned off so the
				// assembly uses that set and not its parent's.
				if(inputData[inputDefName].ContainsKey(worksheetAssemblyAttrName))
				{
					asCo.IsWorksheetSetInherited = false;
					asCo.WorksheetSet = p.WorksheetSets.ItemByName(GetStr(inputData[inputDefName][worksheetAssemblyAttrName]));
				}

				foreach (var input in costObjInputMap[inputDefName])
				{
					string taName = input.Value;
					string taVal = GetStr(inputData[inputDefName][input.Key]);

					double theVal = 0;

					// Assembly inputs whose text does not parse as a number are skipped, which
					// leaves the TruePlanning default in place.
					if(double.TryParse(taVal, out theVal)) SetTPInput(ref asCo, inputDefName, taName, app, theVal);

				}

				curCoDef = app.CostObjectDefinitions.ItemByName("Software Component");
				inputDefName = curCoDef.Name;

				foreach (var lang in item.Value.langs)
				{
					if(lang.LanguageName == null)
					{
						// A language row without a name cannot form the component name or match
						// the per-language lists, so the whole run stops here.
						throw new Exception($"The SRR form is malformed. Please correct the formatting. Please examine the following capability: {item.Key}");
					}

					CostObject sofCo = asCo.New(curCoDef, item.Value.Name + " " +  lang.LanguageName, InsertAs.Child);

					capCosts[asCo.Name].Add(sofCo);

					if(inputData[inputDefName].ContainsKey(worksheetAssemblyAttrName))
					{
						sofCo.IsWorksheetSetInherited = false;
						sofCo.WorksheetSet = p.WorksheetSets.ItemByName(GetStr(inputData[inputDefName][worksheetAssemblyAttrName]));
					}

					double reusedCalc = 0;

					// The first sum only decides the branch: if it is below 1, Reused is 1;
					// otherwise it is 5% of unmodified code, rounded to even. For example, New
					// 200, Modified 30 and Unmodified 1000 give 280, so Reused is 50; all zeros
					// give 0, so Reused is 1.
					reusedCalc = lang.NewCode + lang.ModifiedCode + Math.Round(lang.UnmodifiedCode * .05);
					reusedCalc = reusedCalc < 1 ? 1 : Math.Round(lang.UnmodifiedCode * .05, 0);

					SetTPInput(ref sofCo, inputDefName, "New_Code_Size", app, (double) lang.NewCode);
					// Adapted size is modified plus deleted code, and deleted code is also set on
					// its own input.
					SetTPInput(ref sofCo, inputDefName, "Adapted_Code_Size", app, (double) lang.ModifiedCode + lang.DeletedCode);
					SetTPInput(ref sofCo, inputDefName, "Reused_Code_Size", app, (double) reusedCalc);
					SetTPInput(ref sofCo, inputDefName, "Deleted_Code_Size", app, (double) lang.DeletedCode);
					// The language is set only if a selection in the list has exactly this name;
					// otherwise the input keeps its value.
					SetTPInputFromSelectionList(ref sofCo, "Software Component", "Language", app, (string) lang.LanguageName);

					foreach (var input in costObjInputMap[inputDefName])
					{
						string taName = input.Value;
						string taVal = GetStr(inputData[inputDefName][input.Key]);

						double theVal = 0;

						if (double.TryParse(taVal, out theVal))
						{
							SetTPInput(ref sofCo, inputDefName, taName, app, theVal);
						}
						else if(taVal.Contains(';'))
						{ 
							// A value such as "3%; 5% (C, Java)" becomes "3%; 5% ;C, Java" after
							// this and the next line. Split gives the default "3", the value "5"
							// for the listed languages, and the list "C, Java". Without a
							// language list the default applies to every language.
							bool hasLangList = taVal.Contains('(');
							taVal = taVal.Replace('(',';');
							if (hasLangList) taVal = taVal.Remove(taVal.Length-1);
							string[] splitStr = taVal.Split(';');
							taVal = splitStr[0].Trim();
							string taVal2 = splitStr[1].Trim();
							// Only the last character is removed, so the percent sign must come at
							// the end of each part.
							if (taVal.Contains("%")) taVal = taVal.Remove(taVal.Length - 1);
							if (taVal2.Contains("%")) taVal2 = taVal2.Remove(taVal2.Length - 1);


							string langz = splitStr.Length > 2 ? splitStr[2].Trim() : string.Empty;
							// With no language list, langz is empty and splits to a single empty
							// entry, so no language matches and the default value is used.
							List<string> langz2 = langz.Split(',').ToList();
							for(int i = 0 ; i <= langz2.Count() - 1; i++)
							{
								langz2[i] = langz2[i].Trim().ToLower();
							}


							theVal = 0;
							if(langz2.Contains(lang.LanguageName.ToLower()))
							{
								if(double.TryParse(taVal2, out theVal)) SetTPInput(ref sofCo, inputDefName, taName, app, theVal);
							}
							else
							{
								if (double.TryParse(taVal, out theVal)) SetTPInput(ref sofCo, inputDefName, taName, app, theVal);
							}

						}
						else
						{
							// Text that is neither a number nor a semicolon form is treated as a
							// selection-list name.
							SetTPInputFromSelectionList(ref sofCo, inputDefName, taName, app, taVal);
						}


					}
				}

				counter++;

			}


			foreach(var item in worksheetCostObjectDataMap)
			{
				string worksheetName = item.Key;

				WorksheetSet tempWs = p.WorksheetSets.ItemByName(worksheetName);
				
				foreach(var listItemCO in item.Value)
				{

					if(costObjActMap.ContainsKey(listItemCO))
					{
						List<string> acts = costObjActMap[listItemCO];

						foreach(var act in acts)
						{
							double mult = 0;
							string actVal = GetStr(inputData[listItemCO][act]);
							// Non-numeric activity values are skipped; the worksheet cost object
							// and activity are looked up by their display names.
							if (double.TryParse(actVal, out mult))
							{
								WorksheetCostObject tempWsCo = tempWs.WorksheetCostObjects.ItemByName(listItemCO);
								WorksheetActivity tempWsAct = tempWsCo.WorksheetActivities.ItemByName(act);

								tempWsAct.Multiplier = mult;
							} 

						}
					}
				}
			}


			string appendageString = GetDateTimeForFileName();
			string folderstr = "\\" + projName + "_" + appendageString;
			// The uncalibrated project is exported first, under a folder name made from the
			// project name and a timestamp.
			p.Export(folderstr, fileSavePath);

			p.Calculate();

			int maxIterations = 100;
			// A tolerance of .005 accepts results within half a percent of the target; for
			// example, a target of 400 accepts anything from 398 to 402.
			double tolerance = .005;
			double totalEstimatedHours = 0;
			// The sum of Hours across all development activities is the estimate that each
			// capability's percent is applied to.
			foreach (var item in devActs)
			{
				double temp = item.GetTotalByCellName("Hours");
				totalEstimatedHours += temp;
			}

			// for each Software Assembly in the CAP
			foreach (KeyValuePair<string, Capability> item in caps)
			{
				string curtAsName = item.Key;

				// add the names assemblies and languages to the list
				retObj.Add(curtAsName, new List<CalibrationAttemptData>());
				// assembly calibrattion data
				retObj[curtAsName].Add(new CalibrationAttemptData()
				{
					CapabilityName = curtAsName,
					CostObjectName = curtAsName,
					InputName = "Functional Complexity",
					MaxIteraions = maxIterations,
					Tolerance = tolerance,
				});

				// A capability without a usable percent gets a comment on its assembly record and
				// is skipped, so its components get no calibration records.
				var curCapPercentArr = item.Value.CapAttributes.Where(z => z.Name == "Percent of Total Build (Number)");
				if (curCapPercentArr.Count() == 0)
				{
					retObj[curtAsName].First().Comment = "Cabablity data malformed, could not find precent of total build";
					continue;
				}
				double curCapPercent = 0;
				if( !double.TryParse(curCapPercentArr.First().Value.ToString(), out curCapPercent))
				{
					retObj[curtAsName].First().Comment = "Capability's Percent of build not found";
					continue;
				}

				if (!capCosts.ContainsKey(curtAsName))
					throw new Exception($"Assembly {curtAsName} not found in list of assemblies when performing calculations");

				CostObject parentAssembly = capCosts[curtAsName].First();
				double totalAssemblyHours = parentAssembly.Metrics.ItemByName("Total Labor Hours").Value;
				// Zero TruePlanning hours would cause a division by zero when the shares are
				// computed below, so the capability is skipped.
				if (totalAssemblyHours == 0)
				{
					retObj[curtAsName].First().Comment = "TruePlanning Hours = 0, cannot calibrate";
					continue;
				}



				CostObject parentCO = null;
				CalibrationAttemptData parentCalibData = null;
				foreach (CostObject curCO in capCosts[curtAsName])
				{
					bool isAssembly = false;
					CalibrationAttemptData curCalibData = null;
					// The assembly is the list entry whose name equals the caps key; every other
					// entry is one of its software components.
					if (curCO.Name == curtAsName)
					{
						isAssembly = true;
						curCalibData = retObj[curtAsName].First();

						// setup the calibration data for the current Cost Object
						curCalibData.CapabilityHours = curCapPercent * totalEstimatedHours;
						parentCO = curCO;
						parentCalibData = curCalibData;

						// setup the calibration data for when give top inputs data
						double sumOfAct = 0;
						foreach (Activity itemCoActivity in curCO.Activities)
							sumOfAct = sumOfAct + itemCoActivity.LaborRequirement;

						curCalibData.StartHours = sumOfAct;
						// The share uses the assembly's own activity hours against its total; for
						// example, percent 0.2 and 10000 estimated hours give 2000 capability
						// hours, and 1000 of 5000 assembly hours give 0.2, so the target is 400.
						// The percent is used as a fraction exactly as read.
						curCalibData.CalculatedPercent = sumOfAct / totalAssemblyHours;
						curCalibData.TargetHours = curCalibData.CalculatedPercent * curCalibData.CapabilityHours;
						curCalibData.TotalAssemblyHours = totalAssemblyHours;

					}
					else
					{

						curCalibData = new CalibrationAttemptData()
						{
							CapabilityName = curtAsName,
							CostObjectName = curCO.Name,
							InputName = "Functional Complexity",
							MaxIteraions = maxIterations,
							Tolerance = tolerance,
						};
						retObj[curtAsName].Add(curCalibData);

						// setup the calibration data for the current Cost Object
						curCalibData.CapabilityHours = curCapPercent * totalEstimatedHours;

						// setup the calibration data for when give top inputs data
						curCalibData.StartHours = curCO.LaborRequirement;
						curCalibData.CalculatedPercent = (double)curCalibData.StartHours / totalAssemblyHours;
						curCalibData.TargetHours = curCalibData.CalculatedPercent * curCalibData.CapabilityHours;
						curCalibData.TotalAssemblyHours = totalAssemblyHours;

						// Components are calibrated at once, in list order, and each run
						// recalculates the whole project.
						PerformCalibration(isAssembly, tolerance, maxIterations, curCO, p, ref curCalibData);

						// The calibrated value goes back onto the language row whose name plus
						// language equals the component name.
						var progLangQueryCurrRec = item.Value.langs.Where(z => z.Name + " " + z.LanguageName == curCO.Name);
						if(progLangQueryCurrRec.Count() > 0)
						{
							var currRec = progLangQueryCurrRec.First();
							currRec.CalibratedInput = curCalibData.EndInputValue;
						}
					}

				}

				// The assembly is calibrated only after all its components, so its activity hours
				// are searched with the component inputs already fixed.
				if (parentCO != null && parentCalibData != null)
				{
					PerformCalibration(true, tolerance, maxIterations, parentCO, p, ref parentCalibData);
				}

			}


			appendageString = GetDateTimeForFileName();
			folderstr = "\\" + projName + "_Calibrated_" + appendageString;
			// The cost object at index 1 gets a _Calibrated suffix before the second export, and
			// that name is part of the saved project.
			string assemblyName = p.CostObjects[1].Name;

			assemblyName = assemblyName + "_Calibrated";
			p.CostObjects[1].Name = assemblyName;

			p.Export(folderstr, fileSavePath);

			return retObj;
			}
			finally
			{
				// The project and application are closed even when building or calibrating throws.
				p.Close();
				app.CloseApplication();
			}
		}


		/// <summary>
		/// For a file 
		/// </summary>
		public Tuple<object[,], object[,], object[,]> GetWorksheetData(string fileName)
		{
			Application app = new Application();
			Project project = app.OpenProject(fileName);
			project.Calculate();

			string tableName = @"CWorksheetDataViewLogic";

			// The grid options name the worksheet data view and tie it to this project through its
			// Id before the data set is fetched.
			GridOptions gridOption = app.NewGridOptions(tableName);
			gridOption.SetFeatureValue("ProjectToken", project.Id);

			app.GetGridOptions(gridOption);

			DataSet retf = app.GetDataSet(gridOption);

			object[,] columns = (object[,])retf.GetColumnDescriptor(0);
			object[,] rows = (object[,])retf.GetRowDescriptor(0);
			object[,] dataGrr = (object[,])retf.GetGrid(0);

			project.Close();
			app.CloseApplication();



			// The tuple holds rows first, then columns, then the grid cells, which is a different
			// order from the one they were read in.
			return new Tuple<object[,], object[,], object[,]>(rows, columns, dataGrr);
		}

		/// <summary>
		/// Bisects Functional Complexity between .5 and 50 until the measured hours fall within the
		/// tolerance band around TargetHours, or until the iteration limit is reached. For an
		/// assembly the hours are the sum of its activity labor; for any other object they are the
		/// Total Labor Hours metric.
		/// </summary>
		private void PerformCalibration(bool isAssembly, double tolerance, int iterations, CostObject curCO, Project p, ref CalibrationAttemptData curCalibData)
		{
			Input curInput = curCO.Inputs.ItemByName("Functional Complexity");
			Metric curMetric = curCO.Metrics.ItemByName("Total Labor Hours");
			Activities curActs = curCO.Activities;


			double targetHours = curCalibData.TargetHours;
			double targetHigh = targetHours + tolerance * targetHours;
			double targetLow = targetHours - tolerance * targetHours;
			// The name maxInput holds the low bound and minInput the high bound; the search
			// assumes hours rise as the input rises.
			double maxInput = .5;
			double minInput = 50;
			// The first trial value is (50 - .5) / 2 = 24.75; if the hours are too high, the next
			// value is (24.75 + .5) / 2 = 12.625, and if they are too low it is (24.75 + 50) / 2 =
			// 37.375.
			double tempVal = (minInput - maxInput) / 2;
			double calcTempVal = 0;
			int maximumIterations = 0;

			// The original value is recorded before it is overwritten; the project keeps the last
			// trial value, and that value is what gets exported.
			curCalibData.StartInputValue = curInput.Value;
			// get starting input value
			curInput.Value = tempVal;
			p.Calculate();
			if (isAssembly)
			{
				calcTempVal = 0;
				foreach (Activity item in curActs)
					calcTempVal = calcTempVal + item.LaborRequirement;
			}
			else
			{
				calcTempVal = (double)curMetric.Value;
			}


			// calculate "tempVal" & the associated current hours until we are within a tollerance of target or we a are out of iterations
			while ((calcTempVal < targetLow || calcTempVal > targetHigh) && maximumIterations < iterations)
			{

				if (calcTempVal > targetHigh)
				{

					minInput = tempVal;

					tempVal = (minInput + maxInput) / 2;


				}
				else
				{
					maxInput = tempVal;

					tempVal = (minInput + maxInput) / 2;
				}

				curInput.Value = tempVal;
				p.Calculate();
				if (isAssembly)
				{
					calcTempVal = 0;
					foreach (Activity item in curActs)
						calcTempVal = calcTempVal + item.LaborRequirement;
				}
				else
				{
					calcTempVal = (double)curMetric.Value;
				}

				maximumIterations++;
			}

			curCalibData.UsedIterations = maximumIterations;

			curCalibData.EndInputValue = curInput.Value;
			if (isAssembly)
			{
				curCalibData.EndHours = 0;
				foreach (Activity item in curActs)
					curCalibData.EndHours = curCalibData.EndHours + item.LaborRequirement;
			}
			else
			{
				curCalibData.EndHours = (double)curMetric.Value;
			}

			// Success is judged only by the iteration count, so any run that uses all the
			// iterations is marked unsuccessful.
			if (maximumIterations == iterations)
				curCalibData.Comment = "Calbiratation was not successfull";
			else
				curCalibData.Comment = "OK";
		}

		#region Helper Methods

		/// <summary>
		/// Get string represntation of a timestamp based on the current DateTime
		/// </summary>
		/// <returns></returns>
		private string GetDateTimeForFileName()
		{
			// Returns year_MM_dd_HHmmss with each part zero-padded to two digits. DateTime.Now is
			// read separately for each part, so a call made just as the second changes can mix two
			// different times.
			var month = DateTime.Now.Month.ToString();
			if (DateTime.Now.Month < 10)
			{
				month = "0" + DateTime.Now.Month.ToString();
			}
			var day = DateTime.Now.Day.ToString();
			if (DateTime.Now.Day < 10)
			{
				day = "0" + DateTime.Now.Day.ToString();
			}
			var hour = DateTime.Now.Hour.ToString();
			if (DateTime.Now.Hour < 10)
			{
				hour = "0" + DateTime.Now.Hour.ToString();
			}
			var minute = DateTime.Now.Minute.ToString();
			if (DateTime.Now.Minute < 10)
			{
				minute = "0" + DateTime.Now.Minute.ToString();
			}
			var second = DateTime.Now.Second.ToString();
			if (DateTime.Now.Second < 10)
			{
				second = "0" + DateTime.Now.Second.ToString();
			}

			return string.Format("{0}_{1}_{2}_{3}{4}{5}", DateTime.Now.Year, month, day, hour, minute, second);
		}

		/// <summary>
		/// Resolves the input through the definition's internal name and then its display name, and
		/// breaks inheritance where that is possible, so the value stays on this object instead of
		/// coming from its parent.
		/// </summary>
		private void SetTPInput(ref CostObject co, string coDefInternalName, string inputInternalName, Application inApp, double val)
		{
			CostObjectDefinition curCoDef = inApp.CostObjectDefinitions.ItemByInternalName(coDefInternalName);
			InputDefinition curInDef = curCoDef.InputDefinitions.ItemByInternalName(inputInternalName);

			var curInput = co.Inputs.ItemByName(curInDef.Name);

			if (curInput.IsInheritanceAvailable)
			{
				curInput.IsInherited = false;
			}

			curInput.Value = val;
		}

		private void SetTPInputFromSelectionList(ref CostObject co, string coDefInternalName, string inputInternalName, Application inApp, string val)
		{
			CostObjectDefinition curCoDef = inApp.CostObjectDefinitions.ItemByInternalName(coDefInternalName);
			InputDefinition curInDef = curCoDef.InputDefinitions.ItemByInternalName(inputInternalName);

			var curInput = co.Inputs.ItemByName(curInDef.Name);

			if (curInput.IsInheritanceAvailable)
			{
				curInput.IsInherited = false;
			}

			// The match is exact and case-sensitive; if nothing matches, the input's value is left
			// as it was.
			foreach (Selection item in curInput.Selections)
			{
				if (item.Name == val) curInput.Value = item.Name;
			}
		}

		private void WriteToFile(string msg)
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
		/// The inputData values are typed as object, so calls with them always resolve to this
		/// overload; a null value throws on ToString.
		/// </summary>
		private string GetStr(object val)
		{
			return val.ToString();
		}

		#endregion

	}
}
