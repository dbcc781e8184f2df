// Stand-in for the TruePlanning application's batch calibration (RunBatchCalibrations of the 16.2
// API): it reads the data grid of the findings file it is given and, for each row, sets one input
// of a cost object built from that row until the cost object's metric meets the row's value.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ClosedXML.Excel;
using Ionic.Zip;

namespace TruePlanningStandIn
{
    public partial class StandInApplication
    {
        /// <summary>
        /// The answer has one row per data row (Id, Title, Value, Status, Description): the
        /// calibrated input value, and status 1 when the metric came within the tolerance (in
        /// percent of the row's metric value), 2 when it did not, 0 when the row has no metric
        /// value to calibrate to. costObjectName names the cost object definition; empty takes
        /// each row's "Definition Name".
        /// </summary>
        public DataSet RunBatchCalibrations(string filePath, string inputName, string targetName, string costObjectName, double tolerance, int iterations, DateTime start, DateTime end)
        {
            DataSet result = new DataSet { Columns = new[] { "Id", "Title", "Value", "Status", "Description" } };
            HashSet<string> done = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (BatchCalibration.Grid grid in BatchCalibration.ReadGrids(filePath))
            {
                foreach (Dictionary<string, object> row in grid.Rows)
                {
                    string id = Convert.ToString(grid.Value(row, "Id", null));
                    if (string.IsNullOrEmpty(id) || !done.Add(id)) continue;
                    Project project = new Project("Calibration", null, null) { StartDate = start, EndDate = end };
                    result.Rows.Add(BatchCalibration.Calibrate(project, grid, row, id, inputName, targetName,
                        string.IsNullOrEmpty(costObjectName) ? Convert.ToString(grid.Value(row, "Definition Name", null)) : costObjectName,
                        tolerance, iterations));
                }
            }
            return result;
        }
    }

    public static class BatchCalibration
    {
        /// <summary>
        /// A data grid of a finding: rows keyed by column header. A header carries its unit
        /// information as "Name(Type;Units;Kind)"; names keep an "_input" or "_metric" ending
        /// where the program had to tell same-named columns apart.
        /// </summary>
        public class Grid
        {
            public readonly List<string> Headers = new List<string>();
            public readonly List<Dictionary<string, object>> Rows = new List<Dictionary<string, object>>();

            /// <summary>
            /// The row's value in the column of that name (of that kind, when the header has one),
            /// or null when it has none.
            /// </summary>
            public object Value(Dictionary<string, object> row, string name, string kind)
            {
                string header = Headers.FirstOrDefault(h => Matches(h, name, kind));
                object value;
                return header != null && row.TryGetValue(header, out value) && !(value is string && ((string)value).Trim() == "") ? value : null;
            }

            private static bool Matches(string header, string name, string kind)
            {
                string plain = header, headerKind = null;
                int open = header.LastIndexOf('(');
                if (open > 0 && header.EndsWith(")") && header.IndexOf(';', open) > 0)
                {
                    plain = header.Substring(0, open).Trim();
                    headerKind = header.Substring(open + 1, header.Length - open - 2).Split(';').Last();
                }
                foreach (string ending in new[] { "_input", "_metric", "_attribute" })
                {
                    if (plain.EndsWith(ending)) plain = plain.Substring(0, plain.Length - ending.Length);
                }
                return string.Equals(plain, name, StringComparison.OrdinalIgnoreCase)
                    && (kind == null || headerKind == null || headerKind == kind);
            }
        }

