// Stand-in for the TruePlanning application's calculator input definitions view
// (CCalculatorInputDefinitionListEngine, by CostObjectName, InputName and CalculatorName): one row
// per input of that calculator of the catalog (Name, Description), and, for an input with a
// lookup list, one row per entry of the list instead: the list's name (Lookup Name), the entry
// shown (Selection) and the value it gives the input (Value).
using System;
using System.Collections.Generic;
using System.Linq;

namespace TruePlanningStandIn
{
    public static class CalculatorLookups
    {
        public const string View = "CCalculatorInputDefinitionListEngine";

        /// <summary>The catalog's lookup lists, by calculator input: the list's name and its entries.</summary>
        private static readonly Dictionary<string, Tuple<string, object[,]>> Lists = new Dictionary<string, Tuple<string, object[,]>>
        {
            { "Unit Weight", Tuple.Create("Unit Weight by Material", new object[,] { { "Aluminum", 2.7 }, { "Steel", 7.85 }, { "Titanium", 4.5 } }) },
            { "Lines Per Point", Tuple.Create("Lines Per Function Point by Language", new object[,] { { "C#", 54.0 }, { "C++", 50.0 }, { "Java", 53.0 } }) },
        };

        public static DataSet Make(StandInApplication app, GridOptions options)
        {
            DataSet d = new DataSet { Columns = new[] { "Name", "Description", "Lookup Name", "Selection", "Value" } };
            CalculatorDefinition calculator = Catalog.Definitions.ItemByName(options.Feature("CostObjectName"))?.InputDefinitions
                .ItemByName(options.Feature("InputName"))?.CalculatorDefinitions.ItemByName(options.Feature("CalculatorName"));
            foreach (CalculatorInputDefinition input in calculator?.CalculatorInputDefinitions.List ?? new List<CalculatorInputDefinition>())
            {
                string description = "The " + input.Name.ToLowerInvariant() + " that the " + calculator.Name + " multiplies.";
                Tuple<string, object[,]> list;
                if (!Lists.TryGetValue(input.Name, out list))
                {
                    d.Rows.Add(new object[] { input.Name, description, null, null, null });
                    continue;
                }
                for (int i = 0; i < list.Item2.GetLength(0); i++)
                {
                    d.Rows.Add(new object[] { input.Name, description, list.Item1, list.Item2[i, 0], list.Item2[i, 1] });
                }
            }
            return d;
        }
    }
}
