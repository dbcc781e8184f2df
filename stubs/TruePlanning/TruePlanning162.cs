// Stand-in for the TruePlanning 16.2 application's grid calls: a new project made from a grid
// (CreateDataSet), and the views whose columns are named by a column list
// (SetFeatureList("ColumnInfo", "A;B")), a column's index being its place in the list, one row
// per cost object in tree order: input uncertainty (GridName), notes, calculator inputs; and the
// project properties and the selection lists.
using System;
using System.Collections.Generic;
using System.Linq;

namespace TruePlanningStandIn
{
    public static class ColumnGrids
    {
        private static readonly string[] Structure = { "Indent", "Row", "Name", "Cost Object Name" };

        /// <summary>
        /// Row 0 of the grid names the columns by index; every other grid row is one cost object,
        /// put at the project row its "Row" cell names (pushing down what stood there), under the
        /// nearest row above with a smaller "Indent", with the inputs of its other cells.
        /// </summary>
        public static Project NewProject(object[,] grid)
        {
            Dictionary<int, string> titles = new Dictionary<int, string>();
            SortedDictionary<int, Dictionary<string, object>> rows = new SortedDictionary<int, Dictionary<string, object>>();
            for (int i = 0; i < grid.GetLength(0); i++)
            {
                if (grid[i, 0] == null || grid[i, 2] == null) continue;
                int row = Convert.ToInt32(grid[i, 0]), column = Convert.ToInt32(grid[i, 1]);
                if (row == 0) { titles[column] = Convert.ToString(grid[i, 2]); continue; }
                if (!rows.ContainsKey(row)) rows[row] = new Dictionary<string, object>();
                rows[row][titles[column]] = grid[i, 2];
            }
            List<Dictionary<string, object>> order = new List<Dictionary<string, object>>();
            foreach (Dictionary<string, object> cells in rows.Values)
            {
                order.Insert(Math.Min(Math.Max(Convert.ToInt32(cells["Row"]) - 1, 0), order.Count), cells);
            }
            Project p = new Project(Convert.ToString(order[0]["Name"]), null, null);
            p.CostObjects.List.Clear();
            List<KeyValuePair<int, CostObject>> parents = new List<KeyValuePair<int, CostObject>>();
            foreach (Dictionary<string, object> cells in order)
            {
                int indent = Convert.ToInt32(cells["Indent"]);
                CostObject parent = parents.LastOrDefault(x => x.Key < indent).Value;
                CostObject co = p.NewCostObject(Definition(Convert.ToString(cells["Cost Object Name"])), Convert.ToString(cells["Name"]), parent);
                parents.RemoveAll(x => x.Key >= indent);
                parents.Add(new KeyValuePair<int, CostObject>(indent, co));
                foreach (KeyValuePair<string, object> cell in cells.Where(c => !Structure.Contains(c.Key)))
                {
                    InputOf(co, cell.Key).Value = cell.Value;
                }
            }
            return p;
        }

        /// <summary>
        /// The catalog's definition of that name; one the catalog lacks is added to it bare.
        /// </summary>
        private static CostObjectDefinition Definition(string name)
        {
            CostObjectDefinition d = Catalog.Definitions.ItemByName(name);
            if (d == null)
            {
                d = new CostObjectDefinition { Name = name, InternalName = name, InputDefinitions = new Items<InputDefinition>(), ActivityDefinitions = new Items<ActivityDefinition>() };
                Catalog.Definitions.List.Add(d);
            }
            return d;
        }

        /// <summary>
        /// The cost object's input of that name; one its definition lacks is added as text.
        /// </summary>
        private static Input InputOf(CostObject co, string name)
        {
            Input input = co.Inputs.ItemByName(name);
            if (input == null)
            {
                input = new Input { Definition = new InputDefinition { Name = name, DataType = Catalog.Text, Unit = string.Empty }, calculators = new Items<Calculator>() };
                co.Inputs.List.Add(input);
            }
            return input;
        }

