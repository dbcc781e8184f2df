// Stand-in for the TruePlanning application's project: built, calculated, and kept in a .tpprj
// file (a zip holding XmlProject.xml), as the parts read it.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Ionic.Zip;

namespace TruePlanningStandIn
{
    public class Project
    {
        public string Name { get; set; }
        public string Id { get; set; } = Guid.NewGuid().ToString().ToUpperInvariant();
        public string ProductVersion { get; set; } = "16,2,0,0";
        public Country Country { get; set; }
        public DateTime StartDate { get; set; } = new DateTime(2016, 1, 1);
        public DateTime EndDate { get; set; } = new DateTime(2017, 12, 31);
        public int FiscalYear { get; set; } = 10;
        public bool IsApplyEscalation { get; set; } = true;
        public DateTime OutputYear { get; set; } = new DateTime(2016, 1, 1);
        public DateTime ExchangeRateYear { get; set; } = new DateTime(2016, 1, 1);
        public string OwnerName { get; set; } = Environment.UserName;
        public string InUseBy { get { return null; } }
        public DateTime LastModified { get; set; }
        public string BOEConfiguration { get; set; }
        public bool LockState { get { return false; } }
        public string FilePath { get; set; }
        public Items<CostObject> CostObjects { get; private set; }
        public Items<Escalation> Escalations { get; private set; }
        public Items<WorksheetSet> WorksheetSets { get; private set; }
        /// <summary>Document properties (Author, Subject, Title, Comments).</summary>
        public readonly Dictionary<string, string> Properties = new Dictionary<string, string>();
        /// <summary>WBSs the resources are mapped to: name, then (id, description) rows.</summary>
        public readonly Dictionary<string, List<string[]>> Wbs = new Dictionary<string, List<string[]>>();
        public double EstimatedCost { get { return CostObjects.List[0].EstimatedCost; } }

        public Project(string name, Country country, Escalation escalation)
        {
            Name = name;
            Country = country ?? Catalog.Countries[0];
            Escalations = new Items<Escalation>(null, (n, a) => new Escalation { Name = n, Country = (Country)a[0] ?? Country, YearOfEconomics = ToInt(a[1]), StartOfFiscalYear = ToInt(a[2]) });
            WorksheetSets = new Items<WorksheetSet>(null, (n, a) => WorksheetSet.Make(n, (Country)a[0] ?? Country, a[1] as Escalation));
            CostObjects = new Items<CostObject>();
            Escalation first = escalation ?? Catalog.GlobalEscalations[0];
            Escalations.New(first.Name, first.Country, first.YearOfEconomics, first.StartOfFiscalYear);
            WorksheetSets.New("A", Country, Escalations.Default);
            NewCostObject(Catalog.Definitions.ItemByName("System Folder"), name, null);
        }

        /// <summary>
        /// A cost object with its definition's inputs (at their defaults), activities, resources
        /// and metrics, placed after its parent's last descendant so the list stays in tree order.
        /// </summary>
        public CostObject NewCostObject(CostObjectDefinition definition, string name, CostObject parent, string id = null)
        {
            CostObject co = new CostObject { Project = this, Parent = parent, Definition = definition, Name = name, Id = id ?? Guid.NewGuid().ToString().ToUpperInvariant() };
            co.Inputs = new Items<Input>(definition.InputDefinitions.List.Select(d => NewInput(d)));
            co.Activities = new Items<Activity>(definition.ActivityDefinitions.List.Select(a => new Activity
            {
                Definition = a,
                Id = Guid.NewGuid().ToString().ToUpperInvariant(),
                StartDate = StartDate,
                EndDate = EndDate,
                Resources = new Items<Resource>(Catalog.Resources.Select(r => new Resource { Definition = r, Id = Guid.NewGuid().ToString().ToUpperInvariant() })),
            }));
            co.Attributes = new Items<Attribute>(null, (n, a) => new Attribute { Name = n, Type = a[0] as string, Units = a[1] as string });
            co.Metrics = new Items<Metric>(Catalog.MetricNames.Select(n => new Metric { Definition = new MetricDefinition { Name = n } }));
            int at = CostObjects.Count;
            if (parent != null)
            {
                CostObject last = parent;
                while (last.Children.Count > 0) last = last.Children.Last();
                at = CostObjects.List.IndexOf(last) + 1;
                parent.Children.Add(co);
            }
            CostObjects.List.Insert(at, co);
            return co;
        }

