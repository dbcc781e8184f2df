/*
 * Moves cost objects between the main grid and the Windows clipboard. CopyMainDataGridRow
 * serializes the selected cost object and the project's attribute definitions to XML, adds a
 * length header, and stores the result under a private format alongside plain grid text. Paste
 * reads that format back and rebuilds cost objects in the project's temporary containers and tree.
 * It then builds a string DataTable and a normalization dictionary from them and calls the import
 * engine. Copy only forwards Ctrl+C to the grid last highlighted on the active docked page.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Xml;

namespace EvroRix
{
    public class ClipboardEngine
    {
        /// <summary>
        /// Private clipboard format name, written by CopyMainDataGridRow and read by Paste; both
        /// must use the same value for a copy to paste back.
        /// </summary>
        private static string m_clipboardFormat = "{51DA81C3-EC6A-4840-B6C9-9DC7A769815F}";

        /// <summary>
        /// Returns null for null input, otherwise writes s as XML text through an indenting
        /// XmlWriter. CloseOutput keeps its default of false, so disposing the writer flushes
        /// without closing the stream, which comes back with Position at its end and must be
        /// rewound before reading.
        /// </summary>
        public static MemoryStream GenerateMemoryStreamFromString(string s)
        {
            if (s == null)
            {
                return null;
            }
            MemoryStream stream = new MemoryStream();
            XmlWriterSettings xmlWriterSettings = new XmlWriterSettings();
            xmlWriterSettings.Indent = true;
            using (XmlWriter writer = XmlWriter.Create(stream, xmlWriterSettings))
            {
                writer.WriteString(s);
            }
            return stream;
        }

        /// <summary>
        /// Does nothing unless the selected row's id is in CostObjects and is also found under the
        /// first root of CostObjectIdTree, so that tree needs at least one root node. withChildren
        /// goes straight to CostObject.ToXML.
        /// </summary>
        public static void CopyMainDataGridRow(bool withChildren)
        {
            Guid selectedRowId = ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedRowId;
            if (!ApplicationSpace.Workspace.Project.CostObjects.Contains(selectedRowId))
            {
                return;
            }
            if (ApplicationSpace.Workspace.Project.GetTreeNode(ApplicationSpace.Workspace.Project.CostObjectIdTree.Nodes[0], selectedRowId.ToString()) == null)
            {
                return;
            }
            string XmlString = "";
            // No byte order mark, so decoding ms with Encoding.UTF8 below gives the XML text
            // without a leading U+FEFF.
            Encoding utf8 = new UTF8Encoding(false);
            XmlWriterSettings xmlWriterSettings = new XmlWriterSettings();
            xmlWriterSettings.Indent = true;
            xmlWriterSettings.Encoding = utf8;
            using (MemoryStream ms = new MemoryStream())
            {
                using (XmlWriter writer = XmlWriter.Create(ms, xmlWriterSettings))
                {
                    writer.WriteStartDocument(true);
                    // The root CostObjects element holds the attribute definitions first and then
                    // the cost object, the shape Paste finds with SelectSingleNode("CostObjects").
                    writer.WriteStartElement("CostObjects");
                    ApplicationSpace.Workspace.Project.AttributeDefinitions.ToXML(writer);
                    ((CostObject)ApplicationSpace.Workspace.Project.CostObjects[selectedRowId]).ToXML(writer, withChildren);
                    writer.WriteEndElement();
                    writer.WriteEndDocument();
                }
                XmlString = Encoding.UTF8.GetString(ms.ToArray());
            }
            // Length header counting UTF-16 characters of XmlString, not bytes. Under 255 it is
            // one byte: 200 characters gives 0xC8. From 255 to 65533 it is FF FE FF FF plus a
            // 2-byte count: 1000 gives FF FE FF FF E8 03 on a little-endian machine, since
            // BitConverter uses machine byte order. Larger counts use FF FE FF FF FF FF plus a
            // 4-byte count.
            List<byte> list = new List<byte>();
            if (XmlString.Length < 255)
            {
                list.Add((byte)(ushort)XmlString.Length);
            }
            else if (XmlString.Length < 65534)
            {
                list.Add(byte.MaxValue);
                list.Add(254);
                list.Add(byte.MaxValue);
                list.Add(byte.MaxValue);
                byte[] lengthBytes = BitConverter.GetBytes((ushort)XmlString.Length);
                list.AddRange(lengthBytes);
            }
            else if ((uint)XmlString.Length < uint.MaxValue)
            {
                list.Add(byte.MaxValue);
                list.Add(254);
                list.Add(byte.MaxValue);
                list.Add(byte.MaxValue);
                list.Add(byte.MaxValue);
                list.Add(byte.MaxValue);
                byte[] lengthBytes = BitConverter.GetBytes((uint)XmlString.Length);
                list.AddRange(lengthBytes);
            }
            else
            {
                ApplicationSpace.EvroRixMessageBox.Show("The object is too large to copy!");
            }
            // The payload after the header is UTF-16 (Encoding.Unicode), not the UTF-8 the XML was
            // written in; Paste decodes with Encoding.Unicode to match.
            byte[] bytes = Encoding.Unicode.GetBytes(XmlString);
            list.AddRange(bytes);
            MemoryStream embeddedStream = new MemoryStream(list.ToArray());
            DataObject dataObject = new DataObject();
            // The private format serves pasting back into this application; the grid's current
            // selection as Unicode text serves other programs.
            dataObject.SetData(m_clipboardFormat, embeddedStream);
            dataObject.SetData(DataFormats.UnicodeText, ApplicationSpace.MainDataGridUserControl.GetDataGridView().GetClipboardContent().GetText(TextDataFormat.UnicodeText));
            Clipboard.SetDataObject(dataObject);
        }

        /// <summary>
        /// The grid is looked up by the active page's UniqueName; with no active page or no grid
        /// recorded for it, nothing happens.
        /// </summary>
        public static void Copy()
        {
            if (ApplicationSpace.MainForm.GetKryptonDockableWorkspace().ActivePage == null)
            {
                return;
            }
            string uniqueName = ApplicationSpace.MainForm.GetKryptonDockableWorkspace().ActivePage.UniqueName;
            if (ApplicationSpace.Workspace.LastHighlightedDGVInControlsDict.ContainsKey(uniqueName))
            {
                GlobalDefinitions.CtrlCPressed(ApplicationSpace.Workspace.LastHighlightedDGVInControlsDict[uniqueName]);
            }
        }

        /// <summary>
        /// Any exception from decoding, XML parsing, cost object loading or import is caught and
        /// shown as a message box instead of propagating.
        /// </summary>
        public void Paste()
        {
            try
            {
                IDataObject dataObject = Clipboard.GetDataObject();
                string XmlString = "";
                // Only the private format is accepted; plain text alone on the clipboard yields
                // the "Nothing to Retrieve" message.
                if (dataObject.GetDataPresent(m_clipboardFormat))
                {
                    MemoryStream memoryStream = (MemoryStream)dataObject.GetData(m_clipboardFormat);
                    XmlString = Encoding.Unicode.GetString(memoryStream.ToArray());
                    // The header bytes decode as characters ahead of the XML, and cutting at the
                    // first '<' drops them. A result of 0 means there is nothing to drop, and -1
                    // leaves the string for LoadXml to reject.
                    int xmlStart = XmlString.IndexOf("<");
                    if (xmlStart > 0)
                    {
                        XmlString = XmlString.Substring(xmlStart);
                    }
                }
                else
                {
                    ApplicationSpace.EvroRixMessageBox.Show("Nothing to Retrieve!!!");
                    return;
                }
                // The Temp* containers below are only added to, never replaced, so this must run
                // before any of them is filled.
                ApplicationSpace.Workspace.Project.ClearTempContainers();
                XmlDocument xmlDocument = new XmlDocument();
                xmlDocument.LoadXml(XmlString);
                // Two shapes are accepted: a Projects/Project document, whose project-level
                // AttributeDefinitions load here, and the bare CostObjects root that
                // CopyMainDataGridRow writes. The root CostObjects element is preferred when both
                // could match.
                XmlNode projectNode = xmlDocument.SelectSingleNode("Projects/Project");
                if (projectNode != null)
                {
                    XmlNode attributeDefinitionsNode = projectNode.SelectSingleNode("AttributeDefinitions");
                    ApplicationSpace.Workspace.Project.TempAttributeDefinitions.FromXML(attributeDefinitionsNode);
                }
                XmlNode costObjectsNode = xmlDocument.SelectSingleNode("CostObjects");
                if (costObjectsNode == null)
                {
                    costObjectsNode = xmlDocument.SelectSingleNode("Projects/Project/CostObjects");
                    if (costObjectsNode == null)
                    {
                        return;
                    }
                }
                // Definitions nested in the CostObjects element load into the same
                // TempAttributeDefinitions, after any project-level ones.
                XmlNode costObjectsAttributeDefinitionsNode = costObjectsNode.SelectSingleNode("AttributeDefinitions");
                ApplicationSpace.Workspace.Project.TempAttributeDefinitions.FromXML(costObjectsAttributeDefinitionsNode);
                // HandleCostObject adds pasted objects under Nodes[0], so an empty temp tree first
                // gets a placeholder root named by a fresh GUID; an existing root is reused.
                if (ApplicationSpace.Workspace.Project.TempCostObjectIdTree.Nodes.Count == 0)
                {
                    TreeNode node = new TreeNode
                    {
                        Text = Guid.NewGuid().ToString()
                    };
                    ApplicationSpace.Workspace.Project.TempCostObjectIdTree.Nodes.Add(node);
                }
                // Order matters: the temp containers must be filled before the lowercase name
                // update and the table build, and the table must be in ImportOptions before Import
                // runs.
                HandleCostObjects(costObjectsNode, ApplicationSpace.Workspace.Project.TempCostObjectIdTree.Nodes[0]);
                ApplicationSpace.Workspace.Project.UpdateLowerCaseLongNameToUNCInTempContainers();
                ApplicationSpace.Workspace.ImportOptions.DataTable = GenerateDataTableForValidation();
                ApplicationSpace.ImportEngine.Import();
            }
            catch (Exception ex)
            {
                ApplicationSpace.EvroRixMessageBox.Show(ex.Message);
            }
        }

        /// <summary>
        /// Only direct CostObject children are visited here; deeper levels are reached through
        /// HandleCostObject's recursion.
        /// </summary>
        private void HandleCostObjects(XmlNode costObjectsNode, TreeNode parentTreeNode)
        {
            foreach (XmlNode item in costObjectsNode.SelectNodes("CostObject"))
            {
                HandleCostObject(item, parentTreeNode);
            }
        }

        /// <summary>
        /// Stores the object in TempCostObjects under its Id and adds a node named by that Id under
        /// parentTreeNode. A nested CostObjects element recurses with the new node as parent, so
        /// the temp tree mirrors the XML: a parent with two children becomes one node holding two
        /// child nodes.
        /// </summary>
        private void HandleCostObject(XmlNode costObjectNode, TreeNode parentTreeNode)
        {
            CostObject costObject = new CostObject();
            costObject.FromXML(costObjectNode);
            TreeNode node = new TreeNode
            {
                Text = costObject.Id.ToString()
            };
            parentTreeNode.Nodes.Add(node);
            ApplicationSpace.Workspace.Project.TempCostObjects.Add(costObject.Id, costObject);
            XmlNode xmlNode = costObjectNode.SelectSingleNode("CostObjects");
            if (xmlNode != null)
            {
                HandleCostObjects(xmlNode, node);
            }
        }

        /// <summary>
        /// The header is the conflict-adjusted name with unit information appended in place from
        /// data type, units, country and eby.
        /// </summary>
        private string GetAdjustedColumnNameWithUnits(string name, string dataType, string units, string countryId, DateTime eby, GlobalDefinitions.Kind kind)
        {
            string text = ApplicationSpace.Workspace.AdjustColumnNameForConfliction(name, kind);
            ApplicationSpace.Workspace.AddUNCInfoToAdjustedColumnName(ref text, dataType, units, countryId, eby, kind);
            return text;
        }

        /// <summary>
        /// A column is added, typed string, only the first time a lowercase conflict-adjusted name
        /// appears, and its ordinal is recorded. Units are not part of the key, so a later item
        /// with the same name and kind but other units, or other letter case, reuses the first
        /// column and its header.
        /// </summary>
        private void UpdateLongNameLowerCaseToColumnIndexDict(DataTable dt, Dictionary<string, int> longNameLowerCaseToColumnIndexDict, string name, string dataType, string units, string countryIdString, DateTime eby, GlobalDefinitions.Kind coProperty)
        {
            string key = ApplicationSpace.Workspace.AdjustColumnNameForConfliction(name, coProperty).ToLower();
            if (!longNameLowerCaseToColumnIndexDict.ContainsKey(key))
            {
                string columnName = GetAdjustedColumnNameWithUnits(name, dataType, units, countryIdString, eby, coProperty);
                DataColumn dataColumn = dt.Columns.Add(columnName, typeof(string));
                longNameLowerCaseToColumnIndexDict.Add(key, dataColumn.Ordinal);
            }
        }

        /// <summary>
        /// Adds one entry to TempNormalizeDict, keyed by the lowercase conflict-adjusted name and
        /// then by cost object Id. An empty Country or an unknown country id leaves CountryCode
        /// unset, and non-numeric Country text makes Convert.ToInt32 throw FormatException. The
        /// inner Dictionary.Add throws if this cost object already has an entry under that key.
        /// </summary>
        private void UpdateInputInProjectNormalizeContainer(string columnName, CostObject co, CostObjectInput input)
        {
            string key = ApplicationSpace.Workspace.AdjustColumnNameForConfliction(input.Name, GlobalDefinitions.Kind.Input);
            UnitConversion unitConversion = new UnitConversion();
            unitConversion.ValueTypeShortName = input.DataType;
            unitConversion.Unit = input.Units;
            unitConversion.Value = input.UserValue.Total;
            if (input.Country != "")
            {
                Country country = ApplicationSpace.Workspace.Countries.GetCountry(Convert.ToInt32(input.Country));
                if (country != null)
                {
                    unitConversion.CountryCode = country.CountryCode;
                }
            }
            unitConversion.EconomicBaseYear = input.EconomicBaseYear;
            unitConversion.Kind = GlobalDefinitions.Kind.Input;
            if (ApplicationSpace.Workspace.Project.TempNormalizeDict.ContainsKey(key.ToLower()))
            {
                ApplicationSpace.Workspace.Project.TempNormalizeDict[key.ToLower()].Add(co.Id, unitConversion);
                return;
            }
            Dictionary<Guid, UnitConversion> dictionary = new Dictionary<Guid, UnitConversion>();
            dictionary.Add(co.Id, unitConversion);
            ApplicationSpace.Workspace.Project.TempNormalizeDict.Add(key.ToLower(), dictionary);
        }

        /// <summary>
        /// Same as the input variant, but it takes CalculatedValue.Total, uses OutputYear as the
        /// base year, and keys and tags the entry with Kind.Metric as the output columns are.
        /// </summary>
        private void UpdateOutputInProjectNormalizeContainer(string columnName, CostObject co, CostObjectOutput output)
        {
            string key = ApplicationSpace.Workspace.AdjustColumnNameForConfliction(output.Name, GlobalDefinitions.Kind.Metric);
            UnitConversion unitConversion = new UnitConversion();
            unitConversion.ValueTypeShortName = output.DataType;
            unitConversion.Unit = output.Units;
            unitConversion.Value = output.CalculatedValue.Total;
            if (output.Country != "")
            {
                Country country = ApplicationSpace.Workspace.Countries.GetCountry(Convert.ToInt32(output.Country));
                if (country != null)
                {
                    unitConversion.CountryCode = country.CountryCode;
                }
            }
            unitConversion.EconomicBaseYear = output.OutputYear;
            unitConversion.Kind = GlobalDefinitions.Kind.Metric;
            if (ApplicationSpace.Workspace.Project.TempNormalizeDict.ContainsKey(key.ToLower()))
            {
                ApplicationSpace.Workspace.Project.TempNormalizeDict[key.ToLower()].Add(co.Id, unitConversion);
                return;
            }
            Dictionary<Guid, UnitConversion> dictionary = new Dictionary<Guid, UnitConversion>();
            dictionary.Add(co.Id, unitConversion);
            ApplicationSpace.Workspace.Project.TempNormalizeDict.Add(key.ToLower(), dictionary);
        }

        /// <summary>
        /// Name and data type come from the definition, while units, value, country and base year
        /// come from the cost object's own attribute.
        /// </summary>
        private void UpdateAttributeInProjectNormalizeContainer(string columnName, CostObject co, CostObjectAttribute attribute, AttributeDefinition attDef)
        {
            string key = ApplicationSpace.Workspace.AdjustColumnNameForConfliction(attDef.Name, GlobalDefinitions.Kind.Attribute);
            UnitConversion unitConversion = new UnitConversion();
            unitConversion.ValueTypeShortName = attDef.DataType;
            unitConversion.Unit = attribute.Units;
            unitConversion.Value = attribute.UserValue.Total;
            if (attribute.Country != "")
            {
                Country country = ApplicationSpace.Workspace.Countries.GetCountry(Convert.ToInt32(attribute.Country));
                if (country != null)
                {
                    unitConversion.CountryCode = country.CountryCode;
                }
            }
            unitConversion.EconomicBaseYear = attribute.EconomicBaseYear;
            unitConversion.Kind = GlobalDefinitions.Kind.Attribute;
            if (ApplicationSpace.Workspace.Project.TempNormalizeDict.ContainsKey(key.ToLower()))
            {
                ApplicationSpace.Workspace.Project.TempNormalizeDict[key.ToLower()].Add(co.Id, unitConversion);
                return;
            }
            Dictionary<Guid, UnitConversion> dictionary = new Dictionary<Guid, UnitConversion>();
            dictionary.Add(co.Id, unitConversion);
            ApplicationSpace.Workspace.Project.TempNormalizeDict.Add(key.ToLower(), dictionary);
        }

        /// <summary>
        /// Uses two passes over TempCostObjects. The first creates every column, so the second can
        /// fill each row by ordinal and also record each value in TempNormalizeDict. Columns are
        /// the four fixed ones plus one per distinct input, output or attribute name.
        /// </summary>
        private DataTable GenerateDataTableForValidation()
        {
            Dictionary<string, int> longNameLowerCaseToColumnIndexDict = new Dictionary<string, int>();
            DataTable dataTable = new DataTable();
            dataTable.TableName = "Cost Objects";
            dataTable.Columns.Add("Id", typeof(string));
            dataTable.Columns.Add("Name", typeof(string));
            dataTable.Columns.Add("Definition Name", typeof(string));
            dataTable.Columns.Add("Worksheet Set", typeof(string));
            IDictionaryEnumerator costObjectEnumerator = ApplicationSpace.Workspace.Project.TempCostObjects.GetEnumerator();
            while (costObjectEnumerator.MoveNext())
            {
                CostObject costObject = (CostObject)costObjectEnumerator.Value;
                IDictionaryEnumerator inputEnumerator = costObject.Inputs.GetEnumerator();
                while (inputEnumerator.MoveNext())
                {
                    CostObjectInput input = (CostObjectInput)inputEnumerator.Value;
                    UpdateLongNameLowerCaseToColumnIndexDict(dataTable, longNameLowerCaseToColumnIndexDict, input.Name, input.DataType, input.Units, input.Country, input.EconomicBaseYear, GlobalDefinitions.Kind.Input);
                }
                IDictionaryEnumerator outputEnumerator = costObject.Outputs.GetEnumerator();
                while (outputEnumerator.MoveNext())
                {
                    CostObjectOutput output = (CostObjectOutput)outputEnumerator.Value;
                    UpdateLongNameLowerCaseToColumnIndexDict(dataTable, longNameLowerCaseToColumnIndexDict, output.Name, output.DataType, output.Units, output.Country, output.OutputYear, GlobalDefinitions.Kind.Metric);
                }
                IDictionaryEnumerator attributeEnumerator = costObject.Attributes.GetEnumerator();
                while (attributeEnumerator.MoveNext())
                {
                    CostObjectAttribute costObjectAttribute = (CostObjectAttribute)attributeEnumerator.Value;
                    // The definition is found by InternalName, which is why Paste loads
                    // TempAttributeDefinitions before building this table.
                    AttributeDefinition attributeDefinition = (AttributeDefinition)ApplicationSpace.Workspace.Project.TempAttributeDefinitions[costObjectAttribute.InternalName];
                    UpdateLongNameLowerCaseToColumnIndexDict(dataTable, longNameLowerCaseToColumnIndexDict, attributeDefinition.Name, attributeDefinition.DataType, costObjectAttribute.Units, costObjectAttribute.Country, costObjectAttribute.EconomicBaseYear, GlobalDefinitions.Kind.Attribute);
                }
            }
            // Reset rewinds the same enumerator so the second pass visits the same cost objects
            // again.
            costObjectEnumerator.Reset();
            while (costObjectEnumerator.MoveNext())
            {
                CostObject costObject = (CostObject)costObjectEnumerator.Value;
                DataRow dataRow = dataTable.NewRow();
                dataRow["Id"] = costObject.Id.ToString();
                dataRow["Name"] = costObject.Name;
                dataRow["Definition Name"] = costObject.DefinitionName;
                dataRow["Worksheet Set"] = costObject.WorksheetSet;
                IDictionaryEnumerator inputEnumerator = costObject.Inputs.GetEnumerator();
                while (inputEnumerator.MoveNext())
                {
                    CostObjectInput input = (CostObjectInput)inputEnumerator.Value;
                    string key = ApplicationSpace.Workspace.AdjustColumnNameForConfliction(input.Name, GlobalDefinitions.Kind.Input).ToLower();
                    // The key was registered in the first pass, so this always finds the column,
                    // even when this input's units differ from the header's.
                    int columnIndex = longNameLowerCaseToColumnIndexDict[key];
                    string columnName = dataTable.Columns[columnIndex].ColumnName;
                    dataRow[columnIndex] = input.UserValue.GenerateTotalWithTemporalDataString(input.DataType);
                    UpdateInputInProjectNormalizeContainer(columnName, costObject, input);
                }
                IDictionaryEnumerator outputEnumerator = costObject.Outputs.GetEnumerator();
                while (outputEnumerator.MoveNext())
                {
                    CostObjectOutput output = (CostObjectOutput)outputEnumerator.Value;
                    string key = ApplicationSpace.Workspace.AdjustColumnNameForConfliction(output.Name, GlobalDefinitions.Kind.Metric).ToLower();
                    int columnIndex = longNameLowerCaseToColumnIndexDict[key];
                    string columnName = dataTable.Columns[columnIndex].ColumnName;
                    // Data types compare case-insensitively. Dates are rewritten for the current
                    // culture and Text is kept as is. Other values parse with the invariant
                    // culture and are written back in the current one, so "1234.5" becomes
                    // "1234,5" under a comma-decimal culture, and text that fails to parse is
                    // kept.
                    if (string.Compare(output.DataType, "Date", true) == 0)
                    {
                        dataRow[columnIndex] = GlobalDefinitions.ConvertDateString(output.CalculatedValue.Total, CultureInfo.CurrentCulture);
                    }
                    else if (string.Compare(output.DataType, "Text", true) == 0)
                    {
                        dataRow[columnIndex] = output.CalculatedValue.Total;
                    }
                    else
                    {
                        double result = default(double);
                        if (double.TryParse(output.CalculatedValue.Total, NumberStyles.Any, CultureInfo.InvariantCulture, out result))
                        {
                            dataRow[columnIndex] = result.ToString();
                        }
                        else
                        {
                            dataRow[columnIndex] = output.CalculatedValue.Total;
                        }
                    }
                    UpdateOutputInProjectNormalizeContainer(columnName, costObject, output);
                }
                IDictionaryEnumerator attributeEnumerator = costObject.Attributes.GetEnumerator();
                while (attributeEnumerator.MoveNext())
                {
                    CostObjectAttribute costObjectAttribute = (CostObjectAttribute)attributeEnumerator.Value;
                    AttributeDefinition attributeDefinition = (AttributeDefinition)ApplicationSpace.Workspace.Project.TempAttributeDefinitions[costObjectAttribute.InternalName];
                    string key = ApplicationSpace.Workspace.AdjustColumnNameForConfliction(attributeDefinition.Name, GlobalDefinitions.Kind.Attribute).ToLower();
                    int columnIndex = longNameLowerCaseToColumnIndexDict[key];
                    string columnName = dataTable.Columns[columnIndex].ColumnName;
                    // Same Date, Text and numeric handling as for outputs, driven by the
                    // definition's data type.
                    if (string.Compare(attributeDefinition.DataType, "Date", true) == 0)
                    {
                        dataRow[columnIndex] = GlobalDefinitions.ConvertDateString(costObjectAttribute.UserValue.Total, CultureInfo.CurrentCulture);
                    }
                    else if (string.Compare(attributeDefinition.DataType, "Text", true) == 0)
                    {
                        dataRow[columnIndex] = costObjectAttribute.UserValue.Total;
                    }
                    else
                    {
                        double result = default(double);
                        if (double.TryParse(costObjectAttribute.UserValue.Total, NumberStyles.Any, CultureInfo.InvariantCulture, out result))
                        {
                            dataRow[columnIndex] = result.ToString();
                        }
                        else
                        {
                            dataRow[columnIndex] = costObjectAttribute.UserValue.Total;
                        }
                    }
                    UpdateAttributeInProjectNormalizeContainer(columnName, costObject, costObjectAttribute, attributeDefinition);
                }
                dataTable.Rows.Add(dataRow);
            }
            // Id becomes the primary key, so rows can be found by their Id string, for example
            // with Rows.Find.
            dataTable.PrimaryKey = new DataColumn[1]
            {
                dataTable.Columns["Id"]
            };
            return dataTable;
        }
    }
}
