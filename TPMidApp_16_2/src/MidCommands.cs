using System;
using System.Collections.Generic;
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
                        new Dictionary<string, string> { [Constants.TPGirdOptionName] = data[1] });
                case Constants.CmdGetCalcInputDefinitionData:
                    return CalculatorInputs(data[0].Split('.'));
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
        /// Runs each named calculator (a path, or the calculator's name alone for all cost objects
        /// and inputs) and puts its result into the input it serves; first the calculator inputs
        /// that values gives, each (calculator's index, cost object's name, input, value), are set.
        /// </summary>
        private static string RunCalculators(TP2016_2 engine, string file, List<string> calculators, JToken values)
        {
            TP.Project project = OpenProject(engine, file, out TP.Application app);
            for (int k = 0; k < calculators.Count; k++)
                foreach (TP.CostObject co in project.CostObjects)
                    foreach (TP.Input input in co.Inputs)
                        foreach (TP.Calculator calc in input.calculators)
                        {
                            string[] path = calculators[k].Split('.');
                            if (calc.Name != path.Last() || (path.Length > 2 && (co.Definition.Name != path[0] || input.Name != path[1]))) continue;
                            foreach (JToken v in values.Where(v => (int)v[0] == k && (string)v[1] == co.Name))
                                foreach (TP.CalculatorInput ci in calc.CalculatorInputs)
                                    if (ci.Name == (string)v[2]) ci.Value = v[3].ToObject<object>();
                            calc.Calculate();
                            calc.MapOutputs();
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