        /// <summary>
        /// The findings file is a zip of workbooks, one a finding; each keeps its data grid under
        /// the defined name "Definition_DataGrid", headers first.
        /// </summary>
        public static List<Grid> ReadGrids(string filePath)
        {
            List<Grid> grids = new List<Grid>();
            using (ZipFile zip = ZipFile.Read(filePath))
            {
                foreach (ZipEntry entry in zip.Where(e => e.FileName.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase)))
                {
                    using (MemoryStream stream = new MemoryStream())
                    {
                        entry.Extract(stream);
                        stream.Position = 0;
                        using (XLWorkbook book = new XLWorkbook(stream))
                        {
                            IXLDefinedName name = book.DefinedNames.FirstOrDefault(n => n.Name == "Definition_DataGrid");
                            IXLRange range = name == null ? null : name.Ranges.FirstOrDefault();
                            if (range == null) continue;
                            Grid grid = new Grid();
                            grids.Add(grid);
                            grid.Headers.AddRange(range.FirstRow().Cells().Select(c => c.GetString()));
                            foreach (IXLRangeRow r in range.Rows().Skip(1))
                            {
                                Dictionary<string, object> row = new Dictionary<string, object>();
                                for (int c = 0; c < grid.Headers.Count; c++)
                                {
                                    XLCellValue v = r.Cell(c + 1).Value;
                                    row[grid.Headers[c]] = v.IsNumber ? (object)v.GetNumber() : v.IsBlank ? null : r.Cell(c + 1).GetString();
                                }
                                grid.Rows.Add(row);
                            }
                        }
                    }
                }
            }
            return grids;
        }

        /// <summary>
        /// Builds the row's cost object in the project with the row's inputs, then moves the
        /// input by the secant method (within the input's range) until the calculated metric is
        /// within tolerance percent of the row's metric, or the iterations are used up.
        /// </summary>
        public static object[] Calibrate(Project project, Grid grid, Dictionary<string, object> row, string id, string inputName,
            string targetName, string definitionName, double tolerance, int iterations)
        {
            string title = Convert.ToString(grid.Value(row, "Name", null) ?? id);
            double rowInput = Project.ToDouble(grid.Value(row, inputName, "Input"));
            CostObjectDefinition definition = Catalog.Definitions.ItemByName(definitionName ?? "");
            if (definition == null)
                return new object[] { id, title, rowInput, 2, "There is no cost object definition '" + definitionName + "'." };
            CostObject co = project.NewCostObject(definition, title, project.CostObjects.List[0]);
            foreach (Input i in co.Inputs.List.Where(i => !i.Definition.IsTemporal))
            {
                object value = grid.Value(row, i.Name, "Input");
                if (value != null) i.Value = i.Definition.DataType == Catalog.Number ? Project.ToDouble(value) : value;
            }
            Input input = co.Inputs.List.FirstOrDefault(i => string.Equals(i.Name, inputName, StringComparison.OrdinalIgnoreCase));
            if (input == null || input.Definition.DataType != Catalog.Number || input.Definition.IsTemporal)
                return new object[] { id, title, rowInput, 2, definition.Name + " has no numeric input '" + inputName + "'." };
            Metric metric = co.Metrics.List.FirstOrDefault(m => string.Equals(m.Name, targetName, StringComparison.OrdinalIgnoreCase));
            if (metric == null)
                return new object[] { id, title, rowInput, 2, definition.Name + " has no metric '" + targetName + "'." };
            object targetValue = grid.Value(row, targetName, "Metric");
            double x1 = Project.ToDouble(input.Value);
            if (targetValue == null)
                return new object[] { id, title, x1, 0, "The row has no " + targetName + " value." };
            double target = Project.ToDouble(targetValue), allowed = Math.Abs(target) * tolerance / 100;
            double min = input.Definition.MinValue, max = input.Definition.MaxValue;
            Func<double, double> miss = x =>
            {
                input.Value = x;
                project.Calculate();
                return metric.Value - target;
            };
            double x0 = Math.Min(max, Math.Max(min, x1 + Math.Max(1, Math.Abs(x1) / 10))), f0 = miss(x0), f1 = miss(x1);
            int tries = 0;
            while (Math.Abs(f1) > allowed && tries < iterations && f1 != f0)
            {
                double x2 = Math.Min(max, Math.Max(min, x1 - f1 * (x1 - x0) / (f1 - f0)));
                x0 = x1; f0 = f1;
                x1 = x2; f1 = miss(x1);
                tries++;
            }
            if (Math.Abs(f1) <= allowed)
                return new object[] { id, title, x1, 1, string.Format("{0} {1} gives {2} {3:0.##} against {4:0.##} after {5} iterations.", inputName, x1, targetName, metric.Value, target, tries) };
            return new object[] { id, title, x1, 2, string.Format("No {0} between {1} and {2} gives {3} {4:0.##} within {5} % in {6} iterations.", inputName, min, max, targetName, target, tolerance, iterations) };
        }
    }
}
