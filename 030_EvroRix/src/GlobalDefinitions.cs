using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Linq;
using System.Text.RegularExpressions;
using SpreadsheetGear;
using SpreadsheetGear.Data;
using SpreadsheetGear.Windows.Forms;
using System.Windows.Forms.DataVisualization.Charting;
using Newtonsoft.Json.Linq;

namespace EvroRix
{
    /// <summary>
    /// Static members are the shared helpers and constants; the nested classes are instantiated
    /// separately and each instance keeps its own state.
    /// </summary>
    public class GlobalDefinitions
    {
        /// <summary>
        /// Returns the trendline types the user has chosen to show. It keeps only the valid types
        /// whose entry in the application options' show dictionary is true, in the order
        /// Trendline.Globals.GetValidTrendlineTypes gives them.
        /// </summary>
        public static List<Trendline.TrendLineType> GetVisibleTrendlineTypes()
        {
            List<Trendline.TrendLineType> list = new List<Trendline.TrendLineType>();

            List<Trendline.TrendLineType> trendlineTypeList = Trendline.Globals.GetValidTrendlineTypes();

            foreach (Trendline.TrendLineType trendlineType in trendlineTypeList)
            {
                // A type with no entry in TrendlineShowDict counts as hidden; ContainsKey is
                // checked first so a missing key never reaches the indexer, which would throw
                // KeyNotFoundException.
                if (ApplicationSpace.ApplicationOptions.TrendlineShowDict.ContainsKey(trendlineType) && ApplicationSpace.ApplicationOptions.TrendlineShowDict[trendlineType])
                {
                    list.Add(trendlineType);
                }
            }

            return list;
        }

        /// <summary>
        /// Bounds for an economic base year, 1900 to 2200; SpreadSheetGearCellInfo quotes both
        /// numbers in the suggested fix for an InvalidEBY error.
        /// </summary>
        public class ValidEBY
        {
            static int m_min = 1900;
            static int m_max = 2200;

            public static int Min
            {
                get { return m_min; }
            }

            public static int Max
            {
                get { return m_max; }
            }
        }

        /// <summary>
        /// Key half of a filter condition: a property name together with its numeric value type.
        /// Instances are used as Dictionary keys in FilterConditions, so two items with the same
        /// Name and ValueType find the same entry.
        /// </summary>
        public class ParentItem
        {
            // this is the property name
            public string Name;
            public int ValueType;

            /// <summary>
            /// Member-wise copy; FilterConditions.Copy uses it so the copied dictionary never
            /// shares key objects with the source.
            /// </summary>
            public ParentItem Copy()
            {
                ParentItem copy = new ParentItem();

                copy.Name = Name;
                copy.ValueType = ValueType;

                return copy;
            }

            /// <summary>
            /// Equality by Name and ValueType only; a null argument or an object of another type
            /// gives false. The cast to object in the null test keeps that check a plain reference
            /// comparison.
            /// </summary>
            public override bool Equals(object obj)
            {
                ParentItem p = obj as ParentItem;
                if ((object)p == null)
                {
                    return false;
                }

                if (this.Name == p.Name && this.ValueType == p.ValueType)
                {
                    return true;
                }

                return false;
            }

            /// <summary>
            /// XOR of the two field hashes, consistent with Equals. Because it reads the mutable
            /// public fields, changing Name or ValueType of an item already used as a dictionary
            /// key leaves it stored under its old hash, where lookups no longer find it; a null
            /// Name makes this call throw.
            /// </summary>
            public override int GetHashCode()
            {
                return Name.GetHashCode() ^ ValueType.GetHashCode();
            }
        }

        /// <summary>
        /// Value half of a filter condition. Which fields count depends on the key's type, as
        /// ToDatabaseString shows: text conditions use NameList, number and integer conditions use
        /// Min and Max, and date conditions use StartDate and EndDate.
        /// </summary>
        public class ChildItem
        {
            // this is the property value
            public List<string> NameList = new List<string>();

            // For number
            public double? Min;
            public double? Max;

            // For date
            public DateTime? StartDate;
            public DateTime? EndDate;

            /// <summary>
            /// The names go into the new object's own NameList, so later edits to either list do
            /// not reach the other; the nullable bounds are value types and copy directly.
            /// </summary>
            public ChildItem Copy()
            {
                ChildItem copy = new ChildItem();

                copy.NameList.AddRange(this.NameList);
                copy.Min = Min;
                copy.Max = Max;
                copy.StartDate = StartDate;
                copy.EndDate = EndDate;
                return copy;
            }
        }

        /// <summary>
        /// Search and filter state: free-text search strings, property conditions keyed by
        /// ParentItem, category values and a priority list. It saves to and loads from Name/Value
        /// worksheet rows, loads from XML, and is turned into JSON by ToDatabaseString.
        /// </summary>
        public class FilterConditions
        {
            private bool m_hideEmptyColumns = false;
            private List<string> m_searchStringList = new List<string>();
            /// <summary>
            /// Each key is a ParentItem compared by Name and ValueType, so one property of one
            /// value type can carry at most one ChildItem.
            /// </summary>
            private Dictionary<ParentItem, ChildItem> m_conditions = new Dictionary<GlobalDefinitions.ParentItem, GlobalDefinitions.ChildItem>();
            private bool m_propertiesFromDataGrid = false;
            private string m_selectedCategory = "";
            private string m_categoryValues = "";

            /// <summary>
            /// Property names in priority order; SetDefault fills it from
            /// GlobalDefinitions.PriorityNameList and both loaders may replace it.
            /// </summary>
            private List<string> m_priority = new List<string>();
            /// <summary>
            /// Starts true and has no setter; only FromExcelWorksheet and FromXmlNode change it,
            /// and SetDefault does not put it back.
            /// </summary>
            private bool m_typeGrouping = true;

            /// <summary>
            /// Calling SetDefault here is what puts the default priority names into m_priority, so
            /// a new instance never starts with an empty priority list.
            /// </summary>
            public FilterConditions()
            {
                SetDefault();
            }

            public bool HideEmptyColumn
            {
                get
                {
                    return m_hideEmptyColumns;
                }
                set
                {
                    m_hideEmptyColumns = value;
                }
            }

            /// <summary>
            /// The setter stores the caller's list object itself rather than a copy, so later
            /// changes made through that list show up here.
            /// </summary>
            public List<string> SearchStringList
            {
                get
                {
                    return m_searchStringList;
                }
                set
                {
                    m_searchStringList = value;
                }
            }

            /// <summary>
            /// The setter also keeps the caller's dictionary as it is, without copying keys or
            /// values.
            /// </summary>
            public Dictionary<ParentItem, ChildItem> Conditions
            {
                get
                {
                    return m_conditions;
                }
                set
                {
                    m_conditions = value;
                }
            }

            public bool PropertiesFromDataGrid
            {
                get
                {
                    return m_propertiesFromDataGrid;
                }
                set
                {
                    m_propertiesFromDataGrid = value;
                }
            }

            public string SelectedCategory
            {
                get
                {
                    return m_selectedCategory;
                }
                set
                {
                    m_selectedCategory = value;
                }
            }

            public string CategoryValues
            {
                get
                {
                    return m_categoryValues;
                }
                set
                {
                    m_categoryValues = value;
                }
            }

            /// <summary>
            /// Returns the live list; callers edit priorities in place, as Copy does on the new
            /// object.
            /// </summary>
            public List<string> PriorityList
            {
                get
                {
                    return m_priority;
                }
            }

            /// <summary>
            /// Builds a comma-separated list of priority names, each wrapped in two single quotes
            /// on either side, leaving out any priority that is already a Text condition. With the
            /// defaults Classification, Source Reference and Type and a Text condition on Type, the
            /// result is ''Classification'',''Source Reference''. An empty priority list, or one
            /// whose names are all Text conditions, gives "".
            /// </summary>
            public string PriorityText
            {
                get
                {
                    if (m_priority.Count == 0)
                    {
                        return "";
                    }

                    string priorityText = "";

                    int totalPriorityCount = m_priority.Count();
                    
                    for (int i = 0; i < totalPriorityCount; i++)
                    {
                        string p = m_priority[i];

                        // A probe key with the Text value type; the lookup matches it through
                        // ParentItem.Equals, so a condition of the same name but another value
                        // type does not exclude the priority.
                        ParentItem parentItem = new ParentItem();
                        parentItem.Name = p;
                        // The number for the Text value type comes from the workspace data types;
                        // the indexer throws if "Text" is not a known short name.
                        parentItem.ValueType = ApplicationSpace.Workspace.DataTypes.ShortNameToValueTypeDict["Text"];
                        if (!m_conditions.Keys.Contains(parentItem))
                        {
                            // Every entry ends with a comma; the trailing one is cut off after the
                            // loop.
                            priorityText += "''" + p + "'',";
                        }
                    }

                    if (priorityText.Length > 0)
                    {
                        priorityText = priorityText.Substring(0, priorityText.Length - 1); // remove the last comma
                    }

                    return priorityText;
                }
            }

            public bool TypeGrouping
            {
                get { return m_typeGrouping; }
            }

            /// <summary>
            /// Adds a search string unless it is null, empty or whitespace only, or the list
            /// already holds exactly the same string. The duplicate test is case-sensitive, so
            /// "Cost" and "cost" are both kept.
            /// </summary>
            public void AddSearchString(string searchString)
            {
                // IsNullOrWhiteSpace on its own already covers the null and empty cases.
                if (string.IsNullOrEmpty(searchString) || string.IsNullOrWhiteSpace(searchString))
                {
                    return;
                }

                if (m_searchStringList.Contains(searchString))
                {
                    return;
                }

                m_searchStringList.Add(searchString);
            }

            /// <summary>
            /// Resets every field except m_typeGrouping. The constructor relies on it, and the
            /// loaders call it first so that anything absent from the source falls back to these
            /// defaults.
            /// </summary>
            public void SetDefault()
            {
                m_hideEmptyColumns = false;
                m_searchStringList.Clear();
                m_propertiesFromDataGrid = false;
                m_selectedCategory = "";
                m_categoryValues = "";
                m_conditions.Clear();

                m_priority.Clear();
                // The defaults are copied element by element, so later edits to m_priority leave
                // the static PriorityNameList untouched.
                m_priority.AddRange(GlobalDefinitions.PriorityNameList);
            }

            /// <summary>
            /// Builds an independent copy: search strings and priorities go into the new object's
            /// own lists and every condition key and value is cloned, so editing the copy's
            /// conditions does not affect this object.
            /// </summary>
            public FilterConditions Copy()
            {
                // The constructor already filled the copy's priority list with the defaults, which
                // is why that list is cleared before this object's priorities are added.
                FilterConditions copy = new FilterConditions();

                copy.HideEmptyColumn = m_hideEmptyColumns;
                copy.SearchStringList.Clear();
                copy.SearchStringList.AddRange(this.m_searchStringList);
                copy.PropertiesFromDataGrid = m_propertiesFromDataGrid;
                copy.SelectedCategory = m_selectedCategory;
                copy.CategoryValues = m_categoryValues;

                foreach (KeyValuePair<ParentItem, ChildItem> kvp in m_conditions)
                {
                    ParentItem parentItem = kvp.Key.Copy();
                    ChildItem childItem = kvp.Value.Copy();
                    copy.Conditions.Add(parentItem, childItem);
                }

                copy.PriorityList.Clear();
                copy.PriorityList.AddRange(this.m_priority);

                return copy;
            }

            /// <summary>
            /// True only when there are no conditions and no search strings; category values,
            /// priorities and the flags do not count.
            /// </summary>
            public bool IsEmptyCondition()
            {
                if (m_conditions.Count == 0)
                {
                    if (m_searchStringList.Count == 0)
                    {
                        return true;
                    }
                }

                return false;
            }

            /// <summary>
            /// Writes the state as Name/Value rows starting at range: the scalar settings, one
            /// SearchString row per string, a block of rows per condition, one Priority row per
            /// priority and a closing TypeGrouping row. FromExcelWorksheet reads the same names
            /// back; a null range writes nothing.
            /// </summary>
            public void ToExcelWorksheet(IRange range)
            {
                if (range == null)
                {
                    return;
                }

                System.Data.DataTable dt = GlobalDefinitions.CreateNameValueDataTable();

                // Booleans are written with bool.ToString, giving True or False, which
                // Convert.ToBoolean accepts on reading.
                dt.Rows.Add(new object[]{"HideEmptyColumns", m_hideEmptyColumns.ToString()});
            
                foreach (string searchString in m_searchStringList)
                {
                    dt.Rows.Add(new object[] { "SearchString", searchString });
                }

                dt.Rows.Add(new object[] { "PropertiesFromDataGrid", m_propertiesFromDataGrid.ToString() });
                dt.Rows.Add(new object[] { "CategoryValues", m_categoryValues});

                // Each condition is written as a contiguous block starting with
                // Condition.Parent.Name; FromExcelWorksheet takes a change of that name as the
                // start of the next condition.
                foreach (KeyValuePair<ParentItem, ChildItem> kvp in m_conditions)
                {
                    dt.Rows.Add(new object[] { "Condition.Parent.Name", kvp.Key.Name});
                    dt.Rows.Add(new object[] { "Condition.Parent.ValueType", kvp.Key.ValueType.ToString() });
                    foreach (string name in kvp.Value.NameList)
                    {
                        dt.Rows.Add(new object[] { "Condition.Child.Name", name});
                    }
                    // Bounds that are null are not written at all, and FromExcelWorksheet leaves
                    // them null when their row is absent.
                    if (kvp.Value.Min.HasValue)
                    {
                        // "R" with the invariant culture gives text that parses back to the same
                        // double, so 0.1 stays 0.1; FromExcelWorksheet reads it with the same
                        // culture.
                        dt.Rows.Add(new object[] { "Condition.Min", ConvertNullableDoubleToString(kvp.Value.Min, "R", CultureInfo.InvariantCulture)});
                    }
                    if (kvp.Value.Max.HasValue)
                    {
                        dt.Rows.Add(new object[] { "Condition.Max", ConvertNullableDoubleToString(kvp.Value.Max, "R", CultureInfo.InvariantCulture) });
                    }
                    if (kvp.Value.StartDate.HasValue)
                    {
                        // The invariant "d" pattern writes only the date as MM/dd/yyyy, so 15
                        // March 2020 becomes 03/15/2020 and any time of day is dropped.
                        dt.Rows.Add(new object[] { "Condition.StartDate", ConvertNullableDateTimeToString(kvp.Value.StartDate, CultureInfo.InvariantCulture) });
                    }
                    if (kvp.Value.EndDate.HasValue)
                    {
                        dt.Rows.Add(new object[] { "Condition.EndDate", ConvertNullableDateTimeToString(kvp.Value.EndDate, CultureInfo.InvariantCulture) });
                    }
                }

                foreach(string p in m_priority)
                {
                    dt.Rows.Add(new object[] {"Priority", p });
                }

                dt.Rows.Add(new object[] { "TypeGrouping", m_typeGrouping.ToString() });

                // With SetDataFlags.None the headers Name and Value are written in the first row,
                // which is what GetDataSet with ColumnHeaderNamesInFirstRow expects when the rows
                // are read back.
                range.CopyFromDataTable(dt, SpreadsheetGear.Data.SetDataFlags.None);
            }

            /// <summary>
            /// Reads the rows written by ToExcelWorksheet. Scalar rows set fields directly;
            /// condition rows are gathered into a current parent and child, which become a
            /// dictionary entry when the next parent name starts or the rows end. A null range, no
            /// data set, no table, or a table without Name and Value columns leave the object
            /// unchanged.
            /// </summary>
            public void FromExcelWorksheet(IRange range)
            {
                if (range == null)
                {
                    return;
                }

                DataSet dataSet = range.GetDataSet(SpreadsheetGear.Data.GetDataFlags.ColumnHeaderNamesInFirstRow);

                if (dataSet == null)
                {
                    return;
                }

                if (dataSet.Tables.Count == 0)
                {
                    return;
                }

                System.Data.DataTable dt = dataSet.Tables[0];

                if (dt == null)
                {
                    return;
                }

                if (dt.Columns.IndexOf("Name") < 0 || dt.Columns.IndexOf("Value") < 0)
                {
                    return;
                }

                // Defaults are restored only once the table is known to be readable, so an
                // unusable range leaves the previous state intact.
                SetDefault();

                // The condition being assembled; both stay null until the first row of its block
                // is seen.
                ParentItem parentItem = null;
                ChildItem childItem = null;
                // The first saved priority replaces the defaults that SetDefault put in.
                bool priorityRead = false;

                foreach (System.Data.DataRow dr in dt.Rows)
                {
                    string name = dr["Name"].ToString();
                    Object obj = dr["Value"];

                    // Rows with an empty Value are skipped, so a bound written as empty is treated
                    // as absent.
                    if (obj == null || obj.ToString().Length == 0)
                    {
                        continue;
                    }

                    // A Name that matches none of the branches is ignored.
                    if (name == "HideEmptyColumns")
                    {
                        m_hideEmptyColumns = Convert.ToBoolean(obj);
                    }
                    else if (name == "SearchString")
                    {
                        m_searchStringList.Add(obj.ToString());
                    }
                    else if (name == "PropertiesFromDataGrid")
                    {
                        m_propertiesFromDataGrid = Convert.ToBoolean(obj);
                    }
                    else if (name == "CategoryValues")
                    {
                        m_categoryValues = obj.ToString();
                    }
                    else if (name == "Priority")
                    {
                        // The first Priority row clears the defaults and later ones append, so the
                        // saved order is kept.
                        if (!priorityRead)
                        {
                            m_priority.Clear();
                            priorityRead = true;
                        }
                        m_priority.Add(obj.ToString());
                    }
                    else if (name == "TypeGrouping")
                    {
                        m_typeGrouping = Convert.ToBoolean(obj);
                    }
                    else if (name == "Condition.Parent.Name")
                    {
                        // A Parent.Name row repeating the current name continues the same
                        // condition; a different name closes the current one.
                        if (parentItem != null)
                        {
                            if (parentItem.Name != obj.ToString())
                            {
                                // new parent starts, save current parent and child as condition;
                                // as at the end, a parent without child rows is dropped
                                if (childItem != null)
                                {
                                    // Copies are stored, so the working objects can be dropped and
                                    // rebuilt without touching the stored entry.
                                    m_conditions.Add(parentItem.Copy(), childItem.Copy());
                                }

                                parentItem = null;
                                childItem = null;
                            }
                        }

                        if (parentItem == null)
                        {
                            parentItem = new ParentItem();
                        }

                        // The stored text may be a full column header; ParseColumnName keeps only
                        // the property name and drops the type and unit parts.
                        ColumnHeaderParse parse = ParseColumnName(obj.ToString());
                        parentItem.Name = parse.PropertyName;
                    }
                    else if (name == "Condition.Parent.ValueType")
                    {
                        // Expects to follow the Parent.Name row of its block, since it writes into
                        // the parent that row created.
                        parentItem.ValueType = Convert.ToInt32(obj);
                    }
                    else if (name == "Condition.Child.Name")
                    {
                        // Child rows create the child on first use, so a condition's name, bound
                        // and date rows may come in any order within the block.
                        if (childItem == null)
                        {
                            childItem = new ChildItem();
                        }

                        ColumnHeaderParse parse = ParseColumnName(obj.ToString());
                        childItem.NameList.Add(parse.PropertyName);
                    }
                    else if (name == "Condition.Min")
                    {
                        if (childItem == null)
                        {
                            childItem = new ChildItem();
                        }

                        // The same invariant culture as the "R" text written by ToExcelWorksheet.
                        childItem.Min = Convert.ToDouble(obj, CultureInfo.InvariantCulture);
                    }
                    else if (name == "Condition.Max")
                    {
                        if (childItem == null)
                        {
                            childItem = new ChildItem();
                        }

                        childItem.Max = Convert.ToDouble(obj, CultureInfo.InvariantCulture);
                    }
                    else if (name == "Condition.StartDate")
                    {
                        if (childItem == null)
                        {
                            childItem = new ChildItem();
                        }

                        // Reads the MM/dd/yyyy text that ToExcelWorksheet writes.
                        childItem.StartDate = Convert.ToDateTime(obj, CultureInfo.InvariantCulture);
                    }
                    else if (name == "Condition.EndDate")
                    {
                        if (childItem == null)
                        {
                            childItem = new ChildItem();
                        }

                        childItem.EndDate = Convert.ToDateTime(obj, CultureInfo.InvariantCulture);
                    }
                }

                // Stores the final block, which has no later parent row to close it; a parent with
                // no child row is dropped here as well.
                if (parentItem != null && childItem != null)
                {
                    m_conditions.Add(parentItem.Copy(), childItem.Copy());
                }
            }

