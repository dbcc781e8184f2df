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
            // The application's escalation tables, no project needed.
            if (options.GridType == "CGlobalEscalationView") return GlobalEscalationData.Sets(app);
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
                    // A row per worksheet set (its name, escalation and country), then a row per
                    // worksheet resource of the set. The labour fields (rate, its unit, fringe,
                    // overhead, overtime, time worked, availability) are left empty for material,
                    // and the material burden for labour; the economic base year reads
                    // month/day/year.
                    d.Columns = new[] { "Worksheet Set", "Cost Object", "Activity", "Resource", "Resource Type", "Activity Multiplier", "Unit Cost", "Unit Cost Unit",
                        "Economic Base Year", "Fringe", "Overhead", "Overtime", "Cost Of Money", "Fee Or Profit", "Time Worked", "Time Worked Unit", "Availability",
                        "Availability Unit", "Resource Multiplier", "Distribution", "General And Administrative", "Material Burden", "Escalation", "Country" };
                    foreach (WorksheetSet s in p.WorksheetSets.List)
                    {
                        d.Rows.Add(new object[] { s.Name }.Concat(new object[21]).Concat(new object[] { s.Escalation?.Name, s.Country.Name }).ToArray());
                        foreach (WorksheetCostObject c in s.WorksheetCostObjects.List)
                            foreach (WorksheetActivity a in c.WorksheetActivities.List)
                                foreach (WorksheetResource r in a.WorksheetResources.List)
                                {
                                    bool labor = r.ResourceType == 0;
                                    Escalation e = r.Escalation ?? s.Escalation;
                                    DateTime eby = r.EconomicBaseYear != default(DateTime) ? r.EconomicBaseYear : new DateTime(e?.YearOfEconomics ?? p.StartDate.Year, 1, 1);
                                    object[] row = { s.Name, c.Name, a.Name, r.Name, labor ? "Labor" : "Material", a.Multiplier, r.UnitCost, s.Country.CurrencySymbol + (r.UnitCostUnit == 1 ? "/Year" : "/Hour"),
                                        eby.ToString("M/d/yyyy", System.Globalization.CultureInfo.InvariantCulture), 0.0, r.Overhead, r.Overtime, r.CostOfMoney, r.FeeOrProfit,
                                        r.TimeWorked, r.TimeWorkedUnit == 1 ? "Hours Per Week" : "Hours Per Year", r.Availability, r.AvailabilityUnit, r.Multiplier, r.Distribution,
                                        r.GeneralAndAdministrative, r.MaterialBurden, e?.Name, s.Country.Name };
                                    foreach (int i in labor ? new[] { 21 } : new[] { 6, 7, 9, 10, 11, 14, 15, 16, 17 }) row[i] = null;
                                    d.Rows.Add(row);
                                }
                    }
                    break;
                case "CProjectElementActResDetailDataEngine":
                    // A row per cost object (its level, row, name and type), then a row per
                    // activity (name, type, dates) and per resource below it (name, type), each
                    // with its cost and hours.
                    d.Columns = new[] { "Indent", "Row", "Name", "Cost Object Name", "Activity Name", "Activity Definition Name", "Activity Type", "Resource Name",
                        "Resource Definition Name", "Resource Type", "Estimated Cost", "Labor Requirement", "Start Date", "End Date", "Calculated Start Date", "Calculated End Date" };
                    foreach (CostObject c in cos)
                    {
                        d.Rows.Add(Identify(c, 4).Concat(new object[] { null, null, null, null, null, null, c.EstimatedCost, c.LaborRequirement, null, null, null, null }).ToArray());
                        foreach (Activity a in c.Activities.List)
                        {
                            d.Rows.Add(new object[] { null, null, null, null, a.Name, a.Definition.Name, a.Definition.ActivityType, null, null, null, a.EstimatedCost, a.LaborRequirement,
                                a.StartDate, a.EndDate, a.CalculatedStartDate, a.CalculatedEndDate });
                            foreach (Resource r in a.Resources.List)
                                d.Rows.Add(new object[] { null, null, null, null, null, null, null, r.Name, r.Definition.Name, r.Definition.ResourceType == 0 ? "Labor" : "Material",
                                    r.EstimatedCost, r.LaborRequirement, null, null, null, null });
                        }
                    }
                    break;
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
                    // Then a column per year from 2000 to 2050, headed by the year: the rate of
                    // escalation from the year before.
                    int[] years = Enumerable.Range(2000, 51).ToArray();
                    d.Columns = new[] { "Name", "Country", "Year Of Economics", "Start Of Fiscal Year" }.Concat(years.Select(y => y.ToString())).ToArray();
                    foreach (Escalation e in p.Escalations.List)
                        d.Rows.Add(new object[] { e.Name, e.Country.Name, e.YearOfEconomics, e.StartOfFiscalYear }.Concat(years.Select(y => (object)(e.Value(y) / e.Value(y - 1) - 1))).ToArray());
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
