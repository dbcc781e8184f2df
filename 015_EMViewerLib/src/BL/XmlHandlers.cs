/*
 * Writes and reads the XML map file that holds a project's PBS, WBS, WBS assignments, fiscal-year
 * rows and launch details. There is one small subclass per format version, and its only job is to
 * supply the version string. Writing goes through BuildDocument, which adds the Version, Launch
 * and newer per-assignment fields only when the parsed minor number is high enough. Reading loads
 * the whole file with XDocument and rebuilds the trees through ReadWbs, ReadCO and
 * ApplyAssignments under the same minor-number checks, so a handler reads back the fields it
 * writes. The attribute helpers turn missing or unparsable attributes into empty strings, zero,
 * Guid.Empty or false instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using EMViewerLib.Domain;
using LaunchPadUtility;

namespace EMViewerLib.BL
{
    /// <summary>
    /// The .tpmap file: a TPWbs root (naming its schema, TPWbsV1_x.xsd) holding the version, the
    /// project, the launch details, the PBS (cost objects, activities, resources and their WBS
    /// assignments), the WBS and the fiscal-year rows.
    /// The versions differ in what an assignment and a resource carry:
    /// 1.0 has no Version element and one Percent an assignment; 1.1 adds the Version element;
    /// 1.2 splits the percentage into labor and non-labor; 1.3 adds the hours; 1.4 adds each
    /// resource's monthly spread and the launch details.
    /// </summary>
    public abstract class XmlHandlerBase : IXmlHandler
    {
        /// <summary>
        /// String mapper given by the caller; every activity built in ReadCO receives it.
        /// </summary>
        protected IStringMapper myStringMapper;
        /// <summary>
        /// Invariant culture for the doubles and dates written and read, so a file reads the same
        /// under any machine locale.
        /// </summary>
        private static readonly CultureInfo inv = CultureInfo.InvariantCulture;

        protected XmlHandlerBase(IStringMapper sm)
        {
            myStringMapper = sm;
        }

        /// <summary>"1.0" ... "1.4".</summary>
        protected abstract string Version { get; }
        /// <summary>
        /// The digits after "1." as a number: "1.4".Substring(2) gives "4", so Minor is 4. Every
        /// format branch in this class compares against this value.
        /// </summary>
        private int Minor { get { return int.Parse(Version.Substring(2)); } }

        #region Writing
        /// <summary>
        /// Builds the whole document in memory. Any of wbs, pbs, fiscalYearData and li may be null,
        /// and the PBS, WBS and FiscalYearData elements are still written, only empty. This is how
        /// the empty-map methods below get a complete skeleton.
        /// </summary>
        private XDocument BuildDocument(string projName, Guid projId, string currencySymbol, WbsTreeNode wbs, PBSTreeNode pbs,
            List<List<string>> fiscalYearData, LaunchInfo li)
        {
            XNamespace xsi = "http://www.w3.org/2001/XMLSchema-instance";
            // The root declares the xsi namespace and a schema location built from the version,
            // e.g. "1.3" becomes "TPWbsV1_3.xsd".
            XElement root = new XElement("TPWbs", new XAttribute(XNamespace.Xmlns + "xsi", xsi),
                new XAttribute(xsi + "noNamespaceSchemaLocation", "TPWbsV" + Version.Replace('.', '_') + ".xsd"));
            // Version 1.0 files have no Version element, so it is added only from 1.1 on.
            if (Minor >= 1) root.Add(new XElement("Version", Version));
            root.Add(new XElement("Project", new XAttribute("Name", projName ?? string.Empty), new XAttribute("Id", projId),
                new XAttribute("CurrencySymbol", currencySymbol ?? string.Empty)));
            // Launch details are written only from 1.4 on; older handlers ignore li even when it
            // is given. The product name falls back to an empty string when no external product is
            // set.
            if (li != null && Minor >= 4)
                root.Add(new XElement("Launch", new XAttribute("Mode", li.curLaunchMode), new XAttribute("LaunchFile", li.LaunchFileName ?? string.Empty),
                    new XAttribute("TargetFile", li.TargetFile ?? string.Empty),
                    new XAttribute("Product", li.CurExternalProduct == null ? string.Empty : li.CurExternalProduct.Name ?? string.Empty)));

            XElement pbsEl = new XElement("PBS");
            // Every node of the PBS subtree is visited, but only nodes that return a cost object
            // produce a CostObject element, in subtree order.
            if (pbs != null)
                foreach (PBSTreeBase b in pbs.GetSubTree())
                    if (b.GetCO() != null) pbsEl.Add(WriteCO(b.GetCO()));
            root.Add(pbsEl);

            XElement wbsEl = new XElement("WBS");
            if (wbs != null)
            {
                // Filled by the WBS node through a ref argument; the sorted int keys fix the order
                // in which elements are written.
                SortedDictionary<int, WbsTreeBase> flat = new SortedDictionary<int, WbsTreeBase>();
                wbs.GetWbsElementInFlatList(ref flat);
                // Elements whose Order is zero or less are skipped and never reach the file.
                foreach (var e in flat.Values.Where(x => x.Order > 0))
                    wbsEl.Add(new XElement("Element", new XAttribute("UniqueId", e.UniqueId), new XAttribute("WbsId", e.Id ?? string.Empty),
                        new XAttribute("Name", e.Name ?? string.Empty), new XAttribute("Order", e.Order), new XAttribute("BottomsUpCost", D(e.BottomsUpCost))));
            }
            root.Add(wbsEl);

            XElement fy = new XElement("FiscalYearData");
            // Each inner list becomes one Row with one Cell per string, in the same order; nothing
            // in this class reads these rows back.
            if (fiscalYearData != null)
                foreach (var row in fiscalYearData) fy.Add(new XElement("Row", row.Select(c => new XElement("Cell", c))));
            root.Add(fy);
            return new XDocument(new XDeclaration("1.0", "utf-8", null), root);
        }

        /// <summary>
        /// Serializes one cost object with its inputs, metrics and activities. Each activity nests
        /// its resources and each resource nests its WBS assignments, the same nesting that
        /// Resources and ReadCO walk when reading.
        /// </summary>
        private XElement WriteCO(PBSTreeCO co)
        {
            XElement c = new XElement("CostObject", new XAttribute("Id", co.Id), new XAttribute("Name", co.Name ?? string.Empty),
                new XAttribute("DefinitionName", co.DefinitionName ?? string.Empty), new XAttribute("InternalName", co.InternalName ?? string.Empty),
                new XAttribute("Order", co.Order), new XAttribute("Indent", co.Indent), new XAttribute("Note", co.Note ?? string.Empty));
            foreach (var i in co.GetInputs())
                c.Add(new XElement("Input", new XAttribute("Id", i.Id), new XAttribute("Name", i.Name ?? string.Empty), new XAttribute("DefinitionName", i.DefinitionName ?? string.Empty),
                    new XAttribute("InternalName", i.InternalName ?? string.Empty), new XAttribute("Unit", i.Unit ?? string.Empty), new XAttribute("Value", i.Value ?? string.Empty),
                    new XAttribute("IsCurrencyType", i.IsCurrencyType), new XAttribute("IsHoursType", i.IsHoursType), new XAttribute("Note", i.Note ?? string.Empty)));
            foreach (var m in co.GetMetrics())
                c.Add(new XElement("Metric", new XAttribute("Id", m.Id), new XAttribute("Name", m.Name ?? string.Empty), new XAttribute("DefinitionName", m.DefinitionName ?? string.Empty),
                    new XAttribute("InternalName", m.InternalName ?? string.Empty), new XAttribute("Unit", m.Unit ?? string.Empty), new XAttribute("Value", m.Value ?? string.Empty),
                    new XAttribute("IsCurrencyType", m.IsCurrencyType), new XAttribute("IsHoursType", m.IsHoursType)));
            foreach (var a in co.GetAllActivitiesInOrder())
            {
                // The type is written from TypeStr when it is set, so type text that matches no
                // enum value survives a save; otherwise the enum name is used.
                XElement ae = new XElement("Activity", new XAttribute("Id", a.Id), new XAttribute("Name", a.Name ?? string.Empty),
                    new XAttribute("DefinitionName", a.DefinitionName ?? string.Empty), new XAttribute("InternalName", a.InternalName ?? string.Empty),
                    new XAttribute("Order", a.Order), new XAttribute("Type", a.TypeStr ?? a.Type.ToString()),
                    new XAttribute("EstimatedCost", D(a.EstimatedCost)), new XAttribute("EstimatedCostLabor", D(a.EstimatedCostLabor)),
                    new XAttribute("LaborRequirement", D(a.LaborRequirement)));
                foreach (var r in a.myRes)
                {
                    XElement re = new XElement("Resource", new XAttribute("Id", r.Id), new XAttribute("Name", r.Name ?? string.Empty),
                        new XAttribute("DefinitionName", r.DefinitionName ?? string.Empty), new XAttribute("InternalName", r.InternalName ?? string.Empty),
                        new XAttribute("Type", r.Type), new XAttribute("EstimatedCost", D(r.EstimatedCost)), new XAttribute("LaborRequirement", D(r.LaborRequirement)));
                    // From 1.4 the start date is written in sortable "s" form, and the monthly
                    // values are joined with ';'. For example, months 10.5 and 20 give "10.5;20",
                    // which Months splits again on read.
                    if (Minor >= 4)
                    {
                        re.Add(new XAttribute("StartDate", r.StartDate.ToString("s", inv)), new XAttribute("FiscalMonth", r.FiscalMonth),
                            new XAttribute("CostMonths", string.Join(";", r.EstimatedCostMonths.Select(D))),
                            new XAttribute("LaborMonths", string.Join(";", r.LaborMonths.Select(D))));
                    }
                    // Only the dictionary's values are written; its keys are not stored in the
                    // file.
                    foreach (var s in r.AssignmentElements.Values)
                    {
                        XElement se = new XElement("Assignment", new XAttribute("WbsId", s.WbsElementId), new XAttribute("WbsOrder", s.WbsElementOrder),
                            new XAttribute("WbsName", s.WbsElementName ?? string.Empty), new XAttribute("Type", s.AssignmentType));
                        // From 1.2 both percentages are written. Before that, a single Percent
                        // holds the labor percentage for a labor resource and the non-labor one
                        // otherwise; on read it is copied into both fields.
                        if (Minor >= 2) se.Add(new XAttribute("PercentLabor", D(s.PercentLabor)), new XAttribute("PercentNonLabor", D(s.PercentNonLabor)));
                        else se.Add(new XAttribute("Percent", D(r.IsLabor ? s.PercentLabor : s.PercentNonLabor)));
                        // Hours fields exist only from 1.3 on.
                        if (Minor >= 3) se.Add(new XAttribute("HoursSpecified", s.HoursSpecified), new XAttribute("Hours", D(s.Hours)));
                        re.Add(se);
                    }
                    ae.Add(re);
                }
                c.Add(ae);
            }
            return c;
        }

        /// <summary>
        /// Round-trip "R" format with the invariant culture, so the value reads back exactly
        /// through AD and always uses '.' as the decimal mark.
        /// </summary>
        private static string D(double d) { return d.ToString("R", inv); }

        public void SaveFullXmlToFile(string projName, Guid projId, string currencySymbol, WbsTreeNode wbs, PBSTreeNode pbs,
            List<List<string>> fiscalYearData, LaunchInfo li, string fileName)
        {
            BuildDocument(projName, projId, currencySymbol, wbs, pbs, fiscalYearData, li).Save(fileName);
        }

        /// <summary>
        /// Writes the same full document as SaveFullXmlToFile.
        /// </summary>
        public void CreateTPMapforProPricerExport(string projName, Guid projId, string currencySymbol, WbsTreeNode wbs, PBSTreeNode pbs,
            List<List<string>> fiscalYearData, LaunchInfo li, string fileName)
        {
            SaveFullXmlToFile(projName, projId, currencySymbol, wbs, pbs, fiscalYearData, li, fileName);
        }

        /// <summary>
        /// Returns the skeleton as text instead of saving it: the project name only, a Guid.Empty
        /// id, an empty currency and empty PBS, WBS and fiscal-year elements.
        /// </summary>
        public string GetEmptyPbsWbsXml(string projName)
        {
            return BuildDocument(projName, Guid.Empty, string.Empty, null, null, null, null).ToString();
        }

        /// <summary>An empty map the external product fills with its WBS.</summary>
        public void CreateAndSavetpMapFileforProPricer(string fileName)
        {
            // Launch mode LaunchPP and the file's own name are the only content besides the empty
            // skeleton; handlers before 1.4 drop even these.
            LaunchInfo li = new LaunchInfo();
            li.curLaunchMode = LaunchInfo.LaunchMode.LaunchPP;
            li.LaunchFileName = fileName;
            BuildDocument(string.Empty, Guid.Empty, string.Empty, null, null, null, li).Save(fileName);
        }

        /// <summary>An empty map that tells the launched product which file to work on.</summary>
        public void CreateLaunchingTPMapFile(LaunchInfo.LaunchMode mode, string fileName, string targetFile)
        {
            // The launch mode, this file's name and the target file go into the Launch element,
            // and the rest of the map is empty; handlers before 1.4 do not write the Launch
            // element.
            LaunchInfo li = new LaunchInfo();
            li.curLaunchMode = mode;
            li.LaunchFileName = fileName;
            li.TargetFile = targetFile;
            BuildDocument(string.Empty, Guid.Empty, string.Empty, null, null, null, li).Save(fileName);
        }
        #endregion

        #region Reading
        /// <summary>
        /// A missing attribute reads as an empty string, so the parsing helpers below fall back to
        /// their defaults.
        /// </summary>
        private static string A(XElement e, string name) { XAttribute a = e.Attribute(name); return a == null ? string.Empty : a.Value; }
        /// <summary>
        /// Float parsing with the invariant culture, matching D on the writing side; unparsable or
        /// missing text gives 0.0.
        /// </summary>
        private static double AD(XElement e, string name) { double d; return double.TryParse(A(e, name), NumberStyles.Float, inv, out d) ? d : 0.0; }
        /// <summary>
        /// Uses the current culture's integer parsing; missing or unparsable text gives 0.
        /// </summary>
        private static int AI(XElement e, string name) { int i; return int.TryParse(A(e, name), out i) ? i : 0; }
        private static Guid AG(XElement e, string name) { Guid g; return Guid.TryParse(A(e, name), out g) ? g : Guid.Empty; }
        /// <summary>
        /// True only when the text parses and is true; bool.TryParse ignores case, so the bool
        /// attributes written by this class read back.
        /// </summary>
        private static bool AB(XElement e, string name) { bool b; return bool.TryParse(A(e, name), out b) && b; }

        /// <summary>
        /// Loads the whole file only to read the Project element; without one, the name is empty
        /// and the id is Guid.Empty.
        /// </summary>
        public void GetProjectNameandId(out string projName, out Guid projId, string fileName)
        {
            XElement p = XDocument.Load(fileName).Root.Element("Project");
            projName = p == null ? string.Empty : A(p, "Name");
            projId = p == null ? Guid.Empty : AG(p, "Id");
        }

        /// <summary>
        /// Empty string when the Project element or its CurrencySymbol attribute is missing.
        /// </summary>
        private static string Currency(XDocument doc)
        {
            XElement p = doc.Root.Element("Project");
            return p == null ? string.Empty : A(p, "CurrencySymbol");
        }

        /// <summary>The file's WBS as a tree, keeping each element's unique id.</summary>
        private static WbsTreeNode ReadWbs(XDocument doc)
        {
            // Keys run from 1 in file order. Each value holds WbsId, Name, UniqueId and
            // BottomsUpCost as text, in that order, for FillList.
            SortedDictionary<int, List<string>> data = new SortedDictionary<int, List<string>>();
            XElement w = doc.Root.Element("WBS");
            int n = 1;
            if (w != null)
                foreach (var e in w.Elements("Element"))
                    data.Add(n++, new List<string> { A(e, "WbsId"), A(e, "Name"), A(e, "UniqueId"), A(e, "BottomsUpCost") });
            WbsTreeList list = new WbsTreeList();
            list.FillList(data);
            // The tree is rooted at the list's first entry, and children are attached only when
            // that entry reports itself a parent.
            WbsTreeNode node = new WbsTreeNode(list.eleList.First());
            if (node.IsElementParnet()) node.BuildTree(list);
            return node;
        }

        /// <summary>
        /// Reads one Assignment element under the current handler's version rules; fields the
        /// version lacks stay at the object's defaults.
        /// </summary>
        private PbsTreeWbsAssignmentElement ReadAssignment(XElement s)
        {
            PbsTreeWbsAssignmentElement e = new PbsTreeWbsAssignmentElement();
            e.WbsElementId = AG(s, "WbsId");
            e.WbsElementOrder = AI(s, "WbsOrder");
            e.WbsElementName = A(s, "WbsName");
            PbsTreeWbsAssignmentElement.PbsTreeWbsAssignmentElementType t;
            // An unknown or missing type text falls back to ResourceInstance.
            e.AssignmentType = Enum.TryParse(A(s, "Type"), out t) ? t : PbsTreeWbsAssignmentElement.PbsTreeWbsAssignmentElementType.ResourceInstance;
            // Before 1.2 the single Percent value is copied into both PercentLabor and
            // PercentNonLabor.
            if (Minor >= 2)
            {
                e.PercentLabor = AD(s, "PercentLabor");
                e.PercentNonLabor = AD(s, "PercentNonLabor");
            }
            else e.PercentLabor = e.PercentNonLabor = AD(s, "Percent");
            // Before 1.3, HoursSpecified and Hours are not read.
            if (Minor >= 3)
            {
                e.HoursSpecified = AB(s, "HoursSpecified");
                e.Hours = AD(s, "Hours");
            }
            return e;
        }

        /// <summary>
        /// Only Resource elements nested under PBS, then CostObject, then Activity; the sequence is
        /// empty when the file has no PBS element.
        /// </summary>
        private static IEnumerable<XElement> Resources(XDocument doc)
        {
            XElement p = doc.Root.Element("PBS");
            return p == null ? Enumerable.Empty<XElement>() : p.Elements("CostObject").Elements("Activity").Elements("Resource");
        }

        /// <summary>Puts the file's assignments on the resources of the PBS with the same ids.</summary>
        private void ApplyAssignments(XDocument doc, PBSTreeNode pbs, SortedDictionary<Guid, Guid> idKeeper)
        {
            // Resources are matched by id; a resource in the file with no match in pbs is skipped
            // together with its assignments.
            if (pbs == null) return;
            foreach (var re in Resources(doc))
            {
                PBSTreeResource r = pbs.GetResource(AG(re, "Id"));
                if (r == null) continue;
                foreach (var s in re.Elements("Assignment"))
                {
                    PbsTreeWbsAssignmentElement e = ReadAssignment(s);
                    Guid wbsId = e.WbsElementId;
                    // With an idKeeper, each file WBS id is replaced by its mapped id, and
                    // assignments whose id is not a key are dropped; with null, the file ids are
                    // used as they are. Example: idKeeper {A→B} turns an assignment to A into one
                    // to B and drops one to C.
                    if (idKeeper != null && !idKeeper.TryGetValue(wbsId, out wbsId)) continue;
                    r.AddAssignment(wbsId, e.WbsElementOrder, e.AssignmentType, e.PercentLabor, e.PercentNonLabor, e.HoursSpecified, e.Hours, e.WbsElementName);
                }
            }
        }

        /// <summary>
        /// Reads the currency and the WBS, then puts the file's assignments on the given pbs;
        /// appPath is not used here.
        /// </summary>
        public WbsTreeNode FillWbsNodeFromXml(PBSTreeNode pbs, string fileName, string appPath, out string currencySymbol)
        {
            XDocument doc = XDocument.Load(fileName);
            currencySymbol = Currency(doc);
            WbsTreeNode wbs = ReadWbs(doc);
            ApplyAssignments(doc, pbs, null);
            return wbs;
        }

        /// <summary>
        /// Same as FillWbsNodeFromXml, but the given pbs is left untouched.
        /// </summary>
        public WbsTreeNode FillWbsNodeFromXmlNoAssignment(PBSTreeNode pbs, string fileName, string appPath, out string currencySymbol)
        {
            XDocument doc = XDocument.Load(fileName);
            currencySymbol = Currency(doc);
            return ReadWbs(doc);
        }

        /// <summary>
        /// Only the assignments are read. pbs is passed by ref but never replaced, and wbs and
        /// appPath are not used.
        /// </summary>
        public void AddAssignmentsToExistingWbsPBSFromFile(ref PBSTreeNode pbs, WbsTreeNode wbs, string fileName, string appPath, SortedDictionary<Guid, Guid> idKeeper)
        {
            ApplyAssignments(XDocument.Load(fileName), pbs, idKeeper);
        }

        /// <summary>
        /// Rebuilds the PBS from the file (cost objects in file order), then the WBS and the
        /// assignments. An empty PBS gives a root node without a cost object.
        /// </summary>
        public void FillWbsAndPbsNodeFromXml(out WbsTreeNode wbs, out PBSTreeNode pbs, out string currencySymbol, string fileName, string appPath, LifeCylcleList lcList)
        {
            XDocument doc = XDocument.Load(fileName);
            currencySymbol = Currency(doc);
            PBSTreeList list = new PBSTreeList();
            XElement p = doc.Root.Element("PBS");
            if (p != null)
                foreach (var ce in p.Elements("CostObject")) list.AddCO(ReadCO(ce, lcList));

            PBSTreeLog log = new PBSTreeLog();
            // Called on the list before any node is built from it.
            list.SetParentStatus(log);
            if (list.coList.Count > 0)
            {
                pbs = new PBSTreeNode(list.coList.First(), log);
                if (pbs.IsElementParent()) pbs.BuildTree(list, log);
            }
            else pbs = new PBSTreeNode(null, log);

            wbs = ReadWbs(doc);
            // Assignments come last because ApplyAssignments looks resources up in the finished
            // pbs tree.
            ApplyAssignments(doc, pbs, null);
        }

        private PBSTreeCO ReadCO(XElement ce, LifeCylcleList lcList)
        {
            // Every field comes from an attribute, and a missing attribute gets the helper's
            // default; each activity's ParentId is set to this cost object's id.
            PBSTreeCO co = new PBSTreeCO(null);
            co.Id = AG(ce, "Id");
            co.Name = A(ce, "Name");
            co.DefinitionName = A(ce, "DefinitionName");
            co.InternalName = A(ce, "InternalName");
            co.Order = AI(ce, "Order");
            co.Indent = AI(ce, "Indent");
            co.Note = A(ce, "Note");
            // IsLifeCycle is false whenever lcList is null; otherwise lcList decides it from the
            // cost object's and the input's internal names.
            co.SetInputsList(ce.Elements("Input").Select(i => new PBSTreeInput
            {
                Id = AG(i, "Id"), Name = A(i, "Name"), DefinitionName = A(i, "DefinitionName"), InternalName = A(i, "InternalName"),
                Unit = A(i, "Unit"), Value = A(i, "Value"), IsCurrencyType = AB(i, "IsCurrencyType"), IsHoursType = AB(i, "IsHoursType"), Note = A(i, "Note"),
                IsLifeCycle = lcList != null && lcList.IsInputLifeCycle(co.InternalName, A(i, "InternalName"))
            }).ToList());
            // Metrics follow the same rule, asking lcList about the metric's internal name.
            co.SetMetrics(ce.Elements("Metric").Select(m => new PBSTreeMetric
            {
                Id = AG(m, "Id"), Name = A(m, "Name"), DefinitionName = A(m, "DefinitionName"), InternalName = A(m, "InternalName"),
                Unit = A(m, "Unit"), Value = A(m, "Value"), IsCurrencyType = AB(m, "IsCurrencyType"), IsHoursType = AB(m, "IsHoursType"),
                IsLifeCycle = lcList != null && lcList.IsMetricLifeCycle(co.InternalName, A(m, "InternalName"))
            }).ToList());

            List<PBSTreeAct> acts = new List<PBSTreeAct>();
            foreach (var ae in ce.Elements("Activity"))
            {
                PBSTreeAct a = new PBSTreeAct(myStringMapper, null);
                a.Id = AG(ae, "Id");
                a.ParentId = co.Id;
                a.Name = A(ae, "Name");
                a.DefinitionName = A(ae, "DefinitionName");
                a.InternalName = A(ae, "InternalName");
                a.Order = AI(ae, "Order");
                a.TypeStr = A(ae, "Type");
                PBSTreeAct.ActivityType at;
                // TypeStr keeps the text as read, while Type falls back to Undefined when the text
                // names no enum value; BuildDocument writes TypeStr back first.
                a.Type = Enum.TryParse(a.TypeStr, out at) ? at : PBSTreeAct.ActivityType.Undefined;
                a.EstimatedCost = AD(ae, "EstimatedCost");
                a.EstimatedCostLabor = AD(ae, "EstimatedCostLabor");
                a.LaborRequirement = AD(ae, "LaborRequirement");
                foreach (var re in ae.Elements("Resource"))
                {
                    PBSTreeResource r = new PBSTreeResource(null);
                    r.Id = AG(re, "Id");
                    r.Name = A(re, "Name");
                    r.DefinitionName = A(re, "DefinitionName");
                    r.InternalName = A(re, "InternalName");
                    PBSTreeResource.PBSTreeResourceType rt;
                    // Unknown or missing resource types become Undefined.
                    r.SetResourceType(Enum.TryParse(A(re, "Type"), out rt) ? rt : PBSTreeResource.PBSTreeResourceType.Undefined);
                    r.EstimatedCost = AD(re, "EstimatedCost");
                    r.LaborRequirement = AD(re, "LaborRequirement");
                    // Spread data is read only from 1.4 on; older files leave the start date,
                    // fiscal month and monthly values at the resource's defaults.
                    if (Minor >= 4)
                    {
                        DateTime sd;
                        // A missing or unparsable start date becomes DateTime.MinValue.
                        r.StartDate = DateTime.TryParse(A(re, "StartDate"), inv, DateTimeStyles.None, out sd) ? sd : DateTime.MinValue;
                        r.FiscalMonth = AI(re, "FiscalMonth");
                        r.FillEstimatedCostMonths(Months(A(re, "CostMonths")));
                        r.FillLaborRateMonths(Months(A(re, "LaborMonths")));
                    }
                    a.myRes.Add(r);
                }
                acts.Add(a);
            }
            co.SetActList(acts);
            return co;
        }

        private static List<double> Months(string s)
        {
            // Empty text gives an empty list because empty entries are removed; a non-numeric
            // entry makes double.Parse throw instead of defaulting.
            return s.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries).Select(x => double.Parse(x, inv)).ToList();
        }

        /// <summary>
        /// Every assignment in the file, named by the internal names of its cost object, activity
        /// and resource and by the WBS element's full name ("id name") and order, so that it can be
        /// put on another PBS and WBS of the same kinds.
        /// </summary>
        public SortedDictionary<string, PbsTreeWbsAssignmentElement> GetGenericAssignments(string fileName, string appPath, LifeCylcleList lcList)
        {
            // Maps each WBS element's UniqueId to its full name. An Assignment stores the
            // element's Guid in its WbsId attribute, so the lookup below goes by UniqueId, not by
            // the element's own WbsId text.
            XDocument doc = XDocument.Load(fileName);
            Dictionary<Guid, string> fullNames = new Dictionary<Guid, string>();
            XElement w = doc.Root.Element("WBS");
            if (w != null)
                foreach (var e in w.Elements("Element")) fullNames[AG(e, "UniqueId")] = TPProject.GetFullWBSIdName(A(e, "WbsId"), A(e, "Name"));

            SortedDictionary<string, PbsTreeWbsAssignmentElement> ret = new SortedDictionary<string, PbsTreeWbsAssignmentElement>();
            foreach (var re in Resources(doc))
            {
                // The activity and cost object are reached through the resource's parents, which
                // exist for every element that Resources yields.
                XElement ae = re.Parent, ce = ae.Parent;
                foreach (var s in re.Elements("Assignment"))
                {
                    PbsTreeWbsAssignmentElement e = ReadAssignment(s);
                    e.CostObjectInternalName = A(ce, "InternalName");
                    e.ActivityInternalName = A(ae, "InternalName");
                    e.ResourceInternalName = A(re, "InternalName");
                    string fullName;
                    // When the WBS element is not found, the assignment keeps the WbsName read
                    // from the file.
                    if (fullNames.TryGetValue(e.WbsElementId, out fullName)) e.WbsElementName = fullName;
                    // Example: cost object "CO", activity "A", resource "R" and WBS order 3 give
                    // the key "CO.A.R|3". A later assignment with the same key is skipped, so the
                    // first one in file order wins.
                    string key = e.CostObjectInternalName + "." + e.ActivityInternalName + "." + e.ResourceInternalName + "|" + e.WbsElementOrder;
                    if (!ret.ContainsKey(key)) ret.Add(key, e);
                }
            }
            return ret;
        }
        #endregion

        /// <summary>The reader has no log of its own.</summary>
        private class PBSTreeLog : IEMVLog
        {
            /// <summary>
            /// Messages are discarded.
            /// </summary>
            public void AddMessage(string msg) { }
            public void AddMessage(string msg, string detail) { }
        }
    }

    /// <summary>
    /// Each handler class only fixes Version; every format difference follows from the Minor value
    /// parsed from it.
    /// </summary>
    public class XmlHandlerV1_0 : XmlHandlerBase
    {
        public XmlHandlerV1_0(IStringMapper sm) : base(sm) { }
        protected override string Version { get { return "1.0"; } }
    }

    public class XmlHandlerV1_1 : XmlHandlerBase
    {
        public XmlHandlerV1_1(IStringMapper sm) : base(sm) { }
        protected override string Version { get { return "1.1"; } }
    }

    public class XmlHandlerV1_2 : XmlHandlerBase
    {
        public XmlHandlerV1_2(IStringMapper sm) : base(sm) { }
        protected override string Version { get { return "1.2"; } }
    }

    public class XmlHandlerV1_3 : XmlHandlerBase
    {
        public XmlHandlerV1_3(IStringMapper sm) : base(sm) { }
        protected override string Version { get { return "1.3"; } }
    }

    public class XmlHandlerV1_4 : XmlHandlerBase
    {
        public XmlHandlerV1_4(IStringMapper sm) : base(sm) { }
        protected override string Version { get { return "1.4"; } }
    }
}