            /// <summary>
            /// Loads conditions from a workbook file, but only when its active worksheet is named
            /// FilterConditions. A missing path or file, or another active sheet, leaves the object
            /// as it was; the workbook is closed on both paths that open it.
            /// </summary>
            public void FromExcelFile(string excelFilePath)
            {
                if (string.IsNullOrEmpty(excelFilePath))
                {
                    return;
                }

                if (!File.Exists(excelFilePath))
                {
                    return;
                }

                IWorkbook workbook = Factory.GetWorkbook(excelFilePath);

                IWorksheet worksheet = workbook.ActiveWorksheet;

                if (worksheet.Name != "FilterConditions")
                {
                    workbook.Close();
                    return;
                }

                SetDefault();

                // UsedRange covers the written rows including the header row that
                // FromExcelWorksheet needs.
                FromExcelWorksheet(worksheet.UsedRange);

                workbook.Close();

            }

            /// <summary>
            /// Loads from an XML file whose /FilterConditions element carries the filter XML as its
            /// text content.
            /// </summary>
            public void FromXMLFile(string xmlFilePath)
            {
                if (string.IsNullOrEmpty(xmlFilePath))
                {
                    return;
                }

                // The reset comes before the existence check, so a path to a missing file still
                // leaves the object at its defaults, while a null or empty path leaves it
                // unchanged.
                SetDefault();

                if (!File.Exists(xmlFilePath))
                {
                    return;
                }

                XmlDocument doc = new XmlDocument();
                doc.Load(xmlFilePath);

                XmlNode parentNode = doc.SelectSingleNode("/FilterConditions");
                // The "." path selects the element itself, so its whole inner text becomes the
                // string handed to FromXMLString.
                string s = GlobalDefinitions.GetTextNodeValue(parentNode, ".");

                FromXMLString(s);
            }

