// Stand-in for the TruePlanning application's project file: a .tpprj zip holding XmlProject.xml
// (project, escalations, worksheet sets, and the cost object tree with its inputs, notes,
// attributes, activities and resources with their WBS mappings and calculated monthly costs and
// hours, nested as the tree is; the Project element is the system folder, named by its
// CustomName, its children the CostObjects), ResourceResults.xlsx (monthly resource costs and
// hours) and, for a project mapped to WBSs, wbsData.xlsx (one sheet per WBS).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using ClosedXML.Excel;
using Ionic.Zip;

namespace TruePlanningStandIn
{
    public static class ProjectFile
    {
        private const string XmlName = "XmlProject.xml";

        public static void Write(Project p, string path)
        {
            XElement root = new XElement("Project",
                new XAttribute("Name", p.Name), new XAttribute("Id", p.Id), new XAttribute("ProductVersionNum", p.ProductVersion),
                new XAttribute("Country", p.Country.Name), new XAttribute("StartDate", Date(p.StartDate)), new XAttribute("EndDate", Date(p.EndDate)),
                new XAttribute("FiscalYear", p.FiscalYear), new XAttribute("IsApplyEscalation", p.IsApplyEscalation),
                new XAttribute("OutputYear", Date(p.OutputYear)), new XAttribute("ExchangeRateYear", Date(p.ExchangeRateYear)), new XAttribute("OwnerName", p.OwnerName),
                new XElement("FiscalMonth", p.FiscalYear),
                p.BOEConfiguration == null ? null : new XElement("BOEConfiguration", p.BOEConfiguration),
                p.Escalations.List.Select(e => new XElement("Escalation", new XAttribute("Name", e.Name), new XAttribute("Country", e.Country.Name),
                    new XAttribute("YearOfEconomics", e.YearOfEconomics), new XAttribute("StartOfFiscalYear", e.StartOfFiscalYear))),
                p.WorksheetSets.List.Select(WorksheetSet),
                p.Properties.Select(kv => new XElement("Property", new XAttribute("Name", kv.Key), new XAttribute("Value", kv.Value))),
                new XElement("CustomName", p.CostObjects.List[0].Name), Content(p.CostObjects.List[0]));
            string dir = Path.GetDirectoryName(Path.GetFullPath(path));
            Directory.CreateDirectory(dir);
            using (ZipFile zip = new ZipFile())
            {
                zip.AddEntry(XmlName, new XDocument(root).ToString());
                zip.AddEntry("ResourceResults.xlsx", Results(p));
                if (p.Wbs.Count > 0) zip.AddEntry("wbsData.xlsx", WbsBook(p));
                zip.Save(path);
            }
        }

        private static XElement WorksheetSet(WorksheetSet s)
        {
            return new XElement("WorksheetSet", new XAttribute("Name", s.Name), new XAttribute("Country", s.Country.Name),
                s.WorksheetCostObjects.List.Select(c => new XElement("WorksheetCostObject", new XAttribute("Name", c.Name),
                    c.WorksheetActivities.List.Select(a => new XElement("WorksheetActivity", new XAttribute("Name", a.Name), new XAttribute("Multiplier", a.Multiplier),
                        a.WorksheetResources.List.Select(r => new XElement("WorksheetResource", new XAttribute("Name", r.Name),
                            new XAttribute("UnitCost", r.UnitCost), new XAttribute("Multiplier", r.Multiplier), BoeGrids.BurdenAttributes(r))))))));
        }

        private static XElement CostObject(CostObject co)
        {
            return new XElement("CostObject", Content(co));
        }