        private static Input NewInput(InputDefinition definition)
        {
            Input input = new Input { Definition = definition, Value = definition.DefaultValue, IsInherited = false };
            input.calculators = new Items<Calculator>(definition.CalculatorDefinitions.List.Select(c => new Calculator
            {
                Name = c.Name,
                Owner = input,
                CalculatorInputs = new Items<CalculatorInput>(c.CalculatorInputDefinitions.List.Select(d => new CalculatorInput { Name = d.Name, Value = 1.0 })),
            }));
            return input;
        }

        /// <summary>
        /// The cost model of the stand-in: a cost object's own hours are ten times the sum of its
        /// numeric inputs, shared among its activities; each resource is costed at its worksheet
        /// rate times the activity and resource multipliers (material at a quarter of the labour
        /// cost), and spread evenly over the project's months.
        /// </summary>
        public void Calculate()
        {
            LastModified = DateTime.Now;
            int months = Math.Max(1, (EndDate.Year - StartDate.Year) * 12 + EndDate.Month - StartDate.Month + 1);
            foreach (CostObject co in CostObjects.List)
            {
                double hours = 10 * co.Inputs.List.Where(i => !i.Definition.IsTemporal && i.Definition.DataType == Catalog.Number).Sum(i => ToDouble(i.Value));
                WorksheetSet set = co.WorksheetSet;
                foreach (Activity act in co.Activities.List)
                {
                    act.StartDate = StartDate;
                    act.EndDate = EndDate;
                    double actHours = hours * act.Definition.Share;
                    foreach (Resource res in act.Resources.List)
                    {
                        double multiplier = 1;
                        WorksheetResource rate = set == null ? null : set.Rate(co.Definition.Name, act.Name, res.Name, out multiplier);
                        double unitCost = rate == null ? res.Definition.UnitCost : rate.UnitCost;
                        bool labor = res.Definition.ResourceType == 0;
                        res.LaborRequirement = labor ? actHours * multiplier : 0;
                        res.EstimatedCost = labor ? res.LaborRequirement * unitCost : actHours * multiplier * 100 * unitCost;
                        res.LaborRequirementVector = Enumerable.Repeat(res.LaborRequirement / months, months).ToArray();
                        res.EstimatedCostVector = Enumerable.Repeat(res.EstimatedCost / months, months).ToArray();
                    }
                }
            }
            SetMetrics();
        }

        /// <summary>
        /// Each cost object's metrics from its resources' results, and its weight: each weight
        /// times its quantity, its own and those of the cost objects below it.
        /// </summary>
        public void SetMetrics()
        {
            foreach (CostObject co in CostObjects.List)
            {
                co.Metrics.ItemByName("Total Labor Hours").Value = co.LaborRequirement;
                co.Metrics.ItemByName("Total Cost").Value = co.EstimatedCost;
                co.Metrics.ItemByName("Estimated Cost").Value = co.EstimatedCost;
                co.Metrics.ItemByName("Labor Requirement").Value = co.LaborRequirement;
                co.Metrics.ItemByName("Total Weight").Value = co.TotalWeight;
            }
        }

        public static double ToDouble(object value)
        {
            double d;
            return value != null && double.TryParse(Convert.ToString(value, CultureInfo.InvariantCulture), NumberStyles.Any, CultureInfo.InvariantCulture, out d) ? d : 0;
        }

        private static int ToInt(object value)
        {
            return value == null || value == Type.Missing ? 0 : Convert.ToInt32(value);
        }

        public void Open() { }
        public void Close() { }
        /// <summary>
        /// Writes back to the file the project came from, or into the project database.
        /// </summary>
        public void Save() { SaveAs(FilePath ?? Path.Combine(ProjectList.Database, Id + ".tpprj")); }

        public void SaveAs(string path)
        {
            FilePath = path;
            ProjectFile.Write(this, path);
        }

        /// <summary>
        /// Writes the project to a .tpprj file in filePath (the file name and the folder come
        /// apart).
        /// </summary>
        public void Export(string fileName, string filePath)
        {
            string name = fileName.EndsWith(".tpprj", StringComparison.OrdinalIgnoreCase) ? fileName : fileName + ".tpprj";
            ProjectFile.Write(this, Path.Combine(filePath ?? string.Empty, name.TrimStart('\\', '/')));
        }
    }
}