            /// <summary>
            /// Parses filter XML held in a string and applies it through FromXmlNode. Any exception
            /// while parsing or applying is shown in a message box instead of being thrown, and the
            /// temporary file is removed in every case.
            /// </summary>
            public void FromXMLString(string xmlString)
            {
                if (string.IsNullOrEmpty(xmlString))
                {
                    return;
                }

                string tempFilePath = "";

                try
                {
                    // Turns &lt; and &gt; entities back into angle brackets so markup stored as
                    // escaped text parses as elements.
                    xmlString = xmlString.Replace("&lt;", "<").Replace("&gt;", ">");

                    // GetTempPath ends with a directory separator, so the file name is appended
                    // directly; every call uses this same file name.
                    tempFilePath = GetTempPath() + "tempFilterCondition.xml";

                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml(xmlString);
                    xmlDoc.Save(tempFilePath);
                    xmlDoc.Load(tempFilePath);

                    // The root element must be named FilterCondition; when it is not found
                    // rootNode is null and FromXmlNode does nothing.
                    XmlNode rootNode = xmlDoc.SelectSingleNode("FilterCondition");

                    FromXmlNode(rootNode);
                }
                catch (Exception ex)
                {
                    // The message box is the only report of the failure; fields applied before the
                    // exception keep their new values.
                    ApplicationSpace.EvroRixMessageBox.Show(ex.Message, "FilterConditions From String Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                finally
                {
                    // tempFilePath is still "" if the exception came before it was set, and
                    // File.Exists("") is false, so nothing is deleted then.
                    if (File.Exists(tempFilePath))
                    {
                        File.Delete(tempFilePath);
                    }
                }
            }

            /// <summary>
            /// Applies each child element of rootNode. Scalar fields are always reassigned, with a
            /// missing element reading as false or ""; the list sections are replaced only when
            /// their wrapper element is present, otherwise the current lists stay.
            /// </summary>
            public void FromXmlNode(XmlNode rootNode)
            {
                if (rootNode == null)
                {
                    return;
                }

                m_hideEmptyColumns = GlobalDefinitions.GetBooleanNodeValue(rootNode, "./HideEmptyColumns");

                XmlNode node = rootNode.SelectSingleNode("./SearchStrings");
                if (node != null)
                {
                    FillSearchStrings(node);
                }
                    
                m_propertiesFromDataGrid = GlobalDefinitions.GetBooleanNodeValue(rootNode, "./PropertiesFromDataGrid");

                m_selectedCategory = GlobalDefinitions.GetTextNodeValue(rootNode, "./SelectedCategory");
                m_categoryValues = GlobalDefinitions.GetTextNodeValue(rootNode, "./CategoryValues");

                node = rootNode.SelectSingleNode("./Conditions");
                if (node != null)
                {
                    FillConditions(node);
                }

                node = rootNode.SelectSingleNode("./Priorities");
                if (node != null)
                {
                    FillPriorities(node);
                }

                // A missing TypeGrouping element sets false, not the true the field starts with.
                m_typeGrouping = GlobalDefinitions.GetBooleanNodeValue(rootNode, "./TypeGrouping");
            }

            /// <summary>
            /// Replaces the search strings with the inner text of each SearchString child in
            /// document order; blank strings and duplicates are not filtered out as AddSearchString
            /// would filter them.
            /// </summary>
            private void FillSearchStrings(XmlNode searchStringsNode)
            {
                m_searchStringList.Clear();

                XmlNodeList nodeList = searchStringsNode.SelectNodes("./SearchString");

                if (nodeList == null)
                {
                    return;
                }

                foreach (XmlNode n in nodeList)
                {
                    m_searchStringList.Add(n.InnerText);
                }
            }

            /// <summary>
            /// Rebuilds the condition dictionary from the Condition elements. A Condition without a
            /// Parent, or with a Parent but no Child, contributes nothing.
            /// </summary>
            private void FillConditions(XmlNode conditionsNode)
            {
                m_conditions.Clear();

                XmlNodeList nodeList = conditionsNode.SelectNodes("./Condition");
                if (nodeList == null)
                {
                    return;
                }

                foreach (XmlNode conditionNode in nodeList)
                {
                    ParentItem parentItem = null;
                    ChildItem childItem = null;

                    XmlNode node = conditionNode.SelectSingleNode("./Parent");
                    if (node != null)
                    {
                        parentItem = new ParentItem();

                        parentItem.Name = GlobalDefinitions.GetTextNodeValue(node, "./Name");
                        // GetIntNodeValue gives 0 for a missing or non-integer ValueType.
                        parentItem.ValueType = GlobalDefinitions.GetIntNodeValue(node, "./ValueType");
                    }

                    if (parentItem != null)
                    {
                        node = conditionNode.SelectSingleNode("./Child");
                        if (node != null)
                        {
                            childItem = new ChildItem();
                            // Child names are read from the NameList/Name path below Child.
                            XmlNodeList childNameNodeList = node.SelectNodes("./NameList/Name");
                            if (childNameNodeList != null)
                            {
                                foreach(XmlNode childNameNode in childNameNodeList)
                                {
                                    childItem.NameList.Add(childNameNode.InnerText);
                                }
                            }

                            // An absent or unparsable Min or Max becomes null; the invariant
                            // culture matches the "R" text written elsewhere in this class.
                            childItem.Min = ConvertStringToNullableDouble(GlobalDefinitions.GetTextNodeValue(node, "./Min"), CultureInfo.InvariantCulture);
                            childItem.Max = ConvertStringToNullableDouble(GlobalDefinitions.GetTextNodeValue(node, "./Max"), CultureInfo.InvariantCulture);

                            // Date text is parsed with the invariant culture, so 03/15/2020 reads
                            // as 15 March 2020; unparsable text gives null.
                            childItem.StartDate = ConvertStringToNullableDateTime(GlobalDefinitions.GetTextNodeValue(node, "./StartDate"), CultureInfo.InvariantCulture);
                            childItem.EndDate = ConvertStringToNullableDateTime(GlobalDefinitions.GetTextNodeValue(node, "./EndDate"), CultureInfo.InvariantCulture);

                            // Dictionary.Add throws ArgumentException when two Condition elements
                            // share the same Name and ValueType.
                            m_conditions.Add(parentItem, childItem);
                        }
                    }
                }
            }

            /// <summary>
            /// Replaces the priorities with the inner text of each Priority child in document
            /// order; a Priorities element with no Priority children leaves the list empty rather
            /// than at the defaults.
            /// </summary>
            private void FillPriorities(XmlNode prioritiesNode)
            {
                m_priority.Clear();

                XmlNodeList propertyNodeList = prioritiesNode.SelectNodes("./Priority");

                foreach (XmlNode n in propertyNodeList)
                {
                    m_priority.Add(n.InnerText);
                }
            }

            /// <summary>
            /// Same as FromXMLString; the string is expected to hold filter XML.
            /// </summary>
            public void FromSearchString(string inString)
            {
                FromXMLString(inString);
            }

            /// <summary>
            /// Serializes search strings and conditions to a JSON object with a keywords array and
            /// a conditions array, every entry carrying logic AND. For a search string "steel" and
            /// a Double condition on Weight with Min 10 and Max 20, keywords holds
            /// {"keyword":"steel","logic":"AND"} and conditions holds a "&lt;=" entry with value 20
            /// followed by a "&gt;=" entry with value 10. HideEmptyColumn, categories, priorities
            /// and TypeGrouping are not part of the output.
            /// </summary>
            public string ToDatabaseString()
            {
                JArray keywordsArray = new JArray();
                foreach (string searchString in m_searchStringList)
                {
                    JProperty keywordProperty = new JProperty("keyword", searchString);
                    JProperty logicProperty = new JProperty("logic", "AND");
                    JObject keywordsObject = new JObject();
                    keywordsObject.Add(keywordProperty);
                    keywordsObject.Add(logicProperty);

                    keywordsArray.Add(keywordsObject);
                }
                JProperty keywordsProperty = new JProperty("keywords", keywordsArray);
                
                JArray conditionsArray = new JArray();

                foreach (KeyValuePair<ParentItem, ChildItem> kvp in m_conditions)
                {
                    ParentItem p = kvp.Key;
                    ChildItem c = kvp.Value;

                    // The value type must be mapped in the workspace's
                    // ValueTypeToIntrinsicTypeDict; an unknown number throws KeyNotFoundException
                    // from the indexer.
                    GlobalDefinitions.IntrinsicTypeEnum intrinsicType = ApplicationSpace.Workspace.DataTypes.ValueTypeToIntrinsicTypeDict[p.ValueType];

                    // Both the property name and, for text conditions, each selected value pass
                    // through the workspace's GetAdjustedColumnNameWithUNCInfo before being
                    // written.
                    string propertyName = ApplicationSpace.Workspace.GetAdjustedColumnNameWithUNCInfo(p.Name, false);
                    JProperty nameProperty = new JProperty("name", propertyName);
                    JProperty typeProperty = new JProperty("type", ApplicationSpace.Workspace.DataTypes.IntrinsicTypeToNameDict[intrinsicType]);

                    // A text condition produces one "=" entry per selected name, so three names
                    // give three entries and an empty NameList gives none.
                    if (intrinsicType == GlobalDefinitions.IntrinsicTypeEnum.String)
                    {
                        JProperty operatorProperty = new JProperty("operator", "=");
                        foreach (string name in c.NameList)
                        {
                            string propertyValue = ApplicationSpace.Workspace.GetAdjustedColumnNameWithUNCInfo(name, false);
                            JProperty valueProperty = new JProperty("value", propertyValue);
                            JProperty logicProperty = new JProperty("logic", "AND");
                            JObject container = new JObject();
                            // The same name, type and operator tokens are added to several
                            // objects; Json.NET clones a token that already has a parent when it
                            // is added again, so each container receives its own copy.
                            container.Add(nameProperty);
                            container.Add(typeProperty);
                            container.Add(operatorProperty);
                            container.Add(valueProperty);
                            container.Add(logicProperty);

                            conditionsArray.Add(container);
                        }
                    } // for text
                    else if (intrinsicType == GlobalDefinitions.IntrinsicTypeEnum.Double || 
                             intrinsicType == GlobalDefinitions.IntrinsicTypeEnum.Long ||
                             intrinsicType == GlobalDefinitions.IntrinsicTypeEnum.Date)
                    {
                        // Number, integer and date conditions always give two entries, "<=" Max
                        // followed by ">=" Min (EndDate and StartDate for a date). A bound that is
                        // not set is written as a JSON null.
                        JProperty lessThanOperatorProperty = new JProperty("operator", "<=");
                        JProperty maxValueProperty = new JProperty("value", intrinsicType == GlobalDefinitions.IntrinsicTypeEnum.Date ? (object)c.EndDate : c.Max);
                        JProperty lessThanLogicProperty = new JProperty("logic", "AND");
                        JObject lessThanContainer = new JObject();
                        lessThanContainer.Add(nameProperty);
                        lessThanContainer.Add(typeProperty);
                        lessThanContainer.Add(lessThanOperatorProperty);
                        lessThanContainer.Add(maxValueProperty);
                        lessThanContainer.Add(lessThanLogicProperty);

                        JProperty EqualOperatorProperty = new JProperty("operator", ">=");
                        JProperty minValueProperty = new JProperty("value", intrinsicType == GlobalDefinitions.IntrinsicTypeEnum.Date ? (object)c.StartDate : c.Min);
                        JProperty EqualLogicProperty = new JProperty("logic", "AND");
                        JObject EqualContainer = new JObject();
                        EqualContainer.Add(nameProperty);
                        EqualContainer.Add(typeProperty);
                        EqualContainer.Add(EqualOperatorProperty);
                        EqualContainer.Add(minValueProperty);
                        EqualContainer.Add(EqualLogicProperty);

                        conditionsArray.Add(lessThanContainer);
                        conditionsArray.Add(EqualContainer);
                    } // for number and date
                    else
                    {
                        // Any other intrinsic type, such as GUID, aborts the whole serialization
                        // with an exception.
                        throw new Exception(string.Format("Invalid type for filter condtions: {0}", intrinsicType));
                    }

                } // end foreach (KeyValuePair<ParentItem, ChildItem> kvp in m_conditions)

                JProperty conditionsProperty = new JProperty("conditions", conditionsArray);

                JObject jsonObj = new JObject(keywordsProperty, conditionsProperty);

                // JObject.ToString writes indented JSON.
                return jsonObj.ToString();
            }
        }

        /// <summary>
        /// Description of a fitted equation: dependent column name, independent column names, a
        /// type string, coefficients and a form template whose {coefN} placeholders GetFullForm
        /// fills. It saves to Name/Value worksheet rows and to an XML string, and loads from
        /// either.
        /// </summary>
        public class Equation
        {
            public string Dependent { get; set; }
            public List<string> IndependentList { get; set; }
            public string Type { get; set; }
            public List<double> Coefficients { get; set; }
            public string Form { get; set; }

            public Equation()
            {
                Dependent = "";
                IndependentList = new List<string>();
                Type = "";
                Coefficients = new List<double>();
                Form = "";
            }

            public void Clear()
            {
                Dependent = "";
                IndependentList.Clear();
                Type = "";
                Coefficients.Clear();
                Form = "";
            }
            public Equation Copy()
            {
                Equation copy = new Equation();

                copy.Dependent = this.Dependent;
                // ToList gives the copy its own lists, so edits to one equation's lists do not
                // show in the other.
                copy.IndependentList = this.IndependentList.ToList();
                copy.Type = this.Type;
                copy.Coefficients = this.Coefficients.ToList();
                copy.Form = this.Form;

                return copy;
            }

            /// <summary>
            /// Turns the trendline's equation text into one over column names: "y" left of "="
            /// becomes Dependent and "x" right of it becomes the independent name in square
            /// brackets. With EquationForm "y = a*x + b", Dependent "Cost" and independent "Weight"
            /// the result is "Cost = a*[Weight] + b". A null trendline, an empty Dependent or no
            /// independents give "" silently; more than one independent, or text that does not
            /// split into two parts, shows a message and gives "".
            /// </summary>
            public string GenerateEquationForm(Trendline.TrendLineClass trendline)
            {
                if (null == trendline)
                {
                    return "";
                }

                if (Dependent == "" || IndependentList.Count == 0)
                {
                    return "";
                }

                if (IndependentList.Count() != 1)
                {
                    ApplicationSpace.EvroRixMessageBox.Show("Invalid number of independent!");
                    return "";
                }
        
                
                string[] splitStrings0 = new string[] { "=" };

                string independentString = "[" + IndependentList[0] + "]";

                // RemoveEmptyEntries drops empty pieces, so text that starts or ends with "="
                // yields one part and is rejected.
                string[] splitStrings1 = trendline.EquationForm.Split(splitStrings0, StringSplitOptions.RemoveEmptyEntries);

                if (splitStrings1.Count() != 2)
                {
                    ApplicationSpace.EvroRixMessageBox.Show("Multiple \"=\" characters in equation!");
                    return "";
                }

                string leftSide = splitStrings1[0];
                string rightSide = splitStrings1[1];

                // Replace changes every y character on the left and every x character on the
                // right; the spaces around "=" stay because the parts are not trimmed.
                return leftSide.Replace("y", Dependent) + "=" + rightSide.Replace("x", independentString);
            }

            private string GetSign(double value, bool first)
            {
                if (value >= 0)
                {
                    if (first)
                    {
                        return "";
                    }
                    else
                    {
                        return " + ";
                    }
                }

                if (first)
                {
                    return "-";
                }
                else
                {
                    return " - ";
                }
            }

            /// <summary>
            /// Stores the complete Equation XML as the value of one Equation attribute; the
            /// XmlWriter escapes the markup inside the attribute value.
            /// </summary>
            public void ToXMLAttribute(XmlWriter writer)
            {
                String equationString = ToXMLString();

                writer.WriteAttributeString("Equation", equationString);
            }

            /// <summary>
            /// Writes Dependent, one Independent row per name, Type, one Coefficient row per value
            /// and Form, in that order, under the header row from CreateNameValueDataTable.
            /// </summary>
            public void ToExcelWorksheet(IRange range)
            {
                System.Data.DataTable dt = GlobalDefinitions.CreateNameValueDataTable();

                dt.Rows.Add(new object[] { "Dependent", Dependent });
                foreach (string name in IndependentList)
                {
                    dt.Rows.Add(new object[] { "Independent", name });
                }
                dt.Rows.Add(new object[] { "Type", Type });
                foreach (double d in Coefficients)
                {
                    dt.Rows.Add(new object[] { "Coefficient", d.ToString(CultureInfo.InvariantCulture) });
                }
                dt.Rows.Add(new object[] { "Form", Form });

                range.CopyFromDataTable(dt, SpreadsheetGear.Data.SetDataFlags.None);
            }

            /// <summary>
            /// Reads the rows written by ToExcelWorksheet. Clear runs only after a data set with at
            /// least one table is found, so an unreadable range keeps the current values; empty
            /// values and unknown names are skipped, and Independent and Coefficient rows append in
            /// the order they appear.
            /// </summary>
            public void FromExcelWorksheet(IRange range)
            {
                if (range == null)
                {
                    return;
                }

                DataSet dataSet = range.GetDataSet(SpreadsheetGear.Data.GetDataFlags.ColumnHeaderNamesInFirstRow);

                if (dataSet == null)
                {
                    return;
                }

                if (dataSet.Tables.Count == 0)
                {
                    return;
                }

                Clear();

                foreach (System.Data.DataRow row in dataSet.Tables[0].Rows)
                {
                    string name = row["Name"].ToString();
                    Object obj = row["Value"];

                    if (obj == null || obj.ToString().Length == 0)
                    {
                        continue;
                    }

                    if (name == "Dependent")
                    {
                        Dependent = obj.ToString();
                    }
                    else if (name == "Independent")
                    {
                        IndependentList.Add(obj.ToString());
                    }
                    else if (name == "Type")
                    {
                        Type = obj.ToString();
                    }
                    else if (name == "Coefficient")
                    {
                        // Parsed with the invariant culture, matching how ToExcelWorksheet wrote
                        // it.
                        Double d = Convert.ToDouble(obj, CultureInfo.InvariantCulture);
                        Coefficients.Add(d);
                    }
                    else if (name == "Form")
                    {
                        Form = obj.ToString();
                    }
                }
            }

            /// <summary>
            /// Serializes the equation to an indented XML fragment without an XML declaration.
            /// </summary>
            private string ToXMLString()
            {
                XmlWriterSettings settings = new XmlWriterSettings();
                settings.Indent = true;
                settings.OmitXmlDeclaration = true;

                using (var stringWriter = new StringWriter())
                {
                    // The inner using must end before the StringWriter is read, because disposing
                    // the XmlWriter flushes its buffered output and closes any open element.
                    using (var xmlWriter = XmlWriter.Create(stringWriter, settings))
                    {
                        WriteXMLContent(xmlWriter);
                    }

                    return stringWriter.ToString();
                }
            }

            /// <summary>
            /// Element order is Dependent, IndependentList, Type, Coefficients, Form; FromXmlNode
            /// looks each element up by name, so reading does not depend on the order.
            /// </summary>
            private void WriteXMLContent(XmlWriter writer)
            {
                writer.WriteStartElement("Equation");

                writer.WriteElementString("Dependent", Dependent);
                // The IndependentList and Coefficients wrappers are left out when empty;
                // FromXmlNode then leaves those lists as they were.
                if (IndependentList.Count > 0)
                {
                    writer.WriteStartElement("IndependentList");

                    foreach (string name in IndependentList)
                    {
                        writer.WriteElementString("Independent", name);
                    }

                    writer.WriteEndElement();
                }
                writer.WriteElementString("Type", Type);
                if (Coefficients.Count > 0)
                {
                    writer.WriteStartElement("Coefficients");

                    foreach (var c in Coefficients)
                    {
                        writer.WriteElementString("Coefficient", c.ToString(CultureInfo.InvariantCulture));
                    }

                    writer.WriteEndElement();
                }
                writer.WriteElementString("Form", Form);
                
                writer.WriteEndElement();
            }

            /// <summary>
            /// Parses Equation XML from a string in the same way as FilterConditions.FromXMLString:
            /// entities are unescaped, the document passes through a temporary file, errors are
            /// shown in a message box, and the file is deleted at the end.
            /// </summary>
            public void FromXMLString(string xmlString)
            {
                if (string.IsNullOrEmpty(xmlString))
                {
                    return;
                }

                string tempFilePath = "";

                try
                {
                    xmlString = xmlString.Replace("&lt;", "<").Replace("&gt;", ">");

                    tempFilePath = GetTempPath() + "tempEquation.xml";


                    XmlDocument xmlDoc = new XmlDocument();

                    xmlDoc.LoadXml(xmlString);
                    xmlDoc.Save(tempFilePath);
                    xmlDoc.Load(tempFilePath);

                    // The root must be named Equation, as WriteXMLContent writes it.
                    XmlNode rootNode = xmlDoc.SelectSingleNode("Equation");

                    FromXmlNode(rootNode);
                }
                catch (Exception ex)
                {
                    ApplicationSpace.EvroRixMessageBox.Show(ex.Message, "Equation From String Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                finally
                {
                    if (File.Exists(tempFilePath))
                    {
                        File.Delete(tempFilePath);
                    }
                }
            }

            /// <summary>
            /// Applies the elements under an Equation node. Dependent, Type and Form are always
            /// reassigned, "" when missing; IndependentList and Coefficients are replaced only when
            /// their wrappers exist, so a node without them keeps the previous lists.
            /// </summary>
            public void FromXmlNode(XmlNode rootNode)
            {
                if (rootNode == null)
                {
                    return;
                }

                Dependent = GlobalDefinitions.GetTextNodeValue(rootNode, "./Dependent");

                XmlNode node = rootNode.SelectSingleNode("./IndependentList");
                if (node != null)
                {
                    FillIndependentList(node);
                }

                Type = GlobalDefinitions.GetTextNodeValue(rootNode, "./Type");

                node = rootNode.SelectSingleNode("./Coefficients");
                if (node != null)
                {
                    FillCoefficients(node);
                }

                Form = GlobalDefinitions.GetTextNodeValue(rootNode, "./Form");
            }

            private void FillIndependentList(XmlNode independentListNode)
            {
                IndependentList.Clear();
                XmlNodeList independentNodeList = independentListNode.SelectNodes("./Independent");
                foreach (XmlNode node in independentNodeList)
                {
                    IndependentList.Add(node.InnerText);
                }
            }

            private void FillCoefficients(XmlNode coefficientsNode)
            {
                Coefficients.Clear();
                XmlNodeList coefficientNodeList = coefficientsNode.SelectNodes("./Coefficient");
                foreach (XmlNode node in coefficientNodeList)
                {
                    Coefficients.Add(Convert.ToDouble(node.InnerText, CultureInfo.InvariantCulture));
                }
            }

            /// <summary>
            /// Fills the placeholders {coef0}, {coef1} and so on in form with the coefficients at
            /// the same positions. Only the magnitude is inserted, so the sign must already be in
            /// the form text, and a coefficient of exactly 1 or -1 is inserted as nothing. With
            /// form "{coef0}*x + {coef1}", coefficients [2.5, -3] and 2 decimals the result is
            /// "2.50*x + 3.00"; placeholders without a coefficient stay as they are.
            /// </summary>
            public static string GetFullForm(string form, List<double> coefficients)
            {
                string fullForm = form;
                if (coefficients.Count == 0)
                {
                    return fullForm;
                }

                for (int i = 0; i < coefficients.Count; i++)
                {
                    string forString = "{coef" + i.ToString(CultureInfo.InvariantCulture) + "}";

                    string coefficientString = "";

                    double d = coefficients[i];

                    if (d == 1 || d == -1)
                    {
                        coefficientString = "";
                    }
                    else
                    {
                        double absDouble = Math.Abs(d);
                        // The format comes from FormattedStyle, so a magnitude below the smallest
                        // decimal step, such as 0.0004 with 3 decimals, is written as 4.000E-004
                        // instead of rounding to zeros.
                        coefficientString = absDouble.ToString(GlobalDefinitions.FormattedStyle(absDouble, ApplicationSpace.ApplicationOptions.Decimal));
                    }

                    fullForm = fullForm.Replace(forString, coefficientString);
                }

                return fullForm;
            }
        }

        /// <summary>
        /// Correlation selection: item names, a list of values and the two axis names. It saves as
        /// Name/Value rows and loads from those rows or from XML.
        /// </summary>
        public class Correlation
        {
            List<string> m_selectedItemNames = new List<string>();
            List<double> m_selectedItemValues = new List<double>();
            string m_xAxisName = string.Empty;
            string m_yAxisName = string.Empty;

            public List<string> SelectedItemNames
            {
                get { return m_selectedItemNames; }
                set { m_selectedItemNames = value; }
            }

            public List<double> SelectedItemValues
            {
                get { return m_selectedItemValues; }
                set { m_selectedItemValues = value; }
            }

            public string XAxisName
            {
                get { return m_xAxisName; }
                set { m_xAxisName = value; }
            }

            public string YAxisName
            {
                get { return m_yAxisName; }
                set { m_yAxisName = value; }
            }

           

            public void SetDefault()
            {
                m_xAxisName = string.Empty;
                m_yAxisName = string.Empty;
                m_selectedItemNames.Clear();
                m_selectedItemValues.Clear();
            }

            /// <summary>
            /// New lists are filled with the current items, so the copy does not share them with
            /// this object.
            /// </summary>
            public Correlation Copy()
            {
                Correlation copy = new Correlation();

                copy.XAxisName = m_xAxisName;
                copy.YAxisName = m_yAxisName;

                copy.SelectedItemNames.AddRange(this.m_selectedItemNames);
                copy.SelectedItemValues.AddRange(this.m_selectedItemValues);

                return copy;
            }

            /// <summary>
            /// Writes all SelectedItemName rows before all SelectedItemValue rows, then the two
            /// axis names; names and values relate only by position within their groups, and
            /// reading keeps that order.
            /// </summary>
            public void ToExcelWorksheet(IRange range)
            {
                if (range == null)
                {
                    return;
                }

                System.Data.DataTable dt = GlobalDefinitions.CreateNameValueDataTable();

                foreach (string name in m_selectedItemNames)
                {
                    dt.Rows.Add(new object[] { "SelectedItemName", name });
                }

                foreach (double d in m_selectedItemValues)
                {
                    dt.Rows.Add(new object[] { "SelectedItemValue", d.ToString(CultureInfo.InvariantCulture) });
                }

                dt.Rows.Add(new object[] { "XAxisName", m_xAxisName});
                dt.Rows.Add(new object[] { "YAxisName", m_yAxisName});

                range.CopyFromDataTable(dt, SpreadsheetGear.Data.SetDataFlags.None);
            }

            /// <summary>
            /// Resets and reads the rows written by ToExcelWorksheet once a table is found; an
            /// unreadable range leaves the current state, and rows with empty values or unknown
            /// names are skipped.
            /// </summary>
            public void FromExcelWorksheet(IRange range)
            {
                if (range == null)
                {
                    return;
                }

                DataSet dataSet = range.GetDataSet(SpreadsheetGear.Data.GetDataFlags.ColumnHeaderNamesInFirstRow);

                if (dataSet == null)
                {
                    return;
                }

                if (dataSet.Tables.Count == 0)
                {
                    return;
                }

                SetDefault();

                foreach (System.Data.DataRow row in dataSet.Tables[0].Rows)
                {
                    string name = row["Name"].ToString();
                    Object obj = row["Value"];

                    if (obj == null || obj.ToString().Length == 0)
                    {
                        continue;
                    }

                    if (name == "SelectedItemName")
                    {
                        SelectedItemNames.Add(obj.ToString());
                    }
                    else if (name == "SelectedItemValue")
                    {
                        Double d = Convert.ToDouble(obj);
                        SelectedItemValues.Add(d);
                    }

                    else if (name == "XAxisName")
                    {
                        XAxisName = obj.ToString();
                    }
                    else if (name == "YAxisName")
                    {
                        YAxisName = obj.ToString();
                    }
                }
            }

            /// <summary>
            /// Loads from an XML file with a /Correlation root. Here the existence check comes
            /// before the reset, so a missing file leaves the current values unchanged.
            /// </summary>
            public void FromXMLFile(string xmlFilePath)
            {
                if (string.IsNullOrEmpty(xmlFilePath))
                {
                    return;
                }

                if (!File.Exists(xmlFilePath))
                {
                    return;
                }

                SetDefault();

                XmlDocument doc = new XmlDocument();
                doc.Load(xmlFilePath);

                XmlNode rootNode = doc.SelectSingleNode("/Correlation");

                FromXmlNode(rootNode);
            }

                
            /// <summary>
            /// Names and values are replaced only when their wrapper elements exist; the axis names
            /// are always set, "" when missing.
            /// </summary>
            public void FromXmlNode(XmlNode rootNode)
            {
                if (rootNode == null)
                {
                    return;
                }

                XmlNode node = rootNode.SelectSingleNode("./SelectedItemNames");
                if (node != null)
                {
                    FillSelectedItemNames(node);
                }

                node = rootNode.SelectSingleNode("./SelectedItemValues");
                if (node != null)
                {
                    FillSelectedItemValues(node);
                }

                m_xAxisName = GlobalDefinitions.GetTextNodeValue(rootNode, "./XAxisName");
                m_yAxisName = GlobalDefinitions.GetTextNodeValue(rootNode, "./YAxisName");
            }

            private void FillSelectedItemNames(XmlNode selectedItemNamesNode)
            {
                m_selectedItemNames.Clear();

                XmlNodeList itemNameNodeList = selectedItemNamesNode.SelectNodes("./SelectedItemName");
                foreach (XmlNode node in itemNameNodeList)
                {
                    m_selectedItemNames.Add(node.InnerText);
                }
            }

            private void FillSelectedItemValues(XmlNode selectedItemValuesNode)
            {
                m_selectedItemValues.Clear();

                XmlNodeList itemValueNodeList = selectedItemValuesNode.SelectNodes("./SelectedItemValue");
                foreach (XmlNode node in itemValueNodeList)
                {
                    // Invariant-culture parsing; text that is not a number throws FormatException.
                    m_selectedItemValues.Add(Convert.ToDouble(node.InnerText, CultureInfo.InvariantCulture));
                } 
            }

        }

        /// <summary>
        /// Plain holder for two item names and a value; it has no behaviour of its own.
        /// </summary>
        public class CorrelationXY
        {
            private string m_x;
            private string m_y;
            private double m_value;
            public string X
            {
                get { return m_x; }
                set { m_x = value; }
            }
            public string Y
            {
                get { return m_y; }
                set { m_y = value; }
            }
            public double Value
            {
                get { return m_value; }
                set { m_value = value; }
            }
        }

        /// <summary>
        /// Regression selection: item names and an optional DefineX value, null when unset. It
        /// saves as Name/Value rows and loads from rows or XML.
        /// </summary>
        public class RegressionEquation
        {
            List<string> m_selectedItemNames = new List<string>();
            double? m_defineX;
            public List<string> SelectedItemNames
            {
                get { return m_selectedItemNames; }
                set { m_selectedItemNames = value; }
            }

            public double? DefineX
            {
                get { return m_defineX; }
                set { m_defineX = value; }
            }
            public void SetDefault()
            {
                m_selectedItemNames.Clear();
                m_defineX = null;
            }

            public RegressionEquation Copy()
            {
                RegressionEquation copy = new RegressionEquation();

                copy.DefineX = m_defineX;

                copy.SelectedItemNames.AddRange(this.m_selectedItemNames);

                return copy;
            }

            /// <summary>
            /// Writes nothing at all when range is null or no names are selected, so a DefineX
            /// without names is never saved.
            /// </summary>
            public void ToExcelWorksheet(IRange range)
            {
                if (range == null || this.m_selectedItemNames.Count == 0)
                {
                    return;
                }

                System.Data.DataTable dt = GlobalDefinitions.CreateNameValueDataTable();

                foreach (string name in m_selectedItemNames)
                {
                    dt.Rows.Add(new object[] { "SelectedItemName", name });
                }

                if (m_defineX.HasValue)
                {
                    double d = m_defineX.Value;
                    dt.Rows.Add(new object[] { "DefineX", d.ToString(CultureInfo.InvariantCulture) });
                }
                else
                {
                    // An unset DefineX is written as an empty value; the reader skips empty
                    // values, so it loads back as null.
                    dt.Rows.Add(new object[] { "DefineX", "" });
                }


                range.CopyFromDataTable(dt, SpreadsheetGear.Data.SetDataFlags.None);
            }

            /// <summary>
            /// Resets once a table is found, then adds each SelectedItemName row and keeps the last
            /// DefineX row that has a value.
            /// </summary>
            public void FromExcelWorksheet(IRange range)
            {
                if (range == null)
                {
                    return;
                }

                DataSet dataSet = range.GetDataSet(SpreadsheetGear.Data.GetDataFlags.ColumnHeaderNamesInFirstRow);

                if (dataSet == null)
                {
                    return;
                }

                if (dataSet.Tables.Count == 0)
                {
                    return;
                }

                SetDefault();

                foreach (System.Data.DataRow row in dataSet.Tables[0].Rows)
                {
                    string name = row["Name"].ToString();
                    Object obj = row["Value"];

                    if (obj == null || obj.ToString().Length == 0)
                    {
                        continue;
                    }

                    if (name == "SelectedItemName")
                    {
                        m_selectedItemNames.Add(obj.ToString());
                    }
                    else if (name == "DefineX")
                    {
                        this.DefineX = Convert.ToDouble(obj);
                    }
                }
            }

            /// <summary>
            /// Like Correlation.FromXMLFile: a missing file leaves the state unchanged, an existing
            /// one is loaded after a reset from its /RegressionEquation root.
            /// </summary>
            public void FromXMLFile(string xmlFilePath)
            {
                if (string.IsNullOrEmpty(xmlFilePath))
                {
                    return;
                }

                if (!File.Exists(xmlFilePath))
                {
                    return;
                }

                SetDefault();

                XmlDocument doc = new XmlDocument();
                doc.Load(xmlFilePath);

                XmlNode rootNode = doc.SelectSingleNode("/RegressionEquation");

                FromXmlNode(rootNode);
            }


            /// <summary>
            /// Names are replaced only when their wrapper exists. DefineX is assigned only when its
            /// element has text, parsed with the invariant culture so "2.5" reads as 2.5 whatever
            /// the UI culture; otherwise the current value stays, which is null after FromXMLFile's
            /// reset.
            /// </summary>
            public void FromXmlNode(XmlNode rootNode)
            {
                if (rootNode == null)
                {
                    return;
                }

                XmlNode node = rootNode.SelectSingleNode("./SelectedItemNames");
                if (node != null)
                {
                    FillSelectedItemNames(node);
                }

                string doubleString = GlobalDefinitions.GetTextNodeValue(rootNode, "./DefineX");
                if (doubleString != "")
                {
                    this.m_defineX = Convert.ToDouble(doubleString, CultureInfo.InvariantCulture);
                }
            }

            private void FillSelectedItemNames(XmlNode selectedItemNamesNode)
            {
                m_selectedItemNames.Clear();

                XmlNodeList itemNameNodeList = selectedItemNamesNode.SelectNodes("./SelectedItemName");
                foreach (XmlNode node in itemNameNodeList)
                {
                    m_selectedItemNames.Add(node.InnerText);
                }
            }
        }

        /// <summary>
        /// Holds the name of one ribbon page and a checked flag; both are read-only and change only
        /// through UpdateVisibility or SetDefault.
        /// </summary>
        public class RibbonBarViewTabOptions
        {
            private string m_pageName = "";
            private bool m_isChecked = false;
            public string PageName
            {
                get
                {
                    return m_pageName;
                }
            }

            public bool IsChecked
            {
                get
                {
                    return m_isChecked;
                }
            }

            public void SetDefault()
            {
                m_pageName = "";
                m_isChecked = false;
            }

            public void UpdateVisibility(string pageName, bool isChecked)
            {
                m_pageName = pageName;
                m_isChecked = isChecked;
            }
        }

        /// <summary>
        /// Home-tab state for the main grid: which column types are shown, the selected column and
        /// row, the column whose visibility is about to change, and the hidden columns. Setting the
        /// selected column can rebuild the workspace's independent-variable list.
        /// </summary>
        public class RibbonBarHomeTabOptions
        {
            /// <summary>
            /// Field initializers run before this constructor body, and SetDefault then reassigns
            /// the same starting values.
            /// </summary>
            public RibbonBarHomeTabOptions()
            {
                SetDefault();
            }

            private DataGridViewOption m_dataGridViewOption;
            private string m_selectedColumnName = "";
            /// <summary>
            /// Last remembered selected column name; new selections are compared against it to
            /// decide whether the independent-variable list must be rebuilt.
            /// </summary>
            private string m_previousSelectedColumnName = "";
            private Guid m_selectedRowId = Guid.Empty;
            /// <summary>
            /// One-shot input for ChangeColumnVisibility, which reads it and then clears it.
            /// </summary>
            private string m_columnToChangeVisibility = "";
            private List<string> m_hiddenColumnList = new List<string>();

            public void SetDefault()
            {
                m_dataGridViewOption = DataGridViewOption.All;
                m_selectedColumnName = "";
                m_previousSelectedColumnName = "";
                m_selectedRowId = Guid.Empty;
                m_columnToChangeVisibility = "";
                m_hiddenColumnList.Clear();
            }

            /// <summary>
            /// Clears the current column and row without going through the SelectedColumnName
            /// setter, so no rebuild runs and the remembered previous name is kept.
            /// </summary>
            public void ClearColumnRowSelection()
            {
                m_selectedColumnName = "";
                m_selectedRowId = Guid.Empty;
            }


            public DataGridViewOption DataGridViewOption
            {
                get { return m_dataGridViewOption; }
                set { m_dataGridViewOption = value; }
            }

            public string SelectedColumnName
            {
                get 
                {
                    return m_selectedColumnName; 
                }
                // The field is assigned before RebuildIndependentVariableList runs, because that
                // method reads the selected column name through the workspace's home-tab options.
                set 
                {
                    m_selectedColumnName = value;

                    // Rebuilds only when the new name differs from the remembered one, so
                    // selecting the same column again does no work.
                    if (m_previousSelectedColumnName != m_selectedColumnName)
                    {
                        RebuildIndependentVariableList();
                    }

                    // A non-empty name becomes the remembered one. Clearing the selection normally
                    // keeps the old name: after "Cost", setting "" rebuilds the list but the
                    // previous name stays "Cost".
                    if (m_selectedColumnName.Length > 0)
                    {
                        m_previousSelectedColumnName = m_selectedColumnName;
                    }
                    else
                    {
                        // While a project is being opened, an empty selection is remembered too
                        // and the dependent-variable combo box is flagged for a rebuild.
                        if (ApplicationSpace.Workspace.Project.ProjectActionEnum == ProjectActionEnum.Open)
                        {
                            m_previousSelectedColumnName = m_selectedColumnName;
                            ApplicationSpace.RebuildDVComboBox = true;
                        }
                    }
                }
            }

            public string PreviousSelectedColumnName
            {
                get
                {
                    return m_previousSelectedColumnName;
                }
                set
                {
                    m_previousSelectedColumnName = value;
                }
            }

            public Guid SelectedRowId
            {
                get { return m_selectedRowId; }
                set { m_selectedRowId = value; }
            }

            public string ColumnToChangeVisibility
            {
                get { return m_columnToChangeVisibility; }
                set { m_columnToChangeVisibility = value; }
            }

            public List<string> HiddenColumnList
            {
                get
                {
                    return m_hiddenColumnList;
                }
                set
                {
                    m_hiddenColumnList = value;
                }
            }

            /// <summary>
            /// Applies the change to the column named by ColumnToChangeVisibility: showing removes
            /// it from the hidden list, hiding adds it and, when that column is the workspace's
            /// selected column, clears the selection through the SelectedColumnName setter. The
            /// pending name is cleared afterwards, so ColumnToChangeVisibility must be set before
            /// every call.
            /// </summary>
            public void ChangeColumnVisibility(bool isShown)
            {
                if (isShown)
                {
                    // List.Remove takes out only the first occurrence and does nothing when the
                    // name is absent; Add below does not check for an existing entry.
                    this.m_hiddenColumnList.Remove(m_columnToChangeVisibility);

                }
                else
                {
                    this.m_hiddenColumnList.Add(m_columnToChangeVisibility);

                    if (ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName == m_columnToChangeVisibility)
                    {
                        ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName = "";
                    }

                }

                m_columnToChangeVisibility = "";
            }
        }

        /// <summary>
        /// Ribbon state for creating a finding: enabled and clicked flags of the button, the
        /// finding id, a group name and group-finding options.
        /// </summary>
        public class RibbonBarHomeTabFindingGroupOptions
        {
            public RibbonBarHomeTabFindingGroupOptions()
            {
                SetDefault();
            }

            public void SetDefault()
            {
                CreateFindingButtonEnabled = false;
                CreateFindingButtonClicked = false;
                FindingId = Guid.Empty;
                GroupName = "";
                // A fresh options object is created on every reset, so references held elsewhere
                // to the old one no longer follow this object.
                DistributionFinderGroupFindingsOptions = new DistributionFinderGroupFindingsOptions();
            }

            public bool CreateFindingButtonEnabled { get; set; }

            public bool CreateFindingButtonClicked { get; set; }

            public string GroupName { get; set; }

            public Guid FindingId { get; set; }

            public DistributionFinderGroupFindingsOptions DistributionFinderGroupFindingsOptions { get; set; }
        }

        /// <summary>
        /// Enabled and clicked flags of the calibrate-findings button; both start false and
        /// SetDefault sets them false again.
        /// </summary>
        public class RibbonBarHomeTabCalibrationGroupOptions
        {
            public RibbonBarHomeTabCalibrationGroupOptions()
            {
                SetDefault();
            }

            public void SetDefault()
            {
                CalibrateFindingsButtonEnabled = false;
                CalibrateFindingsButtonClicked = false;
            }

            public bool CalibrateFindingsButtonEnabled { get; set; }

            public bool CalibrateFindingsButtonClicked { get; set; }
        }

        /// <summary>
        /// Selected column with a minimum and maximum; SetDefault puts them back to "" and 0.
        /// </summary>
        public class DistributionFinderOptions
        {
            private string m_selectedColumnName = "";
            private double m_minimum = 0;
            private double m_maximum = 0;

            public string SelectedColumnName
            {
                get { return m_selectedColumnName; }
                set { m_selectedColumnName = value; }
            }
            public double Minimum
            {
                get { return m_minimum; }
                set { m_minimum = value; }
            }
            public double Maximum
            {
                get { return m_maximum; }
                set { m_maximum = value; }
            }

            public void SetDefault()
            {
                m_selectedColumnName = "";
                m_minimum = 0;
                m_maximum = 0;
            }
        }

        public class DistributionFinderGroupFindingsOptions
        {
            public string StatisticsName { get; set; }

            /// <summary>
            /// Always returns "Data", whatever StatisticsName holds.
            /// </summary>
            public string ColumnName
            {
                get
                {
                    return "Data";
                }
            }
        }

        /// <summary>
        /// Dependency finder choice: one dependent variable, and either a single independent
        /// variable or a list of them; setting one form of independent choice clears the other.
        /// </summary>
        public class DependencyFinderOptions
        {
            private string m_dependentVariable = "";
            private string m_independentVariable = "";
            private List<string> m_independentVariableList = new List<string>();

            public string DependentVariable {
                get
                {
                    return m_dependentVariable;
                }
                set
                {
                    // Assigning the current value returns early; the dependent variable affects no
                    // other field.
                    if (m_dependentVariable == value)
                    {
                        return;
                    }

                    m_dependentVariable = value;   
                }
            }

            public string IndependentVariable
            {
                get
                {
                    return m_independentVariable;
                }
                set
                {
                    // Assigning the same value again returns early, so the list is not cleared by
                    // a repeated assignment.
                    if (m_independentVariable == value)
                    {
                        return;
                    }

                    m_independentVariable = value;
                    // Clears the existing list object in place, so a caller holding that list from
                    // IndependentVariableList sees it emptied too.
                    m_independentVariableList.Clear();
                }

            }

            public List<string> IndependentVariableList
            {
                get
                {
                    return m_independentVariableList;
                }
                set
                {
                    // The comparison is by reference; a different list with the same names still
                    // counts as a change and clears IndependentVariable.
                    if (m_independentVariableList == value)
                    {
                        return;
                    }

                    m_independentVariableList = value;
                    m_independentVariable = "";
                }
            }

            public void SetDefault()
            {
                m_dependentVariable = "";
                m_independentVariable = "";
                m_independentVariableList.Clear();
            }
        }

        /// <summary>
        /// Which findings to export; Undefined until chosen, and again after SetDefault.
        /// </summary>
        public class ExportOptions
        {
            private ExportFindingsEnum m_exportEnum = ExportFindingsEnum.Undefined;
            public ExportFindingsEnum ExportEnum
            {
                get
                {
                    return m_exportEnum;
                }
                set
                {
                    m_exportEnum = value;
                }
            }

            public void SetDefault()
            {
                m_exportEnum = ExportFindingsEnum.Undefined;
            }
        }

        /// <summary>
        /// Import source and validation state. The source is either an Excel file name or a
        /// DataTable, and setting one clears the other.
        /// </summary>
        public class ImportOptions
        {
            private string m_excelFileName = "";
            private Guid m_projectId = Guid.Empty;
            private System.Data.DataTable m_dataTable = null;
            private bool m_validationSucceed = false;

            public string ExcelFileName
            {
                get { return m_excelFileName; }
                set 
                { 
                    m_excelFileName = value;
                    m_dataTable = null;
                }
            }

            public DataTable DataTable
            {
                get { return m_dataTable; }
                set 
                { 
                    m_dataTable = value;
                    m_excelFileName = "";
                }
            }

            /// <summary>
            /// Every assignment raises the changed event, even when the value does not change.
            /// </summary>
            public bool ValidationSucceed
            {
                get
                {
                    return m_validationSucceed;
                }
                set
                {
                    m_validationSucceed = value;

                    // The null test skips the call when no handler is attached.
                    if (OnImportOptionValidationSucceedChanged != null)
                    {
                        OnImportOptionValidationSucceedChanged(this, EventArgs.Empty);
                    }
                }
            }

            public Guid ProjectId
            {
                get
                {
                    return m_projectId;
                }
                set
                {
                    m_projectId = value;
                }
            }

            public delegate void ImportOptionValidationSucceedChangedEventHandler(object sender, EventArgs e);
            public event ImportOptionValidationSucceedChangedEventHandler OnImportOptionValidationSucceedChanged;

            /// <summary>
            /// Fields are reset directly, so no event is raised and attached handlers remain
            /// subscribed.
            /// </summary>
            public void SetDefault()
            {
                m_excelFileName = "";
                m_dataTable = null;
                m_validationSucceed = false;
                m_projectId = Guid.Empty;
            }
        }

        /// <summary>
        /// A property item name together with a dictionary from independent variable names to
        /// values of any type; the setter replaces the dictionary object itself.
        /// </summary>
        public class MultiCurveIndependentVariableData
        {
            private string m_propertyItemName = "";

            private Dictionary<string, object> m_independentVariableDict = new Dictionary<string, object>();

            public string PropertyItemName
            {
                get
                {
                    return m_propertyItemName;
                }
                set
                {
                    m_propertyItemName = value;
                }
            }

            public Dictionary<string, object> IndependentVariableDict
            {
                get
                {
                    return m_independentVariableDict;
                }
                set
                {
                    m_independentVariableDict = value;
                }
            }
        }

        /// <summary>
        /// Validation details for one imported cell: property name, unit conversion data, error
        /// code, and the derived message and suggested fix. ErrorMessage follows ErrorCode
        /// automatically; SuggestedFix changes only when GenerateSuggestedFix is called.
        /// </summary>
        public class SpreadSheetGearCellInfo
        {
            private string m_propertyName = "";
            private UnitConversion m_unc = new UnitConversion();
            private string m_suggestedFix = "";
            private string m_errorMessage = "";
            private ValidationErrorCode m_errorCode = ValidationErrorCode.Undefined;

            public string PropertyName
            {
                get { return m_propertyName; }
                set { m_propertyName = value; }
            }

            public UnitConversion UNC
            {
                get { return m_unc; }
                set { m_unc = value; }
            }

            public string SuggestedFix
            {
                get { return m_suggestedFix; }
            }

            public string ErrorMessage
            {
                get
                {
                    return m_errorMessage;
                }
            }

            public ValidationErrorCode ErrorCode
            {
                get
                {
                    return m_errorCode;
                }
                // Setting the code regenerates ErrorMessage immediately.
                set
                {
                    m_errorCode = value;
                    GenerateErrorMessage();
                }
            }

            /// <summary>
            /// Only MissingRequiredValue has a message; any other code clears it.
            /// </summary>
            void GenerateErrorMessage()
            {
                if (m_errorCode == ValidationErrorCode.MissingRequiredValue)
                {
                    m_errorMessage = "Value can't be null or empty!";
                }
                else
                {
                    m_errorMessage = "";
                }
            }

            /// <summary>
            /// Chooses a suggested fix from the unit conversion's ErrorCode, and then a cell-level
            /// MissingRequiredValue code overrides whatever was chosen. Codes without a case,
            /// Undefined among them, leave the previous suggested fix unchanged.
            /// </summary>
            public void GenerateSuggestedFix()
            {
                // Built on every call although only the UnitNotSupport case uses it; it needs
                // SupportedUnitList to be non-null.
                string supportedUnitListString = "The supported units are: " + string.Join(",", m_unc.SupportedUnitList.ToArray());
                switch (m_unc.ErrorCode)
                {
                    case DataTypeValidationErrorCode.ObjectIsNull:
                        m_suggestedFix = "";
                        break;
                    case DataTypeValidationErrorCode.NewPropertyMissingValueType:
                        m_suggestedFix = "The correct syntax should be 'PropertyName (valueType)' or 'PropertyName (valueType;unit)'.";
                        break;
                    case DataTypeValidationErrorCode.ExistingPropertyMissingValueType:
                        // For property "Cost" with short type name "Number" and unit "USD" the fix
                        // reads "Cost (Number; USD )"; with no unit it is "Cost (Number )".
                        string valueUnitPairString = " (" + m_unc.ValueTypeShortName;
                        if (m_unc.Unit.Length > 0)
                        {
                            valueUnitPairString += "; " + m_unc.Unit + " )";
                        }
                        else
                        {
                            valueUnitPairString += " )";
                        }

                        m_suggestedFix = m_propertyName + valueUnitPairString;
                        break;
                    case DataTypeValidationErrorCode.InvalidValueType:
                        m_suggestedFix = "";
                        break;
                    case DataTypeValidationErrorCode.MissingPropertyNameOrParenthese:
                        m_suggestedFix = "Missing property name or matching parenthese.";
                        break;
                    case DataTypeValidationErrorCode.MissingRequiredEBYColumn:
                        m_suggestedFix = "Add a 'Economic Base Year (Number)' column.";
                        break;
                    case DataTypeValidationErrorCode.MissingUnit:
                        // Unlike the case above, the unit part is always written here, even when
                        // the unit is empty.
                        m_suggestedFix = m_propertyName + " (" + m_unc.ValueTypeShortName + "; " + m_unc.Unit + " )";
                        break;
                    case DataTypeValidationErrorCode.UnitNotSupport:
                        m_suggestedFix = supportedUnitListString;
                        break;
                    case DataTypeValidationErrorCode.UnitNeedConversion:
                        m_suggestedFix = "Click the 'Normalize' button to convert different units used in this column to the unit defined in this column header.";
                        break;
                    case DataTypeValidationErrorCode.InvalidKind:
                        // Lists every Kind except Undefined and CalibratedInput, so the fix reads
                        // "The supported kind are: Input,Metric,Attribute".
                        List<string> kindStringList = new List<string>();
                        foreach (Kind k in System.Enum.GetValues(typeof(Kind)))
                        {
                            if (k != Kind.Undefined && k != Kind.CalibratedInput)
                            {
                                kindStringList.Add(k.ToString());
                            }
                        }
                        string supportedKindListString = string.Join(",", kindStringList.ToArray());
                        m_suggestedFix = "The supported kind are: " + supportedKindListString;
                        break;
                    case DataTypeValidationErrorCode.InvalidCountry:
                        List<string> countryStringList = new List<string>();
                        // Joins the CountryCode of every country in the workspace's country list
                        // with commas.
                        foreach (Country c in ApplicationSpace.Workspace.Countries.GetCountries())
                        {
                            countryStringList.Add(c.CountryCode);
                        }
                        string supportedCountryListString = string.Join(",", countryStringList.ToArray());
                        m_suggestedFix = "The supported kind are: " + supportedCountryListString;
                        break;
                    case DataTypeValidationErrorCode.InvalidEBY:
                        // With ValidEBY this reads "Economic Base Year should be between 1900 and
                        // 2200".
                        m_suggestedFix = "Economic Base Year should be between " + ValidEBY.Min.ToString() + " and " + ValidEBY.Max.ToString();
                        break;
                    case DataTypeValidationErrorCode.FixColumnHeaderFirst:
                        m_suggestedFix = "";
                        break;
                    case DataTypeValidationErrorCode.ValueNotMatchTypeDefinition:
                        m_suggestedFix = "Please change the file then reimport it.";
                        break;
                }

                if (m_errorCode == ValidationErrorCode.MissingRequiredValue)
                {
                    m_suggestedFix = "Change the file to add a value in this cell then reimport it.";
                }
            }
        }

        /// <summary>
        /// Tracks which finder tabs have finished while the wait cursor is shown. Build registers
        /// four tabs and sets the wait cursor; once SetTabFinished has been called for all of them,
        /// the dictionary is emptied and the default cursor comes back.
        /// </summary>
        public class TFCursorState
        {
            private Dictionary<string, bool> m_tabFinishedDict = new Dictionary<string, bool>();

            public Dictionary<string, bool> TabFinishedDict
            {
                get
                {
                    return m_tabFinishedDict;
                }
            }

            /// <summary>
            /// Marks a registered tab finished and resets the state when it was the last one. A
            /// name not registered since the last Build throws, and that includes any call after
            /// the reset, because the dictionary is then empty.
            /// </summary>
            public void SetTabFinished(string tabName)
            {
                if (m_tabFinishedDict.ContainsKey(tabName))
                {
                    m_tabFinishedDict[tabName] = true;

                    if (IsAllTabsFinished())
                    {
                        SetDefaultValues();
                    }
                }
                else
                {
                    throw new Exception("Tab not found!");
                }
            }

            /// <summary>
            /// True when no tab is still false; an empty dictionary, as after a reset, also gives
            /// true.
            /// </summary>
            public bool IsAllTabsFinished()
            {
                foreach (KeyValuePair<string, bool> kvp in m_tabFinishedDict)
                {
                    if (!kvp.Value)
                    {
                        return false;
                    }
                }

                return true;
            }

            public void SetDefaultValues()
            {
                m_tabFinishedDict.Clear();
                System.Windows.Forms.Cursor.Current = Cursors.Default;
            }

            /// <summary>
            /// The tab names must match the strings passed to SetTabFinished exactly, including
            /// case and spaces.
            /// </summary>
            public void Build()
            {
                m_tabFinishedDict.Clear();
                m_tabFinishedDict.Add("Distribution Finder", false);
                m_tabFinishedDict.Add("Dependency Finder", false);
                m_tabFinishedDict.Add("Curve Finder", false);
                m_tabFinishedDict.Add("MultiCurve Finder", false);

                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor;
            }

        }

        /// <summary>
        /// Per-column flags telling whether the column is checked in the curve, multi-curve and
        /// dependency finders; GetIndependentVariableToCheckList reads the flag that matches the
        /// finder name.
        /// </summary>
        public class ColumnCheckedStateInFinders
        {
            private bool m_checkedInCurveFinder = false;
            private bool m_checkedInMultiCurveFinder = false;
            private bool m_checkedInDependencyFinder = false;

            public bool CheckedInCurveFinder
            {
                get
                {
                    return m_checkedInCurveFinder;
                }
                set
                {
                    m_checkedInCurveFinder = value;
                }
            }

            public bool CheckedInMultiCurveFinder
            {
                get
                {
                    return m_checkedInMultiCurveFinder;
                }
                set
                {
                    m_checkedInMultiCurveFinder = value;
                }
            }

            public bool CheckedInDependencyFinder
            {
                get
                {
                    return m_checkedInDependencyFinder;
                }
                set
                {
                    m_checkedInDependencyFinder = value;
                }
            }
        }

        /// <summary>
        /// Dictionary key pairing a column name with its Kind; two keys are equal when both parts
        /// match.
        /// </summary>
        public class ColumnAndKindKey
        {
            private string m_name;
            private Kind m_kind;

            public string Name
            {
                get
                {
                    return m_name;
                }
                set
                {
                    m_name = value;
                }
            }
            public Kind Kind
            {
                get
                {
                    return m_kind;
                }
                set
                {
                    m_kind = value;
                }
            }

            public ColumnAndKindKey Copy()
            {
                ColumnAndKindKey copy = new ColumnAndKindKey();
                copy.Name = m_name;
                copy.Kind = m_kind;
                return copy;
            }

            public override bool Equals(object obj)
            {
                ColumnAndKindKey p = obj as ColumnAndKindKey;
                if ((object)p == null)
                {
                    return false;
                }

                if (this.Name == p.Name && this.Kind == p.Kind)
                {
                    return true;
                }

                return false;
            }

            /// <summary>
            /// Consistent with Equals; changing Name or Kind after insertion into a dictionary
            /// leaves the key under its old hash, and a null Name makes this call throw.
            /// </summary>
            public override int GetHashCode()
            {
                return Name.GetHashCode() ^ Kind.GetHashCode();
            }
        }

        /// <summary>
        /// Plain holder linking a worksheet column index and name to its unit conversion data.
        /// </summary>
        public class ExcelColumnAndUNC
        {
            int m_columnIndex;

            string m_columnName;
            UnitConversion m_unc;

            public int ColumnIndex
            {
                get
                {
                    return m_columnIndex;
                }
                set
                {
                    m_columnIndex = value;
                }
            }
            public string ColumnName
            {
                get
                {
                    return m_columnName;
                }
                set
                {
                    m_columnName = value;

                }
            }
            public UnitConversion UNC
            {
                get
                {
                    return m_unc;
                }
                set
                {
                    m_unc = value;
                }
            }
        }

        /// <summary>
        /// Result of ParseColumnName: the parsed property name and the unit conversion data of the
        /// header; all three start non-null.
        /// </summary>
        public class ColumnHeaderParse
        {
            public ColumnHeaderParse()
            {
                _propertyName = "";
                _nonMangledName = "";
                _unc = new UnitConversion();
            }

            string _propertyName;
            string _nonMangledName;
            UnitConversion _unc;

            public string NonMangledName
            {
                get { return _nonMangledName; }
                set { _nonMangledName = value; }
            }

            public string PropertyName
            {
                get { return _propertyName; }
                set { _propertyName = value; }
            }

            public UnitConversion UNC
            {
                get { return _unc; }
                set { _unc = value; }
            }
        }

        /// <summary>
        /// Returns a .NET numeric format string for showing value with decimalPlace decimals. A
        /// non-zero magnitude below 10 to the power of minus decimalPlace gets exponent format "E"
        /// plus the count, anything else gets "0." followed by that many zeros. With 2 decimals,
        /// 0.004 gives "E2" while 3.14159 and 0 give "0.00".
        /// </summary>
        public static string FormattedStyle(double value, uint decimalPlace)
        {
            string result = "";

            double d = Math.Abs(value);

            double digitDouble = 1.0;

            // Divides 1.0 by ten decimalPlace times to get the smallest step shown, 0.01 for 2
            // decimals.
            for (uint i = 0; i < decimalPlace; i++)
            {
                digitDouble = digitDouble / 10;
            }

            // Zero is excluded so it uses the fixed format rather than the exponent one; only the
            // magnitude is tested, so negative values behave like positive ones.
            if (d > 0 && d < digitDouble)
            {
                result = "E" + decimalPlace.ToString();
                return result;
            }


            string subString = "";

            for (uint i = 0; i < decimalPlace; i++)
            {
                subString += "0";
            }

            result = "0." + subString;

            return result;
        }

        #region Application constants

        /// <summary>
        /// Default control background colour, converted once from an HTML hex string when the class
        /// is first used.
        /// </summary>
        public static System.Drawing.Color ControlDefaultBackColor = ColorTranslator.FromHtml("#BBCEE6");

        public static string ArgsSeparator = "~~@~~";

        public static bool ALLCOSTOBJECTFINDING = false;
        public static bool NEWFEATURE = false;

        #endregion

        #region Enumerations

        public enum ValidationAction
        {
            None,
            FixHeaders,
            FixData,
            Normalize,
            Save,
            OK
        }

        /// <summary>
        /// Text for each ValidationAction; None maps to "".
        /// </summary>
        public static Dictionary<ValidationAction, string> ValidationActionString = new Dictionary<ValidationAction, string>()
        {
            {ValidationAction.None, "" },
            {ValidationAction.FixHeaders, "Fix Headers" },
            {ValidationAction.FixData, "Fix Data" },
            {ValidationAction.Normalize, "Normalize All" },
            {ValidationAction.Save, "Save" },
            {ValidationAction.OK, "OK" }
        };

        /// <summary>
        /// Maps finding method keys to spaced display names, for example "CurveFit" to "Curve Fit".
        /// </summary>
        public static Dictionary<string, string> FindingMethodDict = new Dictionary<string, string>()
        {
            {"Data", "Data"},
            {"Distribution", "Distribution" },
            {"CurveFit", "Curve Fit" },
            {"MultiCurveFit", "MultiCurve Fit" },
            {"RegressionEquation", "Regression Equation" }
        };


        public enum CorrelationDataPrepocessType 
        {
            Pair,
            None,
            Matrix,
            Undefined
        }

        /// <summary>
        /// The numbers are set explicitly and SupportedDataTypeHashSet stores them as ints, so
        /// changing a number here changes what that set accepts.
        /// </summary>
        public enum IntrinsicTypeEnum
        {
            Long = 3,
            Double = 5,
            Date = 7,
            String = 8,
            GUID = 72
        }

        public enum ApplicationState
        {
            Full,
            TransactionalNew,
            TransactionalEdit,
            TransactionalFullEdit,
            Exit,
            TransactionalNewExit,
            TransactionalEditExit,
            Undefined
        }

        public enum ApplicationOwner
        {
            EvroRix,
            EvroRixFixture,
            PowerBI,
            Undefined
        }


        public enum FindingActionEnum
        {
            Create,
            Replace,
            Edit,
            Calibrate
        }

        public enum DataGridViewOption
        {
            All,
            TextOnly,
            NonText
        };

        public enum ExportFindingsEnum
        {
            Project,
            Shared,
            Both,
            Undefined
        };

        public enum MessageBoxActionEnum
        {
            None,
            SaveAndCloseProject,
            SaveCloseAndNewProject,
            SaveCloseAndOpenNewProject,
            SaveCloseAndOpenRecentProject,
            SaveCloseAndOpenFileDialogProject,
            CloseApp,
            DeleteFinding,
            CreateFinding,
            ReplaceCurveEquationFinding,
            ReplaceMainDataGridFinding,
            ReplaceMultiCurveFinding,
            ReplaceDistributionFinding,
            DeleteLogFile,
            InvalidLicense,
            CloseProject

        }

        public enum OpenFileDialogActionEnum
        {
            OpenProject,
            ImportExcel,
            ReplaceDataSource
        }

        public enum SaveFileDialogActionEnum
        {
            SaveProject,
            SaveAsProject,
            ExportAllData,
            ExportFilteredData,
            ExportFindings,
            SaveToDatabase
        }

        public enum MainDataSourceEnum
        {
            FindingData,
            MainData
        }

        public enum MessageEnum
        {
            PushFinding,
            BroadCastMessage
        }

        public enum FindingType
        {
            InputFinding,
            CostObjectFinding
        }

        /// <summary>
        /// Cell-level codes that drive SpreadSheetGearCellInfo.ErrorMessage; separate from
        /// DataTypeValidationErrorCode, which drives GenerateSuggestedFix.
        /// </summary>
        public enum ValidationErrorCode
        {
            Undefined,
            MissingRequiredValue
        }


        public enum DataTypeValidationErrorCode
        {
            Undefined,
            ObjectIsNull,
            NewPropertyMissingValueType,
            ExistingPropertyMissingValueType,
            InvalidValueType,
            MissingPropertyNameOrParenthese,
            MissingRequiredEBYColumn,
            MissingUnit,
            UnitNotSupport,
            UnitNeedConversion,
            InvalidKind,
            InvalidCountry,
            InvalidEBY,
            FixColumnHeaderFirst,

            ValueNotMatchTypeDefinition
        }

        public enum ProjectActionEnum
        {
            Search,
            Save,
            SaveAs,
            Open,
            Export
        }

        public enum ApplicationControls
        {
            MainData,
            DistributionFinder,
            DependencyFinder,
            CurveFinder,
            MultiCurveFinder,
            Findings,
            Search,
            Undefined
        }

        public enum UpdateValidationErrorEnum
        {
            None,
            InvalidDataType,
            MissingValue,
            MissingSelectedColumn,

            MissingColumnInFilterCondition,
            MissingDependentVariable,
            MissingIndependentVariables,
            NotAllFullNonSameNumericColumn,
            NoFullNonSameNumericColumns,
            NotEnoughRows,
            NotEnoughRowsForMultiCurve
        }


        public enum CopyMode
        {
            Copy = 1,
            CopyWithHeader = 2
        }

        #endregion

        #region TruePlanning Related

        public enum CalibrationStatus
        {
            NotRun,
            FoundValue,
            NotFoundValue
        }

        #endregion

        #region Data grid and tree view related

        public enum Kind
        {
            Input,
            Metric,
            Attribute,
            CalibratedInput,
            Undefined
        }

        public enum XMLInputCategory
        {
            Input,
            Output,
            Attribute
        }

        #endregion

        #region Fileds in Filter Conditions

        public static int RecentDocNum = 9;
        public static string EmptyValue = "(Empty)";

        public static HashSet<int> SupportedCountryCodeHashSet = new HashSet<int>()
        {
            1033,
            33801,
            2052
        };

        /// <summary>
        /// Default priority names copied into a FilterConditions by every SetDefault; editing this
        /// static list changes the defaults of instances reset afterwards.
        /// </summary>
        public static List<string> PriorityNameList = new List<string>
        {
            "Classification",
            "Source Reference",
            "Type"
        };

        #endregion

        #region File related

        public enum KBControlTypeEnum
        {
            DataGridView,
            CheckedListBox,
            ComboBox,
            TextBox
        }

        public enum KBFileTagEnum
        {
            MainData,
            FilterConditions,
            FilterConditionsEXCEL,
            PropertyDataCSV,
            PropertyDataEXCEL,
            DataGridDataCSV,
            DataGridDataEXCEL,
            Findings,
            Correlation,
            RegressionEquation,
            DistributionDataCSV,
            DistributionDataEXCEL,
            CostObjectData,
            Version,
            CalibrationsEXCEL
        }

        /// <summary>
        /// File name for each project file tag; read through GetKBControlFileName and
        /// HasVersionFile.
        /// </summary>
        private static Dictionary<KBFileTagEnum, string> KbFileNamesDict = new Dictionary<KBFileTagEnum, string>()
        {
            {KBFileTagEnum.MainData, "data.xlsx"},
            {KBFileTagEnum.FilterConditions, "filterConditions.xml"},
            {KBFileTagEnum.FilterConditionsEXCEL, "filterConditions.xlsx"},
            {KBFileTagEnum.PropertyDataCSV, "propertyDataTable.csv"},
            {KBFileTagEnum.PropertyDataEXCEL, "propertyDataTable.xlsx"},
            {KBFileTagEnum.DataGridDataCSV, "dataGridDataTable.csv"},
            {KBFileTagEnum.DataGridDataEXCEL, "dataGridDataTable.xlsx"},
            {KBFileTagEnum.Findings, "findings.xml"},
            {KBFileTagEnum.Correlation, "correlation.xml"},
            {KBFileTagEnum.RegressionEquation, "regressionEquation.xml"},
            {KBFileTagEnum.DistributionDataCSV, "distributionDataTable.csv"},
            {KBFileTagEnum.DistributionDataEXCEL, "distributionDataTable.xlsx"},
            {KBFileTagEnum.CostObjectData, "costObjectDataTable.xlsx"},
            {KBFileTagEnum.Version, "version.txt"},
            {KBFileTagEnum.CalibrationsEXCEL, "Calibrations.xlsx"}

        };


        public enum ChartAxisEnum
        {
            XAxis, YAxis, Both
        };


        #endregion

        #region Get Folder Path, File Name Related

        /// <summary>
        /// Path.GetTempPath returns a path ending in a directory separator, so callers append file
        /// names directly.
        /// </summary>
        public static string GetTempPath()
        {
            return Path.GetTempPath();
        }

        /// <summary>
        /// Appends fileName to folderPath and adds a trailing backslash, giving a folder path ready
        /// for more names: "base\" and "proj" give "base\proj\". folderPath must already end with a
        /// separator.
        /// </summary>
        public static string GetFullPath(string folderPath, string fileName)
        {
            return folderPath + fileName + "\\";
        }


        /// <summary>
        /// Returns "" for a tag without a file name instead of throwing.
        /// </summary>
        public static string GetKBControlFileName(KBFileTagEnum kbFileTagEnum)
        {
            string filename = "";
            if (KbFileNamesDict.ContainsKey(kbFileTagEnum))
            {
                filename = KbFileNamesDict[kbFileTagEnum];
            }

            return filename;
        }

        /// <summary>
        /// Removes every character that is invalid in a file name or a path. On Windows the
        /// file-name list includes both slash characters and the colon, so separators disappear too
        /// and "a/b:c" becomes "abc", a single name segment.
        /// </summary>
        public static string RemoveInvalidPathCharaters(string path)
        {
            string cleanString = path;
            string badPathChars = new string(Path.GetInvalidFileNameChars()) + new string(Path.GetInvalidPathChars());
            for (int i = 0; i < badPathChars.Length; i++)
            {
                char x = badPathChars[i];
                cleanString = cleanString.Replace(x.ToString(), "");
            }

            return cleanString;
        }

        /// <summary>
        /// Returns the first open form whose Name contains formName as a case-sensitive substring,
        /// or null; an empty formName matches the first open form.
        /// </summary>
        public static Form GetOpenedForm(String formName)
        {
            foreach (Form form in Application.OpenForms)
                if (form.Name.IndexOf(formName) >= 0)
                    return form;

            return null;
        }

        /// <summary>
        /// Closes every open form whose Name equals formName exactly. The forms are gathered first
        /// because closing a form removes it from Application.OpenForms, which would break the
        /// enumeration.
        /// </summary>
        public static void CloseOpenForms(string formName)
        {
            List<Form> formsToBeClosedList = new List<Form>();

            foreach (Form form in Application.OpenForms)
            {
                if (form.Name == formName)
                {
                    formsToBeClosedList.Add(form);
                }
            }

            foreach (Form form in formsToBeClosedList)
            {
                form.Close();
            }
        }

        #endregion

        #region Xml Node Related

        /// <summary>
        /// Inner text of the first node matching the XPath, or "" when nothing matches; parentNode
        /// must not be null.
        /// </summary>
        public static string GetTextNodeValue(XmlNode parentNode, string nodePath)
        {
            string value = "";
            XmlNode node = parentNode.SelectSingleNode(nodePath);
            if (node != null)
            {
                value = node.InnerText;
            }

            return value;
        }

        /// <summary>
        /// A missing node or text that does not parse gives 0; parsing uses the current culture.
        /// </summary>
        public static double GetDoubleNodeValue(XmlNode parentNode, string nodePath)
        {
            double value = 0;
            string text = "";
            XmlNode node = parentNode.SelectSingleNode(nodePath);
            if (node != null)
            {
                text = node.InnerText;
            }

            if (!Double.TryParse(text, out value))
            {
                value = 0;
            }

            return value;
        }

        /// <summary>
        /// Same pattern for Int64; a missing node or invalid text gives 0.
        /// </summary>
        public static long GetLongNodeValue(XmlNode parentNode, string nodePath)
        {
            long value = 0;
            string text = "";
            XmlNode node = parentNode.SelectSingleNode(nodePath);
            if (node != null)
            {
                text = node.InnerText;
            }

            if (!Int64.TryParse(text, out value))
            {
                value = 0;
            }

            return value;
        }

        /// <summary>
        /// Same pattern for Int32, used for condition value types.
        /// </summary>
        public static int GetIntNodeValue(XmlNode parentNode, string nodePath)
        {
            int value = 0;
            string text = "";
            XmlNode node = parentNode.SelectSingleNode(nodePath);
            if (node != null)
            {
                text = node.InnerText;
            }

            if (!Int32.TryParse(text, out value))
            {
                value = 0;
            }

            return value;
        }

        /// <summary>
        /// A missing node or text the culture-dependent TryParse rejects gives DateTime.MinValue.
        /// Text it accepts is then parsed again with the exact pattern yyyy-MM-dd, the form
        /// WriteXMLElementValue writes, so "2020-03-15" gives 15 March 2020 with no time part.
        /// </summary>
        public static DateTime GetDateNodeValue(XmlNode parentNode, string nodePath)
        {
            DateTime value = DateTime.MinValue;
            string text = "";
            XmlNode node = parentNode.SelectSingleNode(nodePath);
            if (node != null)
            {
                text = node.InnerText;
            }

            if (!DateTime.TryParse(text, out value))
            {
                value = DateTime.MinValue;
            }
            else
            {
                value = DateTime.ParseExact(text, "yyyy-MM-dd", CultureInfo.InvariantCulture);
            }

            return value;
        }

        /// <summary>
        /// Gives true only for text Boolean.TryParse reads as true, such as "True" or " true "; a
        /// missing node and any other text give false.
        /// </summary>
        public static bool GetBooleanNodeValue(XmlNode parentNode, string nodePath)
        {
            bool value = false;
            string text = "";
            XmlNode node = parentNode.SelectSingleNode(nodePath);
            if (node != null)
            {
                text = node.InnerText;
            }

            if (!Boolean.TryParse(text, out value))
            {
                value = false;
            }

            return value;
        }

        /// <summary>
        /// Returns null, not "", when the attribute is absent; node must be an element, since
        /// Attributes is null for other node kinds.
        /// </summary>
        public static string GetAttributeValue(XmlNode node, string attributeName)
        {
            string value = null;
            if (node.Attributes[attributeName] != null)
            {
                value = node.Attributes[attributeName].Value;
            }

            return value;
        }

        #endregion

        #region Data Grid Related

        /// <summary>
        /// Exact, case-sensitive column name test; DataColumnCollection.Contains compares without
        /// regard to case, so this loop tells "Cost" and "cost" apart.
        /// </summary>
        public static bool HasSameColumnNameCS(DataTable dt, string columnName)
        {
            if (dt == null || string.IsNullOrEmpty(columnName))
            {
                return false;
            }

            foreach (DataColumn dc in dt.Columns)
            {
                if (dc.ColumnName == columnName)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Sets sameRowSelected or sameColumnSelected to true when all selected cells share one row
        /// or one column. It never sets them to false, so callers initialize both; with no selected
        /// cells the distinct counts are 0 and both flags stay as passed in.
        /// </summary>
        public static void SameRowColumn(DataGridView dgv, ref bool sameRowSelected, ref bool sameColumnSelected)
        {
            List<int> rowIndexList = new List<int>();
            List<int> columnIndexList = new List<int>();

            foreach (DataGridViewCell dgvc in dgv.SelectedCells)
            {
                rowIndexList.Add(dgvc.RowIndex);
                columnIndexList.Add(dgvc.ColumnIndex);
            }

            if (rowIndexList.Distinct().ToList().Count == 1)
            {
                sameRowSelected = true;
            }

            if (columnIndexList.Distinct().ToList().Count == 1)
            {
                sameColumnSelected = true;
            }
        }

        /// <summary>
        /// Renders the chart as a bitmap into memory and puts a Bitmap built from those bytes on
        /// the clipboard.
        /// </summary>
        public static void CopyChartToClipboard(Chart chart)
        {
            using (MemoryStream ms = new MemoryStream())
            {
                chart.SaveImage(ms, ChartImageFormat.Bmp);
                Clipboard.SetImage(new Bitmap(ms));
            }
        }

        /// <summary>
        /// Copies the grid's selection to the clipboard with copyMode. The mode stays set on the
        /// grid after the call; when there is nothing to copy GetClipboardContent returns null and
        /// the clipboard is left untouched.
        /// </summary>
        public static void CopyDataGridViewToClipboard(DataGridView dgv, DataGridViewClipboardCopyMode copyMode)
        {
            if (dgv == null)
            {
                return;
            }

            dgv.ClipboardCopyMode = copyMode;
            DataObject dataObject = dgv.GetClipboardContent();
            if (dataObject != null)
            {
                Clipboard.SetDataObject(dataObject);
            }
        }

        /// <summary>
        /// Maps the option text "Copy" to copying without headers and "CopyWithHeader" to copying
        /// with headers; any other value gives Disable.
        /// </summary>
        public static DataGridViewClipboardCopyMode GetCopyModeFromOption()
        {
            DataGridViewClipboardCopyMode copyMode = DataGridViewClipboardCopyMode.Disable;

            if (ApplicationSpace.ApplicationOptions.CurrentCopyMode == "Copy")
            {
                copyMode = DataGridViewClipboardCopyMode.EnableWithoutHeaderText;
            }
            else if (ApplicationSpace.ApplicationOptions.CurrentCopyMode == "CopyWithHeader")
            {
                copyMode = DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText;
            }

            return copyMode;
        }

        /// <summary>
        /// Selects one cell after a bounds check; a null grid or out-of-range indices do nothing.
        /// The grid gets focus first, and unless holdingShift is true the existing selection is
        /// cleared so only this cell stays selected.
        /// </summary>
        public static void SelectDataGridViewCell(DataGridView dgv, int rowIndex, int columnIndex, bool holdingShift = false)
        {
            if (dgv == null || 
                rowIndex >= dgv.Rows.Count || 
                columnIndex >= dgv.Columns.Count || 
                rowIndex < 0 || 
                columnIndex < 0)
            {
                return;
            }

            dgv.Select();

            if (!holdingShift)
            {
                dgv.ClearSelection();
            }
            
            dgv.Rows[rowIndex].Cells[columnIndex].Selected = true;
        }

        /// <summary>
        /// Deselects every cell of the column in all rows of its grid; the column must belong to a
        /// grid, since its DataGridView is read.
        /// </summary>
        public static void ClearColumnHighlightCells(DataGridViewColumn col)
        {
            if (col == null)
            {
                return;
            }

            foreach (DataGridViewRow dgvr in col.DataGridView.Rows)
            {
                dgvr.Cells[col.Name].Selected = false;
            }
        }

        /// <summary>
        /// Runs DataTable.Select with a filter expression. A null table, an empty expression or an
        /// expression Select rejects give null, while a valid expression with no match gives an
        /// empty array, so callers can tell the cases apart.
        /// </summary>
        public static DataRow[] GetDataRows(DataTable dt, string expression)
        {
            DataRow[] drs = null;
            if (dt == null || string.IsNullOrEmpty(expression))
            {
                return drs;
            }

            try
            {
                drs = dt.Select(expression);
            }
            catch (Exception)
            {
                drs = null;
            }

            return drs;
        }

        /// <summary>
        /// Width in pixels of the widest item text in the combo box's font; 0 when there are no
        /// items, and no padding is added.
        /// </summary>
        public static int DropDownWidth(ComboBox myCombo)
        {
            int maxWidth = 0;
            int temp = 0;
            foreach (var obj in myCombo.Items)
            {
                temp = TextRenderer.MeasureText(obj.ToString(), myCombo.Font).Width;
                if (temp > maxWidth)
                {
                    maxWidth = temp;
                }
            }
            return maxWidth;
        }

        /// <summary>
        /// Undoes all zoom on the first chart area's X and Y axes. Each ZoomReset call removes one
        /// level of the zoom history, so the loops repeat until IsZoomed turns false.
        /// </summary>
        public static void ResetChart(Chart chart)
        {
            if (chart == null || chart.ChartAreas.Count == 0)
            {
                return;
            }

            var xAxis = chart.ChartAreas[0].AxisX;
            var yAxis = chart.ChartAreas[0].AxisY;

            // reset zoom level
            while (xAxis.ScaleView.IsZoomed)
            {
                xAxis.ScaleView.ZoomReset();
            }
             
            while (yAxis.ScaleView.IsZoomed)
            {
                yAxis.ScaleView.ZoomReset();
            }
             
        }

        /// <summary>
        /// True when rect overlaps the working area of at least one screen; taskbar areas are
        /// outside the working area.
        /// </summary>
        public static bool IsVisibleOnAnyScreen(Rectangle rect)
        {
            foreach (Screen screen in Screen.AllScreens)
            {
                if (screen.WorkingArea.IntersectsWith(rect))
                {
                    return true;
                }
            }

            return false;
        }
         
        /// <summary>
        /// Returns the screen marked primary, or null if none is.
        /// </summary>
        public static Screen GetPrimaryScreen()
        {
            foreach (Screen screen in Screen.AllScreens)
            {
                if (screen.Primary)
                {
                    return screen;
                }
            }

            return null;
        }

        /// <summary>
        /// Returns the first row whose cell in columnName has exactly rowName as its text;
        /// Convert.ToString turns a null cell into "", which never equals a non-empty rowName. Null
        /// or empty arguments and an unknown column give null.
        /// </summary>
        public static DataGridViewRow GetRow(DataGridView kdgv, string columnName, string rowName)
        {
            if (kdgv == null || 
                string.IsNullOrEmpty(columnName) ||  
                string.IsNullOrEmpty(rowName))
            {
                return null;
            }

            if (!kdgv.Columns.Contains(columnName))
            {
                return null;
            }

            foreach (DataGridViewRow dgvr in kdgv.Rows)
            {
                if (Convert.ToString(dgvr.Cells[columnName].Value) == rowName)
                {
                    return dgvr;
                }
            }

            return null;
        }

        /// <summary>
        /// Right-aligns every non-empty cell of numeric columns, and for double or decimal columns
        /// gives each such cell its own format from FormattedStyle with the application's decimal
        /// setting. Because the format is chosen per value, with 3 decimals 0.0004 shows in
        /// exponent form while 12.5 shows as 12.500.
        /// </summary>
        public static void ApplyDataFormat(DataGridView dgv, uint decimalPlace)
        {
            foreach (DataGridViewColumn col in dgv.Columns)
            {
                if (IsNumericType(col.ValueType))
                {
                    foreach (DataGridViewRow dgvr in dgv.Rows)
                    {
                        DataGridViewCell cell = dgvr.Cells[col.Index];
                        if (cell.Value != DBNull.Value && cell.Value != null)
                        {
                            cell.Style.Alignment = DataGridViewContentAlignment.MiddleRight;
                            double d;
                            if (IsFloatType(col.ValueType) && double.TryParse(cell.Value.ToString(), out d))
                            {
                                cell.Style.Format = FormattedStyle(d, ApplicationSpace.ApplicationOptions.Decimal);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Same formatting for a tree grid, applied to nodes at every depth through
        /// SetNodeValueFormat.
        /// </summary>
        public static void ApplyDataFormat(TreeGridView tgv, uint decimalPlace)
        {
            foreach (DataGridViewColumn col in tgv.Columns)
            {
                if (IsNumericType(col.ValueType))
                {
                    foreach (TreeGridNode node in tgv.Nodes)
                    {
                        SetNodeValueFormat(node, col);
                    }
                }
            }
        }

        /// <summary>
        /// Formats the descendants first, then the node itself; a node's own cell is handled
        /// whether or not it has children.
        /// </summary>
        private static void SetNodeValueFormat(TreeGridNode node, DataGridViewColumn col)
        {
            if (node.HasChildren)
            {
                foreach (TreeGridNode childNode in node.Nodes)
                {
                    SetNodeValueFormat(childNode, col);
                }
            }

            DataGridViewCell cell = node.Cells[col.Index];
            if (cell.Value != DBNull.Value && cell.Value != null)
            {
                cell.Style.Alignment = DataGridViewContentAlignment.MiddleRight;
                double d;
                if (IsFloatType(col.ValueType) && double.TryParse(cell.Value.ToString(), out d))
                {
                    cell.Style.Format = FormattedStyle(d, ApplicationSpace.ApplicationOptions.Decimal);
                }
            }
        }

        #endregion

        #region Excel Related

        /// <summary>
        /// Copies the table to range with the header row included; a null range does nothing.
        /// </summary>
        public static void DataTableToExcelWorksheet(DataTable dt, SpreadsheetGear.IRange range)
        {
            if (range == null)
            {
                return;
            }

            range.CopyFromDataTable(dt, SpreadsheetGear.Data.SetDataFlags.None);
        }

        /// <summary>
        /// Creates a new workbook, renames its Sheet1 to the table name, writes the table from A1
        /// with headers, fits the used columns to their content and saves it as an .xlsx workbook
        /// before closing it.
        /// </summary>
        public static void DataTableToExcelFile(DataTable dt, string excelFilePath)
        {
            IWorkbook workbook = Factory.GetWorkbook();
            IWorksheet worksheet = workbook.Worksheets["Sheet1"];

            worksheet.Name = dt.TableName;

            worksheet.Cells["A1"].CopyFromDataTable(dt, SpreadsheetGear.Data.SetDataFlags.None);
            worksheet.UsedRange.Columns.AutoFit();

            workbook.SaveAs(excelFilePath, FileFormat.OpenXMLWorkbook);
            workbook.Close();
        }

        /// <summary>
        /// Returns a copy of the table named worksheetName from the workbook's data set, taking the
        /// first row as headers. A missing file or no data set gives null, while a workbook without
        /// that sheet gives an empty table with no columns.
        /// </summary>
        public static System.Data.DataTable DataTableFromExcelFile(string excelFile, string worksheetName)
        {
            System.Data.DataTable dataTable = new System.Data.DataTable();
            if (!File.Exists(excelFile))
            {
                return null;
            }

            SpreadsheetGear.IWorkbook workbook = SpreadsheetGear.Factory.GetWorkbook(excelFile, CultureInfo.InvariantCulture);

            System.Data.DataSet ds = workbook.GetDataSet(SpreadsheetGear.Data.GetDataFlags.ColumnHeaderNamesInFirstRow);

            if (ds == null)
            {
                return null;
            }

            foreach (System.Data.DataTable dt in ds.Tables)
            {
                if (dt.TableName == worksheetName)
                {
                    // Copy detaches the result from the workbook's data set.
                    dataTable = dt.Copy();
                    break;
                }
            }

            return dataTable;
        }


        /// <summary>
        /// Returns a sorted copy of dt. A null table, empty arguments or a direction other than
        /// exactly "ASC" or "DESC" give null; a sort that throws returns dt itself unsorted. The
        /// sort expression stays set on dt.DefaultView afterwards.
        /// </summary>
        public static System.Data.DataTable SortDataTable(System.Data.DataTable dt, string colName, string direction)
        {
            System.Data.DataTable sortedTable = null;
            try
            {
                if (dt == null)
                {
                    return sortedTable;
                }

                if (string.IsNullOrEmpty(colName) || string.IsNullOrEmpty(direction))
                {
                    return sortedTable;
                }

                if (direction != "ASC" && direction != "DESC")
                {
                    return sortedTable;
                }

                dt.DefaultView.Sort = colName + " " + direction;
                sortedTable = dt.DefaultView.ToTable();
            }
            catch
            {
                sortedTable = dt;
            }

            return sortedTable;
        }

        #endregion

        #region Large data source
        
        /// <summary>
        /// Shows dt in the grid, either by binding it or, for very wide tables, by building text
        /// columns and rows by hand. The grid is unbound first, so a null or column-less table
        /// leaves it without data.
        /// </summary>
        public static void SetLargeDataSourceToDataTable(DataGridView dgv, DataTable dt)
        {
            // DataGridView control can not directly bind with table that has rows larger than 65535/maxColumnCount
            // custom copy over a portion of rows to avoid the issue

            if (dgv == null)
            {
                return;
            }

            dgv.DataSource = null;

            if (dt == null)
            {
                return;
            }

            int colCount = dt.Columns.Count;
            if (colCount == 0)
            {
                return;
            }

            int rowCount = dt.Rows.Count;

            int rowCountLimit = 65535; // actual limit

            int maxColumnCount = 100;

            // 100 is the grid's default column FillWeight, so this asks whether default weights
            // over all columns would sum past 65535; that is true from 656 columns upward.
            if (colCount * maxColumnCount > rowCountLimit)
            {
                // Automatic column generation is switched off while columns are built by hand and
                // switched back on afterwards.
                dgv.AutoGenerateColumns = false;

                for (int j = 0; j < colCount; j++)
                {
                    DataColumn dc = dt.Columns[j];
                    DataGridViewColumn col = new DataGridViewTextBoxColumn();
                    col.Name = dc.ColumnName;
                    col.DataPropertyName = dc.ColumnName;
                    col.HeaderText = dc.ColumnName;
                    // Integer division keeps the sum of weights at or below 65535; with 700
                    // columns each gets 93, 65100 in total.
                    col.FillWeight = rowCountLimit / colCount;

                    int index = dgv.Columns.Add(col);
                    // The column's ValueType follows the DataColumn's type, so helpers such as
                    // ApplyDataFormat still see numeric columns as numeric.
                    dgv.Columns[index].ValueType = dc.DataType;
                }

                // Rows are built in an array and added with one AddRange call; the grid is not
                // bound in this path, so later edits to dt are not reflected.
                DataGridViewRow[] dgvrArr = new DataGridViewRow[rowCount];
                for (int i = 0; i < rowCount; i++)
                {
                    DataGridViewRow dgvr = new DataGridViewRow();
                    for (int j = 0; j < colCount; j++)
                    {
                        dgvr.Cells.Add(new DataGridViewTextBoxCell { Value = dt.Rows[i][j] });
                    }

                    dgvrArr[i] = dgvr;
                }

                dgv.Rows.AddRange(dgvrArr);

                dgv.AutoGenerateColumns = true;

            }
            else
            {
                dgv.DataSource = dt; 
            }  
        }

        #endregion

        #region TreeView Related


        /// <summary>
        /// Applies templates to the top-level items and their direct children only, then refreshes
        /// the items; deeper levels are not touched.
        /// </summary>
        public static void WPFTreeViewApplyTemplate(System.Windows.Controls.TreeView treeView)
        {
            foreach (System.Windows.Controls.TreeViewItem item in treeView.Items)
            {
                item.ApplyTemplate();

                foreach (System.Windows.Controls.TreeViewItem childItem in item.Items)
                {
                    childItem.ApplyTemplate();
                }
            }

            treeView.Items.Refresh();
        }

        /// <summary>
        /// Depth-first search of the WPF visual tree for an element whose Name is childName: each
        /// child is tested, then its subtree is searched before moving to the next sibling. Returns
        /// the first match, or null when parentObject is null or nothing matches.
        /// </summary>
        public static System.Windows.UIElement GetChildControl(System.Windows.DependencyObject parentObject, string childName)
        {
            System.Windows.UIElement childElement = null;

            if (parentObject != null)
            {
                int childCount = System.Windows.Media.VisualTreeHelper.GetChildrenCount(parentObject);

                for (int i = 0; i < childCount; i++)
                {
                    var childObject = System.Windows.Media.VisualTreeHelper.GetChild(parentObject, i);
                     
                    if (childObject is System.Windows.FrameworkElement && ((System.Windows.FrameworkElement)childObject).Name == childName)
                    {
                        childElement = childObject as System.Windows.UIElement;
                        break;
                    }

                    childElement = GetChildControl(childObject, childName); // child not found, so call me again!
                    if (childElement != null)
                        break;
                }
            }

            return childElement;
        }

        /// <summary>
        /// Finds the named element under item; a match of another type makes the cast throw
        /// InvalidCastException, and no match gives null.
        /// </summary>
        public static System.Windows.Controls.Button GetButtonControl(System.Windows.Controls.TreeViewItem item, string buttonName)
        {
            System.Windows.UIElement button = GetChildControl(item, buttonName); 

            if (button != null)
            {
                return (System.Windows.Controls.Button)button;
            }

            return null;
        }

        public static System.Windows.Controls.CheckBox GetCheckBoxControl(System.Windows.Controls.TreeViewItem item, string checkBoxControlName)
        {
            System.Windows.UIElement checkBox = GetChildControl(item, checkBoxControlName);

            if (checkBox != null)
            {
                return (System.Windows.Controls.CheckBox)checkBox;
            }

            return null;
        }

        public static System.Windows.Controls.TextBox GetTextBoxControl(System.Windows.Controls.TreeViewItem item, string textBoxControlName)
        {
            System.Windows.UIElement textBox = GetChildControl(item, textBoxControlName);

            if (textBox != null)
            {
                return (System.Windows.Controls.TextBox)textBox;
            }

            return null;
        }

        /// <summary>
        /// Looks up the named date control, which is expected to be a TextBox.
        /// </summary>
        public static System.Windows.Controls.TextBox GetDateControl(System.Windows.Controls.TreeViewItem item, string dateControlName)
        {
            System.Windows.UIElement dateControl = GetChildControl(item, dateControlName);

            if (dateControl != null)
            {
                return (System.Windows.Controls.TextBox)dateControl;
            }

            return null;
        }

        public static System.Windows.Controls.TextBlock GetTextBlockControl(System.Windows.Controls.TreeViewItem item, string textBlockControlName)
        {
            System.Windows.UIElement textBlock = GetChildControl(item, textBlockControlName);

            if (textBlock != null)
            {
                return (System.Windows.Controls.TextBlock)textBlock;
            }

            return null;
        }


        #endregion

        #region Finder Related

        /// <summary>
        /// Columns from the project's IndependentVariableToCheckList that are checked in the named
        /// finder. Only "Curve Finder", "MultiCurve Finder" and "Dependency Finder" select a flag,
        /// so any other name gives an empty list. Each listed column must have an entry in
        /// ColumnCheckedStateInFindersDict, or the indexer throws.
        /// </summary>
        public static List<string> GetIndependentVariableToCheckList(string finderName)
        {
            List<string> list = new List<string>();
            if (string.IsNullOrEmpty(finderName))
            {
                return list;
            }

            foreach (string columnName in ApplicationSpace.Workspace.Project.IndependentVariableToCheckList)
            {
                ColumnCheckedStateInFinders columnCheckedStateInFinders = ApplicationSpace.Workspace.ColumnCheckedStateInFindersDict[columnName];

                switch (finderName)
                {
                    case "Curve Finder":
                        if (columnCheckedStateInFinders.CheckedInCurveFinder)
                        {
                            list.Add(columnName);
                        }
                        break;
                    case "MultiCurve Finder":
                        if (columnCheckedStateInFinders.CheckedInMultiCurveFinder)
                        {
                            list.Add(columnName);
                        }
                        break;
                    case "Dependency Finder":
                        if (columnCheckedStateInFinders.CheckedInDependencyFinder)
                        {
                            list.Add(columnName);
                        }
                        break;
                    default:
                        break;

                }
            }

            return list;
        }


        #endregion

        #region Project Related

        /// <summary>
        /// Column names shown under a view option, skipping Id and Level. All keeps every other
        /// column, TextOnly keeps string columns, and NonText keeps non-string columns plus the
        /// Name column whatever its type. A null table gives an empty list.
        /// </summary>
        public static List<string> GetColumnListBasedOnViewOption(DataTable dt, DataGridViewOption dataGridViewOption)
        {
            List<string> columnList = new List<string>();
            if (dt == null)
            {
                return columnList;
            }

            foreach (DataColumn dc in dt.Columns)
            {
                if (dc.ColumnName == "Id" || dc.ColumnName == "Level")
                {
                    continue;
                }

                if (dataGridViewOption == DataGridViewOption.All)
                {
                    columnList.Add(dc.ColumnName);
                }
                else if (dataGridViewOption == DataGridViewOption.TextOnly && IsTextType(dc.DataType))
                {
                    columnList.Add(dc.ColumnName);
                }
                else if (dataGridViewOption == DataGridViewOption.NonText)
                {
                    if (dc.ColumnName == "Name" || !IsTextType(dc.DataType))
                    {
                        columnList.Add(dc.ColumnName);
                    }
                }
            }

            return columnList;
        }

        /// <summary>
        /// The view-option list minus every column in the workspace's hidden list.
        /// </summary>
        public static List<string> GetNonHiddenColumnList(DataTable dt)
        {
            List<string> columnList = GetColumnListBasedOnViewOption(dt, ApplicationSpace.Workspace.RibbonBarHomeTabOptions.DataGridViewOption);
            if (columnList.Count == 0)
            {
                return columnList;
            }

            foreach (string hiddenColumn in ApplicationSpace.Workspace.RibbonBarHomeTabOptions.HiddenColumnList)
            {
                columnList.Remove(hiddenColumn);
            }

            return columnList;
        }

        /// <summary>
        /// Visible double or decimal columns with no null cell and at least one non-zero value.
        /// With no rows at all, All returns true, so every column is left out.
        /// </summary>
        public static List<string> GetCompletedNonZeroNumericColumnList(DataTable dt)
        {
            List<string> completedNonZeroNumericColumnList = new List<string>();

            List<string> columnList = GetNonHiddenColumnList(dt);
            if (columnList.Count == 0)
            {
                return completedNonZeroNumericColumnList;
            }

            foreach (DataColumn dc in dt.Columns)
            {
                if (columnList.Contains(dc.ColumnName))
                {
                    bool colHasEmptyCell = dt.Rows.OfType<DataRow>().Any(r => r.IsNull(dc));

                    if (IsFloatType(dc.DataType) && !colHasEmptyCell && !dt.Rows.OfType<DataRow>().All(r => Convert.ToDouble(r[dc]) == 0))
                    {
                        completedNonZeroNumericColumnList.Add(dc.ColumnName);
                    }
                }
            }

            return completedNonZeroNumericColumnList;
        }

        /// <summary>
        /// Visible double or decimal columns with no null cell; with no rows every such column is
        /// included.
        /// </summary>
        public static List<string> GetCompletedNumericColumnList(DataTable dt)
        {
            List<string> completedNumericColumnList = new List<string>();

            List<string> columnList = GetNonHiddenColumnList(dt);
            if (columnList.Count == 0)
            {
                return completedNumericColumnList;
            }

            foreach (DataColumn dc in dt.Columns)
            {
                if (columnList.Contains(dc.ColumnName))
                {
                    bool colHasEmptyCell = dt.Rows.OfType<DataRow>().Any(r => r.IsNull(dc));

                    if (IsFloatType(dc.DataType) && !colHasEmptyCell)
                    {
                        completedNumericColumnList.Add(dc.ColumnName);
                    }
                }
            }

            return completedNumericColumnList;
        }
        
        /// <summary>
        /// Visible double or decimal columns with no null cell whose values are not all the same.
        /// [3, 3, 3] has one distinct value and is left out, [3, 4] has two and is kept, and a
        /// table with no rows gives zero distinct values and is kept. Without a workspace the list
        /// is empty.
        /// </summary>
        public static List<string> RebuildCompletedNotAllSameNumericColumnList(DataTable dt)
        {
            List<string> completedNotAllSameNumericColumnList = new List<string>();

            if (ApplicationSpace.Workspace == null)
            {
                return completedNotAllSameNumericColumnList;
            }

            List<string> columnList = GetNonHiddenColumnList(dt);
            if (columnList.Count == 0)
            {
                return completedNotAllSameNumericColumnList;
            }

            foreach (DataColumn dc in dt.Columns)
            {
                if (columnList.Contains(dc.ColumnName))
                {
                    bool colHasEmptyCell = dt.Rows.OfType<DataRow>().Any(r => r.IsNull(dc));

                    if (IsFloatType(dc.DataType) && !colHasEmptyCell)
                    {
                        // The distinct count comes from DefaultView, so a row filter set on that
                        // view also limits which values are counted.
                        System.Data.DataTable dt1 = dt.DefaultView.ToTable(true, dc.ColumnName);
                        if (dt1.Rows.Count != 1)
                        {
                            completedNotAllSameNumericColumnList.Add(dc.ColumnName);
                        }
                    }
                }
            }

            return completedNotAllSameNumericColumnList;
        }

        /// <summary>
        /// Replaces the project's NumericColumnList with the visible double or decimal columns,
        /// without null or value checks. The list is cleared even when dt has no visible columns.
        /// </summary>
        public static void RebuildNumericColumnList(DataTable dt)
        {
            if (ApplicationSpace.Workspace == null)
            {
                return;
            }

            ApplicationSpace.Workspace.Project.NumericColumnList.Clear();

            List<string> columnList = GetNonHiddenColumnList(dt);
            if (columnList.Count == 0)
            {
                return;
            }

            foreach (DataColumn dc in dt.Columns)
            {
                if (columnList.Contains(dc.ColumnName) && IsFloatType(dc.DataType))
                {
                    ApplicationSpace.Workspace.Project.NumericColumnList.Add(dc.ColumnName);
                }
            }
        }

        /// <summary>
        /// Rebuilds the project's IndependentVariableToCheckList from
        /// ColumnCheckedStateInFindersDict. The list is cleared first and stays empty if there is
        /// no grid data table or the selected column has no entry in the dictionary. Otherwise
        /// dictionary entries for columns missing from CompletedNotAllSameNumericColumnList are
        /// removed, and the remaining names other than the selected column are added and sorted.
        /// </summary>
        public static void RebuildIndependentVariableList()
        {
            if (ApplicationSpace.Workspace == null)
            {
                return;
            }

            ApplicationSpace.Workspace.Project.IndependentVariableToCheckList.Clear();

            if (ApplicationSpace.Workspace.DataGridDataTable == null ||
                !ApplicationSpace.Workspace.ColumnCheckedStateInFindersDict.ContainsKey(ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName))
            {
                return;
            }

            // The keys are copied to a list because removing from the dictionary while enumerating
            // it directly would throw.
            List<string> keyList = new List<string>(ApplicationSpace.Workspace.ColumnCheckedStateInFindersDict.Keys);

            foreach (string key in keyList)
            {
                // The selected column is pruned too when it is not in the completed list, and then
                // simply not met in the loop below.
                if (!ApplicationSpace.Workspace.Project.CompletedNotAllSameNumericColumnList.Contains(key))
                {
                    ApplicationSpace.Workspace.ColumnCheckedStateInFindersDict.Remove(key);
                }
            }

            foreach (KeyValuePair<string, ColumnCheckedStateInFinders> kvp in ApplicationSpace.Workspace.ColumnCheckedStateInFindersDict)
            {
                string columnpName = kvp.Key;
                if (columnpName == ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName)
                {
                    continue;
                }
                else
                {
                    ApplicationSpace.Workspace.Project.IndependentVariableToCheckList.Add(columnpName);
                }
            }

            // List.Sort uses the current culture's string comparison.
            ApplicationSpace.Workspace.Project.IndependentVariableToCheckList.Sort();
        }

        #endregion

        #region DataGridView Grid Style Related

        /// <summary>
        /// Gives every KryptonDataGridView inside control the List grid style, except the grid with
        /// excludedDGV's name, which gets the Sheet style and left-aligned column headers. Grids
        /// are matched by Name rather than by reference, and only controls of exactly that type are
        /// found.
        /// </summary>
        public static void SetDataGridViewControlGridStylesInSingleControl(Control control, DataGridView excludedDGV)
        {
            IEnumerable<Control> kdgvList = GetChildrenControls(control, typeof(ComponentFactory.Krypton.Toolkit.KryptonDataGridView));
            foreach (ComponentFactory.Krypton.Toolkit.KryptonDataGridView kdgv in kdgvList)
            {
                if (kdgv.Name != excludedDGV.Name)
                {
                    kdgv.GridStyles.Style = ComponentFactory.Krypton.Toolkit.DataGridViewStyle.List;

                }
                else
                {
                    kdgv.GridStyles.Style = ComponentFactory.Krypton.Toolkit.DataGridViewStyle.Sheet;
                    kdgv.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft;

                    // For a visible grid the current selection is saved, cleared and set again on
                    // the same cells, so the selection survives with its cells reselected under
                    // the new style.
                    if (kdgv.Visible)
                    {
                        List<DataGridViewCell> selectedCellList = new List<DataGridViewCell>();
                        foreach (DataGridViewCell cell in kdgv.SelectedCells)
                        {
                            selectedCellList.Add(cell);
                        }

                        kdgv.ClearSelection();

                        foreach (DataGridViewCell cell in selectedCellList)
                        {
                            cell.Selected = true;
                        }
                    }
                }

            }
        }

        /// <summary>
        /// Runs the single-control style pass on each control of the collection.
        /// </summary>
        public static void SetDataGridViewControlGridStylesInControls(Control.ControlCollection controls, DataGridView excludedDGV)
        {
            foreach (Control c in controls)
            {
                SetDataGridViewControlGridStylesInSingleControl(c, excludedDGV);
            }
        }

        /// <summary>
        /// Lazily yields all descendants of control whose type is exactly type, deeper levels
        /// before direct children; subclasses do not match. Nothing is walked until the sequence is
        /// enumerated, so it reflects the controls present at that time.
        /// </summary>
        public static IEnumerable<Control> GetChildrenControls(Control control, Type type)
        {
            IEnumerable<Control> controls = control.Controls.Cast<Control>();

            return controls.SelectMany(ctrl => GetChildrenControls(ctrl, type)).Concat(controls).Where(c => c.GetType() == type);
        }

        /// <summary>
        /// Records dgv as the last highlighted grid for controlName, replacing any existing entry;
        /// a null grid or empty name is ignored.
        /// </summary>
        public static void SetLastHighlightedDGV(string controlName, DataGridView dgv)
        {
            if (dgv == null || 
                    string.IsNullOrEmpty(controlName))
            {
                return;
            }

            if (ApplicationSpace.Workspace.LastHighlightedDGVInControlsDict.ContainsKey(controlName))
            {
                ApplicationSpace.Workspace.LastHighlightedDGVInControlsDict[controlName] = dgv;
                return;
            }

            ApplicationSpace.Workspace.LastHighlightedDGVInControlsDict.Add(controlName, dgv);
            return;
        }

        /// <summary>
        /// Points each finder, the main data view and the findings view back at its default grid;
        /// the keys match the tab names used by TFCursorState plus "Data" and "Findings".
        /// </summary>
        public static void ResetLastHighlightDGVs()
        {
            SetLastHighlightedDGV("Curve Finder", ApplicationSpace.CurveFinderUserControl.GetStatisticsDataGridView());
            SetLastHighlightedDGV("Dependency Finder", ApplicationSpace.DependencyFinderUserControl.GetStatisticsDataGridView());
            SetLastHighlightedDGV("Distribution Finder", ApplicationSpace.DistributionFinderUserControl.GetStatisticsDataGridView());
            SetLastHighlightedDGV("MultiCurve Finder", ApplicationSpace.MultiCurveFinderUserControl.GetMultiCurveChartUserControl().GetDependentVariableDataGridView());
            SetLastHighlightedDGV("Data", ApplicationSpace.MainDataGridUserControl.GetDataGridView());
            SetLastHighlightedDGV("Findings", ApplicationSpace.OpenFindingsUserControl.GetDataGridView());

        }

        /// <summary>
        /// Copies the grid selection using the copy mode from the application options.
        /// </summary>
        public static void CtrlCPressed(DataGridView dgv)
        {
            GlobalDefinitions.CopyDataGridViewToClipboard(dgv, ApplicationSpace.ApplicationOptions.GetCopyMode());
        }

        #endregion

        #region Type Related


        public enum ProjectType
        {
            Database,
            FileSystem
        }

        /// <summary>
        /// Value-type numbers accepted as data types, taken from IntrinsicTypeEnum.
        /// </summary>
        public static HashSet<int> SupportedDataTypeHashSet = new HashSet<int>()
        {
            (int)IntrinsicTypeEnum.Long,
            (int)IntrinsicTypeEnum.Double,
            (int)IntrinsicTypeEnum.Date,
            (int)IntrinsicTypeEnum.String,
            (int)IntrinsicTypeEnum.GUID
        };

        public enum UnitSystemEnum
        {
            None, Metric, Imperial
        };

        /// <summary>
        /// Only double and decimal count; float, int and long do not.
        /// </summary>
        public static bool IsFloatType(Type dataType)
        {
            if (dataType == typeof(double) || dataType == typeof(decimal))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// double, decimal and the signed and unsigned 16-, 32- and 64-bit integers; float, byte
        /// and sbyte are not included.
        /// </summary>
        public static bool IsNumericType(Type dataType)
        {
            if (dataType == typeof(double) ||
                dataType == typeof(decimal) ||
                dataType == typeof(ushort) ||
                dataType == typeof(uint) ||
                dataType == typeof(ulong) ||
                dataType == typeof(short) ||
                dataType == typeof(int) ||
                dataType == typeof(long))
            {
                return true;
            }

            return false;
        }

        public static bool IsTextType(Type dataType)
        {
            if (dataType == typeof(string))
            {
                return true;
            }

            return false;
        }

        public static bool IsDateType(Type dataType)
        {
            if (dataType == typeof(DateTime))
            {
                return true;
            }

            return false;
        }

        public static bool IsGuidType(Type dataType)
        {
            if (dataType == typeof(Guid))
            {
                return true;
            }

            return false;
        }


        /// <summary>
        /// Text before the single "/" in src: "m/s" gives "m", while no "/", more than one, or a
        /// "/" at the start gives "". A null src throws.
        /// </summary>
        public static string GetNumerator(string src)
        {
            if (src.Length == 0) return "";
            if (src.IndexOf("/") != src.LastIndexOf("/"))  // no, or more than 1 "/"
                return "";
            int i = src.IndexOf("/");
            if (i > 0)
                return src.Substring(0, i);
            else
                return "";
        }

        /// <summary>
        /// Text after the single "/" in src: "m/s" gives "s" and "m/" gives "", but "/s" gives "s",
        /// unlike GetNumerator, which requires text before the "/".
        /// </summary>
        public static string GetDenominator(string src)
        {
            int i = src.IndexOf("/");
            if (i < 0) return "";
            if (i != src.LastIndexOf("/")) return "";
            if (src.Length == (i + 1)) return "";
            return src.Substring(i + 1, src.Length - i - 1);
        }

        #endregion

        #region Conversion Related

        /// <summary>
        /// Reparses a date string written in culture and returns it as a short date in the current
        /// culture; a null culture, empty text or text that does not parse is returned unchanged.
        /// </summary>
        public static string ConvertDateString(string sourceTimeString, CultureInfo culture)
        {
            if (string.IsNullOrEmpty(sourceTimeString) || culture == null)
            {
                return sourceTimeString;
            }

            DateTime dateTime;
            if (DateTime.TryParse(sourceTimeString, culture, DateTimeStyles.None, out dateTime))
            {
                return dateTime.ToShortDateString();
            }

            return sourceTimeString;
        }

        /// <summary>
        /// Formats the value with format and culture, or returns "" for null.
        /// </summary>
        public static string ConvertNullableDoubleToString(double? value, string format, CultureInfo culture)
        {
            string s = "";
            if (value.HasValue)
            {
                s = value.Value.ToString(format, culture);
            }

            return s;
        }

        /// <summary>
        /// Short date ("d") in culture, or "" for null; with the invariant culture this is
        /// MM/dd/yyyy.
        /// </summary>
        public static string ConvertNullableDateTimeToString(DateTime? value, CultureInfo culture)
        {
            string s = "";
            if (value.HasValue)
            {
                s = value.Value.ToString("d", culture);
            }

            return s;
        }

        /// <summary>
        /// Null when the text does not parse. A sign, thousands separators, a decimal point and an
        /// exponent are allowed, so with the invariant culture "1,234.5" and "1E-05" both parse,
        /// while "" and null give null.
        /// </summary>
        public static double? ConvertStringToNullableDouble(string doubleString, CultureInfo culture)
        {
            double? d = null;
            double parsed = 0;
            if (Double.TryParse(doubleString, NumberStyles.Number | NumberStyles.AllowExponent, culture, out parsed))
            { 
                d = parsed;
            }

            return d;
        }

        /// <summary>
        /// Null when the text does not parse with culture, "" and null included.
        /// </summary>
        public static DateTime? ConvertStringToNullableDateTime(string dateTimeString, CultureInfo culture)
        {
            DateTime? d = null;
            DateTime parsed = DateTime.MinValue;
            if (DateTime.TryParse(dateTimeString, culture, DateTimeStyles.None, out parsed))
            {
                d = parsed;
            }

            return d;
        }

        #endregion

        #region Other items

        /// <summary>
        /// Doubles each backslash, then puts a backslash before each "]", the escaping DataTable
        /// expressions use for names in square brackets: "a]b" becomes a\]b. Backslashes are
        /// handled first so the ones added for "]" are not doubled.
        /// </summary>
        public static string EscapeSpecialCharacters(string columnName)
        {
            return columnName.Replace("\\", "\\\\").Replace("]", "\\]");
        }

        #endregion

        #region Temporal Related

        /// <summary>
        /// True when the text has at least two ";"-separated parts and every part after the first
        /// is a number in the invariant culture; the first part can be anything.
        /// "Uniform;100;20;30" is true, "100" and "Uniform;x" are false.
        /// </summary>
        public static bool IsTemporalDataString(string valueString)
        {
            if (string.IsNullOrEmpty(valueString))
            {
                return false;
            }

            string[] splitStrings = new string[] { ";" };
            string[] subStrings = valueString.Split(splitStrings, StringSplitOptions.None);
            if (subStrings.Length < 2)
            {
                return false;
            }

            subStrings[0].Trim();
            for (int i = 1; i < subStrings.Length; i++)
            {
                double d = 0.0;
                // An empty part, for example after a trailing ";", fails TryParse and makes the
                // whole string false.
                bool ok = Double.TryParse(subStrings[i].Trim(), NumberStyles.Any, CultureInfo.InvariantCulture, out d);
                if (!ok)
                {
                    return false;
                }
            }

            return true;

        }

        /// <summary>
        /// Splits a temporal value string into an optional distribution name, a total and the
        /// period values. "100;40;60" gives total 100 and values [40, 60]; "Custom -
        /// Yearly;100;40;60" gives distribution "Custom - Yearly", total 100 and values [40, 60].
        /// distribution is reset to "" and the list cleared on entry, while total is only written
        /// when a total is found.
        /// </summary>
        public static void ParseTemporalDataString(string valueString, ref string distribution, ref double total, ref List<double> temporalDataList)
        {
            distribution = "";
            temporalDataList.Clear();

            string[] splitStrings = new string[] { ";" };
            string[] subStrings = valueString.Split(splitStrings, StringSplitOptions.None);
            if (subStrings.Length < 2)
            {
                return;
            }

            string firstString = subStrings[0].Trim();
            string secondString = subStrings[1].Trim();

            double d = 0;
            bool first = false;
            if (Double.TryParse(firstString, NumberStyles.Any, CultureInfo.InvariantCulture, out d))
            {
                total = d;
                first = true;
            }
            else
            {
                distribution = firstString;
                // When neither of the first two parts is a number, the call ends with the
                // distribution set, total unchanged and no values.
                if (Double.TryParse(secondString, NumberStyles.Any, CultureInfo.InvariantCulture, out d))
                {
                    total = d;
                }
                else
                {
                    return;
                }
            }

            // Values start right after the total: at index 1 when the total came first, at index 2
            // after a distribution name.
            int startingIndex = 2;
            if (first)
            {
                startingIndex = 1;
            }

            for (int i = startingIndex; i < subStrings.Length; i++)
            {
                double x = 0;
                bool ok = Double.TryParse(subStrings[i].Trim(), NumberStyles.Any, CultureInfo.InvariantCulture, out x);
                if (ok)
                {
                    temporalDataList.Add(x);
                }
                else
                {
                    // One unparsable value discards all values, leaving an empty list, while
                    // distribution and total keep what was parsed.
                    temporalDataList.Clear();
                    return;
                }
            }
        }

        /// <summary>
        /// Stores the distribution on the input's user value: the two custom names set Algorithm to
        /// "Custom" and keep the name as TemporalScale, any other name becomes the Algorithm with
        /// an empty TemporalScale. A null or empty distribution changes nothing, and the name test
        /// is exact and case-sensitive.
        /// </summary>
        public static void SetAlgorithmOrTemporalScale(CostObjectInput input, string distribution)
        {
            if (string.IsNullOrEmpty(distribution))
            {
                return;
            }

            if (string.Compare(distribution, "Custom - Monthly") == 0 || string.Compare(distribution, "Custom - Yearly") == 0)
            {
                input.UserValue.Algorithm = "Custom";
                input.UserValue.TemporalScale = distribution;
            }
            else // uniform
            {
                input.UserValue.Algorithm = distribution;
                input.UserValue.TemporalScale = "";
            }
        }

        #endregion

        #region SpreadSheetGear Related

        /// <summary>
        /// Returns the named worksheet of the view's active workbook while holding the view's lock,
        /// or null for a null view, an empty name or any exception. The return inside try still
        /// runs the finally block, so the lock is released on every path.
        /// </summary>
        public static SpreadsheetGear.IWorksheet GetWorksheet(WorkbookView wv, string worksheetName)
        {
            if (wv == null || string.IsNullOrEmpty(worksheetName))
            {
                return null;
            }

            wv.GetLock();

            try
            {
                return wv.ActiveWorkbook.Worksheets[worksheetName];
            }
            catch
            {
                return null;
            }
            finally
            {
                wv.ReleaseLock();
            }
        }

        /// <summary>
        /// Address of the A cell rowOffset rows past the used range's row count: with 5 used rows
        /// and offset 2 it gives "A7". It counts rows of the used range, so it lines up with sheet
        /// rows only when the used range starts at row 1.
        /// </summary>
        public static string GetNextACellString(SpreadsheetGear.IWorksheet worksheet, int rowOffset)
        {
            int rowCount = worksheet.UsedRange.RowCount + rowOffset;

            return "A" + rowCount.ToString();
        }


        /// <summary>
        /// Builds a defined-name formula for the current region around range, with every absolute
        /// column-A cell address in the region's address replaced by range's own address. For
        /// region "$A$1:$B$10" and range "$A$3" on sheet Data the result is ='Data'!$A$3:$B$10.
        /// </summary>
        public static string GetDefineNameString(SpreadsheetGear.IRange range)
        {
            Regex regex = new Regex(@"\$A\$\d+");

            string address = regex.Replace(range.CurrentRegion.Address, range.Address);
         
            return "='" + range.Worksheet.Name + "'!" + address;
        }

        /// <summary>
        /// Worksheet name, an underscore and name, such as "Data_Equation".
        /// </summary>
        public static string GetDefinedName(SpreadsheetGear.IWorksheet worksheet, string name)
        {
            return worksheet.Name + "_" + name;
        }

        /// <summary>
        /// Two string columns, Name and Value, used by every ToExcelWorksheet method in this class;
        /// the readers find those columns by name.
        /// </summary>
        public static System.Data.DataTable CreateNameValueDataTable()
        {
            System.Data.DataTable dt = new System.Data.DataTable
            {
                Columns =
                {
                    {"Name", typeof(string)},
                    {"Value", typeof(string)}
                }
            };

            return dt;
        }

        /// <summary>
        /// Empty table with six string columns, so every value is kept as text.
        /// </summary>
        public static System.Data.DataTable CreateCalibrationsDataTable()
        {
            System.Data.DataTable dt = new System.Data.DataTable
            {
                Columns =
                {
                    {"ColumnName", typeof(string)},
                    {"CostObjectName", typeof(string)},
                    {"InputName", typeof(string)},
                    {"TargetName", typeof(string)},
                    {"Tolerance", typeof(string)},
                    {"Iterations", typeof(string)}
                }
            };

            return dt;
        }
        #endregion

       
        #region Version Related

        /// <summary>
        /// True when folderPath holds a file named exactly like the Version entry of
        /// KbFileNamesDict, compared with case; only the top level of the folder is searched, and a
        /// missing folder makes Directory.GetFiles throw.
        /// </summary>
        public static bool HasVersionFile(string folderPath)
        {
            var files = Directory.GetFiles(folderPath).ToList();
            bool foundVersionFile = false;
            foreach (string file in files)
            {
                if (Path.GetFileName(file) == KbFileNamesDict[GlobalDefinitions.KBFileTagEnum.Version])
                {
                    foundVersionFile = true;
                    break;
                }
            }

            return foundVersionFile;
        }

        #endregion

        #region DataTable Related

        /// <summary>
        /// Reads a worksheet of the view into a cleaned DataTable named "Cost Objects", holding the
        /// view's lock throughout. Header names are trimmed, date-valued number cells can become
        /// short date strings, hidden columns and unnamed empty columns are dropped, rows with an
        /// invalid Id or no content are deleted, an optional 1-based "row" column is put first, and
        /// a RowTempId column is mapped into the calibration form and removed. A missing worksheet
        /// or a data set that is not exactly one table gives an empty table.
        /// </summary>
        public static System.Data.DataTable GetDataTableFromSpreadSheetGear(WorkbookView wv, string worksheetName, bool needRowColumn, bool removeHiddenColumn, bool convertDateToString)
        {
            System.Data.DataTable dt = new System.Data.DataTable();

            wv.GetLock();

            try
            {
                SpreadsheetGear.IWorksheet worksheet = GetWorksheet(wv, worksheetName);

                if (worksheet == null)
                {
                    return dt;
                }

                SpreadsheetGear.IRange range = worksheet.UsedRange;

                DataSet dataSet = range.GetDataSet(SpreadsheetGear.Data.GetDataFlags.ColumnHeaderNamesInFirstRow);

                if (dataSet == null || dataSet.Tables.Count != 1)
                {
                    return dt;
                }

                dt = dataSet.Tables[0].Copy();
                // The table name is fixed whatever the worksheet is called.
                dt.TableName = "Cost Objects";

                foreach (DataColumn c in dt.Columns)
                {
                    c.ColumnName = c.ColumnName.Trim();
                }

                if (convertDateToString)
                {
                    // Row 0 of the range is the header row, so sheet row i maps to table row i -
                    // 1; only number cells whose entry text parses as a date are rewritten.
                    for (int j = 0; j < range.ColumnCount; j++)
                    {
                        SpreadsheetGear.IRange cellRange = range[0, j];
                        bool hidden = removeHiddenColumn && cellRange.Columns.Hidden;
                        if (!hidden)
                        {
                            string headerString = cellRange.Text.Trim();
                            for (int i = 1; i < range.RowCount; i++)
                            {
                                SpreadsheetGear.IRange valueRange = range[i, j];

                                if (valueRange.ValueType == SpreadsheetGear.ValueType.Number && valueRange.Entry != "")
                                {
                                    DateTime value = DateTime.MinValue;

                                    if (DateTime.TryParse(valueRange.Entry, out value))
                                    {
                                        dt.Rows[i - 1][j] = value.ToShortDateString();
                                    }

                                }
                            }
                        }
                    }
                }

                for (int i = 0; i < range.ColumnCount; i++)
                {
                    // Hidden columns are removed by their header text, which is the column name in
                    // the data set.
                    if (removeHiddenColumn && range[0, i].Columns.Hidden)
                    {
                        dt.Columns.Remove(range[0, i].Value.ToString());
                    }
                }

                int totalRow = dt.Rows.Count;
                // Runs from the last column backwards so RemoveAt does not shift columns still to
                // be checked; Id is always kept, and only columns with an empty header are
                // candidates.
                for (int i = dt.Columns.Count - 1; i >= 0; i--)
                {
                    DataColumn dc = dt.Columns[i];
                    if (dc.ColumnName == "Id")
                    {
                        continue;
                    }

                    // An unnamed column is dropped only when every row holds null or whitespace in
                    // it.
                    if (range[0, i].Value == null || range[0, i].Value.ToString().Length == 0)
                    {
                        bool removeColumn = true;
                        for (int j = 0; j < totalRow; j++)
                        {
                            if (dt.Rows[j][i] != DBNull.Value && dt.Rows[j][i].ToString().Trim().Length != 0)
                            {
                                removeColumn = false;
                                break;
                            }
                        }

                        if (removeColumn)
                        {
                            dt.Columns.RemoveAt(i);
                        }
                    }
                }

                List<int> emptyRowList = new List<int>();

                // Rows are scanned bottom-up, so emptyRowList is in descending order and deleting
                // in that order does not move rows still waiting to be deleted.
                for (int i = dt.Rows.Count - 1; i >= 0; i--)
                {
                    if (dt.Columns.Contains("Id"))
                    {
                        Guid parsedId;
                        // With an Id column present, a missing or non-GUID Id marks the row for
                        // removal whatever its other cells hold.
                        if (dt.Rows[i]["Id"] == DBNull.Value || !Guid.TryParse(dt.Rows[i]["Id"].ToString(), out parsedId))
                        {
                            emptyRowList.Add(i);
                            continue;
                        }
                    }

                    bool rowIsEmpty = true;

                    for (int j = 0; j < dt.Columns.Count; j++)
                    {
                        if (dt.Rows[i][j] != DBNull.Value && dt.Rows[i][j].ToString().Trim().Length != 0)
                        {
                            rowIsEmpty = false;
                            break;
                        }
                    }

                    if (rowIsEmpty)
                    {
                        emptyRowList.Add(i);
                    }

                }

                foreach(int index in emptyRowList)
                {
                    dt.Rows[index].Delete();
                }

                // "row" is reserved for the numbering column, so a sheet that already has one is
                // rejected with an exception whether or not needRowColumn is set.
                if (dt.Columns.Contains("row"))
                {
                    throw new System.Exception("Worksheet contains 'row' column!");
                }


                if (needRowColumn)
                {
                    dt.Columns.Add("row", typeof(string));
                    // SetOrdinal(0) moves the numbering column to the front; the numbers are
                    // strings starting at "1".
                    dt.Columns["row"].SetOrdinal(0);
                    int rowNumber = 1;
                    foreach (DataRow dr in dt.Rows)
                    {
                        dr["row"] = rowNumber.ToString();
                        rowNumber += 1;
                    }
                }

                // Each row's Id is registered with the calibration form against its RowTempId
                // before that column is removed; the table must have an Id column in this case.
                if (dt.Columns.Contains("RowTempId"))
                {
                    foreach(DataRow dr in dt.Rows)
                    {
                        ApplicationSpace.CalibrateFindingsForm.AddIdMapEntry(dr["Id"].ToString(), dr["RowTempId"].ToString());
                    }
                    dt.Columns.Remove("RowTempId");
                }
            }
            finally
            {
                wv.ReleaseLock();
            }

            return dt;
        }

        /// <summary>
        /// Builds a typed copy of dt from its parsed headers. A column with a known value type
        /// keeps its full header as name and gets the mapped .NET type, an Id column becomes a Guid
        /// column, and any other column becomes a string column named by the parsed name. Values
        /// are converted by column position, empty cells stay DBNull, and a null table gives null.
        /// </summary>
        public static System.Data.DataTable GetAdjustedDataTable(System.Data.DataTable dt)
        {
            
            if (dt == null)
            {
                return null;
            }

            System.Data.DataTable adjustedDT = new System.Data.DataTable();

            foreach (DataColumn c in dt.Columns)
            {
                string name = "";
                string valueType = "";
                string unit = "";
                Kind kind = Kind.Attribute;// metric or attribute

                // DataSourceId is renamed to Id on the input table itself, so the caller's dt
                // changes; a table with both columns is rejected.
                if (c.ColumnName == "DataSourceId")
                {
                    if (dt.Columns.Contains("Id"))
                    {
                        throw new System.Exception("Contain both \"Id\" and \"DataSourceId\"!");
                    }

                    c.ColumnName = "Id";
                }

                // ParseHeader splits the header into name, value-type short name, unit and kind;
                // kind starts as Attribute here.
                ApplicationSpace.Workspace.ParseHeader(c.ColumnName, ref name, ref valueType, ref unit, ref kind);

                Type t= null;
                if (valueType != "")
                {
                    if (ApplicationSpace.Workspace.DataTypes.ShortNameToValueTypeDict.ContainsKey(valueType))
                    {
                        int valueTypeInt = ApplicationSpace.Workspace.DataTypes.ShortNameToValueTypeDict[valueType];
                        t = ApplicationSpace.Workspace.DataTypes.ValueTypeToDataTypeDict[valueTypeInt];
                        adjustedDT.Columns.Add(c.ColumnName, t);
                    }
                }
                else if (name == "Id")
                {
                    adjustedDT.Columns.Add(name, typeof(System.Guid));
                }
                else
                {
                    adjustedDT.Columns.Add(name, typeof(string));
                }
            }

            //import rows
            foreach (System.Data.DataRow row in dt.Rows)
            {
                System.Data.DataRow newRow = adjustedDT.NewRow();

                int index = 0;
                foreach (object o in row.ItemArray)
                {
                    DataColumn c = adjustedDT.Columns[index];
                    if (o == null || o.ToString().Length == 0)
                    {
                        index += 1;
                        continue;
                    }
                    if (c.DataType == typeof(string))
                    {
                        newRow[index] = o.ToString();
                    }
                    else if (c.DataType == typeof(System.Guid))
                    {
                        // The Guid constructor throws FormatException for text that is not a GUID;
                        // each Id is also registered with the calibration form.
                        System.Guid id = new System.Guid(o.ToString());
                        newRow[index] = id;
                        ApplicationSpace.CalibrateFindingsForm.AddIdMapEntry(id.ToString(), o.ToString());
                    }
                    else if (c.DataType == typeof(System.Double))
                    {
                        // Convert reads string cells in the current culture.
                        double d = Convert.ToDouble(o);
                        newRow[index] = d;
                    }
                    else if (c.DataType == typeof(System.Int64))
                    {
                        Int64 l = Convert.ToInt64(o);
                        newRow[index] = l;
                    }
                    else if (c.DataType == typeof(System.Int32))
                    {
                        Int32 l = Convert.ToInt32(o);
                        newRow[index] = l;
                    }
                    else if (c.DataType == typeof(System.DateTime))
                    {
                        string dateTimeString = o.ToString();
                        System.DateTime dt1 = System.DateTime.MinValue;

                        //first, we try to see whether the date time string will be formatted by the runtime system
                        bool converted = System.DateTime.TryParse(dateTimeString, CultureInfo.InvariantCulture, DateTimeStyles.None, out dt1);
                        if (!converted)
                        {
                            //If the formatted is converted from double type to OADate, then we will parse it in here
                            //Otherwise we will leave it as empty
                            double oaDate = 0.0;
                            // NumberStyles.None accepts digits only, so a whole serial such as
                            // 43831 parses and FromOADate turns it into 1 January 2020, while
                            // "43831.5" does not parse.
                            bool converted2 = double.TryParse(dateTimeString, NumberStyles.None, CultureInfo.InvariantCulture, out oaDate);
                            if (converted2)
                            {
                                dt1 = System.DateTime.FromOADate(oaDate);
                            }
                        }

                        // A value neither attempt could read stays MinValue, and the cell is left
                        // empty.
                        if (dt1 != System.DateTime.MinValue)
                        {
                            newRow[index] = dt1;
                        }
                    }
                    else
                    {
                        // Column types other than string, Guid, double, long, int and DateTime
                        // stop the import with an exception.
                        throw new System.Exception("Invalid data type to import");
                    }

                    index += 1;
                }

                adjustedDT.Rows.Add(newRow);
            }

            return adjustedDT;
        }



        /// <summary>
        /// Parses a column header into property name, value-type short name, unit and kind, after
        /// trimming it; the calibrated flag is set when the kind is CalibratedInput. For currency
        /// value types the unit is split further into currency unit, country id, country code and
        /// economic base date.
        /// </summary>
        public static ColumnHeaderParse ParseColumnName(string columnName)
        {
            ColumnHeaderParse parse = new ColumnHeaderParse();
            string nameFromXLSFile = "";
            string valueType = "";
            string unit = "";
            Kind kind = Kind.Undefined;

            ApplicationSpace.Workspace.ParseHeader(columnName.Trim(), ref nameFromXLSFile, ref valueType, ref unit, ref kind);

            parse.PropertyName = nameFromXLSFile;
            parse.UNC.ValueTypeShortName = valueType;
            parse.UNC.Unit = unit;
            parse.UNC.Kind = kind;


            parse.UNC.CalibColumnInfo.Calibrated = kind == GlobalDefinitions.Kind.CalibratedInput;

            if (ApplicationSpace.Workspace.DataTypes.IsCurrency(valueType))
            {
                string currencyUnit = "";
                string countryId = "";
                string countryCode = "";
                DateTime ebd = DateTime.MinValue;
                ApplicationSpace.Workspace.ParseCurrencyUnits(unit, ref currencyUnit, ref countryId, ref countryCode, ref ebd);
                parse.UNC.Unit = currencyUnit;
                parse.UNC.CountryCode = countryCode;
                parse.UNC.CountryId = countryId;
                parse.UNC.EconomicBaseYear = ebd;
            }
            return parse;
        }

        #endregion

        #region Basic Methods

        /// <summary>
        /// sd divided by mean, or NaN when mean is 0; the sign follows the mean, so sd 2 with mean
        /// 8 gives 0.25 and with mean -8 gives -0.25.
        /// </summary>
        public static double GetCoefficientOfVariation(double sd, double mean)
        {
            if (mean == 0)
            {
                return Double.NaN;
            }

            return sd / mean;

        }

        /// <summary>
        /// True when any item equals searchString ignoring case, so "cost" matches "Cost"; a null
        /// list or null searchString gives false.
        /// </summary>
        public static bool ListContainsInCaseSensitive(List<string> list, string searchString)
        {
            if (list == null || searchString == null)
            {
                return false;
            }

            foreach (string s in list)
            {
                if (string.Compare(s, searchString, true) == 0)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Median of values; a copy is sorted, so the caller's array keeps its order. An odd count
        /// takes the middle value ([5, 1, 3] gives 3), an even count averages the two middle values
        /// ([4, 1, 3, 2] sorts to [1, 2, 3, 4] and gives 2.5), and null or empty input gives 0.
        /// </summary>
        public static double GetMedianValue(double[] values)
        {
            double median = 0;
            if (values == null)
            {
                return median;
            }

            int count = values.Count();
            if (count == 0)
            {
                return median;
            }

            if (count == 1)
            {
                median = values[0];
                return median;
            }

            double[] sortedValues = new double[count];
            values.CopyTo(sortedValues, 0);
            Array.Sort(sortedValues);

            int middleIndex;
            if (count % 2 == 0)
            {
                middleIndex = count / 2 - 1;
                median = (sortedValues[middleIndex] + sortedValues[middleIndex + 1]) / 2;
            }
            else
            {
                middleIndex = (count - 1) / 2;
                median = sortedValues[middleIndex];
            }

            return median;
        }
        #endregion

        #region Search RelatedMethods
        /// <summary>
        /// Sets or adds the condition for parentItem in the workspace's tree-view filter conditions
        /// and then runs a search. An existing key gets a copy of childItem, but a new key stores
        /// parentItem and childItem themselves, so later edits to those objects change the stored
        /// condition.
        /// </summary>
        public static void UpdateFilterConditionAndSearch(ParentItem parentItem, ChildItem childItem)
        {
            if (ApplicationSpace.Workspace.TreeViewFilterConditions.Conditions.ContainsKey(parentItem))
            {
                ApplicationSpace.Workspace.TreeViewFilterConditions.Conditions[parentItem] = childItem.Copy();
            }
            else
            {
                ApplicationSpace.Workspace.TreeViewFilterConditions.Conditions.Add(parentItem, childItem);
            }

            // Assigning the property to itself runs its setter with the updated object before the
            // search starts.
            ApplicationSpace.Workspace.TreeViewFilterConditions = ApplicationSpace.Workspace.TreeViewFilterConditions;

            ApplicationSpace.SearchUserControl.DoSearch();
        }

        #endregion

        #region Temporal Related Methods

        /// <summary>
        /// Reads the TemporalDataValue children of node's TemporalDataValues element as
        /// invariant-culture doubles in document order; a missing wrapper gives an empty list and a
        /// non-numeric value throws.
        /// </summary>
        public static List<double> GetTemporalDataValues(XmlNode node)
        {
            List<double> list = new List<double>();

            //<DependentVariableOption>
            //  <TemporalDataValues>
            //    <TemporalDataValue>0</TemporalDataValue>
            //    <TemporalDataValue>1</TemporalDataValue>
            //    <TemporalDataValue>2</TemporalDataValue>
            //    <TemporalDataValue>3</TemporalDataValue>
            //  </TemporalDataValues>
            //</DependentVariableOption>

            XmlNode valuesNode = node.SelectSingleNode("TemporalDataValues");
            if (valuesNode != null)
            {
                XmlNodeList valueNodeList = valuesNode.SelectNodes("TemporalDataValue");
                foreach (XmlNode n in valueNodeList)
                {
                    double d = Convert.ToDouble(n.InnerText, CultureInfo.InvariantCulture);
                    list.Add(d);
                }
            }

            return list;
        }

        /// <summary>
        /// Writes the values in the layout GetTemporalDataValues reads; an empty list writes
        /// nothing, which reads back as an empty list.
        /// </summary>
        public static void WriteTemporalDataValues(XmlWriter writer, List<double> values)
        {
            if (values.Count == 0)
            {
                return;
            }

            writer.WriteStartElement("TemporalDataValues");
            foreach (double d in values)
            {
                GlobalDefinitions.WriteXMLElementValue(writer, "TemporalDataValue", d);
            }
            writer.WriteEndElement();
        }

        #endregion

        #region XML Method
        /// <summary>
        /// Writes one element holding a typed value. A null writer, empty name or null value writes
        /// nothing; a Guid is written as its string, a DateTime as yyyy-MM-dd (the pattern
        /// GetDateNodeValue expects), and DateTime.MinValue is skipped entirely. Other values go
        /// through XmlWriter.WriteValue, which formats them the XML Schema way, independent of
        /// culture.
        /// </summary>
        public static void WriteXMLElementValue(XmlWriter writer, string elementName, object elementValue)
        {
            if (writer == null || string.IsNullOrEmpty(elementName) || elementValue == null)
            {
                return;
            }

            if (elementValue.GetType() == typeof(System.Guid))
            {
                elementValue = elementValue.ToString();
            }
            else if (elementValue.GetType() == typeof(System.DateTime))
            {
                System.DateTime datetime = (System.DateTime)elementValue;
                if (datetime == DateTime.MinValue)
                {
                    return;
                }

                elementValue = datetime.ToString("yyyy-MM-dd");
            }

            writer.WriteStartElement(elementName);
            writer.WriteValue(elementValue);
            writer.WriteEndElement();
        }

        #endregion

        #region String process

        /// <summary>
        /// Removes every CR and LF, joining lines with no space, so "a\r\nb" becomes "ab"; null
        /// stays null.
        /// </summary>
        public static string RemoveCarriageReturn(string source)
        {
            if (source == null)
            {
                return null;
            }

            return source.Replace("\r\n", "").Replace("\r", "").Replace("\n", "");
        }

        /// <summary>
        /// Treats the last character of source as a closing parenthesis and walks back to the "("
        /// that matches it, returning its index, or -1 when there is none or source is empty. For
        /// "f(a(b))" the walk meets ")" at 5 (depth 2), "(" at 3 (depth 1) and "(" at 1 (depth 0),
        /// so it returns 1. The last character itself is not examined.
        /// </summary>
        public static int FindMatchingOpenParenPos(string source)
        {
            if (string.IsNullOrEmpty(source))
            {
                return -1;
            }

            int index = source.Length - 1;
            int parenCount = 1;

            // Testing index > 0 before the decrement still lets position 0 be examined before the
            // loop stops.
            while (parenCount > 0 && index > 0)
            {
                index--;
                char c = source[index];
                if (c == '(')
                {
                    parenCount--;
                }
                else if (c == ')')
                {
                    parenCount++;

                }
            }

            // A depth still above zero means the start of the string was reached without a match.
            if (parenCount > 0)
            {
                return -1;
            }

            return index;
        }




        #endregion

        #region Chart

        /// <summary>
        /// Empties the chart: the first title's text, both axis titles, and the axis limits set to
        /// NaN so the chart chooses them again, then all series are removed. A null chart or an
        /// index outside the chart areas does nothing, and only the given area's axes are reset.
        /// </summary>
        public static void ClearChart(Chart chart, int chartAreaIndex)
        {
            if (null == chart || chartAreaIndex < 0)
            {
                return;
            }

            if (chart.ChartAreas.Count <= chartAreaIndex)
            {
                return;
            }

            
            if (chart.Titles.Count > 0)
            {
                chart.Titles[0].Text = "";
            }

            ChartArea chartArea = chart.ChartAreas[chartAreaIndex]; 
            chartArea.AxisX.Title = "";
            chartArea.AxisX.Minimum = double.NaN;
            chartArea.AxisX.Maximum = double.NaN;

            chartArea.AxisY.Title = "";
            chartArea.AxisY.Minimum = double.NaN;
            chartArea.AxisY.Maximum = double.NaN;

            if (chart.Series != null)
            {
                chart.Series.Clear();
            }
        }

        /// <summary>
        /// Sets the label format "N" plus the decimal count on the chosen axes of every chart area;
        /// with 2 decimals 1234.5 is labelled 1,234.50 in a culture that groups with commas.
        /// </summary>
        public static void SetChartAxisDecimal(Chart chart, uint numberofDecimals, GlobalDefinitions.ChartAxisEnum chartAxisEnum)
        {
            string format = string.Format("N{0}", numberofDecimals);

            foreach (var ca in chart.ChartAreas)
            {
                if (chartAxisEnum == ChartAxisEnum.Both)
                {
                    ca.AxisX.LabelStyle.Format = format;
                    ca.AxisY.LabelStyle.Format = format;
                }
                else if (chartAxisEnum == ChartAxisEnum.XAxis)
                {
                    ca.AxisX.LabelStyle.Format = format;
                }
                else if (chartAxisEnum == ChartAxisEnum.YAxis)
                {
                    ca.AxisY.LabelStyle.Format = format;
                }
            }
        }

        #endregion

        #region Application Paths Processing

        /// <summary>
        /// Returns the AppDataPath value from the current user's registry key for this application
        /// version when it exists and is not empty, otherwise the roaming application data folder.
        /// The key name includes the major and minor version, so each version has its own setting.
        /// </summary>
        public static string GetAppDataPath()
        {
            string fullRegistryPath = @"Software\TorsaNo\TruePlanning_" + ApplicationSpace.ApplicationInfo.MajorVersion + @"_" + ApplicationSpace.ApplicationInfo.MinorVersion;
            Microsoft.Win32.RegistryKey key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(fullRegistryPath);
            object value = key != null ? key.GetValue("AppDataPath", "") : null;

            string appDataPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
            if (value != null && value.ToString() != "")
            {
                appDataPath = value.ToString();
            }

            return appDataPath;
        }

        /// <summary>
        /// Application folder below the app-data path, joined with a backslash.
        /// </summary>
        public static string GetApplicationInAppDataPath()
        {
            return GetAppDataPath() + @"\" + ApplicationSpace.ApplicationInfo.GetTruePlanningName();
        }

        /// <summary>
        /// DataSet folder inside that application folder.
        /// </summary>
        public static string GetEvroRixDatasetPath()
        {
            return GetApplicationInAppDataPath() + @"\DataSet";
        }

        #endregion
    }
}
