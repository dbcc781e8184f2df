// Stand-in for the TruePlanning application's catalog: the cost object, input, activity,
// resource, metric and calculator definitions, countries, escalation tables and connections it
// ships with. A small catalog of its own; enough for projects to be built, read and calculated.
using System;
using System.Collections.Generic;
using System.Linq;

namespace TruePlanningStandIn
{
    public class CalculatorInputDefinition
    {
        public string Name { get; set; }
    }

    public class CalculatorDefinition
    {
        public string Name { get; set; }
        public bool IsHtml { get; set; }
        public Items<CalculatorInputDefinition> CalculatorInputDefinitions { get; set; }
    }

    public class InputDefinition
    {
        public string Name { get; set; }
        public string InternalName { get { return Name.Replace(" ", "_"); } }
        public string Id { get; set; }
        public string Description { get { return "The " + Name.ToLowerInvariant() + " of the cost object."; } }
        public int DataType { get; set; }
        public int NumDecimals { get; set; } = 2;
        public bool IsTemporal { get; set; }
        public bool IsYearly { get { return IsTemporal; } }
        public int SpreadType { get { return IsTemporal ? 2 : 0; } }
        public double MinValue { get; set; }
        public double MaxValue { get; set; }
        public object DefaultValue { get; set; }
        public string Unit { get; set; }
        public string[] Choices { get; set; } = new string[0];
        public Items<CalculatorDefinition> CalculatorDefinitions { get; set; } = new Items<CalculatorDefinition>();
    }

    public class ActivityDefinition
    {
        public string Name { get; set; }
        public string InternalName { get { return Name.Replace(" ", ""); } }
        public string Description { get { return Name + " activity"; } }
        public int ActivityType { get; set; }
        /// <summary>Share of the cost object's hours that falls on this activity.</summary>
        public double Share { get; set; }
    }

    public class ResourceDefinition
    {
        public string Name { get; set; }
        public string InternalName { get { return Name.Replace(" ", ""); } }
        public int ResourceType { get; set; }
        public double UnitCost { get; set; }
    }

    public class CostObjectDefinition
    {
        public string Name { get; set; }
        public string InternalName { get; set; }
        public Items<InputDefinition> InputDefinitions { get; set; }
        public Items<InputDefinition> GlobalDefinitions { get; set; } = new Items<InputDefinition>();
        public Items<ActivityDefinition> ActivityDefinitions { get; set; }
        /// <summary>The definitions that hold other cost objects.</summary>
        public bool IsParent { get { return Name == "System Folder" || Name == "Folder" || Name == "Assembly" || Name == "Space System"; } }
    }

    public static class Catalog
    {
        public const int Text = 0, Number = 2, Date = 3, SelectionItem = 37;

        public static readonly List<ResourceDefinition> Resources = new List<ResourceDefinition>
        {
            new ResourceDefinition { Name = "Engineer", ResourceType = 0, UnitCost = 100 },
            new ResourceDefinition { Name = "Material", ResourceType = 1, UnitCost = 0.25 },
        };

        public static readonly string[] MetricNames = { "Total Labor Hours", "Total Cost", "Estimated Cost", "Labor Requirement", "Total Weight" };

        public static readonly List<Country> Countries = new List<Country>
        {
            new Country { Name = "United States", CurrencySymbol = "$" },
            new Country { Name = "United Kingdom", CurrencySymbol = "£" },
        };

        public static readonly List<Escalation> GlobalEscalations = Enumerable.Range(2013, 4).Select(y =>
            new Escalation { Name = "United States Escalation Table (" + y + ")", Country = Countries[0], YearOfEconomics = y, StartOfFiscalYear = 10 }).ToList();

        private static readonly Dictionary<string, ActivityDefinition> Activities = new Dictionary<string, ActivityDefinition>
        {
            { "Development", new ActivityDefinition { Name = "Development", ActivityType = 0, Share = 0.6 } },
            { "Production", new ActivityDefinition { Name = "Production", ActivityType = 1, Share = 0.3 } },
            { "Operation and Support", new ActivityDefinition { Name = "Operation and Support", ActivityType = 2, Share = 0.1 } },
        };

