/*
 * Holds the state of one project: open and dirty flags, the current action and message mode, the
 * unit conversions for a column being converted, and two parallel sets of containers, main and
 * temp. Each set holds a cost-object tree, cost objects keyed by Guid, attribute definitions and
 * maps from lowercase names to UnitConversion. Data is staged in the temp set, and
 * UpdateLowerCaseLongNameToUNCInTempContainers fills the temp name maps from the temp cost
 * objects. AddTempConatainersToMainContainers then merges the staged entries into the main set.
 * GetMangledColumnName appends kind suffixes so that columns of different kinds sharing one name
 * stay distinct, and GetUnMangledColumnName and GetUnitConversionByColumnName strip those suffixes
 * again. Several methods read the workspace's current project through ApplicationSpace rather than
 * this instance, so they see this object's data only when it is that project.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Windows.Forms;

namespace EvroRix
{
	public class Project
	{
		/// <summary>
		/// Written only through the IsDirty setter's gates or reset directly by SetDefaultValues.
		/// </summary>
		private bool m_isDirty = false;
		private bool m_isOpen = false;
		private string m_name = "";
		private GlobalDefinitions.ProjectActionEnum m_projectActionEnum = GlobalDefinitions.ProjectActionEnum.Search;
		private GlobalDefinitions.MessageEnum m_messageEnum = GlobalDefinitions.MessageEnum.BroadCastMessage;
		private GlobalDefinitions.MainDataSourceEnum m_mainDataSourceEnum = GlobalDefinitions.MainDataSourceEnum.MainData;
		/// <summary>
		/// This list and the next are emptied whenever IsOpen is set to false.
		/// </summary>
		private List<string> m_independentVariableToCheckList = new List<string>();
		private List<string> m_completedNotAllSameNumericColumnList = new List<string>();
		private List<string> m_numericColumnList = new List<string>();
		/// <summary>
		/// The default "USA" is restored by SetDefaultValues; the two must be kept in step.
		/// </summary>
		private string m_defaultCountryCode = "USA";
		private bool m_applyConversion = false;
		private UnitConversion m_columnSrcUNC = new UnitConversion();
		private UnitConversion m_columnDstnUNC = new UnitConversion();

		/// <summary>
		/// Main cost-object tree: AddTempConatainersToMainContainers hangs every merged node under
		/// Nodes[0], a single root whose text is a fresh Guid string.
		/// </summary>
		private TreeView m_costObjectIdTree = new TreeView();
		/// <summary>
		/// Keys are Guid cost-object ids and values are CostObject instances, as the casts in the
		/// merge require; the insertion order is kept.
		/// </summary>
		private OrderedDictionary m_costObjects = new OrderedDictionary();
		/// <summary>
		/// Keyed by attribute internal name; the merge adds a temp definition only when that
		/// internal name is not already present.
		/// </summary>
		private AttributeDefinitions m_attributeDefinitions = new AttributeDefinitions();
		/// <summary>
		/// The three long-name maps are keyed by the lowercased Name of an input, output or
		/// attribute definition, so lookups are case-insensitive only when callers lowercase too.
		/// </summary>
		private Dictionary<string, UnitConversion> m_inputLongNameLowerCaseToUNCDict = new Dictionary<string, UnitConversion>();
		private Dictionary<string, UnitConversion> m_outputLongNameLowerCaseToUNCDict = new Dictionary<string, UnitConversion>();
		private Dictionary<string, UnitConversion> m_attributeLongNameLowerCaseToUNCDict = new Dictionary<string, UnitConversion>();
		/// <summary>
		/// Holds only names that have a kind suffix or were registered by callers;
		/// GetMangledColumnName reads its Kind values to decide whether an existing entry may be
		/// reused.
		/// </summary>
		private Dictionary<string, UnitConversion> m_mangledColumnNameUNCDict = new Dictionary<string, UnitConversion>();  // key = mangledColumnNameLowerCase, value = unc
		private List<string> m_mangledTemporalColumnNameList = new List<string>();                   // mangledTemporalColumnNameLowerCase

		/// <summary>
		/// The temp fields mirror the main ones and serve as a staging area;
		/// AddTempConatainersToMainContainers copies them into the main fields.
		/// </summary>
		private TreeView m_tempCostObjectIdTree = new TreeView();
		private OrderedDictionary m_tempCostObjects = new OrderedDictionary();
		private AttributeDefinitions m_tempAttributeDefinitions = new AttributeDefinitions();
		private Dictionary<string, UnitConversion> m_tempInputLongNameLowerCaseToUNCDict = new Dictionary<string, UnitConversion>();
		private Dictionary<string, UnitConversion> m_tempOutputLongNameLowerCaseToUNCDict = new Dictionary<string, UnitConversion>();
		private Dictionary<string, UnitConversion> m_tempAttributeLongNameLowerCaseToUNCDict = new Dictionary<string, UnitConversion>();
		private Dictionary<string, UnitConversion> m_tempMangledColumnNameUNCDict = new Dictionary<string, UnitConversion>();  // key = mangledColumnNameLowerCase, value = unc
		/// <summary>
		/// Has no main counterpart, so the merge never copies it; only ClearTempContainers empties
		/// it.
		/// </summary>
		private Dictionary<string, Dictionary<Guid, UnitConversion>> m_tempNormalizeDict = new Dictionary<string, Dictionary<Guid, UnitConversion>>();  // key = mangledColumnNameLowerCase
		private List<string> m_tempMangledTemporalColumnNameList = new List<string>();                   // mangledTemporalColumnNameLowerCase

		public string Name
		{
			// The list and container properties below return the live objects, so callers that
			// change them change this project's state directly, and setters replace the whole
			// container.
			get { return m_name; }
			set { m_name = value; }
		}
		public bool IsDirty
		{
			get { return m_isDirty; }
			// A set is dropped silently in two cases: when the product is unlicensed, where the
			// flag is forced to false whatever value was passed, and when the project is closed.
			set
			{
				// Modifying the project is not allowed unless the product is licensed.
				if (!ApplicationSpace.IsLicensed)
				{
					m_isDirty = false;
					return;
				}

				if (m_isOpen)
				{
					// This reads the action of the workspace's current project, not this
					// instance's field, so loading a project under the Open action cannot mark it
					// dirty.
					if (ApplicationSpace.Workspace.Project.ProjectActionEnum != GlobalDefinitions.ProjectActionEnum.Open)
					{
						m_isDirty = value;
					}
				}
			}
		}
		public bool IsOpen
		{
			get { return m_isOpen; }
			// The side effects run on every set, even when the value does not change.
			set
			{
				m_isOpen = value;
				if (m_isOpen)
				{
					// Opening resets the last highlighted grids kept in GlobalDefinitions.
					GlobalDefinitions.ResetLastHighlightDGVs();
				}
				else
				{
					// Closing drops the workspace's highlight records and the two per-session
					// column lists; NumericColumnList is kept.
					ApplicationSpace.Workspace.LastHighlightedDGVInControlsDict.Clear();
					m_independentVariableToCheckList.Clear();
					m_completedNotAllSameNumericColumnList.Clear();
				}
			}
		}
		public string DefaultCountryCode
		{
			get { return m_defaultCountryCode; }
			set { m_defaultCountryCode = value; }
		}
		public bool ApplyConversion
		{
			get { return m_applyConversion; }
			set { m_applyConversion = value; }
		}
		public UnitConversion ColumnSrcUNC
		{
			get { return m_columnSrcUNC; }
			set { m_columnSrcUNC = value; }
		}
		public UnitConversion ColumnDstnUNC
		{
			get { return m_columnDstnUNC; }
			set { m_columnDstnUNC = value; }
		}
		public GlobalDefinitions.ProjectActionEnum ProjectActionEnum
		{
			get { return m_projectActionEnum; }
			set { m_projectActionEnum = value; }
		}
		public GlobalDefinitions.MessageEnum MessageEnum
		{
			get { return m_messageEnum; }
			set { m_messageEnum = value; }
		}

		public GlobalDefinitions.MainDataSourceEnum MainDataSourceEnum
		{
			get { return m_mainDataSourceEnum; }
			set { m_mainDataSourceEnum = value; }
		}
		public List<string> IndependentVariableToCheckList
		{
			get { return m_independentVariableToCheckList; }
			set { m_independentVariableToCheckList = value; }
		}
		public List<string> CompletedNotAllSameNumericColumnList
		{
			get { return m_completedNotAllSameNumericColumnList; }
			set { m_completedNotAllSameNumericColumnList = value; }
		}
		public List<string> NumericColumnList
		{
			get { return m_numericColumnList; }
			set { m_numericColumnList = value; }
		}
		public TreeView CostObjectIdTree
		{
			get { return m_costObjectIdTree; }
			set { m_costObjectIdTree = value; }
		}
		public OrderedDictionary CostObjects
		{
			get { return m_costObjects; }
			set { m_costObjects = value; }
		}
		public AttributeDefinitions AttributeDefinitions
		{
			get { return m_attributeDefinitions; }
			set { m_attributeDefinitions = value; }
		}
		public Dictionary<string, UnitConversion> InputLongNameLowerCaseToUNCDict
		{
			get { return m_inputLongNameLowerCaseToUNCDict; }
			set { m_inputLongNameLowerCaseToUNCDict = value; }
		}
		public Dictionary<string, UnitConversion> OutputLongNameLowerCaseToUNCDict
		{
			get { return m_outputLongNameLowerCaseToUNCDict; }
			set { m_outputLongNameLowerCaseToUNCDict = value; }
		}
		public Dictionary<string, UnitConversion> AttributeLongNameLowerCaseToUNCDict
		{
			get { return m_attributeLongNameLowerCaseToUNCDict; }
			set { m_attributeLongNameLowerCaseToUNCDict = value; }
		}
		public Dictionary<string, UnitConversion> MangledColumnNameUNCDict
		{
			get { return m_mangledColumnNameUNCDict; }
			set { m_mangledColumnNameUNCDict = value; }
		}

		public List<string> MangledTemporalColumnNameList
		{
			get { return m_mangledTemporalColumnNameList; }
			set { m_mangledTemporalColumnNameList = value; }
		}
		public TreeView TempCostObjectIdTree
		{
			get { return m_tempCostObjectIdTree; }
			set { m_tempCostObjectIdTree = value; }
		}
		public OrderedDictionary TempCostObjects
		{
			get { return m_tempCostObjects; }
			set { m_tempCostObjects = value; }
		}
		public AttributeDefinitions TempAttributeDefinitions
		{
			get { return m_tempAttributeDefinitions; }
			set { m_tempAttributeDefinitions = value; }
		}
		public Dictionary<string, UnitConversion> TempInputLongNameLowerCaseToUNCDict
		{
			get { return m_tempInputLongNameLowerCaseToUNCDict; }
			set { m_tempInputLongNameLowerCaseToUNCDict = value; }
		}
		public Dictionary<string, UnitConversion> TempOutputLongNameLowerCaseToUNCDict
		{
			get { return m_tempOutputLongNameLowerCaseToUNCDict; }
			set { m_tempOutputLongNameLowerCaseToUNCDict = value; }
		}
		public Dictionary<string, UnitConversion> TempAttributeLongNameLowerCaseToUNCDict
		{
			get { return m_tempAttributeLongNameLowerCaseToUNCDict; }
			set { m_tempAttributeLongNameLowerCaseToUNCDict = value; }
		}
		public Dictionary<string, UnitConversion> TempMangledColumnNameUNCDict
		{
			get { return m_tempMangledColumnNameUNCDict; }
			set { m_tempMangledColumnNameUNCDict = value; }
		}
		public Dictionary<string, Dictionary<Guid, UnitConversion>> TempNormalizeDict    // key = mangledColumnNameLowerCase
		{
			get { return m_tempNormalizeDict; }
			set { m_tempNormalizeDict = value; }
		}
		public List<string> TempMangledTemporalColumnNameList
		{
			get { return m_tempMangledTemporalColumnNameList; }
			set { m_tempMangledTemporalColumnNameList = value; }
		}

		/// <summary>
		/// Assigns fields directly, so the license gate of IsDirty and the clearing done by the
		/// IsOpen setter are both skipped, and the three string lists are left as they are.
		/// </summary>
		public void SetDefaultValues()
		{
			m_name = "";
			m_isDirty = false;
			m_isOpen = false;
			m_defaultCountryCode = "USA";
			m_applyConversion = false;
			m_columnSrcUNC = new UnitConversion();
			m_columnDstnUNC = new UnitConversion();
			// Containers are emptied in place rather than replaced, so references held elsewhere
			// see the cleared state.
			ClearMainContainers();
			ClearTempContainers();
			m_projectActionEnum = GlobalDefinitions.ProjectActionEnum.Search;
			m_messageEnum = GlobalDefinitions.MessageEnum.BroadCastMessage;
			m_mainDataSourceEnum = GlobalDefinitions.MainDataSourceEnum.MainData;
		}
		/// <summary>
		/// Empties every main container; the temp set is untouched.
		/// </summary>
		public void ClearMainContainers()
		{
			m_costObjectIdTree.Nodes.Clear();
			m_costObjects.Clear();
			m_attributeDefinitions.Clear();
			m_inputLongNameLowerCaseToUNCDict.Clear();
			m_outputLongNameLowerCaseToUNCDict.Clear();
			m_attributeLongNameLowerCaseToUNCDict.Clear();
			m_mangledColumnNameUNCDict.Clear();
			m_mangledTemporalColumnNameList.Clear();
		}
		/// <summary>
		/// Also empties m_tempNormalizeDict, which has no main counterpart.
		/// </summary>
		public void ClearTempContainers()
		{
			m_tempCostObjectIdTree.Nodes.Clear();
			m_tempCostObjects.Clear();
			m_tempAttributeDefinitions.Clear();
			m_tempInputLongNameLowerCaseToUNCDict.Clear();
			m_tempOutputLongNameLowerCaseToUNCDict.Clear();
			m_tempAttributeLongNameLowerCaseToUNCDict.Clear();
			m_tempMangledColumnNameUNCDict.Clear();
			m_tempMangledTemporalColumnNameList.Clear();
			m_tempNormalizeDict.Clear();
		}

		/// <summary>
		/// Merges the temp set into the main set in eight steps. The temp containers are left
		/// filled, and merged tree nodes and UnitConversion objects are shared rather than copied.
		/// Apart from cost objects, a key that is already in main keeps its main entry, so the
		/// first value wins.
		/// </summary>
		public void AddTempConatainersToMainContainers()
		{
			// 1) m_costObjectIdTree
			if (m_tempCostObjectIdTree.Nodes.Count > 0)
			{
				// With an empty main tree a root is created first, because merged nodes always go
				// under Nodes[0].
				if (m_costObjectIdTree.Nodes.Count == 0)	// the tree is empty
				{
					TreeNode rootNode = new TreeNode();
					rootNode.Text = Guid.NewGuid().ToString();
					m_costObjectIdTree.Nodes.Add(rootNode);
				}

				// Only the children of the temp tree's first root are merged; the temp root itself
				// and any further temp roots are not.
				foreach (TreeNode node in m_tempCostObjectIdTree.Nodes[0].Nodes)
				{
					m_costObjectIdTree.Nodes[0].Nodes.Add(node);
				}
			}

			// 2) m_costObjects
			IDictionaryEnumerator cotIdEnumerator = m_tempCostObjects.GetEnumerator();
			// There is no duplicate check here: OrderedDictionary.Add throws ArgumentException
			// when a Guid is already in the main cost objects, so the temp ids must be new to this
			// project.
			while (cotIdEnumerator.MoveNext())
			{
				m_costObjects.Add(((Guid)cotIdEnumerator.Key), ((CostObject)cotIdEnumerator.Value));
			}

			// 3) m_attributeDefinitions
			IDictionaryEnumerator attrDefyEnumerator = m_tempAttributeDefinitions.GetEnumerator();
			while (attrDefyEnumerator.MoveNext())
			{
				string internalName = attrDefyEnumerator.Key.ToString();
				// Duplicates are skipped by internal name, so an existing main definition is never
				// overwritten.
				if (!m_attributeDefinitions.Contains(internalName))
				{
					m_attributeDefinitions.Add(internalName, (AttributeDefinition)attrDefyEnumerator.Value);
				}
			}

			// 4) m_inputLongNameLowerCaseToUNCDict
			foreach (KeyValuePair<string, UnitConversion> kvp in m_tempInputLongNameLowerCaseToUNCDict)
			{
				if (!m_inputLongNameLowerCaseToUNCDict.ContainsKey(kvp.Key))
				{
					m_inputLongNameLowerCaseToUNCDict.Add(kvp.Key, kvp.Value);
				}
			}

			// 5) m_outputLongNameLowerCaseToUNCDict
			foreach (KeyValuePair<string, UnitConversion> kvp in m_tempOutputLongNameLowerCaseToUNCDict)
			{
				if (!m_outputLongNameLowerCaseToUNCDict.ContainsKey(kvp.Key))
				{
					m_outputLongNameLowerCaseToUNCDict.Add(kvp.Key, kvp.Value);
				}
			}

			// 6) m_attributeLongNameLowerCaseToUNCDict
			foreach (KeyValuePair<string, UnitConversion> kvp in m_tempAttributeLongNameLowerCaseToUNCDict)
			{
				if (!m_attributeLongNameLowerCaseToUNCDict.ContainsKey(kvp.Key))
				{
					m_attributeLongNameLowerCaseToUNCDict.Add(kvp.Key, kvp.Value);
				}
			}

			// 7) m_mangledColumnNameUNCDict
			foreach (KeyValuePair<string, UnitConversion> kvp in m_tempMangledColumnNameUNCDict)
			{
				if (!m_mangledColumnNameUNCDict.ContainsKey(kvp.Key))		// mangledColumnNameLowerCase
				{
					m_mangledColumnNameUNCDict.Add(kvp.Key, kvp.Value);     // mangledColumnNameLowerCase, unc
				}
			}

			// 8) m_mangledTemporalColumnNameList
			foreach (string mangledTemporalColumnName in m_tempMangledTemporalColumnNameList)
			{
				// List.Contains is a case-sensitive ordinal match, so names differing only in case
				// are both kept unless callers lowercase them as the field comment says.
				if (!m_mangledTemporalColumnNameList.Contains(mangledTemporalColumnName))
				{
					m_mangledTemporalColumnNameList.Add(mangledTemporalColumnName);
				}
			}
		}

		/// <summary>
		/// A depth-first, pre-order search that returns the first node whose Text equals nodeText
		/// exactly and case-sensitively. It returns null for a null parent, for empty text, or when
		/// nothing matches. For example, with root R having children A (child X) and B (child X), a
		/// search for "X" returns A's X.
		/// </summary>
		public TreeNode GetTreeNode(TreeNode parentNode, string nodeText)
		{
			if (parentNode == null || string.IsNullOrEmpty(nodeText))
			{
				return null;
			}

			if (parentNode.Text == nodeText)
			{
				return parentNode;
			}

			foreach (TreeNode subNode in parentNode.Nodes)
			{
				if (subNode.Text == nodeText)
				{
					return subNode;
				}

				TreeNode node = GetTreeNode(subNode, nodeText);
				if (node != null)
				{
					return node;
				}
			}
			return null;
		}

		/// <summary>
		/// Builds a UnitConversion for each distinct lowercased input, output and attribute name
		/// across the workspace project's TempCostObjects. The first cost object in enumeration
		/// order that uses a name wins, and later ones with the same name are ignored. Existing
		/// entries in the temp maps are kept, so calling it again only adds new names.
		/// </summary>
		public void UpdateLowerCaseLongNameToUNCInTempContainers()
		{
			IDictionaryEnumerator cotEnumerator = ApplicationSpace.Workspace.Project.TempCostObjects.GetEnumerator();
			while (cotEnumerator.MoveNext())
			{
				CostObject co = ((CostObject)cotEnumerator.Value);

				IDictionaryEnumerator cotInputEnumerator = co.Inputs.GetEnumerator();
				while (cotInputEnumerator.MoveNext())
				{
					CostObjectInput coi = (CostObjectInput)cotInputEnumerator.Value;
					if (!m_tempInputLongNameLowerCaseToUNCDict.ContainsKey(coi.Name.ToLower()))
					{
						UnitConversion unc = new UnitConversion();
						unc.ValueTypeShortName = coi.DataType;
						unc.Unit = coi.Units;
						// Calibrated inputs get their own Kind, and the calibration flag is copied
						// into CalibColumnInfo as well.
						unc.Kind = coi.Calibrated ? GlobalDefinitions.Kind.CalibratedInput : GlobalDefinitions.Kind.Input;
						unc.CalibColumnInfo.Calibrated = coi.Calibrated;    // 2013-11-18: This is also needed here.
						// Country code and base year are set only for currency data types; other
						// UnitConversions keep their defaults. The country value is converted to
						// an int id and resolved through the workspace's country list.
						if (ApplicationSpace.Workspace.DataTypes.IsCurrency(coi.DataType))
						{
							int country = Convert.ToInt32(coi.Country);
							unc.CountryCode = ApplicationSpace.Workspace.Countries.GetCountry(country).CountryCode;
							unc.EconomicBaseYear = coi.EconomicBaseYear;
						}
						m_tempInputLongNameLowerCaseToUNCDict.Add(coi.Name.ToLower(), unc);
					}
				}

				IDictionaryEnumerator cotOutputEnumerator = co.Outputs.GetEnumerator();
				while (cotOutputEnumerator.MoveNext())
				{
					CostObjectOutput coo = (CostObjectOutput)cotOutputEnumerator.Value;
					if (!m_tempOutputLongNameLowerCaseToUNCDict.ContainsKey(coo.Name.ToLower()))
					{
						UnitConversion unc = new UnitConversion();
						unc.ValueTypeShortName = coo.DataType;
						unc.Unit = coo.Units;
						// Every output is stored with Kind Metric, which is the kind
						// GetMangledColumnName uses for output columns.
						unc.Kind = GlobalDefinitions.Kind.Metric;
						if (ApplicationSpace.Workspace.DataTypes.IsCurrency(coo.DataType))
						{
							int country = Convert.ToInt32(coo.Country);
							unc.CountryCode = ApplicationSpace.Workspace.Countries.GetCountry(country).CountryCode;
							// For outputs the base year comes from OutputYear rather than from an
							// economic base year field.
							unc.EconomicBaseYear = coo.OutputYear;
						}
						m_tempOutputLongNameLowerCaseToUNCDict.Add(coo.Name.ToLower(), unc);
					}
				}

				IDictionaryEnumerator cotAttributeEnumerator = co.Attributes.GetEnumerator();
				while (cotAttributeEnumerator.MoveNext())
				{
					CostObjectAttribute coa = (CostObjectAttribute)cotAttributeEnumerator.Value;
					// Attributes are keyed by the definition's long Name, looked up through the
					// cost object attribute's internal name, while units and currency data come
					// from the cost object attribute itself.
					AttributeDefinition attrDefy = (AttributeDefinition)ApplicationSpace.Workspace.Project.TempAttributeDefinitions[coa.InternalName];
					if (attrDefy == null)
					{
						// A cost object attribute without a staged definition aborts the whole
						// pass; the maps keep whatever was added before the failure.
						throw new Exception("AttributeDefinition: \"" + coa.InternalName + "\" is not found!");
					}

					if (!m_tempAttributeLongNameLowerCaseToUNCDict.ContainsKey(attrDefy.Name.ToLower()))
					{
						UnitConversion unc = new UnitConversion();
						unc.ValueTypeShortName = attrDefy.DataType;
						unc.Unit = coa.Units;
						unc.Kind = GlobalDefinitions.Kind.Attribute;
						if (ApplicationSpace.Workspace.DataTypes.IsCurrency(attrDefy.DataType))
						{
							int country = Convert.ToInt32(coa.Country);
							unc.CountryCode = ApplicationSpace.Workspace.Countries.GetCountry(country).CountryCode;
							unc.EconomicBaseYear = coa.EconomicBaseYear;
						}
						m_tempAttributeLongNameLowerCaseToUNCDict.Add(attrDefy.Name.ToLower(), unc);
					}
				}
			}
		}
		/// <summary>
		/// Returns columnName, or columnName with one or more kind suffixes appended, so that the
		/// column does not collide with a column of another kind. Collisions are checked against
		/// this instance's m_mangledColumnNameUNCDict and, for metrics and attributes, against the
		/// temp name maps passed in. Kinds other than Input, CalibratedInput, Metric and Attribute
		/// throw.
		/// </summary>
		public string GetMangledColumnName(string columnName,
										   GlobalDefinitions.Kind kind,
										   Dictionary<string, UnitConversion> tempInputNameUNCDict,
										   Dictionary<string, UnitConversion> tempMetricNameUNCDict,
										   Dictionary<string, UnitConversion> tempAttributeNameUNCDict,
										   Dictionary<string, UnitConversion> inputNameUNCDict,
										   Dictionary<string, UnitConversion> metricNameUNCDict,
										   Dictionary<string, UnitConversion> attributeNameUNCDict)
		{
			#region Check the Input cases

			string mangledColumnName = columnName;	// 2013-11-07: Added this line.
			string mangledColumnNameLowerCase = mangledColumnName.ToLower();	// 2013-11-07: Added this line. Correct assignments of mangledColumnNameLowerCase to lower case column name throughout the method.

			bool loop = true;
			if (kind == GlobalDefinitions.Kind.Input ||
				kind == GlobalDefinitions.Kind.CalibratedInput)
			{
				// Inputs check only the main mangled map. An entry of input kind is reused, and
				// any other kind gets "_input" appended. For example, "Weight", with "weight"
				// registered as a Metric and "weight_input" absent, yields "Weight_input".
				while (loop)
				{
					if (m_mangledColumnNameUNCDict.ContainsKey(mangledColumnNameLowerCase))
					{
						if (m_mangledColumnNameUNCDict[mangledColumnNameLowerCase].Kind == GlobalDefinitions.Kind.Input ||
							m_mangledColumnNameUNCDict[mangledColumnNameLowerCase].Kind == GlobalDefinitions.Kind.CalibratedInput)
						{
							// An existing entry of the same kind stops the loop, so the returned
							// name maps to that existing entry.
							loop = false;
						}
						else
						{
							mangledColumnName += "_input";
							mangledColumnNameLowerCase = mangledColumnName.ToLower();	// 2013-11-07: Added this line.
						}
					}
					else
					{
						loop = false;
					}
				}

				return mangledColumnName;
			}

			#endregion Check the Input cases

			#region Check the Metric cases

			if (kind == GlobalDefinitions.Kind.Metric)
			{
				while (loop)
				{
					// A metric whose name is also a staged input or attribute name is suffixed
					// first. For example, "Cost" with "cost" in tempInputNameUNCDict becomes
					// "Cost_metric", which is then checked against the main mangled map.
					while (tempInputNameUNCDict.ContainsKey(mangledColumnNameLowerCase) ||
						   tempAttributeNameUNCDict.ContainsKey(mangledColumnNameLowerCase))
					{
						mangledColumnName += "_metric";
						mangledColumnNameLowerCase = mangledColumnName.ToLower();
					}

					if (m_mangledColumnNameUNCDict.ContainsKey(mangledColumnNameLowerCase))
					{
						if (m_mangledColumnNameUNCDict[mangledColumnNameLowerCase].Kind == GlobalDefinitions.Kind.Metric)
						{
							loop = false;
						}
						else
						{
							// After this suffix the outer loop runs again and rechecks the temp
							// maps, so repeated clashes can give "Cost_metric_metric".
							mangledColumnName += "_metric";
							mangledColumnNameLowerCase = mangledColumnName.ToLower();
						}
					}
					else
					{
						loop = false;
					}
				}
				return mangledColumnName;
			}

			#endregion Check the Metric cases

			#region Check the Attribute cases

			if (kind == GlobalDefinitions.Kind.Attribute)
			{
				while (loop)
				{
					// Attributes follow the same two-stage check as metrics, against staged inputs
					// and metrics and then the main mangled map, appending "_attribute".
					while (tempInputNameUNCDict.ContainsKey(mangledColumnNameLowerCase) ||
						   tempMetricNameUNCDict.ContainsKey(mangledColumnNameLowerCase))
					{
						mangledColumnName += "_attribute";
						mangledColumnNameLowerCase = mangledColumnName.ToLower();
					}

					if (m_mangledColumnNameUNCDict.ContainsKey(mangledColumnNameLowerCase))
					{
						if (m_mangledColumnNameUNCDict[mangledColumnNameLowerCase].Kind == GlobalDefinitions.Kind.Attribute)
						{
							loop = false;
						}
						else
						{
							mangledColumnName += "_attribute";
							mangledColumnNameLowerCase = mangledColumnName.ToLower();
						}
					}
					else
					{
						loop = false;
					}
				}
				return mangledColumnName;
			}

			#endregion Check the Attribute cases

			throw new Exception("Invalid Kind!");
		}

		/// <summary>
		/// Maps a possibly suffixed column name back to its long name. When the name is already a
		/// known input, output or attribute long name in the chosen container set, it is returned
		/// unchanged. Otherwise trailing kind suffixes are stripped, and the main-set branch throws
		/// when there is no suffix to strip.
		/// </summary>
		public string GetUnMangledColumnName(string mangledColumnName, bool isTempContainer)
		{
			string unMangledColumnName = mangledColumnName;
			string mangledColumnNameLowerCase = mangledColumnName.ToLower();
			if (isTempContainer)
			{
				if (ApplicationSpace.Workspace.Project.TempInputLongNameLowerCaseToUNCDict.ContainsKey(mangledColumnNameLowerCase))
				{
					// Matching on the lowercased name means any casing of a known long name
					// returns immediately, suffix or not.
					return unMangledColumnName;
				}
				if (ApplicationSpace.Workspace.Project.TempOutputLongNameLowerCaseToUNCDict.ContainsKey(mangledColumnNameLowerCase))
				{
					return unMangledColumnName;
				}
				if (ApplicationSpace.Workspace.Project.TempAttributeLongNameLowerCaseToUNCDict.ContainsKey(mangledColumnNameLowerCase))
				{
					return unMangledColumnName;
				}

				UnitConversion unc = null;
				if (ApplicationSpace.Workspace.Project.TempMangledColumnNameUNCDict.ContainsKey(mangledColumnNameLowerCase))
				{
					unc = ApplicationSpace.Workspace.Project.TempMangledColumnNameUNCDict[mangledColumnNameLowerCase];
				}

				// The _input and _metric checks are case-sensitive on the original text, while the
				// _attribute check uses the lowercased copy. A suffix at index 0, as in a name
				// that is only "_input", is never stripped.
				if (unMangledColumnName.EndsWith("_input"))
				{
					int index = unMangledColumnName.LastIndexOf("_input");
					if (index > 0)
					{
						unMangledColumnName = unMangledColumnName.Substring(0, index);
					}
				}
				// In the temp branch each suffix test runs in turn, so stacked suffixes can peel
				// off. For example, "x_metric_input" loses "_input" and then "_metric", leaving
				// "x".
				if (unMangledColumnName.EndsWith("_metric"))
				{
					int index = unMangledColumnName.LastIndexOf("_metric");
					if (index > 0)
					{
						unMangledColumnName = unMangledColumnName.Substring(0, index);
					}
				}
				// This test runs on the original lowercased name rather than on the result of the
				// two steps above, so it only fires when the incoming name itself ends with
				// "_attribute".
				if (mangledColumnNameLowerCase.EndsWith("_attribute"))
				{
					int index = mangledColumnNameLowerCase.LastIndexOf("_attribute");
					if (index > 0)
					{
						unMangledColumnName = unMangledColumnName.Substring(0, index);
					}
				}

				if (unc != null)        // 2013-11-25: There was an unhandled case when (unc == null)!
				{
					if (unc.Kind == GlobalDefinitions.Kind.Input ||
						unc.Kind == GlobalDefinitions.Kind.CalibratedInput)
					{
						ApplicationSpace.Workspace.Project.TempInputLongNameLowerCaseToUNCDict.ContainsKey(unMangledColumnName.ToLower());
					}
					else if (unc.Kind == GlobalDefinitions.Kind.Metric)
					{
						ApplicationSpace.Workspace.Project.TempOutputLongNameLowerCaseToUNCDict.ContainsKey(unMangledColumnName.ToLower());
					}
					else
					{
						ApplicationSpace.Workspace.Project.TempAttributeLongNameLowerCaseToUNCDict.ContainsKey(unMangledColumnName.ToLower());
					}
				}

			}
			else
			{
				if (ApplicationSpace.Workspace.Project.InputLongNameLowerCaseToUNCDict.ContainsKey(mangledColumnNameLowerCase))
				{
					return unMangledColumnName;
				}
				if (ApplicationSpace.Workspace.Project.OutputLongNameLowerCaseToUNCDict.ContainsKey(mangledColumnNameLowerCase))
				{
					return unMangledColumnName;
				}
				if (ApplicationSpace.Workspace.Project.AttributeLongNameLowerCaseToUNCDict.ContainsKey(mangledColumnNameLowerCase))
				{
					return unMangledColumnName;
				}

				UnitConversion unc = null;
				if (ApplicationSpace.Workspace.Project.MangledColumnNameUNCDict.ContainsKey(mangledColumnNameLowerCase))
				{
					unc = ApplicationSpace.Workspace.Project.MangledColumnNameUNCDict[mangledColumnNameLowerCase];
				}

				// In the main branch only one suffix is stripped. For example,
				// "Cost_metric_metric" returns "Cost_metric".
				if (unMangledColumnName.EndsWith("_input"))
				{
					int index = unMangledColumnName.LastIndexOf("_input");
					if (index > 0)
					{
						unMangledColumnName = unMangledColumnName.Substring(0, index);
					}
				}
				else if (unMangledColumnName.EndsWith("_metric"))
				{
					int index = unMangledColumnName.LastIndexOf("_metric");
					if (index > 0)
					{
						unMangledColumnName = unMangledColumnName.Substring(0, index);
					}

				}
				else if (mangledColumnNameLowerCase.EndsWith("_attribute"))
				{
					int index = mangledColumnNameLowerCase.LastIndexOf("_attribute");
					if (index > 0)
					{
						unMangledColumnName = unMangledColumnName.Substring(0, index);
					}

				}
				else
				{
					// A name that is not a known long name and has none of the three
					// lowercase-looking suffixes lands here. Because the first two tests are
					// case-sensitive, "Cost_METRIC" also throws.
					throw new Exception("Invalid column name!");
				}

				if (unc != null)        // 2013-11-25: There was an unhandled case when (unc == null)!
				{
					if (unc.Kind == GlobalDefinitions.Kind.Input ||
						unc.Kind == GlobalDefinitions.Kind.CalibratedInput)
					{
						ApplicationSpace.Workspace.Project.InputLongNameLowerCaseToUNCDict.ContainsKey(unMangledColumnName.ToLower());
					}
					else if (unc.Kind == GlobalDefinitions.Kind.Metric)
					{
						ApplicationSpace.Workspace.Project.OutputLongNameLowerCaseToUNCDict.ContainsKey(unMangledColumnName.ToLower());
					}
					else
					{
						ApplicationSpace.Workspace.Project.AttributeLongNameLowerCaseToUNCDict.ContainsKey(unMangledColumnName.ToLower());
					}
				}
			}
			return unMangledColumnName;
		}

		/// <summary>
		/// Finds the UnitConversion for a column name in the workspace project's main maps. It
		/// returns null for null or empty input or when nothing matches. The exact lowercased name
		/// is tried first in the mangled map and then in the input, output and attribute maps, in
		/// that order, so an input wins over an output of the same name.
		/// </summary>
		public UnitConversion GetUnitConversionByColumnName(string columnName)
		{
			if (string.IsNullOrEmpty(columnName))
			{
				return null;
			}

			string columnNameLowerCase = columnName.ToLower();
			if (ApplicationSpace.Workspace.Project.MangledColumnNameUNCDict.ContainsKey(columnNameLowerCase))
			{
				return ApplicationSpace.Workspace.Project.MangledColumnNameUNCDict[columnNameLowerCase];
			}
			if (ApplicationSpace.Workspace.Project.InputLongNameLowerCaseToUNCDict.ContainsKey(columnNameLowerCase))
			{
				return ApplicationSpace.Workspace.Project.InputLongNameLowerCaseToUNCDict[columnNameLowerCase];
			}
			if (ApplicationSpace.Workspace.Project.OutputLongNameLowerCaseToUNCDict.ContainsKey(columnNameLowerCase))
			{
				return ApplicationSpace.Workspace.Project.OutputLongNameLowerCaseToUNCDict[columnNameLowerCase];
			}
			if (ApplicationSpace.Workspace.Project.AttributeLongNameLowerCaseToUNCDict.ContainsKey(columnNameLowerCase))
			{
				return ApplicationSpace.Workspace.Project.AttributeLongNameLowerCaseToUNCDict[columnNameLowerCase];
			}
			// Only one trailing suffix is removed, matched case-insensitively on the lowercased
			// copy. For example, "Cost_Metric" that is not in the mangled map becomes "cost" and
			// is then looked up in the output map.
			if (columnNameLowerCase.EndsWith("_input"))
			{
				int index = columnNameLowerCase.LastIndexOf("_input");
				// An index of 0 would leave an empty name, so a bare suffix such as "_input" is
				// looked up unchanged.
				if (index > 0)
				{
					columnNameLowerCase = columnNameLowerCase.Substring(0, index);
				}
			}
			else if (columnNameLowerCase.EndsWith("_metric"))
			{
				int index = columnNameLowerCase.LastIndexOf("_metric");
				if (index > 0)
				{
					columnNameLowerCase = columnNameLowerCase.Substring(0, index);
				}
			}
			else if (columnNameLowerCase.EndsWith("_attribute"))
			{
				int index = columnNameLowerCase.LastIndexOf("_attribute");
				if (index > 0)
				{
					columnNameLowerCase = columnNameLowerCase.Substring(0, index);
				}
			}

			// The stripped name is looked up in the long-name maps only, not in the mangled map.
			if (ApplicationSpace.Workspace.Project.InputLongNameLowerCaseToUNCDict.ContainsKey(columnNameLowerCase))
			{
				return ApplicationSpace.Workspace.Project.InputLongNameLowerCaseToUNCDict[columnNameLowerCase];
			}
			if (ApplicationSpace.Workspace.Project.OutputLongNameLowerCaseToUNCDict.ContainsKey(columnNameLowerCase))
			{
				return ApplicationSpace.Workspace.Project.OutputLongNameLowerCaseToUNCDict[columnNameLowerCase];
			}
			if (ApplicationSpace.Workspace.Project.AttributeLongNameLowerCaseToUNCDict.ContainsKey(columnNameLowerCase))
			{
				return ApplicationSpace.Workspace.Project.AttributeLongNameLowerCaseToUNCDict[columnNameLowerCase];
			}
			return null;
		}
	}
}
