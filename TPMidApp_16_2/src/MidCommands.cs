using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using Newtonsoft.Json.Linq;
using TPMidShared;
using TrueViewerLib;
using TP = TruePlanningApi_16_2;

namespace TPMidApp_16_2
{
    /// <summary>
    /// The commands of TPMidShared that the add-in sends and TP2016_2 does not answer, answered
    /// through TruePlanning's grid views on TP2016_2's own application and open project. A grid
    /// answer holds the view's column names (Headers), RowCnt and the (row, column, value) tuples.
    /// </summary>
    public static class MidCommands
    {
        /// <summary>The answer to the command, or null when it is TP2016_2's to answer.</summary>
        public static string Answer(TP2016_2 engine, string line)
        {
            List<string> cmd = JsonTools.ProcessForCmdAndCmdData(line);
            string[] data = (cmd.Count > 1 ? cmd[1] : "").Split(';');
            switch (cmd.FirstOrDefault())
            {
                case Constants.CmdGetGlobalEscalations:
                    return GlobalEscalations();
                case Constants.CmdGetPivotData:
                    return ProjectGrid(engine, data[0], Constants.TPGridTypeGetPivotData);
                case Constants.CmdGetInputDiffData:
                    return ProjectGrid(engine, data[0], Constants.TPGridTypeInputDiff);
                case Constants.CmdGetCalcDefData:
                    return CalculatorPaths();
                case Constants.CmdUpdateCalculatorData:
                    return RunCalculators(engine, data[0], data.Skip(1).ToList(), JObject.Parse(line)["Grid"] ?? new JArray());
                case Constants.CmdRunCalibrations:
                    return Calibrate(engine, data, JObject.Parse(line));
                case Constants.CmdGetMCOptimizerData:
                    return ElementGrid(engine, data, Constants.TPGridTypeMCOptimizer, null, new Dictionary<string, string>());
                case Constants.CmdGetReportData:
                    return ElementGrid(engine, new[] { data[0], data[2] }, Constants.TPGridTypeReports, Constants.TPGridOptionFeatureProjectTokenForFavorites,
                        new Dictionary<string, string> { [Constants.TPGridOptionName] = data[1] });
                case Constants.CmdGetCalcInputDefinitionData:
                    return CalculatorInputs(data[0].Split('.'));
                case Constants.CmdSaveAsProject:
                    return SaveAs(engine, data[0], data[1]);
                case Constants.CmdGetAllInputHeaders:
                case Constants.CmdGetAllMetricHeaders:
                    return data[0] != "" ? null : CatalogColumns(cmd[0] == Constants.CmdGetAllInputHeaders ? Constants.TPGridTypeInputs : Constants.TPGridTypeMetrics);
                case Constants.CmdGetCOInputDefinitionData:
                    return InputDefinitions();
                case Constants.CmdGetProjectTemporals:
                    return Temporals(engine, data[0], data.Skip(1).ToList());
                case Constants.CmdUpdateProjectTemporals:
                    return UpdateTemporals(engine, data[0], JObject.Parse(line)["Grid"] ?? new JArray());
                case Constants.CmdAddGlobalEsc:
                    return SetGlobalEscalation(data[0], new object[] { data[0], data[1], data[2] });
                case Constants.CmdRemoveGlobalEsc:
                    return SetGlobalEscalation(data[0], new object[] { "" });
                default:
                    return null;
            }
        }

        /// <summary>The countries, the global escalation sets and their years of economics, for the create dialog.</summary>
        private static string GlobalEscalations()
        {
            TP.Application app = new TP.Application();
            JObject tables = Grid(app, null, Constants.TPGridTypeGlobalEscalation);
            List<JToken> cells = tables["Grid"].ToList();
            int yearCol = tables["Headers"].Values<string>().ToList().IndexOf("Year Of Economics");
            return new JObject
            {
                ["Command"] = Constants.CmdSuccess,
                ["Countries"] = new JArray(app.Countries.Cast<TP.Country>().Select(c => c.Name)),
                ["Escalations"] = new JArray(cells.Where(t => (int)t[1] == 0).Select(t => (string)t[2])),
                ["Years"] = new JArray(cells.Where(t => (int)t[1] == yearCol).Select(t => Convert.ToString(t[2])).Distinct().OrderBy(y => y)),
            }.ToString(Newtonsoft.Json.Formatting.None);
        }

