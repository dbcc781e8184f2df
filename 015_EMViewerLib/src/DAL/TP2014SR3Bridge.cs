/*
 * Connects to a COM planning application, keeps one login session and one open project, and turns
 * that project's cost objects, activities and resources into the viewer's domain trees. The fields
 * _tpApp, _tpSes and _tpProj carry state between calls, so callers must run things in order: open
 * the application (with or without a session), open a project by name and owner or from a file,
 * fill trees or read values, then close the project and the application. A PBS tree list can be
 * built in two ways. FillPbsTreeListFromDB joins five SQL result sets loaded into one DataSet, and
 * FillPbsTreeListOrig walks the API object model. FillPbsTreeList chooses between them through a
 * marker file and a test query. Small helpers map API enums or database type strings onto domain
 * enums and flags, build the SQL connection string from the named connection, and write to an
 * optional log.
 */
using Microsoft.CSharp.RuntimeBinder;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Data.SqlClient;
using System.Data;
using DataSet = System.Data.DataSet;
using EMViewerLib.Domain;
using System.Text.RegularExpressions;
using System.Globalization;
using EMViewerLib.DAL;

namespace EMViewerLib.DAL
{
	public class TP2014SR3Bridge : ITruePlanningBridge
	{
		/// <summary>
		/// Application object created by OpenTruePlanning or OpenTruePlanningNoSession and dropped
		/// by CloseTruePlanning; GetConnectionString, GetFirstConnectionName and the activity-type
		/// lookup in FillPbsTreeListOrig read it.
		/// </summary>
		TruePlanningApi_16_0.IApplication _tpApp;
		/// <summary>
		/// Logged-in session. It is null when no connection is listed, when login failed with an
		/// "Unable to connect" message, or after OpenTruePlanningNoSession; OpenProject and
		/// GetProjectList then do nothing.
		/// </summary>
		TruePlanningApi_16_0.Session _tpSes;
		/// <summary>
		/// The single project that the tree builders, lookups and SQL queries work on; set by
		/// OpenProject or OpenProjectFromFile and set to null by CloseProject.
		/// </summary>
		TruePlanningApi_16_0.Project _tpProj;
		/// <summary>
		/// Name looked up in _tpApp.Connections by GetConnectionString, so SetConnectionName must
		/// run before any database method.
		/// </summary>
		private string ConnectionName;
		/// <summary>
		/// Set only through SetLog. LogMsg checks it for null, but FillPbsTreeList, CanConnectDB
		/// and GetConnectionString call AddMessage directly, so SetLog must run before those.
		/// </summary>
		Domain.IEMVLog log;
		/// <summary>
		/// Handed to every PBSTreeAct that either tree builder creates.
		/// </summary>
		LaunchPadUtility.IStringMapper myStringMapper;
		/// <summary>
		/// Static, so every instance shares it; each IsTPLicensed call replaces it.
		/// </summary>
		static LicenseManager.CPLicenseManager m_licenseManager = null;


		/// <summary>
		/// Takes the string mapper from the factory's current mapper.
		/// </summary>
		public TP2014SR3Bridge()
		{
			myStringMapper = LaunchPadUtility.StringMapperFactory.GetCurrentMapper();
		}
		/// <summary>
		/// Uses the string mapper supplied by the caller instead of the factory's.
		/// </summary>
		public TP2014SR3Bridge(LaunchPadUtility.IStringMapper sm)
		{
			myStringMapper = sm;
		}
		public void SetLog(IEMVLog inLog)
		{
			log = inLog;
		}