        private static object[] Content(CostObject co)
        {
            return new object[] { new XElement("UID", co.Id),
                co.OwnSet == null ? null : new XAttribute("WorksheetSet", co.OwnSet.Name),
                new XElement("DefinitionName", co.Definition.Name),
                new XElement("Name", co.Name),
                string.IsNullOrEmpty(co.Note) ? null : new XElement("Notes", co.Note),
                co.Inputs.List.Select(i => new XElement("Input", new XAttribute("Name", i.Name), new XAttribute("Value", Text(i.Value)),
                    new XAttribute("IsInherited", i.IsInherited), string.IsNullOrEmpty(i.Note) ? null : new XAttribute("Note", i.Note),
                    i.Uncertainty.Select(u => new XAttribute(u.Key, Text(u.Value))),
                    i.calculators.List.Select(c => new XElement("Calculator", new XAttribute("Name", c.Name),
                        c.CalculatorInputs.List.Select(ci => new XElement("CalculatorInput", new XAttribute("Name", ci.Name), new XAttribute("Value", Text(ci.Value)))))))),
                co.Attributes.List.Select(a => new XElement("Attribute", new XElement("InternalName", a.Name), new XElement("Total", a.Value ?? string.Empty))),
                new XElement("Activities", co.Activities.List.Select(Activity)),
                co.Children.Select(CostObject) };
        }

        private static XElement Activity(Activity a)
        {
            return new XElement("Activity", new XElement("Name", a.Name),
                new XElement("ResourcePools", a.Resources.List.Select(r => new XElement("ResourcePool", new XElement("Resources", new XElement("Resource",
                    new XElement("Name", r.Name),
                    r.EstimatedCostVector == null ? null : new XElement("CostVector", Text(r.EstimatedCostVector)),
                    r.LaborRequirementVector == null ? null : new XElement("LaborVector", Text(r.LaborRequirementVector)),
                    new XElement("MappingAssignments", r.Mappings.Select(m => new XElement("MappingAssignment", new XElement("MappingNodePath", m.NodePath),
                        new XElement("PercentLabor", m.PercentLabor), new XElement("PercentNonLabor", m.PercentNonLabor))))))))));
        }

        public static Project Read(string path)
        {
            XElement root;
            using (ZipFile zip = ZipFile.Read(path))
            using (MemoryStream stream = new MemoryStream())
            {
                zip[XmlName].Extract(stream);
                stream.Position = 0;
                root = XDocument.Load(stream).Root;
            }
            Country country = CountryOf((string)root.Attribute("Country"));
            XElement[] escalations = root.Elements("Escalation").ToArray();
            Project p = new Project((string)root.Element("CustomName"), country, null)
            {
                Id = (string)root.Attribute("Id"),
                ProductVersion = (string)root.Attribute("ProductVersionNum"),
                StartDate = ParseDate(root.Attribute("StartDate")),
                EndDate = ParseDate(root.Attribute("EndDate")),
                FiscalYear = (int)root.Attribute("FiscalYear"),
                IsApplyEscalation = (bool)root.Attribute("IsApplyEscalation"),
                OutputYear = ParseDate(root.Attribute("OutputYear")),
                ExchangeRateYear = ParseDate(root.Attribute("ExchangeRateYear")),
                OwnerName = (string)root.Attribute("OwnerName"),
                // a project that TrueBOE never configured holds an empty configuration
                BOEConfiguration = (string)root.Element("BOEConfiguration") ?? "{}",
                FilePath = path,
            };
            p.Name = (string)root.Attribute("Name");
            p.Escalations.List.Clear();
            foreach (XElement e in escalations)
            {
                p.Escalations.New((string)e.Attribute("Name"), CountryOf((string)e.Attribute("Country")), (int)e.Attribute("YearOfEconomics"), (int)e.Attribute("StartOfFiscalYear"));
            }
            p.WorksheetSets.List.Clear();
            foreach (XElement s in root.Elements("WorksheetSet"))
            {
                WorksheetSet set = p.WorksheetSets.New((string)s.Attribute("Name"), CountryOf((string)s.Attribute("Country")), p.Escalations.Default);
                foreach (XElement r in s.Descendants("WorksheetResource"))
                {
                    XElement a = r.Parent, c = a.Parent;
                    WorksheetActivity wa = set.WorksheetCostObjects.ItemByName((string)c.Attribute("Name"))?.WorksheetActivities.ItemByName((string)a.Attribute("Name"));
                    WorksheetResource wr = wa?.WorksheetResources.ItemByName((string)r.Attribute("Name"));
                    if (wr == null) continue;
                    wa.Multiplier = (double)a.Attribute("Multiplier");
                    wr.UnitCost = (double)r.Attribute("UnitCost");
                    wr.Multiplier = (double)r.Attribute("Multiplier");
                    BoeGrids.ReadBurdens(wr, r);
                }
            }
            p.CostObjects.List.Clear();
            ReadCostObject(p, root, null);
            using (ZipFile zip = ZipFile.Read(path))
            using (MemoryStream stream = new MemoryStream())
            {
                if (zip.ContainsEntry("wbsData.xlsx"))
                {
                    zip["wbsData.xlsx"].Extract(stream);
                    using (XLWorkbook book = new XLWorkbook(stream))
                        foreach (IXLWorksheet sheet in book.Worksheets)
                            p.Wbs[sheet.Name] = sheet.RowsUsed().Skip(1).Select(r => new[] { r.Cell(1).GetString(), r.Cell(2).GetString() }).ToList();
                }
            }
            p.SetMetrics();
            return p;
        }

