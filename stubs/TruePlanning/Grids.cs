// Stand-in for the TruePlanning application's grid views ("data engines"), answered by name
// from the open project's data.
using System;
using System.Collections.Generic;
using System.Linq;

namespace TruePlanningStandIn
{
    public static class Grids
    {
        public static DataSet Make(StandInApplication app, GridOptions options)
        {
            if (ColumnGrids.Serves(options)) return ColumnGrids.Make(app, options);
            if (options.GridType == MonteCarlo.View) return MonteCarlo.Make(app, options);
            if (options.GridType == Reports.View) return Reports.Make(app, options);
            if (options.GridType == CalculatorLookups.View) return CalculatorLookups.Make(app, options);
            if (options.GridType == GlobalEscalationData.View) return GlobalEscalationData.Make(app, options);
            if (options.GridType == "CGlobalEscalationView")
            {
                // The application's escalation tables, no project needed.
                DataSet tables = new DataSet { Columns = new[] { "Name", "Country", "Year Of Economics", "Start Of Fiscal Year" } };
                foreach (Escalation e in app.GlobalEscalations.List)
                    tables.Rows.Add(new object[] { e.Name, e.Country.Name, e.YearOfEconomics, e.StartOfFiscalYear });
                return tables;
            }
            Project p = app.Projects.ItemById(options.Feature("ProjectToken")) ?? app.Projects.List.LastOrDefault();
            if (p == null)
            {
                throw new InvalidOperationException("No project is open for the grid " + options.GridType);
            }
            if (BoeGrids.Serves(options)) return BoeGrids.Make(p, options);
            List<CostObject> cos = p.CostObjects.List;
            DataSet d = new DataSet();
            switch (options.GridType)
            {
                case "CWorksheetDataViewLogic":
                    d.Columns = new[] { "Worksheet Set", "Cost Object", "Activity", "Resource", "Resource Type", "Unit Cost", "Activity Multiplier", "Resource Multiplier", "Country" };
                    foreach (WorksheetSet s in p.WorksheetSets.List)
                        foreach (WorksheetCostObject c in s.WorksheetCostObjects.List)
                            foreach (WorksheetActivity a in c.WorksheetActivities.List)
                                foreach (WorksheetResource r in a.WorksheetResources.List)
                                    d.Rows.Add(new object[] { s.Name, c.Name, a.Name, r.Name, r.ResourceType == 0 ? "Labor" : "Material", r.UnitCost, a.Multiplier, r.Multiplier, s.Country.Name });
                    break;
                case "CProjectElementActResDetailDataEngine":
                case "CProjectElementPivotTableDataEngine":
                    d.Columns = new[] { "Element", "Id", "Cost Object Type", "Activity", "Resource", "Resource Type", "Labor Hours", "Cost" };
                    foreach (CostObject c in cos)
                        foreach (Activity a in c.Activities.List)
                            foreach (Resource r in a.Resources.List)
                                d.Rows.Add(new object[] { c.Name, c.Id, c.Definition.Name, a.Name, r.Name, r.Definition.ResourceType == 0 ? "Labor" : "Material", r.LaborRequirement, r.EstimatedCost });
                    break;
                case "CProjectElementAttributeDataEngine":
                    string[] attributes = cos.SelectMany(c => c.Attributes.List.Select(a => a.Name)).Distinct().ToArray();
                    d.Columns = Identity.Take(4).Concat(attributes).ToArray();
                    foreach (CostObject c in cos)
                        d.Rows.Add(Identify(c, 4).Concat(attributes.Select(n => (object)c.Attributes.ItemByName(n)?.Value)).ToArray());
                    d.Setter = (row, column, value) => { if (!Identity.Contains(column)) cos[row].Attributes.Add(column).Value = Convert.ToString(value); };
                    break;
                case "CProjectElementInputDiffDataEngine":
                    // Each input whose value differs from its definition's default.
                    d.Columns = new[] { "Element", "Id", "Cost Object Type", "Input", "Value", "Default Value" };
                    foreach (CostObject c in cos)
                        foreach (Input i in c.Inputs.List.Where(i => i.IsChanged))
                            d.Rows.Add(new object[] { c.Name, c.Id, c.Definition.Name, i.Name, i.Value, i.DefaultValue });
                    break;
                case "CProjectEscalationDataEngine":
                    d.Columns = new[] { "Name", "Country", "Year Of Economics", "Start Of Fiscal Year" };
                    foreach (Escalation e in p.Escalations.List)
                        d.Rows.Add(new object[] { e.Name, e.Country.Name, e.YearOfEconomics, e.StartOfFiscalYear });
                    break;
                case "CProjectNoteDataEngine":
                case "CProjectElementNotesViewEngine":
                    d.Columns = new[] { "Element", "Id", "Notes" };
                    foreach (CostObject c in cos)
                        d.Rows.Add(new object[] { c.Name, c.Id, c.Note });
                    d.Setter = (row, column, value) => { if (column == "Notes") cos[row].Note = Convert.ToString(value); };
                    break;
                case "CProjectElementInputDataEngine":
                case "CProjectElementMetricDataEngine":
                    bool inputs = options.GridType == "CProjectElementInputDataEngine";
                    string[] names = inputs ? cos.SelectMany(c => c.Inputs.List.Where(i => !i.Definition.IsTemporal).Select(i => i.Name)).Distinct().ToArray() : Catalog.MetricNames;
                    d.Columns = Identity.Take(inputs ? 5 : 4).Concat(names).ToArray();
                    foreach (CostObject c in cos)
                        d.Rows.Add(Identify(c, inputs ? 5 : 4).Concat(names.Select(n => inputs ? c.Inputs.ItemByName(n)?.Value : (object)c.Metrics.ItemByName(n).Value)).ToArray());
                    d.Setter = (row, column, value) => { Input i = inputs ? cos[row].Inputs.ItemByName(column) : null; if (i != null) i.Value = value; };
                    break;
                default:
                    throw new NotSupportedException("The TruePlanning stand-in has no grid view " + options.GridType);
            }
            // A "ColumnInfo" list keeps only the named columns: the views with one row per cost
            // object give each row's identity first, in the order of Identity, the others follow
            // in the list's order.
            object info;
            if (options.Lists.TryGetValue("ColumnInfo", out info))
            {
                bool perCostObject = options.GridType.StartsWith("CProjectElement") && d.Rows.Count == cos.Count;
                string[] asked = Convert.ToString(info).Split(';');
                string[] identities = Identity.Where(n => perCostObject && asked.Contains(n)).ToArray();
                string[] names = identities.Concat(asked.Where(n => d.Columns.Contains(n) && !identities.Contains(n))).ToArray();
                d.Rows = d.Rows.Select((row, r) => names.Select(n => d.Columns.Contains(n) ? row[Array.IndexOf(d.Columns, n)] : Identify(cos[r], 5)[Array.IndexOf(Identity, n)]).ToArray()).ToList();
                d.Columns = names;
            }
            return d;
        }

        /// <summary>
        /// The columns that start the input and metric views (the input view's alone with
        /// WorksheetSetName): the cost object's level in the tree, its row counted from 1, its name
        /// and its definition's name.
        /// </summary>
        private static readonly string[] Identity = { "Indent", "Row", "Name", "Cost Object Name", "WorksheetSetName" };

        private static object[] Identify(CostObject c, int count)
        {
            return new object[] { c.Level, c.Project.CostObjects.List.IndexOf(c) + 1, c.Name, c.Definition.Name, c.WorksheetSet?.Name }.Take(count).ToArray();
        }
    }
}