		/// <summary>
		/// Always replaces the application object, then logs in with the first listed connection. A
		/// login exception whose message contains "Unable to connect" is logged and leaves _tpSes
		/// null, so the caller can go on without a session; any other exception propagates. With no
		/// connections the session is also null.
		/// </summary>
		public void OpenTruePlanning()
		{
			_tpApp = new TruePlanningApi_16_0.Application();
			if (_tpApp.Connections.Count > 0)
			{
				try
				{
					_tpSes = _tpApp.Login(_tpApp.Connections[0]);
				}
				catch (Exception e)
				{
					if (e.Message.Contains("Unable to connect"))
					{
						_tpSes = null;
						LogMsg(string.Format("TP2014_SR3Bridge: TP Login Error: {0}", e.ToString()), LaunchPadUtility.UtilityCollection.DEBUG_NORMAL);
					}
					else
					{
						throw;
					}
				}
			}
			else
			{
				_tpSes = null;
			}
		}
		/// <summary>
		/// Opens the application without logging in, so only file-based opening and
		/// application-level calls are usable afterwards; session-based calls return early or
		/// return an empty result.
		/// </summary>
		public void OpenTruePlanningNoSession()
		{
			_tpApp = new TruePlanningApi_16_0.Application();
			_tpSes = null;
		}
		/// <summary>
		/// Finds the session project whose Name and OwnerName both equal td's. It returns silently,
		/// leaving _tpProj unchanged, when there is no session or when the number of matches is not
		/// exactly one. A found project is opened and calculated so later reads see computed
		/// values; a locked project throws instead.
		/// </summary>
		public void OpenProject(TPProjectDetails td)
		{
			if (_tpSes == null)
				return;

			var projList = from TruePlanningApi_16_0.Project q in _tpSes.Projects
						   where q.Name == td.Name &&
						   q.OwnerName == td.Owner
						   select q;

			// Two projects with the same name and owner are handled like no match, because exactly
			// one match is required.
			if (projList.Count() != 1)
				return;

			_tpProj = projList.First();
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
		/// <summary>
		/// Opens td.FileName through the application object with both optional arguments left as
		/// Missing, then calculates it. No session is needed, but the application must be open or
		/// the call returns without effect.
		/// </summary>
		public void OpenProjectFromFile(TPProjectDetails td)
		{
			if (_tpApp == null)
				return;

			_tpProj = _tpApp.OpenProject(td.FileName, System.Reflection.Missing.Value, System.Reflection.Missing.Value);
			_tpProj.Calculate();
		}

		/// <summary>
		/// Sorts cost objects by definition name. The object whose definition internal name is
		/// "System Folder" gives gcoNode its name. Every other definition name becomes one child,
		/// built from the first cost object of that definition in sorted order. Example: objects of
		/// definitions B, A, A yield children A then B, and A takes its activities from the first A
		/// object.
		/// </summary>
		public void FillGlobalCOTree(ref GCOTreeCostObject gcoNode)
		{
			// Serves as a set of definition names already added; the value only repeats the key.
			Dictionary<string, string> nDict = new Dictionary<string, string>();
			foreach (TruePlanningApi_16_0.CostObject co in _tpProj.CostObjects.Cast<TruePlanningApi_16_0.CostObject>().OrderBy(x => x.Definition.Name))
			{
				if (co.Definition.InternalName == "System Folder")
				{
					gcoNode.Name = co.Name;
					gcoNode.InternalName = co.Definition.InternalName;
				}
				else
				{
					if (!nDict.Keys.Contains(co.Definition.Name))
					{
						nDict.Add(co.Definition.Name, co.Definition.Name);
						GCOTreeCostObject gcoNewCO = new GCOTreeCostObject();
						gcoNewCO.Name = co.Definition.Name;
						gcoNewCO.InternalName = co.Definition.InternalName;

						foreach (TruePlanningApi_16_0.Activity act in co.Activities)
						{
							GCOTreeActivity gcoAct = new GCOTreeActivity();
							gcoAct.Name = act.Definition.Name;
							gcoAct.InternalName = act.Definition.InternalName;

							foreach (TruePlanningApi_16_0.Resource res in act.Resources)
							{
								GCOTreeResource gcoRes = new GCOTreeResource();
								gcoRes.Name = res.Definition.Name;
								gcoRes.InternalName = res.Definition.InternalName;

								// Only Labor, Material and OtherCost are mapped; any other
								// resource type becomes Undefined.
								if (res.Definition.ResourceType == TruePlanningApi_16_0.ResourceTypes.Labor)
									gcoRes.Type = GCOTreeResource.ResourceType.Labor;
								else if (res.Definition.ResourceType == TruePlanningApi_16_0.ResourceTypes.Material)
									gcoRes.Type = GCOTreeResource.ResourceType.Material;
								else if (res.Definition.ResourceType == TruePlanningApi_16_0.ResourceTypes.OtherCost)
									gcoRes.Type = GCOTreeResource.ResourceType.Other;
								else
									gcoRes.Type = GCOTreeResource.ResourceType.Undefined;

								gcoAct.AddResource(gcoRes);
							}
							gcoNewCO.AddActivity(gcoAct);
						}

						gcoNode.AddChild(gcoNewCO);
					}
				}
			}
		}
		public void CloseProject()
		{
			// _tpProj is used without a null check, so a project must be open.
			_tpProj.Close();
			_tpProj = null;
		}
		public void CloseTruePlanning()
		{
			// Logs out only when a session exists, then drops both references so the next Open
			// call starts fresh.
			if (_tpSes != null)
				_tpSes.Logout();
			_tpSes = null;
			_tpApp = null;
		}

		/// <summary>
		/// Looks the cost object up by the Guid's default string form; the catch rethrows, so
		/// lookup failures reach the caller unchanged.
		/// </summary>
		public string GetCOName(Guid Id)
		{
			TruePlanningApi_16_0.CostObject co = null;
			try
			{
				co = _tpProj.CostObjects.ItemById(Id.ToString());
			}
			catch
			{
				throw;
			}
			return co.Name;
		}
		public string GetNoteInfoFromCO(Guid Id)
		{
			// Uses the same lookup by Guid string as GetCOName and returns the cost object's note.
			TruePlanningApi_16_0.CostObject co = _tpProj.CostObjects.ItemById(Id.ToString());
			return co.Note;
		}

		public string GetOpenProjectName()
		{
			// Empty string when no project is open.
			string res = string.Empty;
			if (_tpProj != null)
				res = _tpProj.Name;
			return res;
		}
		public Guid GetOpenProjectdId()
		{
			// Guid.Empty when no project is open.
			Guid res = Guid.Empty;
			if (_tpProj != null)
				res = new Guid(_tpProj.Id);
			return res;
		}


		/// <summary>
		/// Both branches append cost objects to pbsTreeList.coList and need an open project. The
		/// database branch also needs SetConnectionName and SetLog to have run, since CanConnectDB
		/// and the queries build the connection string.
		/// </summary>
		public void FillPbsTreeList(ref PBSTreeList pbsTreeList, string appPath, LaunchPadUtility.LifeCylcleList lcList)
		{
			if (CanConnectDB(appPath))
			{
				log.AddMessage("TP2014SR3Bridge.FillPbsTreeList: using DB");
				FillPbsTreeListFromDB(ref pbsTreeList, lcList);
			}
			else
			{
				log.AddMessage("TP2014SR3Bridge.FillPbsTreeList: Not using DB");
				FillPbsTreeListOrig(ref pbsTreeList, lcList);
			}
		}

		public string GetOpenProjectCurrencySymbol()
		{
			// Empty string when no project is open.
			string symb = string.Empty;
			if (_tpProj != null)
			{
				symb =_tpProj.Country.CurrencySymbol;
			}
			return symb;
		}
		public void CalculateOpenProject()
		{
			// Does nothing when no project is open.
			if (_tpProj != null)
			{
				_tpProj.Calculate();

			}
		}

		/// <summary>
		/// Lists every session project sorted by name, or returns an empty list when the
		/// application or the session is missing. The TPVersion argument is copied unchanged into
		/// each entry.
		/// </summary>
		public List<TPProjectDetails> GetProjectList(string TPVersion)
		{
			List<TPProjectDetails> pList = new List<TPProjectDetails>();
			if ((_tpApp != null) && (_tpSes != null))
			{
				IEnumerable<TruePlanningApi_16_0.Project> p1 = from TruePlanningApi_16_0.Project q in _tpSes.Projects orderby q.Name select q;
				foreach (TruePlanningApi_16_0.Project p in p1)
				{
					TPProjectDetails td = new TPProjectDetails();
					td.Name = p.Name;
					td.Owner = p.OwnerName;

					string CurSymb = p.Country.CurrencySymbol;
					// N0 rounds again and adds group separators from the current culture. Example:
					// symbol "$" and cost 1234567.6 give "$1,234,568" under a culture that groups
					// with commas.
					td.EstimatedCost = string.Format("{0}{1:N0}", CurSymb, Math.Round(p.EstimatedCost));
					// A LastModified year before 1900 counts as never calculated and shows "--";
					// otherwise the date is shown in the current culture's short date format.
					if (Convert.ToDateTime(p.LastModified).Year < 1900)
						td.Calculated = "--";
					else
						td.Calculated = Convert.ToDateTime(p.LastModified).ToShortDateString();
					td.TPVersion = TPVersion;

					pList.Add(td);
				}
			}
			return pList;
		}
		public string GetFirstConnectionName()
		{
			// Empty string when the application is not open.
			string name = string.Empty;
			if (_tpApp != null)
			{
				name = _tpApp.Connections[0].Name;
			}
			return name;
		}


		/// <summary>
		/// Builds one PBSTreeCO per distinct cost object row, in tree order, from database tables
		/// instead of the object model. Rows are grouped by watching Ids change: a new cost object
		/// Id flushes the previous cost object, and a new activity Id closes the previous
		/// activity's totals. Each resource's totals and per-period lists come from colon-separated
		/// strings in resourcePeriodData. Totals roll up from resource to activity, while
		/// cost-object cost fields are left to PBSTreeCO.
		/// </summary>
		public void FillPbsTreeListFromDB(ref PBSTreeList pbsTreeList, LaunchPadUtility.LifeCylcleList lcList)
		{
			// The project's FiscalYear value is stored as FiscalMonth on every resource built
			// below.
			int fm = _tpProj.FiscalYear;
			//Read Data here
			DataSet myDS = new DataSet();

			// Each call adds one named table to myDS and filters by the open project's name and
			// owner, so all five must run before the tables are read below.
			GetCOTreeData(ref myDS);
			GetCOData(ref myDS);
			GetResourcePeriodData(ref myDS);
			GetInputData(ref myDS);
			GetMetricData(ref myDS);

			var coTreeTable = myDS.Tables["coTreeData"];
			var coTable = myDS.Tables["coData"];
			var resTable = myDS.Tables["resourcePeriodData"];
			var inputTable = myDS.Tables["inputData"];
			var metricTable = myDS.Tables["metricData"];

			// An empty resource period table is treated as an uncalculated project and throws
			// before any tree is built.
			if (resTable.Rows.Count < 1)
				throw new Exception("Project not calculated");

			// Distinct compares all seven anonymous-type fields, so rows repeated by the join
			// collapse into one.
			var cots = (from cod in coTreeTable.AsEnumerable()
						orderby cod.Field<int>("COOrder") ascending
						select new
						{
							Id = cod.Field<Guid>("CostObjectId"),
							COName = cod.Field<string>("COName"),
							CODefName = cod.Field<string>("CODefName"),
							COIntName = cod.Field<string>("COIntName"),
							COOrder = cod.Field<Int32>("COOrder"),
							COIndent = cod.Field<Int32>("COIndent"),
							EstCost = cod.Field<Double>("EstCost")
						}).Distinct();

			// The query is never null; an empty result returns without adding anything to the
			// list.
			if ((cots == null) || (cots.Count() < 1))
				return;

			// This counts cost objects. It is raised only when a previous cost
			// object is flushed, so the first cost object gets Order 1, the second 2, and so on.
			int coOrder = 1;
			// Guid.Empty as the starting value makes the first row always open a new cost object
			// and a new activity.
			Guid prevCO = Guid.Empty;
			Guid prevAct = Guid.Empty;

			PBSTreeCO treeCO = null;
			PBSTreeAct treeAct = null;
			PBSTreeResource treeRes = null;

			List<PBSTreeAct> actList = null;
			// Running totals for the current activity; they are written to treeAct when the
			// activity changes and after the loop.
			double actCostSum = 0;
			double actCostLaborSum = 0;
			double actLaborReqSum = 0;

			foreach (var co in cots)
			{

				// A new Id first hands the finished cost object, with its activity list, to coList
				// and then starts a new one.
				if (prevCO != co.Id)
				{
					if (treeCO != null)
					{
						treeCO.SetActList(actList);
						pbsTreeList.coList.Add(treeCO);
						coOrder++;
					}
					prevCO = co.Id;

					treeCO = new PBSTreeCO(log);
					treeCO.Id = co.Id;
					treeCO.Name = co.COName;
					treeCO.DefinitionName = co.CODefName;
					treeCO.InternalName = co.COIntName;
					treeCO.Indent = co.COIndent;
					treeCO.Order = coOrder;

					actList = new List<PBSTreeAct>();
					// Inputs for this cost object only, ordered by DisplayOrder.
					var inputs = (from cod in inputTable.AsEnumerable().Where(cod => cod.Field<Guid>("COId") == treeCO.Id)
								  orderby cod.Field<Int32>("DisplayOrder") ascending
								  select new
								  {
									  Name = cod.Field<string>("Name"),
									  Id = cod.Field<Guid>("Id"),
									  Note = cod.Field<string>("Notes"),
									  Value = cod.Field<string>("Value"),
									  Units = cod.Field<string>("Units"),
									  DataType = cod.Field<string>("DataType")
								  });

					List<PBSTreeInput> ins = new List<PBSTreeInput>();

					foreach (var inp in inputs)
					{
						PBSTreeInput piInput = new PBSTreeInput();
						piInput.Id = inp.Id;
						// The type here is DataTypes.ShortName as a string, so the string
						// overloads are used. Name, DefinitionName and InternalName all get the
						// one localized name the query returns.
						piInput.IsCurrencyType = IsInputCurrency(inp.DataType);
						piInput.IsHoursType = IsInputHoursBased(inp.DataType);
						piInput.Name = inp.Name;
						piInput.DefinitionName = inp.Name;
						piInput.InternalName = inp.Name;
						piInput.Note = inp.Note;
						piInput.Value = inp.Value;
						piInput.Unit = inp.Units;

						// Life-cycle status is looked up by cost object internal name plus input
						// name.
						piInput.IsLifeCycle = lcList.IsInputLifeCycle(treeCO.InternalName, piInput.InternalName);

						ins.Add(piInput);
					}
					treeCO.SetInputsList(ins);

					// Metrics come from the output table, filtered and ordered the same way as the
					// inputs.
					var metrics = (from cod in metricTable.AsEnumerable().Where(cod => cod.Field<Guid>("COId") == treeCO.Id)
								   orderby cod.Field<Int32>("DisplayOrder") ascending
								   select new
								   {
									   Name = cod.Field<string>("Name"),
									   Id = cod.Field<Guid>("Id"),
									   Value = cod.Field<string>("Value"),
									   Units = cod.Field<string>("Units"),
									   DataType = cod.Field<string>("DataType")
								   });

					List<PBSTreeMetric> ms = new List<PBSTreeMetric>();

					foreach (var me in metrics)
					{
						PBSTreeMetric piMetric = new PBSTreeMetric();
						piMetric.Id = me.Id;
						piMetric.IsCurrencyType = IsInputCurrency(me.DataType);
						piMetric.IsHoursType = IsInputHoursBased(me.DataType);
						piMetric.Name = me.Name;
						piMetric.DefinitionName = me.Name;
						piMetric.InternalName = me.Name;
						piMetric.Value = me.Value;
						piMetric.Unit = me.Units;

						piMetric.IsLifeCycle = lcList.IsMetricLifeCycle(treeCO.InternalName, piMetric.InternalName);

						ms.Add(piMetric);
					}
					treeCO.SetMetrics(ms);
				}

				// Activity and resource rows for the current cost object, ordered by ActOrder then
				// ResOrder, so each activity's resources are consecutive and the ActId check below
				// can group them.
				var cots_ac_re = (from cod in coTable.AsEnumerable().Where(cod => cod.Field<Guid>("CostObjectId") == treeCO.Id)
								  orderby cod.Field<Int32>("ActOrder") ascending, cod.Field<Int32>("ResOrder") ascending
								  select new
								  {
									  ActId = cod.Field<Guid>("Actid"),
									  ActName = cod.Field<string>("ActName"),
									  ActDefName = cod.Field<string>("ActDefName"),
									  ActIntName = cod.Field<string>("ActIntName"),
									  ActType = cod.Field<string>("ActType"),
									  ActOrder = cod.Field<Int32>("ActOrder"),
									  ActSD = cod.Field<DateTime?>("ActSD"),
									  ActED = cod.Field<DateTime?>("ActED"),
									  ResId = cod.Field<Guid>("ResId"),
									  ResName = cod.Field<string>("ResName"),
									  ResDefName = cod.Field<string>("ResDefName"),
									  ResIntName = cod.Field<string>("ResIntName"),
									  ResOrder = cod.Field<Int32>("ResOrder"),
									  ResType = cod.Field<string>("ResType")
								  });
				foreach (var cot in cots_ac_re.Distinct())
				{
					// treeAct survives across cost objects, so when the first activity of a new
					// cost object appears, the previous cost object's last activity gets its
					// totals here.
					if (prevAct != cot.ActId)
					{
						if (treeAct != null)
						{
							treeAct.EstimatedCost = actCostSum;
							treeAct.EstimatedCostLabor = actCostLaborSum;
							treeAct.LaborRequirement = actLaborReqSum;
						}
						actCostSum = 0;
						actCostLaborSum = 0;
						actLaborReqSum = 0;

						treeAct = new PBSTreeAct(myStringMapper, log);
						treeAct.Id = cot.ActId;
						treeAct.Name = cot.ActName;
						treeAct.DefinitionName = cot.ActDefName;
						treeAct.InternalName = cot.ActIntName;
						treeAct.Order = cot.ActOrder;
						treeAct.ParentId = treeCO.Id;
						treeAct.TypeStr = cot.ActType;
						prevAct = cot.ActId;
						// The activity goes into the list at once; its totals are written later
						// through the same reference.
						actList.Add(treeAct);
					}

					treeRes = new PBSTreeResource(log);
					treeRes.Id = cot.ResId;
					treeRes.Name = cot.ResName;
					treeRes.DefinitionName = cot.ResDefName;
					treeRes.InternalName = cot.ResIntName;
					// The start date comes from the activity's calculated start; a null date
					// becomes DateTime.MinValue.
					if (cot.ActSD.HasValue)
						treeRes.StartDate = Convert.ToDateTime(cot.ActSD);
					else
						treeRes.StartDate = DateTime.MinValue;
					bool isLabor = false;

					// Only the exact ResType string "Labor" turns on labor totals and the
					// labor-requirement list.
					if (cot.ResType == "Labor")
						isLabor = true;

					// Every period row with this resource Id is added, so totals cover all
					// matching rows.
					var resperiod = (from cod in resTable.AsEnumerable().Where(cod => cod.Field<Guid>("ResourceId") == treeRes.Id)
									 select new
									 {
										 ResECStr = cod.Field<string>("ResEC"),
										 ResLRStr = cod.Field<string>("ResLR")
									 });

						double estCostSum = 0;
						double ecLaborSum = 0;
						double lrSum = 0;

						List<double> ecList = new List<double>();
						List<double> lrList = new List<double>();

						List<string> ecStrL = new List<string>();
						List<string> lrStrL = new List<string>();

						// Parsing uses a fixed en-US culture so results do not depend on the
						// machine's culture. No sign is allowed, so a value such as "-5" fails to
						// parse and counts as 0.
						NumberStyles styles = NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowCurrencySymbol;
						CultureInfo culture = CultureInfo.CreateSpecificCulture("en-US");

						foreach (var resm in resperiod)
						{
							try
							{
								// Example: ResEC "100:2,500.5:" splits into "100", "2,500.5" and
								// "", which parse to 100, 2500.5 and 0, so estCostSum is 2600.5.
								// The labor string must split into at least as many parts, since
								// it is read with the same index i.
								ecStrL = Regex.Split(resm.ResECStr, ":").ToList();
								lrStrL = Regex.Split(resm.ResLRStr, ":").ToList();
								if ((ecStrL.Count > 0) && (lrStrL.Count > 0))
								{
									for (int i = 0; i < ecStrL.Count; i++)
									{
										double ecV = 0;
										if (!double.TryParse(ecStrL[i], styles, culture, out ecV))
											ecV = 0;
										double lrV = 0;
										if (!double.TryParse(lrStrL[i], styles, culture, out lrV))
											lrV = 0;

										estCostSum += ecV;

										ecList.Add(ecV);
										// Non-labor resources add to cost totals only; their
										// labor-requirement list stays empty.
										if (isLabor)
										{
											ecLaborSum += ecV;
											lrSum += lrV;
											lrList.Add(lrV);
										}
									}
								}
							}
							catch (Exception ee)
							{
								string mex = ee.Message;
								throw;
							}
						}

						// Labor requirement is set only for labor resources; the period lists are
						// passed on as built.
						treeRes.EstimatedCost = estCostSum;
						if (isLabor)
							treeRes.LaborRequirement = lrSum;
						treeRes.FillEstimatedCostMonths(ecList);
						treeRes.FillLaborRateMonths(lrList);
						treeRes.SetResourceType(this.GetPbsTreeResourceType(cot.ResType));
						treeRes.FiscalMonth = fm;
						treeAct.myRes.Add(treeRes);

						// The resource totals roll up into the current activity's running sums.
						actCostSum += estCostSum;
						actCostLaborSum += ecLaborSum;
						actLaborReqSum += lrSum;
				}

			}

			// Writes the last activity's totals, which no later Id change would trigger.
			if (treeAct != null)
			{
				treeAct.EstimatedCost = actCostSum;
				treeAct.EstimatedCostLabor = actCostLaborSum;
				treeAct.LaborRequirement = actLaborReqSum;
			}

			// Both are non-null once any cost object was seen; the last one is added here because
			// no later Id change flushes it.
			if ((actList != null) && (treeCO != null))
			{
				treeCO.SetActList(actList);

				pbsTreeList.coList.Add(treeCO);
			}
		}

		/// <summary>
		/// Reads one row per cost object of the open project, matched by project name and owner
		/// user name, with tree order, indent and the definition name in the language code from
		/// GetLCID. EstCost is the project's total, repeated on every row.
		/// </summary>
		public void GetCOTreeData(ref System.Data.DataSet ds)
		{
			string sqlStr =

			"  SELECT co.CostObjectId, " +
			"       co.Name as COName, " +
			"       cod.ShortName as COIntName," +
			"      tk.TreeKeyOrder as COOrder," +
			"      tk.Indent as COIndent," +
			"      p.EstimatedCost as EstCost, " +
			"      cods.Name as CODefName " +
			"  FROM Projects p," +
			"      Users u," +
			"      CostObjects co," +
			"      TreeKey tk, " +
			"      CostObjectDefinitions cod, " +
			"      CostObjectDefinitionStrings cods " +
			" WHERE p.Name = @ProjectName " +
			"   AND p.Owner = u.UserId " +
			"   AND u.UserName = @Owner  " +
			"   AND co.ProjectId = p.ProjectId" +
			"  AND co.CostObjectId = tk.CostObjectId" +
			"  AND co.CostObjectDefinitionId = cod.CostObjectDefinitionId " +
			"   AND co.CostObjectDefinitionId = cods.CostObjectDefinitionId " +
			"   AND cods.LanguageCode = @langCode ";
			string langCode = this.GetLCID();

			string cst = GetConnectionString();
			SqlConnection con = new SqlConnection(cst);
			SqlCommand command = new SqlCommand(sqlStr, con);
			command.Parameters.AddWithValue("@ProjectName", _tpProj.Name);
			command.Parameters.AddWithValue("@Owner", _tpProj.OwnerName);
			command.Parameters.AddWithValue("@langCode", langCode);


			SqlDataAdapter ad = new SqlDataAdapter();
			ad.SelectCommand = command;
			// Mapping the default "Table" name to a fixed table name lets several Fill calls share
			// one DataSet without overwriting each other.
			ad.TableMappings.Add("Table", "coTreeData");
			ad.Fill(ds);
		}
		/// <summary>
		/// Reads one row per resource with its cost object, activity, localized definition names,
		/// type strings, tree orders and calculated activity dates into "coData". Both language
		/// parameters get the same code.
		/// </summary>
		public void GetCOData(ref System.Data.DataSet ds)
		{
			string langCode = GetLCID();

			string sqlStr =

			"  SELECT co.CostObjectId, " +
			"       co.Name as COName, " +
			"       cod.ShortName as COIntName," +
			"      a.ActivityId as ActId," +
			"      a.Name as ActName," +
			"      ad.ShortName as ActIntName," +
			"      ads.Name as ActDefName, " +
			"      at.Value as ActType,  " +
			"      aad.TreeOrder as ActOrder," +
			"      a.CalculatedStartDate ActSD," +
			"      a.CalculatedEndDate as ActED," +
			"      r.ResourceId as ResId," +
			"      r.Name as ResName, " +
			"      rpd.ShortName as ResIntName, " +
			"      rpds.Name as ResDefName, " +
			"      rpad.TreeOrder as ResOrder, " +
			"      rt.Value as ResType," +
			"      tk.TreeKeyOrder as COOrder," +
			"      tk.Indent as COIndent" +
			" FROM Projects p," +
			"      Users u," +

			"      CostObjects co," +
			"      Activities a," +
			"      Resources r, " +

			"      ActivityDefinitions ad, " +
			"      ActivityAssignmentDefinitions aad, " +
			"      ActivityDefinitionStrings ads, " +
			"      ActivityTypes at," +

			"      ResourcePoolDefinitions rpd, " +
			"      ResourcePoolAssignmentDefinitions rpad," +
			"      ResourcePoolDefinitionStrings rpds, " +
			"      ResourceTypes rt, " +

			"      TreeKey tk, " +
			"      CostObjectDefinitions cod" +

			" WHERE p.Name = @ProjectName " +
			"   AND p.Owner = u.UserId " +
			"   AND u.UserName = @Owner " +

			"   AND co.ProjectId = p.ProjectId" +
			"  AND co.CostObjectId = a.CostObjectId" +
			"  AND co.CostObjectId = tk.CostObjectId" +
			"  AND co.CostObjectDefinitionId = cod.CostObjectDefinitionId" +

			"  AND a.ActivityId = r.ActivityId" +

			"  AND a.ActivityAssignmentDefinitionId = aad.ActivityAssignmentDefinitionId " +
			"   AND ad.ActivityDefinitionId = aad.ActivityDefinitionId" +
			"  AND ad.ActivityDefinitionId = ads.ActivityDefinitionId " +
			"  AND ads.LanguageCode = @langCode1 " +
			"   AND ad.Type = at.Id" +

			"  AND r.ResourcePoolAssignmentDefinitionId = rpad.ResourcePoolAssignmentDefinitionId" +
			"  AND rpd.ResourcePoolDefinitionId = rpad.ResourcePoolDefinitionId" +
			"  AND rpd.ResourcePoolDefinitionId = rpds.ResourcePoolDefinitionId " +
			"   AND rpds.LanguageCode = @langCode2 " +
			"   AND rpd.Type = rt.Id";

			string cst = GetConnectionString();
			SqlConnection con = new SqlConnection(cst);
			SqlCommand command = new SqlCommand(sqlStr, con);
			command.Parameters.AddWithValue("@ProjectName", _tpProj.Name);
			command.Parameters.AddWithValue("@Owner", _tpProj.OwnerName);
			command.Parameters.AddWithValue("@langCode1", langCode);
			command.Parameters.AddWithValue("@langCode2", langCode);

			SqlDataAdapter ad = new SqlDataAdapter();
			ad.SelectCommand = command;
			ad.TableMappings.Add("Table", "coData");
			ad.Fill(ds);
		}
		/// <summary>
		/// Reads each resource's raw cost and requirement period strings for the open project into
		/// "resourcePeriodData", with no language filter.
		/// </summary>
		public void GetResourcePeriodData(ref System.Data.DataSet ds)
		{
			string sqlStr =

			"SELECT r.ResourceId, " +
			"      r.EstimatedCostPeriodData as ResEC, " +
			"      r.RequirementsPeriodData as ResLR" +
			" FROM Projects p," +
			"      Users u," +
			"      CostObjects co," +
			"      Activities a," +
			"      Resources r " +

			"WHERE p.Name = @ProjectName " +
			"  AND p.Owner = u.UserId " +
			"  AND u.UserName = @Owner " +

			"  AND co.ProjectId = p.ProjectId" +
			"  AND co.CostObjectId = a.CostObjectId" +
			"  AND a.ActivityId = r.ActivityId";

			string cst = GetConnectionString();
			SqlConnection con = new SqlConnection(cst);
			SqlCommand command = new SqlCommand(sqlStr, con);
			command.Parameters.AddWithValue("@ProjectName", _tpProj.Name);
			command.Parameters.AddWithValue("@Owner", _tpProj.OwnerName);

			SqlDataAdapter ad = new SqlDataAdapter();
			ad.SelectCommand = command;
			ad.TableMappings.Add("Table", "resourcePeriodData");
			ad.Fill(ds);
		}
		/// <summary>
		/// Reads every cost-object input with its value, units, notes, display order and data type
		/// short name. The localized name uses the language code stored in DBProperties rather than
		/// GetLCID.
		/// </summary>
		public void GetInputData(ref System.Data.DataSet ds)
		{
			string sqlStr =

			"SELECT co.CostObjectId as COId, " +
			"       coi.CostObjectInputId as Id, " +
			"       coi.NoteText as Notes, " +
			"       coi.Units as Units, " +
			"       coi.Value as Value," +
			"       coids.Name as Name,  " +
			"       coid.DisplayOrder, " +
			"       dt.ShortName as DataType " +
			" FROM Projects p," +
			"      Users u," +
			"      CostObjects co," +
			"      CostObjectInputs coi," +
			"      CostObjectInputDefinitions coid," +
			"      CostObjectInputDefinitionStrings coids, " +
			"       DataTypes dt, " +
			"       DBProperties dbp " +
			"WHERE p.Name = @ProjectName " +
			"  AND p.Owner = u.UserId " +
			"  AND u.UserName = @Owner " +

			"  AND co.ProjectId = p.ProjectId" +
			"  AND coi.CostObjectId = co.CostObjectId" +

			"  AND coid.CostObjectInputDefinitionId = coi.CostObjectInputDefinitionId " +
			"   AND coid.CostObjectInputDefinitionId = coids.CostObjectInputDefinitionId " +
			"   AND coids.LanguageCode = dbp.LanguageCode " +
			"   AND coid.Type = dt.ValueType ";

			string cst = GetConnectionString();
			SqlConnection con = new SqlConnection(cst);
			SqlCommand command = new SqlCommand(sqlStr, con);
			command.Parameters.AddWithValue("@ProjectName", _tpProj.Name);
			command.Parameters.AddWithValue("@Owner", _tpProj.OwnerName);

			SqlDataAdapter ad = new SqlDataAdapter();
			ad.SelectCommand = command;
			ad.TableMappings.Add("Table", "inputData");
			ad.Fill(ds);
		}
		/// <summary>
		/// Reads cost-object outputs into "metricData", filtered and localized the same way as the
		/// inputs.
		/// </summary>
		public void GetMetricData(ref System.Data.DataSet ds)
		{
			string sqlStr =

			"SELECT co.CostObjectId as COId, " +
			"       coo.CostObjectOutputId as Id, " +
			"       coo.Units, " +
			"       coo.Value," +
			"       coods.Name,  " +
			"       cood.DisplayOrder, " +
			"       dt.ShortName as DataType" +
			" FROM Projects p," +
			"      Users u," +
			"      CostObjects co," +
			"      CostObjectOutputs coo," +
			"      CostObjectOutputDefinitions cood," +
			"      CostObjectOutputDefinitionStrings coods, " +
			"       DataTypes dt, " +
			"       DBProperties dbp " +
			"WHERE p.Name = @ProjectName " +
			"  AND p.Owner = u.UserId " +
			"  AND u.UserName = @Owner" +

			" AND co.ProjectId = p.ProjectId" +
			"  AND co.CostObjectId = coo.CostObjectId" +
			"  AND coo.CostObjectOutputDefinitionId = cood.CostObjectOutputDefinitionId " +
			"   AND cood.CostObjectOutputDefinitionId = coods.CostObjectOutputDefinitionId " +
			"   AND coods.LanguageCode = dbp.LanguageCode " +
			"   AND cood.Type = dt.ValueType";

			string cst = GetConnectionString();
			SqlConnection con = new SqlConnection(cst);
			SqlCommand command = new SqlCommand(sqlStr, con);
			command.Parameters.AddWithValue("@ProjectName", _tpProj.Name);
			command.Parameters.AddWithValue("@Owner", _tpProj.OwnerName);

			SqlDataAdapter ad = new SqlDataAdapter();
			ad.SelectCommand = command;
			ad.TableMappings.Add("Table", "metricData");
			ad.Fill(ds);
		}

		public void SetConnectionName(string conName)
		{
			ConnectionName = conName;
		}

		/// <summary>
		/// Returns false unless UseDB.txt exists in the given folder. If it does, a count query
		/// against DBProperties must open and read without any exception, including while building
		/// the connection string, for the result to be true. Example: "C:\App" is checked as
		/// "C:\App\UseDB.txt".
		/// </summary>
		public bool CanConnectDB(string path)
		{
			bool canConnect = true;
			string o = path;
			if (o[o.Length - 1] != '\\')
				path += "\\";
			path += @"UseDB.txt";

			if (File.Exists(path) == false)
				return false;
			else
			{
				try
				{
					string sqlStr = "SELECT count(*) from DBProperties ";
					string cst = GetConnectionString();
					log.AddMessage(string.Format("TP2014_SR3Bridge.CanConnectDB: connection string: {0}", HidePassword(cst)));
					SqlConnection con = new SqlConnection(cst);
					SqlCommand command = new SqlCommand(sqlStr, con);
					con.Open();
					SqlDataReader reader = command.ExecuteReader();
					// The rows are read to the end but their values are not used; only success
					// matters.
					while (reader.Read())
					{

					}
					con.Close();
				}
				catch
				{
					canConnect = false;
				}
				return canConnect;
			}
		}

		public void ConfigureEnvironment()
		{
		}

		/// <summary>
		/// Creates the license manager with a fixed entity type and 1033 and stores it in the
		/// static field. A non-empty error message or any exception gives false, and everything
		/// else gives true.
		/// </summary>
		public bool IsTPLicensed()
		{
			bool fRetVal = true;

			try
			{
				LogMsg("TP2014_SR3Bridge:IsTPLicensed start", LaunchPadUtility.UtilityCollection.DEBUG_NORMAL);

				m_licenseManager = new LicenseManager.CPLicenseManager(LicenseManager.CPLicenseManager.FRAMEWORK_ENTITY_TYPE_TRUEMAPPER_M, 1033);
				LogMsg("TP2014_SR3Bridge:IsTPLicensed Initialized license checked out", LaunchPadUtility.UtilityCollection.DEBUG_VERBOSE);

				if (!string.IsNullOrEmpty(m_licenseManager.GetErrorMessage()))
				{
					fRetVal = false;
					LogMsg("TP2014_SR3Bridge:IsTPLicensed Error: " + m_licenseManager.GetErrorMessage(), LaunchPadUtility.UtilityCollection.DEBUG_NORMAL);
				}
				else
				{
					LogMsg("TP2014_SR3Bridge:IsTPLicensed Initialized license Checked in", LaunchPadUtility.UtilityCollection.DEBUG_VERBOSE);
				}
			}
			catch (Exception objException)
			{
				LogMsg("TP2014_SR3Bridge:IsTPLicensed Error: " + objException.ToString(), LaunchPadUtility.UtilityCollection.DEBUG_NORMAL);
				fRetVal = false;
			}

			return fRetVal;
		}

		/// <summary>
		/// Uses its own application object, saves each cost object definition's small icon through
		/// imgH under the definition's internal name, then closes that application. Exceptions are
		/// caught and dropped, so icons saved before a failure stay saved and completion is still
		/// logged.
		/// </summary>
		public void UpdateImages(LaunchPadUtility.IImageHandler imgH)
		{
			LogMsg("TP2014_SR3.UpdateImages start", LaunchPadUtility.UtilityCollection.DEBUG_NORMAL);
			try
			{
				TruePlanningApi_16_0.Application app = new TruePlanningApi_16_0.Application();
				TruePlanningApi_16_0.CostObjectDefinitions cods = app.CostObjectDefinitions;

				foreach (TruePlanningApi_16_0.CostObjectDefinition coD in cods)
				{
					// Passing a dynamic value makes the call to SaveImage bind at run time, using
					// the icon's actual type.
					dynamic i = coD.SmallIcon;
					LogMsg(string.Format("TP2014_SR3.UpdateImages Add: {0}", coD.InternalName), LaunchPadUtility.UtilityCollection.DEBUG_VERBOSE);
					imgH.SaveImage(i, coD.InternalName);
				}
				app.CloseApplication();
			}
			catch (Exception ex)
			{
				string m = ex.Message;
			}
			LogMsg("TP2014_SR3.UpdateImages Complete", LaunchPadUtility.UtilityCollection.DEBUG_NORMAL);
		}

		/// <summary>
		/// OperationAndSupport maps to Maintenance; any other enum value stays Undefined.
		/// </summary>
		private PBSTreeAct.ActivityType GetActType(TruePlanningApi_16_0.ActivityTypeEnum inType)
		{
			PBSTreeAct.ActivityType ret = PBSTreeAct.ActivityType.Undefined;

			switch (inType)
			{
				case TruePlanningApi_16_0.ActivityTypeEnum.Development:
					ret = PBSTreeAct.ActivityType.Development;
					break;
				case TruePlanningApi_16_0.ActivityTypeEnum.Production:
					ret = PBSTreeAct.ActivityType.Production;
					break;
				case TruePlanningApi_16_0.ActivityTypeEnum.OperationAndSupport:
					ret = PBSTreeAct.ActivityType.Maintenance;
					break;
			}
			return ret;
		}
		/// <summary>
		/// Exact, case-sensitive names; any other string stays Undefined.
		/// </summary>
		private PBSTreeAct.ActivityType GetActType(string inType)
		{
			PBSTreeAct.ActivityType ret = PBSTreeAct.ActivityType.Undefined;

			switch (inType)
			{
				case "Development":
					ret = PBSTreeAct.ActivityType.Development;
					break;
				case "Production":
					ret = PBSTreeAct.ActivityType.Production;
					break;
				case "Maintenance":
					ret = PBSTreeAct.ActivityType.Maintenance;
					break;
			}

			return ret;
		}

		/// <summary>
		/// Builds the tree through the object model, one PBSTreeCO per cost object in collection
		/// order with Order 1, 2 and so on. Cost-object and activity totals come from the API.
		/// Labor cost is summed from labor resources into each activity and then into the cost
		/// object. Each resource's per-period vectors are converted to doubles.
		/// </summary>
		private void FillPbsTreeListOrig(ref PBSTreeList pbsTreeList, LaunchPadUtility.LifeCylcleList lcList)
		{

			int fm = _tpProj.FiscalYear;

			int orderVal = 1;
			foreach (TruePlanningApi_16_0.CostObject mpCO in _tpProj.CostObjects)
			{

				PBSTreeCO pbsCO = new PBSTreeCO(log);

				pbsCO.Order = orderVal;
				pbsCO.DefinitionName = mpCO.Definition.Name;
				pbsCO.InternalName = mpCO.Definition.InternalName;

				pbsCO.Id = new Guid(mpCO.Id);
				// A new Guid on every fill, so UniqueId differs between runs for the same cost
				// object; the database path does not set it.
				pbsCO.UniqueId = Guid.NewGuid();
				pbsCO.Indent = mpCO.Level;
				pbsCO.Name = mpCO.Name;
				pbsCO.EstimatedCost = Convert.ToDouble(mpCO.EstimatedCost);
				pbsCO.LaborRequirement = Convert.ToDouble(mpCO.LaborRequirement);
				pbsCO.Note = mpCO.Note;
				pbsCO.isParent = false;

				List<PBSTreeAct> pbsACTList = new List<PBSTreeAct>();
				double coEstimateCostLabor = 0;
				int actOrder = 1;

				foreach (TruePlanningApi_16_0.Activity mpAct in mpCO.Activities)
				{
					PBSTreeAct pbsAct = new PBSTreeAct(myStringMapper, log);

					pbsAct.Id = new Guid(mpAct.Id);
					pbsAct.Name = mpAct.Name;
					pbsAct.DefinitionName = mpAct.Definition.Name;
					pbsAct.InternalName = mpAct.Definition.InternalName;
					// The type string is the internal name of the activity type found by Id in the
					// application, so _tpApp must still be open.
					pbsAct.TypeStr = _tpApp.ActivityTypes.ItemById(mpAct.Definition.ActivityType).InternalName;
					pbsAct.Order = actOrder;
					pbsAct.EstimatedCost = Convert.ToDouble(mpAct.EstimatedCost);
					pbsAct.LaborRequirement = mpAct.LaborRequirement;
					pbsAct.ParentId = new Guid(mpCO.Id);

					double actEstimateCostLabor = 0;

					foreach (TruePlanningApi_16_0.Resource mpRes in mpAct.Resources)
					{
						// Labor cost feeds actEstimateCostLabor, which is added to
						// coEstimateCostLabor after the resources are processed.
						if (mpRes.Definition.ResourceType == TruePlanningApi_16_0.ResourceTypes.Labor)
							actEstimateCostLabor += Convert.ToDouble(mpRes.EstimatedCost);

						PBSTreeResource pbsRes = new PBSTreeResource(log);

						pbsRes.Name = mpRes.Name;
						pbsRes.DefinitionName = mpRes.Definition.Name;
						pbsRes.InternalName = mpRes.Definition.InternalName;
						pbsRes.Id = new Guid(mpRes.Id);
						pbsRes.EstimatedCost = Convert.ToDouble(mpRes.EstimatedCost);
						if (mpRes.Definition.ResourceType == TruePlanningApi_16_0.ResourceTypes.Labor)
							pbsRes.LaborRequirement = mpRes.LaborRequirement;
						pbsRes.SetResourceType(this.GetPbsTreeResourceType(mpRes.Definition.ResourceType));
						pbsRes.StartDate = mpAct.CalculatedStartDate;
						pbsRes.FiscalMonth = fm;

						List<double> ecStrL = new List<double>();
						// Each vector element is converted to double; an element that cannot be
						// converted makes Convert throw.
						foreach (object ds in mpRes.EstimatedCostVector)
							ecStrL.Add(Convert.ToDouble(ds));

						pbsRes.FillEstimatedCostMonths(ecStrL);

						ecStrL.Clear();
						foreach (object ds in mpRes.LaborRequirementVector)
							ecStrL.Add(Convert.ToDouble(ds));

						pbsRes.FillLaborRateMonths(ecStrL);
						pbsAct.myRes.Add(pbsRes);

					}
					pbsAct.EstimatedCostLabor = actEstimateCostLabor;
					coEstimateCostLabor += actEstimateCostLabor;
					pbsACTList.Add(pbsAct);
					actOrder++;
				}

				pbsCO.SetActList(pbsACTList);

				pbsCO.EstimatedCostLabor = coEstimateCostLabor;

				List<PBSTreeInput> inList = new List<PBSTreeInput>();
				foreach (TruePlanningApi_16_0.Input i in mpCO.Inputs)
				{
					PBSTreeInput pbsIn = new PBSTreeInput();
					pbsIn.Id = new Guid(i.Id);
					pbsIn.Name = i.Name;
					pbsIn.DefinitionName = i.Definition.Name;
					pbsIn.InternalName = i.Definition.InternalName;
					pbsIn.Unit = i.Unit;
					// A null value leaves Value unset; otherwise Utility.GetStr converts it.
					if (i.Value != null)
						pbsIn.Value = Utility.GetStr(i.Value);
					pbsIn.Note = i.Note;
					pbsIn.IsCurrencyType = this.IsInputCurrency(i);
					pbsIn.IsHoursType = this.IsInputHoursBased(i);
					pbsIn.IsLifeCycle = lcList.IsInputLifeCycle(pbsCO.InternalName, pbsIn.InternalName);
					inList.Add(pbsIn);
				}
				pbsCO.SetInputsList(inList);

				List<PBSTreeMetric> mtList = new List<PBSTreeMetric>();
				foreach (TruePlanningApi_16_0.Metric m in mpCO.Metrics)
				{
					PBSTreeMetric pbsMet = new PBSTreeMetric();
					pbsMet.Id = new Guid(m.Id);
					pbsMet.Name = m.Name;
					pbsMet.DefinitionName = m.Definition.Name;
					pbsMet.InternalName = m.Definition.InternalName;
					pbsMet.Unit = m.Unit;
					if (m.Value != null)
						pbsMet.Value = Utility.GetStr(m.Value);
					pbsMet.IsCurrencyType = this.IsMetricCurrency(m);
					pbsMet.IsHoursType = this.IsMetricHourBased(m);
					pbsMet.IsLifeCycle = lcList.IsMetricLifeCycle(pbsCO.InternalName, pbsMet.InternalName);
					mtList.Add(pbsMet);
				}
				pbsCO.SetMetrics(mtList);

				pbsTreeList.coList.Add(pbsCO);

				orderVal++;
			}
		}
		/// <summary>
		/// True only for the five currency data types listed.
		/// </summary>
		private bool IsMetricCurrency(TruePlanningApi_16_0.Metric m)
		{
			bool retVal = false;
			TruePlanningApi_16_0.MetricDefinition mDef = m.Definition;

			if ((mDef.DataType == TruePlanningApi_16_0.DataTypes.Currency) ||
				(mDef.DataType == TruePlanningApi_16_0.DataTypes.CurrencyPerArea) ||
				(mDef.DataType == TruePlanningApi_16_0.DataTypes.CurrencyPerSoftwareSize) ||
				(mDef.DataType == TruePlanningApi_16_0.DataTypes.CurrencyPerUnitWeight) ||
				(mDef.DataType == TruePlanningApi_16_0.DataTypes.CurrencyRate))
			{
				retVal = true;
			}

			return retVal;
		}
		/// <summary>
		/// True for the five time-related data types, or when the unit contains "HOUR" in any case,
		/// such as "hours/month"; unlike the input check, "DAY" is not matched.
		/// </summary>
		private bool IsMetricHourBased(TruePlanningApi_16_0.Metric m)
		{
			bool retVal = false;
			TruePlanningApi_16_0.MetricDefinition mDef = m.Definition;

			if ((mDef.DataType == TruePlanningApi_16_0.DataTypes.HoursPerSoftwareSize) ||
				(mDef.DataType == TruePlanningApi_16_0.DataTypes.Availability) ||
				(mDef.DataType == TruePlanningApi_16_0.DataTypes.Duration) ||
				(mDef.DataType == TruePlanningApi_16_0.DataTypes.TimeWorked) ||
				(mDef.DataType == TruePlanningApi_16_0.DataTypes.Work))
			{
				retVal = true;
			}
			if (m.Unit.ToUpper().Contains("HOUR"))
				retVal = true;

			return retVal;
		}
		/// <summary>
		/// Same data types as the metric check, but the unit test also matches "DAY"; for example a
		/// unit of "Days" gives true whatever the data type.
		/// </summary>
		private bool IsInputHoursBased(TruePlanningApi_16_0.Input inI)
		{
			bool retVal = false;
			TruePlanningApi_16_0.InputDefinition iDef = inI.Definition;

			if ((iDef.DataType == TruePlanningApi_16_0.DataTypes.Availability) ||
				(iDef.DataType == TruePlanningApi_16_0.DataTypes.Duration) ||
				(iDef.DataType == TruePlanningApi_16_0.DataTypes.HoursPerSoftwareSize) ||
				(iDef.DataType == TruePlanningApi_16_0.DataTypes.TimeWorked) ||
				(iDef.DataType == TruePlanningApi_16_0.DataTypes.Work))
			{
				retVal = true;
			}
			if(inI.Unit.ToUpper().Contains("HOUR") || inI.Unit.ToUpper().Contains("DAY"))
				retVal = true;

			return retVal;
		}
		/// <summary>
		/// Uses the same five currency data types as IsMetricCurrency.
		/// </summary>
		private bool IsInputCurrency(TruePlanningApi_16_0.Input inI)
		{
			bool retVal = false;
			TruePlanningApi_16_0.InputDefinition iDef = inI.Definition;

			if ((iDef.DataType == TruePlanningApi_16_0.DataTypes.Currency) ||
				(iDef.DataType == TruePlanningApi_16_0.DataTypes.CurrencyPerArea) ||
				(iDef.DataType == TruePlanningApi_16_0.DataTypes.CurrencyPerSoftwareSize) ||
				(iDef.DataType == TruePlanningApi_16_0.DataTypes.CurrencyPerUnitWeight) ||
				(iDef.DataType == TruePlanningApi_16_0.DataTypes.CurrencyRate))
			{
				retVal = true;
			}

			return retVal;
		}

		private PBSTreeResource.PBSTreeResourceType GetPbsTreeResourceType(TruePlanningApi_16_0.ResourceTypes rType)
		{
			PBSTreeResource.PBSTreeResourceType ret = PBSTreeResource.PBSTreeResourceType.Undefined;

			// Any resource type not listed maps to Undefined.
			switch (rType)
			{
				case TruePlanningApi_16_0.ResourceTypes.Labor:
					ret = PBSTreeResource.PBSTreeResourceType.Labor;
					break;
				case TruePlanningApi_16_0.ResourceTypes.Material:
					ret = PBSTreeResource.PBSTreeResourceType.Material;
					break;
				case TruePlanningApi_16_0.ResourceTypes.OtherCost:
					ret = PBSTreeResource.PBSTreeResourceType.OtherCost;
					break;
				default:
					ret = PBSTreeResource.PBSTreeResourceType.Undefined;
					break;
			}
			return ret;
		}

		/// <summary>
		/// Takes the current thread culture's LCID as a decimal string. Only "1033", "1042" and
		/// "2052" pass through; any other, for example "1031", becomes "1033", so the language
		/// filter in the queries always gets one of these three codes.
		/// </summary>
		string GetLCID()
		{
			string langCode = System.Threading.Thread.CurrentThread.CurrentCulture.LCID.ToString();

			string lc2 = langCode;

			switch (langCode)
			{
				case "1033":
					break;
				case "1042":
					break;
				case "2052":
					break;
				default:
					lc2 = "1033";
					break;
			}
			return lc2;
		}
		/// <summary>
		/// Builds a SQL Server connection string from the server and database of the connection
		/// named ConnectionName. It uses Windows authentication when the API's own string contains
		/// "Integrated Security=SSPI" and a fixed SQL login otherwise, with a 30 second timeout in
		/// both cases. Only the masked form is logged.
		/// </summary>
		private string GetConnectionString()
		{
			TruePlanningApi_16_0.Connection con2 = _tpApp.Connections.ItemByName(ConnectionName);
			string server = con2.DataServer;
			string db = con2.DataBase;
			string ss = con2._GetConnectionString();
			string cst = string.Empty;
			if (ss.Contains("Integrated Security=SSPI"))
			{
				cst = "Data Source=" + server + ";Initial Catalog=" + db
				+ ";Integrated Security=SSPI;Connection Timeout=30";
			}
			else
			{
				cst = "Data Source=" + server + ";Initial Catalog=" + db
					+ ";User Id=TruePlanningAdmin;Password=DB_PASSWORD_PLACEHOLDER;Connection Timeout=30";
			}

			string msg = String.Format("Connection Name: {0}, Server: {1}, dbName: {2}, Full string: {3}", ConnectionName, server, db, HidePassword(cst));
			log.AddMessage(msg);
			return cst;
		}

		/// <summary>
		/// Masks the password value up to the next semicolon, ignoring case. Example: "Data
		/// Source=s;Password=abc;Connection Timeout=30" becomes "Data
		/// Source=s;Password=*****;Connection Timeout=30".
		/// </summary>
		private static string HidePassword(string cst)
		{
			return Regex.Replace(cst, "Password=[^;]*", "Password=*****", RegexOptions.IgnoreCase);
		}

		/// <summary>
		/// Used with DataTypes short names from the database. True for the five exact names, or
		/// when the name contains "HOUR" or "DAY" in any case; for example "WorkDays" is true
		/// through the second test.
		/// </summary>
		private bool IsInputHoursBased(string type)
		{
			bool retVal = false;

			if ((type == "Availability") ||
				(type == "Duration") ||
				(type == "HoursPerSoftwareSize") ||
				(type == "TimeWorked") ||
				(type == "Work"))
			{
				retVal = true;
			}
			if (type.ToUpper().Contains("HOUR") || type.ToUpper().Contains("DAY"))
				retVal = true;

			return retVal;
		}
		/// <summary>
		/// Case-sensitive substring test, so "CurrencyRate" gives true and "currency" gives false.
		/// </summary>
		private bool IsInputCurrency(string type)
		{
			bool retVal = false;

			if (type.Contains("Currency"))
			{
				retVal = true;
			}
			return retVal;
		}

		private PBSTreeResource.PBSTreeResourceType GetPbsTreeResourceType(string rType)
		{
			PBSTreeResource.PBSTreeResourceType ret = PBSTreeResource.PBSTreeResourceType.Undefined;

			switch (rType)
			{
				case "Labor":
					ret = PBSTreeResource.PBSTreeResourceType.Labor;
					break;
				case "Material":
					ret = PBSTreeResource.PBSTreeResourceType.Material;
					break;
				// The database value here contains a space, unlike the API enum name OtherCost.
				case "Other Cost":
					ret = PBSTreeResource.PBSTreeResourceType.OtherCost;
					break;
				default:
					ret = PBSTreeResource.PBSTreeResourceType.Undefined;
					break;
			}
			return ret;
		}
		private PBSTreeAct.ActivityType GetPbsTreeActivityType(string aType)
		{
			PBSTreeAct.ActivityType ret = PBSTreeAct.ActivityType.Undefined;

			// Exact, case-sensitive names; anything else maps to Undefined.
			switch (aType)
			{
				case "Development":
					ret = PBSTreeAct.ActivityType.Development;
					break;
				case "Production":
					ret = PBSTreeAct.ActivityType.Production;
					break;
				case "Maintenance":
					ret = PBSTreeAct.ActivityType.Maintenance;
					break;
				default:
					ret = PBSTreeAct.ActivityType.Undefined;
					break;
			}
			return ret;
		}


		/// <summary>
		/// Forwards to the log only when SetLog has supplied one, so callers of LogMsg work without
		/// a log.
		/// </summary>
		private void LogMsg(string msg, string detail)
		{
			if (log != null)
				log.AddMessage(msg, detail);
		}

	}
}