        private static void ReadCostObject(Project p, XElement e, CostObject parent)
        {
            CostObjectDefinition definition = Catalog.Definitions.ItemByName((string)e.Element("DefinitionName"));
            CostObject co = p.NewCostObject(definition, (string)e.Element("Name"), parent, (string)e.Element("UID"));
            co.Note = (string)e.Element("Notes");
            if (e.Attribute("WorksheetSet") != null)
            {
                co.OwnSet = p.WorksheetSets.ItemByName((string)e.Attribute("WorksheetSet"));
            }
            foreach (XElement i in e.Elements("Input"))
            {
                Input input = co.Inputs.ItemByName((string)i.Attribute("Name"));
                if (input == null) continue;
                string value = (string)i.Attribute("Value");
                input.Value = input.Definition.IsTemporal ? Doubles(value)
                    : input.Definition.DataType == Catalog.Number ? (object)double.Parse(value, CultureInfo.InvariantCulture) : value;
                input.IsInherited = (bool)i.Attribute("IsInherited");
                input.Note = (string)i.Attribute("Note");
                foreach (XAttribute u in i.Attributes().Where(a => a.Name.LocalName != "Name" && a.Name.LocalName != "Value" && a.Name.LocalName != "IsInherited" && a.Name.LocalName != "Note"))
                    input.Uncertainty[u.Name.LocalName] = u.Value;
                foreach (XElement c in i.Elements("Calculator"))
                    foreach (XElement ci in c.Elements("CalculatorInput"))
                    {
                        CalculatorInput calculatorInput = input.calculators.ItemByName((string)c.Attribute("Name"))?.CalculatorInputs.ItemByName((string)ci.Attribute("Name"));
                        string text = (string)ci.Attribute("Value");
                        if (calculatorInput != null) calculatorInput.Value = double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out double v) ? (object)v : text;
                    }
            }
            foreach (XElement a in e.Elements("Attribute"))
            {
                co.Attributes.Add((string)a.Element("InternalName")).Value = (string)a.Element("Total");
            }
            foreach (XElement a in e.Elements("Activities").Elements("Activity"))
            {
                foreach (XElement r in a.Descendants("Resource"))
                {
                    Resource res = co.Activities.ItemByName((string)a.Element("Name"))?.Resources.ItemByName((string)r.Element("Name"));
                    res?.Mappings.AddRange(r.Descendants("MappingAssignment").Select(m => new WbsMapping
                    {
                        NodePath = (string)m.Element("MappingNodePath"),
                        PercentLabor = (double)m.Element("PercentLabor"),
                        PercentNonLabor = (double)m.Element("PercentNonLabor"),
                    }));
                    if (res == null || r.Element("CostVector") == null) continue;
                    res.EstimatedCostVector = Doubles((string)r.Element("CostVector"));
                    res.LaborRequirementVector = Doubles((string)r.Element("LaborVector"));
                    res.EstimatedCost = res.EstimatedCostVector.Sum();
                    res.LaborRequirement = res.LaborRequirementVector.Sum();
                }
            }
            foreach (XElement child in e.Elements("CostObject"))
            {
                ReadCostObject(p, child, co);
            }
        }