        /// <summary>Each calculator of the catalog as "cost object.input.calculator", for the calculator selector.</summary>
        private static string CalculatorPaths()
        {
            List<string> paths = new List<string>();
            foreach (TP.CostObjectDefinition co in new TP.Application().CostObjectDefinitions)
                foreach (TP.InputDefinition input in co.InputDefinitions)
                    foreach (TP.CalculatorDefinition calc in input.CalculatorDefinitions)
                        paths.Add(string.Join(".", co.Name, input.Name, calc.Name));
            return new JObject { ["Command"] = Constants.CmdSuccess, ["Headers"] = new JArray(paths) }.ToString(Newtonsoft.Json.Formatting.None);
        }

        /// <summary>
        /// Runs each named calculator (a path, or the calculator's name alone for all inputs of
        /// that name) for the cost objects that values names, and puts its result into the input
        /// it serves; first the calculator inputs that values gives, each (calculator's index, cost
        /// object's name, input, value) where a row's Name column comes as its first, are set.
        /// </summary>
        private static string RunCalculators(TP2016_2 engine, string file, List<string> calculators, JToken values)
        {
            TP.Project project = OpenProject(engine, file, out TP.Application app);
            for (int k = 0; k < calculators.Count; k++)
            {
                string[] path = calculators[k].Split('.');
                foreach (TP.CostObject co in project.CostObjects)
                {
                    List<JToken> given = values.Where(v => (int)v[0] == k && (string)v[1] == co.Name).ToList();
                    if (given.Count == 0) continue;
                    foreach (TP.Input input in co.Inputs)
                        foreach (TP.Calculator calc in input.calculators)
                        {
                            if (calc.Name != path.Last() || (path.Length > 2 && (co.Definition.Name != path[0] || input.Name != path[1]))) continue;
                            foreach (JToken v in given)
                                foreach (TP.CalculatorInput ci in calc.CalculatorInputs)
                                    if (ci.Name == (string)v[2]) ci.Value = v[3].ToObject<object>();
                            calc.Calculate();
                            calc.MapOutputs();
                        }
                }
            }
            return JsonTools.GenerateSimpleJsonCmdString(Constants.CmdSuccess, file);
        }

        /// <summary>
        /// CmdData "file;cost object A;input A;metric cost object;metric;tolerance;tries;input B",
        /// Grid the target metric of each cost object (row, 0, target): input A of each such cost
        /// object is set, by the secant method, until the calculated metric is within the
        /// tolerance (a fraction of the target) or the tries are used up; cost objects without
        /// input A are left as they are.
        /// </summary>
        private static string Calibrate(TP2016_2 engine, string[] data, JObject msg)
        {
            TP.Project project = OpenProject(engine, data[0], out TP.Application app);
            List<TP.CostObject> cos = project.CostObjects.Cast<TP.CostObject>().ToList();
            double tolerance = double.Parse(data[5]);
            int tries = int.Parse(data[6]);
            List<string> failed = new List<string>();
            foreach (JToken t in msg["Grid"] ?? new JArray())
            {
                TP.CostObject co = cos[(int)t[0]];
                TP.Input input = co.Inputs.ItemByName(data[2]);
                if (input == null) continue;
                double target = (double)t[2];
                Func<double, double> miss = x =>
                {
                    input.Value = x;
                    project.Calculate();
                    return Convert.ToDouble((object)co.Metrics.ItemByName(data[4]).Value) - target;
                };
                double x1 = Convert.ToDouble((object)input.Value), x0 = x1 == 0 ? 1 : x1 * 1.1, f0 = miss(x0), f1 = miss(x1);
                for (int i = 0; i < tries && Math.Abs(f1) > tolerance * Math.Abs(target) && f1 != f0; i++)
                {
                    double x2 = x1 - f1 * (x1 - x0) / (f1 - f0);
                    x0 = x1; f0 = f1;
                    x1 = x2; f1 = miss(x1);
                }
                if (Math.Abs(f1) > tolerance * Math.Abs(target)) failed.Add(co.Name);
            }
            return failed.Count == 0 ? JsonTools.GenerateSimpleJsonCmdString(Constants.CmdSuccess, data[0])
                : JsonTools.GenerateSimpleJsonCmdString(Constants.CmdError, "Calibration did not converge for " + string.Join(", ", failed));
        }

