// Stand-in for the TruePlanning application: its projects, cost objects, activities, resources,
// inputs, metrics, attributes, escalations and worksheet sets, and a plain cost calculation.
// Callers reach these objects through the interop interfaces (see StandInProxy).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace TruePlanningStandIn
{
    /// <summary>
    /// A collection as the application hands them out: zero-based index, lookups by name, id or
    /// internal name, and enumeration.
    /// </summary>
    public class Items<T> : IEnumerable where T : class
    {
        public readonly List<T> List = new List<T>();
        private readonly Func<string, object[], T> create;

        public Items(IEnumerable<T> items = null, Func<string, object[], T> create = null)
        {
            if (items != null) List.AddRange(items);
            this.create = create;
        }

        /// <summary>
        /// Brings the list up to date before it is read (the project list reads its database).
        /// </summary>
        protected virtual void Refresh() { }

        public int Count { get { Refresh(); return List.Count; } }
        public T Item(object index)
        {
            if (index is string) return ItemByName((string)index);
            Refresh();
            return List[Convert.ToInt32(index)];
        }
        public T ItemByName(string name) { Refresh(); return List.FirstOrDefault(x => Named.Of(x, "Name") == name); }
        public T ItemById(string id) { Refresh(); return List.FirstOrDefault(x => string.Equals(Named.Of(x, "Id"), id, StringComparison.OrdinalIgnoreCase)); }
        public T ItemByInternalName(string name) { Refresh(); return List.FirstOrDefault(x => Named.Of(x, "InternalName") == name); }
        public T Default { get { Refresh(); return List.FirstOrDefault(); } }
        public IEnumerator GetEnumerator() { Refresh(); return List.ToList().GetEnumerator(); }

        /// <summary>
        /// New(name, ...) of the collections that make their items (escalations, worksheet sets,
        /// attributes).
        /// </summary>
        public T New(string name, object a = null, object b = null, object c = null)
        {
            T item = create(name, new[] { a, b, c });
            List.Add(item);
            return item;
        }
        public T Add(string name) { return ItemByName(name) ?? New(name); }
        public void Delete(string name) { List.RemoveAll(x => Named.Of(x, "Name") == name); }
    }

    internal static class Named
    {
        public static string Of(object item, string property)
        {
            var p = item.GetType().GetProperty(property);
            return p == null ? null : (string)p.GetValue(item, null);
        }
    }

    public class Country
    {
        public string Name { get; set; }
        public string CurrencySymbol { get; set; }
    }

    public class Connection
    {
        public string Name { get; set; }
        public string DataServer { get { return "localhost"; } }
        public string DataBase { get { return "TruePlanning"; } }
        public string _GetConnectionString() { return "Data Source=" + DataServer + ";Initial Catalog=" + DataBase; }
    }

    public class Escalation
    {
        public string Name { get; set; }
        public Country Country { get; set; }
        public int YearOfEconomics { get; set; }
        public int StartOfFiscalYear { get; set; }

        /// <summary>
        /// The escalation index of a year: 1 in the year of economics, 2.5 % more each year after.
        /// </summary>
        public double Value(int year)
        {
            return Math.Pow(1.025, year - YearOfEconomics);
        }
    }

    public class Attribute
    {
        public string Name { get; set; }
        public string Type { get; set; }
        public string Units { get; set; }
        public string Value { get; set; }
    }

    public class Selection
    {
        public string Name { get; set; }
    }

    public class Metric
    {
        public MetricDefinition Definition { get; set; }
        public string Name { get { return Definition.Name; } }
        public string Id { get { return Catalog.Id(Name); } }
        public string Unit { get { return Name.Contains("Hours") ? "Hours" : "Currency"; } }
        public double Value { get; set; }
    }

    public class MetricDefinition
    {
        public string Name { get; set; }
        public string InternalName { get { return Name.Replace(" ", "_"); } }
        public int DataType { get { return Catalog.Number; } }
    }

    public class ActivityType
    {
        public string Name { get; set; }
        public string Id { get { return Name; } }
        public string InternalName { get { return Name; } }
    }

    public class CalculatorInput
    {
        public string Name { get; set; }
        public object Value { get; set; }
    }

    /// <summary>
    /// A calculator of an input: its inputs multiplied together give the input's value.
    /// </summary>
    public class Calculator
    {
        public string Name { get; set; }
        public Input Owner { get; set; }
        public Items<CalculatorInput> CalculatorInputs { get; set; }

        public void Calculate() { }

        public void MapOutputs()
        {
            Owner.Value = CalculatorInputs.List.Aggregate(1.0, (v, i) => v * Project.ToDouble(i.Value));
        }
    }

    public class Input
    {
        public InputDefinition Definition { get; set; }
        public string Id { get { return Definition.Id; } }
        public string Name { get { return Definition.Name; } }
        private object value;
        /// <summary>Over-time values come out as COM hands arrays over: object[].</summary>
        public object Value { get { return value is Array ? ((Array)value).Cast<object>().ToArray() : value; } set { this.value = value; } }
        public object DefaultValue { get { return Definition.DefaultValue; } }
        /// <summary>A value set apart from the definition's default (the input diff views list these).</summary>
        public bool IsChanged { get { return !Definition.IsTemporal && Convert.ToString(Value) != Convert.ToString(DefaultValue); } }
        public bool IsInherited { get; set; }
        public bool IsInheritanceAvailable { get { return true; } }
        public string Note { get; set; }
        public string Unit { get { return Definition.Unit; } }
        public string SpreadDistribution { get; set; }
        public DateTime EconomicBaseYear { get; set; }
        public Items<Selection> Selections { get { return new Items<Selection>(Definition.Choices.Select(c => new Selection { Name = c })); } }
        public Items<Selection> UnitList { get { return new Items<Selection>(new[] { new Selection { Name = Definition.Unit } }); } }
        public Items<Calculator> calculators { get; set; }
        /// <summary>Uncertainty settings by grid name (UncertaintyMethod, Pessimistic).</summary>
        public readonly Dictionary<string, object> Uncertainty = new Dictionary<string, object>();
    }

    public class Activity
    {
        public ActivityDefinition Definition { get; set; }
        public string Id { get; set; }
        public string Name { get { return Definition.Name; } }
        public DateTime StartDate { get; set; }
        public DateTime EndDate { get; set; }
        public DateTime CalculatedStartDate { get { return StartDate; } }
        public DateTime CalculatedEndDate { get { return EndDate; } }
        public Items<Resource> Resources { get; set; }
        public double EstimatedCost { get { return Resources.List.Sum(r => r.EstimatedCost); } }
        public double LaborRequirement { get { return Resources.List.Sum(r => r.LaborRequirement); } }
    }

    public class Resource
    {
        public ResourceDefinition Definition { get; set; }
        public string Id { get; set; }
        public string Name { get { return Definition.Name; } }
        public double EstimatedCost { get; set; }
        public double LaborRequirement { get; set; }
        public double[] EstimatedCostVector { get; set; }
        public double[] LaborRequirementVector { get; set; }
        /// <summary>Shares of this resource mapped to WBS elements.</summary>
        public readonly List<WbsMapping> Mappings = new List<WbsMapping>();
    }

    /// <summary>
    /// A resource's share mapped to one WBS element (its node path), in labour and non-labour
    /// percent.
    /// </summary>
    public class WbsMapping
    {
        public string NodePath { get; set; }
        public double PercentLabor { get; set; }
        public double PercentNonLabor { get; set; }
    }

    public class CostObject
    {
        public Project Project { get; set; }
        public CostObject Parent { get; set; }
        public readonly List<CostObject> Children = new List<CostObject>();
        public CostObjectDefinition Definition { get; set; }
        public string Id { get; set; }
        public string Name { get; set; }
        public string Note { get; set; }
        public Items<Input> Inputs { get; set; }
        public Items<Activity> Activities { get; set; }
        public Items<Attribute> Attributes { get; set; }
        public Items<Metric> Metrics { get; set; }
        public WorksheetSet OwnSet { get; set; }
        public bool IsWorksheetSetInherited { get { return OwnSet == null; } set { if (value) OwnSet = null; } }
        public WorksheetSet WorksheetSet
        {
            get { return OwnSet ?? (Parent == null ? Project.WorksheetSets.List.FirstOrDefault() : Parent.WorksheetSet); }
            set { OwnSet = value; }
        }
        public int Level { get { return Parent == null ? 0 : Parent.Level + 1; } }
        public double EstimatedCost { get { return Activities.List.Sum(a => a.EstimatedCost) + Children.Sum(c => c.EstimatedCost); } }
        public double LaborRequirement { get { return Activities.List.Sum(a => a.LaborRequirement) + Children.Sum(c => c.LaborRequirement); } }
        public double TotalWeight { get { return Project.ToDouble(Inputs.ItemByName("Weight")?.Value) * (Inputs.ItemByName("Quantity") == null ? 1 : Project.ToDouble(Inputs.ItemByName("Quantity").Value)) + Children.Sum(c => c.TotalWeight); } }

        /// <summary>
        /// Adds a cost object of that definition as the last child (or the next sibling).
        /// </summary>
        public CostObject New(CostObjectDefinition definition, string name, int insertAs)
        {
            CostObject parent = insertAs == 0 ? this : Parent;
            CostObject child = Project.NewCostObject(definition, name, parent);
            return child;
        }
    }

    public class WorksheetResource
    {
        public string Name { get; set; }
        public int ResourceType { get; set; }
        public double UnitCost { get; set; }
        public int UnitCostUnit { get; set; }
        public double Multiplier { get; set; } = 1;
        public double Overhead { get; set; }
        public double GeneralAndAdministrative { get; set; }
        public double FeeOrProfit { get; set; }
        public double CostOfMoney { get; set; }
        public double MaterialBurden { get; set; }
        public double Overtime { get; set; }
        public double Availability { get; set; }
        public string AvailabilityUnit { get; set; }
        public double TimeWorked { get; set; }
        public int TimeWorkedUnit { get; set; }
        public string Distribution { get; set; } = "Uniform";
        public Escalation Escalation { get; set; }
        public DateTime EconomicBaseYear { get; set; }
    }

    public class WorksheetActivity
    {
        public string Name { get; set; }
        public double Multiplier { get; set; } = 1;
        public Items<WorksheetResource> WorksheetResources { get; set; }
    }

    public class WorksheetCostObject
    {
        public string Name { get; set; }
        public Items<WorksheetActivity> WorksheetActivities { get; set; }
    }

    /// <summary>
    /// Rates and multipliers by cost object definition, activity and resource; a new set holds
    /// one entry for each of the catalog's.
    /// </summary>
    public class WorksheetSet
    {
        public string Name { get; set; }
        public Country Country { get; set; }
        public Escalation Escalation { get; set; }
        public Items<WorksheetCostObject> WorksheetCostObjects { get; set; }

        public static WorksheetSet Make(string name, Country country, Escalation escalation)
        {
            return new WorksheetSet
            {
                Name = name,
                Country = country,
                Escalation = escalation,
                WorksheetCostObjects = new Items<WorksheetCostObject>(Catalog.Definitions.List.Select(d => new WorksheetCostObject
                {
                    Name = d.Name,
                    WorksheetActivities = new Items<WorksheetActivity>(d.ActivityDefinitions.List.Select(a => new WorksheetActivity
                    {
                        Name = a.Name,
                        WorksheetResources = new Items<WorksheetResource>(Catalog.Resources.Select(r => new WorksheetResource
                        {
                            Name = r.Name,
                            ResourceType = r.ResourceType,
                            UnitCost = r.UnitCost,
                            Escalation = escalation,
                        })),
                    })),
                })),
            };
        }

        public WorksheetResource Rate(string definition, string activity, string resource, out double multiplier)
        {
            WorksheetActivity wa = WorksheetCostObjects.ItemByName(definition)?.WorksheetActivities.ItemByName(activity);
            WorksheetResource wr = wa?.WorksheetResources.ItemByName(resource);
            multiplier = (wa == null ? 1 : wa.Multiplier) * (wr == null ? 1 : wr.Multiplier);
            return wr;
        }
    }
}