        private static Calculator CalculatorOf(Input input, string name)
        {
            Calculator calculator = input.calculators.ItemByName(name);
            if (calculator == null)
            {
                calculator = new Calculator { Name = name, Owner = input, CalculatorInputs = new Items<CalculatorInput>(null, (n, a) => new CalculatorInput { Name = n }) };
                input.calculators.List.Add(calculator);
            }
            return calculator;
        }

        /// <summary>
        /// The views served here; Grids serves the others.
        /// </summary>
        public static bool Serves(GridOptions options)
        {
            return options.GridType == "CSelectionGridViewBuilder" || options.GridType == "CProjectDataEngine" || options.GridType == "CProjectElementCalculatorInputDataEngine"
                || (options.Lists.ContainsKey("ColumnInfo") && (options.GridType == "CProjectElementNotesViewEngine" || options.Feature("GridName") != null));
        }

        public static DataSet Make(StandInApplication app, GridOptions options)
        {
            DataSet d = new DataSet();
            if (options.GridType == "CSelectionGridViewBuilder")
            {
                // One row per choice of a list input: input, cost object type, input id, position, choice.
                d.Columns = new[] { "Input", "Cost Object Type", "Input Id", "Index", "Selection" };
                foreach (CostObjectDefinition definition in Catalog.Definitions.List)
                    foreach (InputDefinition input in definition.InputDefinitions.List)
                        d.Rows.AddRange(input.Choices.Select((c, i) => new object[] { input.Name, definition.Name, input.Id, i, c }));
                return d;
            }
            Project p = app.Projects.ItemById(options.Feature("ProjectToken")) ?? app.Projects.List.LastOrDefault();
            if (p == null)
            {
                throw new InvalidOperationException("No project is open for the grid " + options.GridType);
            }
            List<CostObject> cos = p.CostObjects.List;
            d.Columns = Convert.ToString(options.Lists["ColumnInfo"]).Split(';');
            if (options.GridType == "CProjectDataEngine")
            {
                d.Rows.Add(d.Columns.Select(c => { string v; return (object)(p.Properties.TryGetValue(c, out v) ? v : null); }).ToArray());
                d.Setter = (row, column, value) => p.Properties[column] = Convert.ToString(value);
                return d;
            }
            d.Rows.AddRange(cos.Select(co => d.Columns.Select(c => Cell(co, c)).ToArray()));
            string gridName = options.Feature("GridName");
            switch (options.GridType)
            {
                case "CProjectElementInputDataEngine":
                    d.Setter = (row, column, value) =>
                    {
                        if (!Structure.Contains(column)) InputOf(cos[row], column).Uncertainty[gridName] = value;
                    };
                    break;
                case "CProjectElementNotesViewEngine":
                    d.Setter = (row, column, value) =>
                    {
                        if (column == "Cost Object Notes") cos[row].Note = Convert.ToString(value);
                        else if (!Structure.Contains(column)) InputOf(cos[row], column).Note = Convert.ToString(value);
                    };
                    break;
                case "CProjectElementCalculatorInputDataEngine":
                    d.Setter = (row, column, value) =>
                    {
                        if (cos[row].Definition.Name != options.Feature("CostObjectName")) return;
                        Calculator calculator = CalculatorOf(InputOf(cos[row], options.Feature("InputName")), options.Feature("CalculatorName"));
                        calculator.CalculatorInputs.Add(column).Value = value;
                    };
                    break;
                default:
                    throw new NotSupportedException("The TruePlanning stand-in has no grid view " + options.GridType + " by columns");
            }
            return d;
        }

        private static object Cell(CostObject co, string column)
        {
            switch (column)
            {
                case "Indent": return co.Level;
                case "Row": return co.Project.CostObjects.List.IndexOf(co) + 1;
                case "Name": return co.Name;
                case "Cost Object Name": return co.Definition.Name;
                case "Cost Object Notes": return co.Note;
                default: return co.Inputs.ItemByName(column)?.Value;
            }
        }
    }
}