        /// <summary>
        /// The inputs every cost object has ahead of its own: where it operates and its schedule
        /// dates (empty until set).
        /// </summary>
        private static readonly InputDefinition[] Shared =
        {
            Choice("Operating Platform", "Ground", "Ground", "Airborne", "Space"),
            new InputDefinition { Name = "Year of Technology", Id = Id("Year of Technology"), DataType = Date, DefaultValue = string.Empty, Unit = "" },
            new InputDefinition { Name = "Start Date", Id = Id("Start Date"), DataType = Date, DefaultValue = string.Empty, Unit = "" },
        };

        public static readonly Items<CostObjectDefinition> Definitions = new Items<CostObjectDefinition>(new[]
        {
            Definition("System Folder", new[] { "Development", "Production" },
                Numeric("Labor Rate Factor", 1, 0.1, 10)),
            Definition("Folder", new string[0]),
            Definition("Assembly", new[] { "Development", "Production" },
                Numeric("Functional Complexity", 5, 0.5, 50), Numeric("Integration Complexity", 1, 0.1, 10)),
            Definition("Hardware Component", new[] { "Development", "Production", "Operation and Support" },
                Numeric("Weight", 100, 0, 100000, "Weight Calculator", "Unit Weight", "Units"), Numeric("Manufacturing Complexity", 5, 0.5, 50),
                Numeric("Quantity", 1, 1, 10000), Choice("Equipment Type", "Electronic", "Electronic", "Mechanical"),
                Temporal("Production Quantity")),
            Definition("Software Component", new[] { "Development", "Operation and Support" },
                Numeric("New Code Size", 1000, 0, 10000000, "Size Calculator", "Function Points", "Lines Per Point"), Numeric("Adapted Code Size", 0, 0, 10000000),
                Numeric("Reused Code Size", 0, 0, 10000000), Numeric("Deleted Code Size", 0, 0, 10000000), Numeric("Functional Complexity", 5, 0.5, 50),
                Choice("Language", "C#", "C#", "C++", "Java")),
            Definition("Space System", new[] { "Development", "Production", "Operation and Support" },
                Numeric("Integration Complexity", 1, 0.1, 10)),
        });


        private static CostObjectDefinition Definition(string name, string[] activities, params InputDefinition[] inputs)
        {
            return new CostObjectDefinition
            {
                Name = name,
                InternalName = name,
                InputDefinitions = new Items<InputDefinition>(Shared.Concat(inputs)),
                ActivityDefinitions = new Items<ActivityDefinition>(activities.Select(a => Activities[a])),
            };
        }

        private static InputDefinition Numeric(string name, double value, double min, double max, string calculator = null, params string[] calculatorInputs)
        {
            InputDefinition def = new InputDefinition { Name = name, Id = Id(name), DataType = Number, DefaultValue = value, MinValue = min, MaxValue = max, Unit = "Number" };
            if (calculator != null)
            {
                def.CalculatorDefinitions.List.Add(new CalculatorDefinition
                {
                    Name = calculator,
                    CalculatorInputDefinitions = new Items<CalculatorInputDefinition>(calculatorInputs.Select(n => new CalculatorInputDefinition { Name = n })),
                });
            }
            return def;
        }

        private static InputDefinition Choice(string name, string value, params string[] choices)
        {
            return new InputDefinition { Name = name, Id = Id(name), DataType = SelectionItem, DefaultValue = value, Choices = choices, Unit = "" };
        }

        private static InputDefinition Temporal(string name)
        {
            return new InputDefinition { Name = name, Id = Id(name), DataType = Number, IsTemporal = true, DefaultValue = 0.0, MaxValue = 1000000, Unit = "Number" };
        }

        /// <summary>
        /// A definition's id stays the same from run to run: it is made from its name.
        /// </summary>
        public static string Id(string name)
        {
            byte[] hash = System.Security.Cryptography.MD5.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(name));
            return new Guid(hash).ToString().ToUpperInvariant();
        }
    }
}
