using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TrueBOE;
using TrueBOE.Model;
using TruePlanningApi_16_2;
using DataSet = System.Data.DataSet;

namespace Program.Tests.TrueBOE
{
    /// <summary>
    /// A TruePlanning project the tests make: one system with a hardware item whose activity
    /// "Design" has a labor resource (10 and 20 hours in Jan and Feb 2024) and a material resource
    /// (500 in Jan), rates, a mapping "M1" of WBS 1 / 1.1 / 1.1.1, 1.1.2, the sensitivity of the
    /// engineer's hours to the widget's weight (y = 10x + 5, weight 3) with historical data, and the BOE grids that
    /// TruePlanning answers for it. Open hands it to a DataEngine as the application.
    /// </summary>
    internal sealed class TrueBOEProject
    {
        public string BOEConfiguration;
        public int Saves;
        public string SavedAs;
        public readonly Dictionary<string, string> Features = new Dictionary<string, string>();
        private string _gridType;

        public static readonly DateTime January = new DateTime(2024, 1, 1);

        public static JObject Resource(string id, string name, string type, double[] labor, double[] cost) => new JObject
        {
            ["costObjectId"] = "1.1", ["costObjectName"] = "Widget", ["costObjectDefinitionName"] = "Hardware Component", ["costObjectLevel"] = 2,
            ["activityId"] = "A1", ["activityName"] = "Design", ["activityDefinitionName"] = "Design", ["activityDescription"] = "Design work",
            ["resourceId"] = id, ["resourceName"] = name, ["resourceDefinitionName"] = name, ["resourceDescription"] = "", ["resourceType"] = type,
            ["mappingItemId"] = "1.1", ["worksheetResourceName"] = name,
            ["firstPeriod"] = January, ["lastPeriod"] = January.AddMonths(labor.Length - 1),
            ["values"] = new JArray(labor.Select((l, i) => new JObject { ["labor"] = l, ["cost"] = cost[i] })),
        };

        public static JObject Mapping(string id, string name, int indent, string resourceId, string resourceName, string resourceType, double share) => new JObject
        {
            ["mappingItemId"] = id, ["mappingItemName"] = name, ["indent"] = indent,
            ["resourceId"] = resourceId, ["resourceName"] = resourceName, ["resourceType"] = resourceType, ["distributionType"] = resourceId == null ? null : "Uniform",
            ["activityId"] = resourceId == null ? null : "A1", ["activityName"] = resourceId == null ? null : "Design",
            ["costObjectId"] = resourceId == null ? null : "1.1", ["costObjectName"] = resourceId == null ? null : "Widget",
            ["firstPeriod"] = resourceId == null ? null : (JToken)January, ["lastPeriod"] = resourceId == null ? null : (JToken)January.AddMonths(1),
            ["percentageAssigned"] = resourceId == null ? null : (JToken)share,
            ["worksheetSetName"] = null, ["worksheetCOName"] = null, ["worksheetActName"] = null, ["worksheetResName"] = null,
        };

        public static JObject CERSelection(string mappingItemId) => new JObject
        {
            ["mappingItemId"] = mappingItemId, ["costObjectId"] = "1.1", ["costObjectDefinitionName"] = "Hardware Component", ["costObjectName"] = "Widget",
            ["inputName"] = "Weight", ["xAxisItemName"] = "Weight", ["xAxisItemGroupName"] = "Inputs", ["xAxisItemShortName"] = "Weight", ["xAxisItemGroupShortName"] = "Inputs",
            ["yAxisItemName"] = "Design", ["yAxisItemGroupName"] = "Activities", ["yAxisItemShortName"] = "ActivityLaborRequirements", ["yAxisItemGroupShortName"] = "Activities",
        };

        public static JObject Sensitivity() => new JObject
        {
            ["findingContentId"] = "F1", ["inputName"] = "Weight", ["inputDescription"] = "Weight of the widget", ["inputNotes"] = "", ["defaultValue"] = 2.0,
            ["currentValue"] = new JObject { ["xAxisValue"] = 3.0 },
            ["xAxisItemName"] = "Weight", ["xAxisItemShortName"] = "Weight", ["yAxisItemName"] = "Design", ["yAxisItemShortName"] = "ResourceLaborRequirements",
            ["points"] = new JArray(new[] { 1.0, 2.0, 4.0, 5.0 }.Select(x => new JObject { ["xAxisValue"] = x, ["yValues"] = new JObject { ["Design:Engineer"] = 10 * x + 5 } })),
        };