        /// <summary>
        /// The calculator's inputs with their lookup lists, for a calculator path
        /// "cost object.input.calculator" (none for a path of another form).
        /// </summary>
        private static string CalculatorInputs(string[] path)
        {
            Dictionary<string, string> features = path.Length != 3 ? null : new Dictionary<string, string>
            {
                [Constants.TPGridOptionCostObjectName] = path[0],
                [Constants.TPGridOptionInputName] = path[1],
                [Constants.TPGridOptionCalculatorName] = path[2],
            };
            return Grid(new TP.Application(), null, Constants.TPGridTypeCalcInputDefinition, features).ToString(Newtonsoft.Json.Formatting.None);
        }

        /// <summary>The open project saved under the new file's name; the file it was opened from stays as it is.</summary>
        private static string SaveAs(TP2016_2 engine, string file, string newFile)
        {
            OpenProject(engine, file, out TP.Application app).Export(Path.GetFileNameWithoutExtension(newFile), Path.GetDirectoryName(newFile));
            return JsonTools.GenerateSimpleJsonCmdString(Constants.CmdSuccess, newFile);
        }

        /// <summary>
        /// The columns of the input or metric view without a project: the view of a scratch
        /// project holding a cost object of each definition of the catalog.
        /// </summary>
        private static string CatalogColumns(string gridType)
        {
            TP.Application app = new TP.Application();
            TP.Project project = app.NewProject("Catalog", null, null, Type.Missing, 0);
            TP.CostObject top = project.CostObjects.Cast<TP.CostObject>().First();
            foreach (TP.CostObjectDefinition definition in app.CostObjectDefinitions) top.New(definition, definition.Name, TP.InsertAs.Child);
            return new JObject { ["Command"] = Constants.CmdNoCommand, ["Headers"] = Grid(app, project, gridType)["Headers"] }.ToString(Newtonsoft.Json.Formatting.None);
        }

        /// <summary>Each input definition of the catalog: its cost object, its name and whether it holds values over time.</summary>
        private static string InputDefinitions()
        {
            List<object[]> rows = new List<object[]>();
            foreach (TP.CostObjectDefinition co in new TP.Application().CostObjectDefinitions)
                foreach (TP.InputDefinition input in co.InputDefinitions)
                    rows.Add(new object[] { co.Name, input.Name, input.IsTemporal });
            return GridAnswer(new[] { "Cost Object", "Input", "Temporal" }, rows);
        }

        /// <summary>
        /// The values over time of the named temporal inputs of the project of that file: a row a
        /// cost object and input (the cost object's row in the project counted from 1, its name, the
        /// input), then a value a year.
        /// </summary>
        private static string Temporals(TP2016_2 engine, string file, List<string> names)
        {
            List<TP.CostObject> cos = OpenProject(engine, file, out TP.Application app).CostObjects.Cast<TP.CostObject>().ToList();
            List<object[]> rows = new List<object[]>();
            for (int r = 0; r < cos.Count; r++)
                foreach (string name in names)
                {
                    TP.Input input = cos[r].Inputs.ItemByName(name);
                    if (input == null || !input.Definition.IsTemporal) continue;
                    object value = input.Value;
                    rows.Add(new object[] { r + 1, cos[r].Name, name }.Concat(value is Array values ? values.Cast<object>() : new[] { value }).ToArray());
                }
            int years = rows.Select(row => row.Length - 3).DefaultIfEmpty(1).Max();
            return GridAnswer(new[] { "Row", "Name", "Input" }.Concat(Enumerable.Range(1, years).Select(y => "Year " + y)), rows);
        }

        /// <summary>Sets the temporal inputs of the project that values gives, each (the cost object's row counted from 1, the input, its values a year).</summary>
        private static string UpdateTemporals(TP2016_2 engine, string file, JToken values)
        {
            List<TP.CostObject> cos = OpenProject(engine, file, out TP.Application app).CostObjects.Cast<TP.CostObject>().ToList();
            foreach (JToken v in values)
            {
                cos[(int)v[0] - 1].Inputs.ItemByName((string)v[1]).Value = v[2].Select(y => (double)y).ToArray();
            }
            return JsonTools.GenerateSimpleJsonCmdString(Constants.CmdSuccess, file);
        }