        /// <summary>
        /// Monthly resource costs (sheet ResCosts) and hours (ResLaborRequirements): a row per
        /// cost object (its level in the tree in A, the system's 0, name in B), per activity (name
        /// in C) and per resource (name in D, type in G, months from H on under their dates in row
        /// 1), the system first.
        /// </summary>
        private static byte[] Results(Project p)
        {
            int months = Math.Max(1, (p.EndDate.Year - p.StartDate.Year) * 12 + p.EndDate.Month - p.StartDate.Month + 1);
            using (XLWorkbook book = new XLWorkbook())
            {
                foreach (bool cost in new[] { true, false })
                {
                    IXLWorksheet sheet = book.Worksheets.Add(cost ? "ResCosts" : "ResLaborRequirements");
                    sheet.Cell(1, 1).Value = "Element";
                    for (int m = 0; m < months; m++)
                        sheet.Cell(1, 8 + m).Value = p.StartDate.AddMonths(m).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                    int row = 2;
                    foreach (CostObject co in p.CostObjects.List)
                    {
                        sheet.Cell(row, 1).Value = co.Level;
                        sheet.Cell(row++, 2).Value = co.Name;
                        foreach (Activity a in co.Activities.List)
                        {
                            sheet.Cell(row, 2).Value = co.Name;
                            sheet.Cell(row++, 3).Value = a.Name;
                            foreach (Resource r in a.Resources.List)
                            {
                                sheet.Cell(row, 2).Value = co.Name;
                                sheet.Cell(row, 3).Value = a.Name;
                                sheet.Cell(row, 4).Value = r.Name;
                                sheet.Cell(row, 7).Value = r.Definition.ResourceType == 0 ? "Labor" : "Material";
                                double[] values = (cost ? r.EstimatedCostVector : r.LaborRequirementVector) ?? new double[0];
                                for (int m = 0; m < values.Length && m < months; m++)
                                    sheet.Cell(row, 8 + m).Value = values[m];
                                row++;
                            }
                        }
                    }
                }
                return Bytes(book);
            }
        }

        /// <summary>
        /// One sheet per WBS: a header row, then ids in column A and descriptions in B.
        /// </summary>
        private static byte[] WbsBook(Project p)
        {
            using (XLWorkbook book = new XLWorkbook())
            {
                foreach (KeyValuePair<string, List<string[]>> wbs in p.Wbs)
                {
                    IXLWorksheet sheet = book.Worksheets.Add(wbs.Key);
                    sheet.Cell(1, 1).Value = "Id";
                    sheet.Cell(1, 2).Value = "Description";
                    for (int i = 0; i < wbs.Value.Count; i++)
                    {
                        sheet.Cell(i + 2, 1).Value = wbs.Value[i][0];
                        sheet.Cell(i + 2, 2).Value = wbs.Value[i][1];
                    }
                }
                return Bytes(book);
            }
        }

        private static byte[] Bytes(XLWorkbook book)
        {
            using (MemoryStream stream = new MemoryStream())
            {
                book.SaveAs(stream);
                return stream.ToArray();
            }
        }

        private static Country CountryOf(string name)
        {
            return Catalog.Countries.FirstOrDefault(c => c.Name == name) ?? new Country { Name = name, CurrencySymbol = "$" };
        }

        private static string Text(object value)
        {
            if (value is Array) return string.Join(" ", ((Array)value).Cast<object>().Select(d => Convert.ToDouble(d).ToString("R", CultureInfo.InvariantCulture)));
            return Convert.ToString(value, CultureInfo.InvariantCulture);
        }

        private static double[] Doubles(string text)
        {
            return text.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries).Select(v => double.Parse(v, CultureInfo.InvariantCulture)).ToArray();
        }

        private static string Date(DateTime d)
        {
            return d.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
        }

        private static DateTime ParseDate(XAttribute a)
        {
            return DateTime.ParseExact((string)a, "yyyy-MM-dd", CultureInfo.InvariantCulture);
        }
    }
}