        /// <summary>The BOE grids, each a one-cell table of JSON named as TruePlanning names it.</summary>
        public DataSet BOEGrids()
        {
            var grids = new Dictionary<string, JObject>
            {
                ["Value"] = new JObject
                {
                    ["pbsData"] = new JArray(
                        new JObject { ["costObjectLevel"] = 1, ["costObjectName"] = "System", ["costObjectOrder"] = "1", ["costObjectDefinitionName"] = "System" },
                        new JObject { ["costObjectLevel"] = 2, ["costObjectName"] = "Widget", ["costObjectOrder"] = "1.1", ["costObjectDefinitionName"] = "Hardware Component" }),
                    ["resourcesData"] = new JArray(
                        Resource("A1.1", "Engineer", "Labor", new[] { 10.0, 20.0 }, new[] { 1000.0, 2000.0 }),
                        Resource("A1.2", "Parts", "Material", new[] { 0.0, 0.0 }, new[] { 500.0, 0.0 })),
                },
                ["DirectRates"] = new JObject
                {
                    ["directRates"] = new JArray(
                        new JObject { ["resourceId"] = "A1.1", ["resourceName"] = "Engineer", ["distributionType"] = "Uniform", ["startPeriod"] = January, ["rates"] = new JArray(100.0, 100.0) },
                        new JObject { ["resourceId"] = "A1.2", ["resourceName"] = "Parts", ["distributionType"] = "Uniform", ["startPeriod"] = January, ["rates"] = new JArray(1.0, 1.0) }),
                    ["startPeriodYear"] = 2024, ["startPeriodMonth"] = 1, ["endPeriodYear"] = 2024, ["endPeriodMonth"] = 2,
                },
                ["BurdenRates"] = new JObject
                {
                    ["burdenRates"] = new JArray(
                        new JObject { ["resourceId"] = "A1.1", ["worksheetResourceName"] = "Engineer", ["inputs"] = new JObject { ["Fringe"] = new JArray(0.3), ["Overhead"] = new JArray(0.5), ["Overtime"] = new JArray(0.1), ["General and Administrative"] = new JArray(0.1), ["Cost of Money"] = new JArray(0.0), ["Fee/Profit"] = new JArray(0.0) } },
                        new JObject { ["resourceId"] = "A1.2", ["worksheetResourceName"] = "Parts", ["inputs"] = new JObject { ["Material Burden"] = new JArray(0.2), ["General and Administrative"] = new JArray(0.1), ["Cost of Money"] = new JArray(0.0), ["Fee/Profit"] = new JArray(0.0) } }),
                    ["startPeriodYear"] = 2024, ["endPeriodYear"] = 2024,
                },
                ["CERSelection"] = new JObject
                {
                    ["cerInfoForCostObjectTypes"] = new JArray(), ["cerInfoForCostObjects"] = new JArray(), ["cerSelectionForCostObjectTypes"] = new JArray(),
                    ["cerSelectionsFindingData"] = new JArray(new JObject { ["findingContentId"] = "F1", ["findingData"] = "[[\"Old 1\",1,16],[\"Old 2\",2,24],[\"Old 3\",4,46]]" }),
                    ["cerSelectionJalvelinForCostObjects"] = new JArray(),
                    ["cerSelectionForCostObjects"] = new JArray(CERSelection("1.1.1"), CERSelection("1.1.2")),
                },
                ["Sensitivity"] = new JObject { ["costObjects"] = new JArray(new JObject { ["costObjectId"] = "1.1", ["sensitivity"] = Sensitivity() }) },
                ["WorksheetSets"] = new JObject
                {
                    ["worksheetSets"] = new JArray(
                        new JObject { ["worksheet"] = "WS1", ["costObject"] = "Widget", ["activity"] = "Design", ["resource"] = "Engineer", ["resourceType"] = "Labor", ["unitCost"] = 100.0, ["eby"] = January, ["2024-01-01"] = 100.0, ["2024-02-01"] = 110.0 },
                        new JObject { ["worksheet"] = "WS1", ["costObject"] = "Widget", ["activity"] = "Design", ["resource"] = "Parts", ["resourceType"] = "Material", ["unitCost"] = 1.0, ["eby"] = null, ["2024-01-01"] = 1.0, ["2024-02-01"] = 1.0 }),
                },
                ["ProjectProperties"] = new JObject { ["projectPropertiesProjectType"] = 0 },
                ["Mapping_M1"] = new JObject
                {
                    ["mappingResourceData"] = new JArray(
                        Mapping("1", "Program", 0, null, null, null, 0), Mapping("1.1", "Design", 1, null, null, null, 0),
                        Mapping("1.1.1", "Engineer", 2, "A1.1", "Engineer", "Labor", 1.0), Mapping("1.1.2", "Parts", 2, "A1.2", "Parts", "Material", 1.0)),
                },
            };
            var dataSet = new DataSet();
            foreach (var grid in grids)
            {
                DataTable table = dataSet.Tables.Add(grid.Key);
                table.Columns.Add(grid.Key);
                table.Rows.Add(grid.Value.ToString(Formatting.None));
            }
            return dataSet;
        }

