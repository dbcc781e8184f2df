// Stand-in for the TruePlanning application's basis-of-estimate views, answered from the open
// project as the stand-in calculates it:
// - CMappingNodeListViewBuilder: the project's mappings (its named WBSs), a row each (aName, aId);
// - CProjectResourceMonthlyDataEngine: the report data of one mapping (feature MappingName), a
//   grid of JSON a part, its one column named after the part: Value (cost objects, and each
//   resource's monthly hours and cost), DirectRates (the worksheet unit costs), BurdenRates (the
//   worksheet burdens by year; the stand-in's worksheets hold no fringe, so it is 0),
//   CERSelection (the CER axes each cost object and type offers, and for each mapped resource
//   the selection the configuration handed in, UserConfiguration, holds for it), Sensitivity,
//   WorksheetSets, ProjectProperties and Mapping_<name> (the WBS, with the resources mapped to
//   an element as its last children). Cost objects are identified by their outline numbers (1,
//   1.1, 1.2, ...), activities and resources by these and their places (1.2-1, 1.2-1.2); the
//   months run from the project's start to its end. With CalculateCER "true", each cost object
//   that a selection of the mapping gives an input gets its sensitivity: the input stepped from
//   half to one and a half times its value, the project recalculated at each step; its
//   historical data ("findings") are the project's other cost objects of its type;
// - CProjectElementInputDiffDataEngine with AddCostObjectInfo: the inputs changed from their
//   defaults, as one grid of JSON (InputDiff).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace TruePlanningStandIn
{
    public partial class DataSet
    {
        /// <summary>The grids after the first, of the views that answer several.</summary>
        public readonly List<DataSet> More = new List<DataSet>();

        private DataSet Grid(int grid)
        {
            if (grid < 0 || grid > More.Count) throw new ArgumentOutOfRangeException(nameof(grid));
            return grid == 0 ? this : More[grid - 1];
        }
    }

    public static class BoeGrids
    {
        /// <summary>The report's burden inputs: name, worksheet resource property, resource type it is for (null: all).</summary>
        private static readonly string[][] BurdenInputs =
        {
            new[] { "Fringe", null, "Labor" }, new[] { "Overhead", "Overhead", "Labor" }, new[] { "Overtime", "Overtime", "Labor" },
            new[] { "Material Burden", "MaterialBurden", "Material" }, new[] { "General and Administrative", "GeneralAndAdministrative", null },
            new[] { "Cost of Money", "CostOfMoney", null }, new[] { "Fee/Profit", "FeeOrProfit", null },
        };

        private static readonly string[] MappingFields = { "resourceId", "resourceName", "resourceType", "distributionType", "activityId", "activityName", "costObjectId", "costObjectName",
            "firstPeriod", "lastPeriod", "percentageAssigned", "worksheetSetName", "worksheetCOName", "worksheetActName", "worksheetResName" };

        private static readonly string[] AxisFields = { "inputName", "xAxisItemName", "xAxisItemGroupName", "xAxisItemShortName", "xAxisItemGroupShortName",
            "yAxisItemName", "yAxisItemGroupName", "yAxisItemShortName", "yAxisItemGroupShortName" };

        public static bool Serves(GridOptions options)
        {
            return options.GridType == "CMappingNodeListViewBuilder" || options.GridType == "CProjectResourceMonthlyDataEngine"
                || (options.GridType == "CProjectElementInputDiffDataEngine" && options.Feature("AddCostObjectInfo") != null);
        }

        public static DataSet Make(Project p, GridOptions options)
        {
            switch (options.GridType)
            {
                case "CMappingNodeListViewBuilder":
                    DataSet d = new DataSet { Columns = new[] { "aName", "aId" } };
                    d.Rows.AddRange(p.Wbs.Keys.Select((name, i) => new object[] { name, (i + 1).ToString(CultureInfo.InvariantCulture) }));
                    return d;
                case "CProjectElementInputDiffDataEngine":
                    List<CostObject> cos = p.CostObjects.List;
                    return Json(new Dictionary<string, JObject>
                    {
                        ["InputDiff"] = new JObject
                        {
                            ["inputDiffData"] = new JArray(from co in cos from i in co.Inputs.List
                                                           where i.IsChanged
                                                           select new JObject
                                                           {
                                                               ["row"] = (cos.IndexOf(co) + 1).ToString(CultureInfo.InvariantCulture), ["costObjectName"] = co.Name, ["inputName"] = i.Name,
                                                               ["defaultValue"] = Convert.ToString(i.DefaultValue, CultureInfo.InvariantCulture), ["defaultUnits"] = i.Unit,
                                                               ["value"] = Convert.ToString(i.Value, CultureInfo.InvariantCulture), ["units"] = i.Unit, ["notes"] = i.Note ?? string.Empty,
                                                           }),
                        },
                    });
                default:
                    return Json(Report(p, options.Feature("MappingName") ?? string.Empty, options.Feature("CalculateCER") == "true", JObject.Parse(options.Feature("UserConfiguration") ?? "{}")));
            }
        }

        private static Dictionary<string, JObject> Report(Project p, string mapping, bool calculateCER, JObject configuration)
        {
            List<CostObject> cos = p.CostObjects.List;
            DateTime first = new DateTime(p.StartDate.Year, p.StartDate.Month, 1);
            int months = Math.Max(1, (p.EndDate.Year - p.StartDate.Year) * 12 + p.EndDate.Month - p.StartDate.Month + 1);
            DateTime last = first.AddMonths(months - 1);
            int years = last.Year - first.Year + 1;
            var resources = (from co in cos from a in co.Activities.List from r in a.Resources.List select (co, a, r)).ToList();
            JArray saved = Saved(configuration, "wbsCERSelectionForCostObjects", mapping, "cerSelectionForCostObjects");

            // The mapping: each WBS element, then the resources mapped to it, numbered after its own children.
            List<string[]> wbs;
            p.Wbs.TryGetValue(mapping, out wbs);
            var nodes = new JArray();
            var selections = new JArray();
            var mappedTo = new Dictionary<Resource, string>();
            foreach (string[] item in wbs ?? new List<string[]>())
            {
                int indent = item[0].Count(c => c == '.');
                nodes.Add(Node(item[0], item[1], indent));
                int n = wbs.Count(x => x[0].StartsWith(item[0] + ".") && x[0].Count(c => c == '.') == indent + 1);
                string path = NodePath(mapping, wbs, wbs.IndexOf(item));
                foreach (var (co, a, r) in resources)
                {
                    foreach (WbsMapping m in r.Mappings.Where(m => m.NodePath == item[0] || m.NodePath == path))
                    {
                        if (!mappedTo.ContainsKey(r)) mappedTo[r] = item[0];
                        JObject node = Node(item[0] + "." + ++n, r.Name, indent + 1);
                        bool labor = r.Definition.ResourceType == 0;
                        Fill(node, Id(co, a, r), r.Name, Type(r), Rate(co, a, r)?.Distribution ?? "Uniform", Id(co, a), a.Name, Order(co), co.Name, first, last,
                            (labor ? m.PercentLabor : m.PercentNonLabor) / 100, co.WorksheetSet?.Name, co.Definition.Name, a.Name, r.Name);
                        nodes.Add(node);
                        JToken choice = saved.FirstOrDefault(s => (string)s["mappingItemId"] == (string)node["mappingItemId"]);
                        JObject selection = new JObject { ["mappingItemId"] = node["mappingItemId"], ["costObjectId"] = Order(co), ["costObjectDefinitionName"] = co.Definition.Name, ["costObjectName"] = co.Name };
                        foreach (string field in AxisFields) selection[field] = (string)choice?[field] ?? string.Empty;
                        selections.Add(selection);
                    }
                }
            }

            var sensitivities = new JArray();
            var findings = new JArray();
            foreach (CostObject co in calculateCER ? cos : new List<CostObject>())
            {
                JToken choice = saved.FirstOrDefault(s => (string)s["costObjectId"] == Order(co) && co.Inputs.ItemByName((string)s["inputName"]) != null);
                if (choice == null) continue;
                Input input = co.Inputs.ItemByName((string)choice["inputName"]);
                sensitivities.Add(new JObject { ["costObjectId"] = Order(co), ["sensitivity"] = Sensitivity(p, co, input, choice) });
                bool activities = (string)choice["yAxisItemGroupShortName"] == "Activities", costs = ((string)choice["yAxisItemShortName"] ?? string.Empty).Contains("Cost");
                JArray found = new JArray(cos.Where(c => c != co && c.Definition == co.Definition).Select(c =>
                    new JArray(c.Name, Project.ToDouble(c.Inputs.ItemByName(input.Name).Value), YValues(c, activities, costs).Properties().Sum(y => (double)y.Value))));
                if (found.Count > 0) findings.Add(new JObject { ["findingContentId"] = Order(co), ["findingData"] = found.ToString(Formatting.None) });
            }

            var report = new Dictionary<string, JObject>
            {
                ["Value"] = new JObject
                {
                    ["pbsData"] = new JArray(cos.Select(co => new JObject { ["costObjectLevel"] = co.Level + 1, ["costObjectName"] = co.Name, ["costObjectOrder"] = Order(co), ["costObjectDefinitionName"] = co.Definition.Name })),
                    ["resourcesData"] = new JArray(resources.Select(x => new JObject
                    {
                        ["costObjectId"] = Order(x.co), ["costObjectName"] = x.co.Name, ["costObjectDefinitionName"] = x.co.Definition.Name, ["costObjectLevel"] = x.co.Level + 1,
                        ["activityId"] = Id(x.co, x.a), ["activityName"] = x.a.Name, ["activityDefinitionName"] = x.a.Definition.Name, ["activityDescription"] = x.a.Definition.Description,
                        ["resourceId"] = Id(x.co, x.a, x.r), ["resourceName"] = x.r.Name, ["resourceDefinitionName"] = x.r.Definition.Name, ["resourceDescription"] = string.Empty, ["resourceType"] = Type(x.r),
                        ["mappingItemId"] = mappedTo.TryGetValue(x.r, out string item) ? item : string.Empty, ["worksheetResourceName"] = x.r.Definition.Name,
                        ["firstPeriod"] = first, ["lastPeriod"] = last,
                        ["values"] = new JArray(Enumerable.Range(0, months).Select(m => new JObject { ["labor"] = At(x.r.LaborRequirementVector, m), ["cost"] = At(x.r.EstimatedCostVector, m) })),
                    })),
                },
                ["DirectRates"] = new JObject
                {
                    ["directRates"] = new JArray(resources.Select(x => new JObject
                    {
                        ["resourceId"] = Id(x.co, x.a, x.r), ["resourceName"] = x.r.Name, ["distributionType"] = Rate(x.co, x.a, x.r)?.Distribution ?? "Uniform", ["startPeriod"] = first,
                        ["rates"] = new JArray(Enumerable.Repeat(Rate(x.co, x.a, x.r)?.UnitCost ?? x.r.Definition.UnitCost, months)),
                    })),
                    ["startPeriodYear"] = first.Year, ["startPeriodMonth"] = first.Month, ["endPeriodYear"] = last.Year, ["endPeriodMonth"] = last.Month,
                },
                ["BurdenRates"] = new JObject
                {
                    ["burdenRates"] = new JArray(resources.Select(x => new JObject
                    {
                        ["resourceId"] = Id(x.co, x.a, x.r), ["worksheetResourceName"] = x.r.Definition.Name,
                        ["inputs"] = new JObject(BurdenInputs.Where(b => b[2] == null || b[2] == Type(x.r)).Select(b => new JProperty(b[0], new JArray(Enumerable.Repeat(Burden(Rate(x.co, x.a, x.r), b[1]), years))))),
                    })),
                    ["startPeriodYear"] = first.Year, ["endPeriodYear"] = last.Year,
                },
                ["CERSelection"] = new JObject
                {
                    ["cerInfoForCostObjectTypes"] = new JArray(cos.GroupBy(c => c.Definition).SelectMany(g => Items(g.First(), "costObjectDefinitionName", g.Key.Name))),
                    ["cerInfoForCostObjects"] = new JArray(cos.SelectMany(co => Items(co, "costObjectId", Order(co)))),
                    ["cerSelectionForCostObjectTypes"] = new JArray(),
                    ["cerSelectionsFindingData"] = findings,
                    ["cerSelectionJalvelinForCostObjects"] = new JArray(),
                    ["cerSelectionForCostObjects"] = selections,
                },
                ["Sensitivity"] = new JObject { ["costObjects"] = sensitivities },
                ["WorksheetSets"] = new JObject
                {
                    ["worksheetSets"] = new JArray(from s in p.WorksheetSets.List from c in s.WorksheetCostObjects.List from a in c.WorksheetActivities.List from r in a.WorksheetResources.List
                                                   select new JObject(new JProperty("worksheet", s.Name), new JProperty("costObject", c.Name), new JProperty("activity", a.Name), new JProperty("resource", r.Name),
                                                       new JProperty("resourceType", r.ResourceType == 0 ? "Labor" : "Material"), new JProperty("unitCost", r.UnitCost), new JProperty("eby", first),
                                                       Enumerable.Range(first.Year, years).Select(y => new JProperty(new DateTime(y, 1, 1).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), r.UnitCost)))),
                },
                ["ProjectProperties"] = new JObject
                {
                    ["projectPropertiesProjectType"] = p.FilePath == null ? 2 : p.FilePath.EndsWith(".tpprt", StringComparison.OrdinalIgnoreCase) ? 1 : 0,
                },
            };
            if (wbs != null) report["Mapping_" + mapping] = new JObject { ["mappingResourceData"] = nodes };
            return report;
        }

        /// <summary>
        /// The sensitivity of the cost object's selected Y items to the input: the project is
        /// calculated at five steps of the input and back at its own value.
        /// </summary>
        private static JObject Sensitivity(Project p, CostObject co, Input input, JToken choice)
        {
            object kept = input.Value;
            double value = Project.ToDouble(kept);
            bool activities = (string)choice["yAxisItemGroupShortName"] == "Activities", costs = ((string)choice["yAxisItemShortName"] ?? string.Empty).Contains("Cost");
            var points = new JArray();
            foreach (double step in new[] { 0.5, 0.75, 1, 1.25, 1.5 })
            {
                input.Value = (value == 0 ? 1 : value) * step;
                p.Calculate();
                points.Add(new JObject { ["xAxisValue"] = (double)input.Value, ["yValues"] = YValues(co, activities, costs) });
            }
            input.Value = kept;
            p.Calculate();
            return new JObject
            {
                ["findingContentId"] = Order(co), ["inputName"] = input.Name, ["inputDescription"] = input.Definition.Description, ["inputNotes"] = input.Note ?? string.Empty,
                ["defaultValue"] = Project.ToDouble(input.DefaultValue), ["currentValue"] = new JObject { ["xAxisValue"] = value },
                ["xAxisItemName"] = choice["xAxisItemName"], ["xAxisItemShortName"] = choice["xAxisItemShortName"],
                ["yAxisItemName"] = choice["yAxisItemName"], ["yAxisItemShortName"] = choice["yAxisItemShortName"],
                ["points"] = points,
            };
        }

        /// <summary>Hours (or costs) of each activity, or of each activity's resource ("activity:resource").</summary>
        private static JObject YValues(CostObject co, bool activities, bool costs)
        {
            var values = new JObject();
            foreach (Activity a in co.Activities.List)
            {
                if (activities) values[a.Name] = costs ? a.EstimatedCost : a.LaborRequirement;
                else foreach (Resource r in a.Resources.List) values[a.Name + ":" + r.Name] = costs ? r.EstimatedCost : r.LaborRequirement;
            }
            return values;
        }

        /// <summary>The CER axes a cost object offers: its numeric inputs (X), the hours and costs of its activities and resources (Y).</summary>
        private static IEnumerable<JObject> Items(CostObject co, string key, string value)
        {
            var items = co.Inputs.List.Where(i => !i.Definition.IsTemporal && i.Definition.DataType == Catalog.Number).Select(i => new[] { i.Name, i.Name, "Inputs" })
                .Concat(new[] { new[] { "Activity Labor Requirements", "ActivityLaborRequirements", "Activities" }, new[] { "Activity Costs", "ActivityCosts", "Activities" },
                    new[] { "Resource Labor Requirements", "ResourceLaborRequirements", "Resources" }, new[] { "Resource Costs", "ResourceCosts", "Resources" } });
            return items.Select(i => new JObject { [key] = value, ["itemName"] = i[0], ["itemShortName"] = i[1], ["itemGroupName"] = i[2], ["itemGroupShortName"] = i[2] });
        }

        /// <summary>A grid a part: one column named after the part, one row holding its JSON.</summary>
        private static DataSet Json(Dictionary<string, JObject> parts)
        {
            List<DataSet> grids = parts.Select(part => new DataSet { Columns = new[] { part.Key }, Rows = { new object[] { part.Value.ToString(Formatting.None) } } }).ToList();
            grids[0].More.AddRange(grids.Skip(1));
            return grids[0];
        }

        private static JArray Saved(JObject configuration, string list, string mapping, string field)
        {
            return configuration[list]?.FirstOrDefault(s => (string)s["mappingName"] == mapping)?[field] as JArray ?? new JArray();
        }

        private static JObject Node(string id, string name, int indent)
        {
            JObject node = new JObject { ["mappingItemId"] = id, ["mappingItemName"] = name, ["indent"] = indent };
            foreach (string field in MappingFields) node[field] = JValue.CreateNull();
            return node;
        }

        private static void Fill(JObject node, params object[] values)
        {
            for (int i = 0; i < MappingFields.Length; i++) node[MappingFields[i]] = values[i] == null ? JValue.CreateNull() : JToken.FromObject(values[i]);
        }

        /// <summary>
        /// A WBS element's path as a resource's mapping names it: the WBS, then each level from
        /// the top down to the element, its id and description, the dots within them escaped
        /// ("Contract.1 Craft.1\.2 Bus"). A mapping may name the element by its id alone.
        /// </summary>
        private static string NodePath(string mapping, List<string[]> wbs, int index)
        {
            var levels = new List<string>();
            int level = int.MaxValue;
            for (int i = index; i >= 0 && level > 0; i--)
            {
                int l = wbs[i][0].Count(c => c == '.');
                if (l >= level) continue;
                level = l;
                levels.Insert(0, (wbs[i][0] + " " + wbs[i][1]).Replace(".", "\\."));
            }
            return mapping + "." + string.Join(".", levels);
        }

        /// <summary>The cost object's outline number: 1 for the system, 1.2 for its second child.</summary>
        private static string Order(CostObject co)
        {
            return co.Parent == null ? "1" : Order(co.Parent) + "." + (co.Parent.Children.IndexOf(co) + 1).ToString(CultureInfo.InvariantCulture);
        }

        /// <summary>An activity's id: its cost object's outline number and its place, 1.2-1; a resource's adds its own place, 1.2-1.2.</summary>
        private static string Id(CostObject co, Activity a, Resource r = null)
        {
            string id = Order(co) + "-" + (co.Activities.List.IndexOf(a) + 1).ToString(CultureInfo.InvariantCulture);
            return r == null ? id : id + "." + (a.Resources.List.IndexOf(r) + 1).ToString(CultureInfo.InvariantCulture);
        }

        private static string Type(Resource r)
        {
            return r.Definition.ResourceType == 0 ? "Labor" : "Material";
        }

        private static WorksheetResource Rate(CostObject co, Activity a, Resource r)
        {
            double multiplier;
            return co.WorksheetSet?.Rate(co.Definition.Name, a.Name, r.Name, out multiplier);
        }

        private static double Burden(WorksheetResource rate, string property)
        {
            return rate == null || property == null ? 0 : (double)typeof(WorksheetResource).GetProperty(property).GetValue(rate, null);
        }

        private static double At(double[] values, int month)
        {
            return values != null && month < values.Length ? values[month] : 0;
        }

        /// <summary>The burden rates of a worksheet resource as the project file keeps them.</summary>
        public static IEnumerable<XAttribute> BurdenAttributes(WorksheetResource rate)
        {
            return BurdenInputs.Where(b => b[1] != null).Select(b => new XAttribute(b[1], Burden(rate, b[1])));
        }

        public static void ReadBurdens(WorksheetResource rate, XElement element)
        {
            foreach (string property in BurdenInputs.Select(b => b[1]).Where(b => b != null && element.Attribute(b) != null))
                typeof(WorksheetResource).GetProperty(property).SetValue(rate, (double)element.Attribute(property), null);
        }
    }
}