        /// <summary>
        /// Writes a row of TruePlanning's global escalation sets (name, country, year of
        /// economics): the set of that name, or a new one after the others; a set whose name is
        /// made empty is removed.
        /// </summary>
        private static string SetGlobalEscalation(string name, object[] cells)
        {
            TP.Application app = new TP.Application();
            TP.GridOptions options = app.NewGridOptions(Constants.TPGridTypeGlobalEscalationData);
            app.GetGridOptions(options);
            TP.DataSet ds = app.GetDataSet(options);
            object[,] sets = ds.GetGrid(0);
            int row = ds.GetRowCount(0);
            for (int i = 0; i < sets.GetLength(0); i++)
            {
                if (Convert.ToInt32(sets[i, 1]) == 0 && Convert.ToString(sets[i, 2]) == name) row = Convert.ToInt32(sets[i, 0]);
            }
            object[,] grid = new object[cells.Length, 3];
            for (int c = 0; c < cells.Length; c++)
            {
                grid[c, 0] = row;
                grid[c, 1] = c;
                grid[c, 2] = cells[c];
            }
            ds.SetGrid(0, options, grid);
            return JsonTools.GenerateSimpleJsonCmdString(Constants.CmdSuccess, name);
        }

        /// <summary>
        /// A view of the project of file data[0] (its columns alone when no file is named), for
        /// the cost object at index data[1] when given, with the project named by projectFeature
        /// too.
        /// </summary>
        private static string ElementGrid(TP2016_2 engine, string[] data, string gridType, string projectFeature, Dictionary<string, string> features)
        {
            if (data[0] == "") return Grid(new TP.Application(), null, gridType).ToString(Newtonsoft.Json.Formatting.None);
            TP.Project project = OpenProject(engine, data[0], out TP.Application app);
            if (projectFeature != null) features[projectFeature] = project.Id;
            if (data.Length > 1) features[Constants.TPGridOptionFeatureProjectElementToken] = project.CostObjects.Cast<TP.CostObject>().ElementAt(int.Parse(data[1])).Id;
            return Grid(app, project, gridType, features).ToString(Newtonsoft.Json.Formatting.None);
        }

        /// <summary>A grid view of the project of that file.</summary>
        private static string ProjectGrid(TP2016_2 engine, string file, string gridType)
        {
            TP.Project project = OpenProject(engine, file, out TP.Application app);
            return Grid(app, project, gridType).ToString(Newtonsoft.Json.Formatting.None);
        }

        /// <summary>A grid view of the project (or of the application when project is null) as a grid answer.</summary>
        private static JObject Grid(TP.Application app, TP.Project project, string gridType, Dictionary<string, string> features = null)
        {
            TP.GridOptions options = app.NewGridOptions(gridType);
            if (project != null) options.SetFeatureValue(Constants.TPGridOptionFeatureProjectToken, project.Id);
            foreach (KeyValuePair<string, string> f in features ?? new Dictionary<string, string>()) options.SetFeatureValue(f.Key, f.Value);
            app.GetGridOptions(options);
            TP.DataSet ds = app.GetDataSet(options);
            object[,] columns = ds.GetColumnDescriptor(0), cells = ds.GetGrid(0);
            return new JObject
            {
                ["Command"] = Constants.CmdNoCommand,
                ["Headers"] = new JArray(Enumerable.Range(0, columns.GetLength(0)).Select(c => Convert.ToString(columns[c, 0]))),
                ["RowCnt"] = ds.GetRowCount(0),
                ["TupleCnt"] = cells.GetLength(0),
                ["Grid"] = new JArray(Enumerable.Range(0, cells.GetLength(0)).Select(i => new JArray(cells[i, 0], cells[i, 1], JToken.FromObject(cells[i, 2])))),
            };
        }

        /// <summary>A grid answer of these columns and rows.</summary>
        private static string GridAnswer(IEnumerable<string> headers, List<object[]> rows)
        {
            return new JObject
            {
                ["Command"] = Constants.CmdNoCommand,
                ["Headers"] = new JArray(headers),
                ["RowCnt"] = rows.Count,
                ["Grid"] = new JArray(rows.SelectMany((row, r) => row.Select((v, c) => v == null ? null : new JArray(r, c, JToken.FromObject(v))).Where(t => t != null))),
            }.ToString(Newtonsoft.Json.Formatting.None);
        }

        /// <summary>
        /// TP2016_2's application and its project of that file, opened by TP2016_2 as its own
        /// commands open it (kept open with its unsaved changes when it is the one open).
        /// </summary>
        private static TP.Project OpenProject(TP2016_2 engine, string file, out TP.Application app)
        {
            const BindingFlags flags = BindingFlags.NonPublic | BindingFlags.Instance;
            TP.Project project = (TP.Project)typeof(TP2016_2).GetMethod("GetProjectFromFile", flags).Invoke(engine, new object[] { file });
            app = (TP.Application)typeof(TP2016_2).GetField("tpApp", flags).GetValue(engine);
            return project;
        }
    }
}