        /// <summary>The inputs changed from their defaults: the widget weighs 3 instead of 2.</summary>
        private static DataSet InputDiff()
        {
            var dataSet = new DataSet();
            DataTable table = dataSet.Tables.Add();
            table.Columns.Add("InputDiff");
            table.Rows.Add(new JObject
            {
                ["inputDiffData"] = new JArray(new JObject
                {
                    ["row"] = "1", ["costObjectName"] = "Widget", ["inputName"] = "Weight", ["defaultValue"] = "2", ["defaultUnits"] = "kg", ["value"] = "3", ["units"] = "kg", ["notes"] = "Heavier casing",
                }),
            }.ToString(Formatting.None));
            return dataSet;
        }

        private static DataSet MappingNames()
        {
            var dataSet = new DataSet();
            DataTable table = dataSet.Tables.Add();
            table.Columns.Add("aName");
            table.Columns.Add("aId");
            table.Rows.Add("M1", "1");
            return dataSet;
        }

        /// <summary>The TruePlanning 16.2 application of this project: it opens it as "P1" and answers its grids.</summary>
        public Application Application()
        {
            var project = FakeTruePlanning.Make<Project>(new Dictionary<string, Func<object[], object>>
            {
                ["get_Id"] = a => "P1",
                ["get_Name"] = a => "Estimate",
                ["get_BOEConfiguration"] = a => BOEConfiguration,
                ["set_BOEConfiguration"] = a => BOEConfiguration = (string)a[0],
                ["Calculate"] = a => null,
                ["Save"] = a => Saves++,
                ["SaveAs"] = a => SavedAs = (string)a[0],
                ["get_CostObjects"] = a => FakeTruePlanning.Make<CostObjects>(new Dictionary<string, Func<object[], object>>
                {
                    ["get_Item"] = i => FakeTruePlanning.Make<CostObject>(new Dictionary<string, Func<object[], object>> { ["get_Name"] = n => "System" }),
                }),
            });
            return FakeTruePlanning.Make<Application>(new Dictionary<string, Func<object[], object>>
            {
                ["OpenProject"] = a => project,
                ["get_Projects"] = a => FakeTruePlanning.Make<Projects>(new Dictionary<string, Func<object[], object>> { ["ItemById"] = i => (string)i[0] == "P1" ? project : null }),
                ["NewGridOptions"] = a => (_gridType = (string)a[0]) == null ? null : FakeTruePlanning.Make<GridOptions>(new Dictionary<string, Func<object[], object>>
                {
                    ["SetFeatureValue"] = f => Features[(string)f[0]] = (string)f[1],
                }),
                ["GetDataSet"] = a => Grids(_gridType == "CMappingNodeListViewBuilder" ? MappingNames() : _gridType == "CProjectElementInputDiffDataEngine" ? InputDiff() : BOEGrids()),
            });
        }

        /// <summary>A TruePlanning data set: per grid its column and row descriptors and its (row, column, value) tuples.</summary>
        private static TruePlanningApi_16_2.DataSet Grids(DataSet dataSet)
        {
            Func<int, DataTable> table = i => i < dataSet.Tables.Count ? dataSet.Tables[i] : throw new ArgumentOutOfRangeException(nameof(i));
            return FakeTruePlanning.Make<TruePlanningApi_16_2.DataSet>(new Dictionary<string, Func<object[], object>>
            {
                ["GetColumnDescriptor"] = a => Column(table((int)a[0]).Columns.Cast<DataColumn>().Select(c => (object)c.ColumnName).ToList()),
                ["GetRowDescriptor"] = a => Column(table((int)a[0]).Rows.Cast<DataRow>().Select((r, i) => (object)i).ToList()),
                ["GetGrid"] = a =>
                {
                    DataTable t = table((int)a[0]);
                    var tuples = new object[t.Rows.Count * t.Columns.Count, 3];
                    for (int r = 0, n = 0; r < t.Rows.Count; r++)
                        for (int c = 0; c < t.Columns.Count; c++, n++)
                        {
                            tuples[n, 0] = r; tuples[n, 1] = c; tuples[n, 2] = t.Rows[r][c];
                        }
                    return tuples;
                },
            });
        }

        private static object[,] Column(List<object> values)
        {
            var column = new object[values.Count, 1];
            for (int i = 0; i < values.Count; i++) column[i, 0] = values[i];
            return column;
        }

        /// <summary>
        /// The engine as MainWindow builds it, behind its constructor's line that starts
        /// TruePlanning through COM (which Mono can't): this project's application takes its place.
        /// </summary>
        public DataEngine Engine(ReportDataSource dataSource, ReportConfiguration configuration)
        {
            var engine = (DataEngine)FormatterServices.GetUninitializedObject(typeof(DataEngine));
            Set(engine, "_tpApiSupport", new TPApiSupport_16_2.TPApiSupport());
            Set(engine, "_application", Application());
            Set(engine, "_projectIds", new HashSet<string>());
            Set(engine, "_priceChartControl", new PRICEChartLibrary.PRICEChartControl());
            Set(engine, "_reportDataSource", dataSource);
            Set(engine, "_reportConfiguration", configuration);
            return engine;
        }

        private static void Set(object target, string field, object value)
        {
            target.GetType().GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).SetValue(target, value);
        }
    }
}
