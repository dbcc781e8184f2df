/*
 * Represents one cost object: a named node with a definition name, cost type, worksheet set,
 * correlation, notes, and keyed collections of inputs, outputs and attributes. FromXML fills the
 * scalar fields and hands each nested element to its collection's FromXML. ToXML writes the same
 * data and, when withChildren is set, uses the project's id tree to write child cost objects
 * nested inside this one, recursively.
 */
using System;
using System.Windows.Forms;
using System.Xml;

namespace EvroRix
{
  public class CostObject
  {
    /// <summary>
    /// Identity used to find this object in the project's id tree and in the CostObjects lookup.
    /// FromXML replaces it with a new Guid on each load.
    /// </summary>
    private Guid m_id;
    private string m_definitionName = null;
    private string m_name;
    private string m_costType;
    private bool m_isFolder;
    private string m_worksheetSet;
    private bool m_worksheetsetInherited;
    private string m_correlation;
    private CostObjectInputs m_inputs = new CostObjectInputs();
    private CostObjectOutputs m_outputs = new CostObjectOutputs();
    private CostObjectAttributes m_attributes = new CostObjectAttributes();
    private string m_notes;

    /// <summary>
    /// ID
    /// </summary>
    public Guid Id
    {
      get { return m_id; }
      set { m_id = value; }
    }

    /// <summary>
    /// DefinitionName
    /// </summary>
    public string DefinitionName
    {
      get 
      {
        return m_definitionName;
      }
      set
      {
        m_definitionName = value;
      }
    }

    /// <summary>
    /// Name
    /// </summary>
    public string Name
    {
      get { return m_name; }
      set { m_name = value; }
    }

    /// <summary>
    /// Costtype
    /// </summary>
    public string CostType
    {
      get { return m_costType; }
      set { m_costType = value; }
    }

    /// <summary>
    /// Is folder
    /// </summary>
    public bool IsFolder
    {
      get { return m_isFolder; }
      set { m_isFolder = value; }
    }

    /// <summary>
    /// Worksheetset
    /// </summary>
    public string WorksheetSet
    {
      get { return m_worksheetSet; }
      set { m_worksheetSet = value;   }
    }

    /// <summary>
    /// Worksheetset is inherited from the parent
    /// </summary>
    public bool WorksheetsetInherited
    {
      get { return m_worksheetsetInherited; }
      set { m_worksheetsetInherited = value;   }
    }

    public string Correlation
    {
      get { return m_correlation; } 
      set { m_correlation = value;  }
    }

    /// <summary>
    /// The inputs of this costobject.
    /// </summary>
    public CostObjectInputs Inputs
    {
      get
      {
        return m_inputs;
      }
      set
      {
        m_inputs = value;
      }
    }

    /// <summary>
    /// The outputs of this costobject.
    /// </summary>
    public CostObjectOutputs Outputs
    {
      get
      {
        return m_outputs;
      }
      set
      {
        m_outputs = value;
      }
    }

    /// <summary>
    /// The extra attributes of this costobject.
    /// </summary>
    public CostObjectAttributes Attributes
    {
      get
      {
        return m_attributes;
      }
      set
      {
        m_attributes = value;
      }
    }

    /// <summary>
    /// Notes
    /// </summary>
    public string Notes
    {
      get { return m_notes; }
      set { m_notes = value; }
    }
    
    public void FromXML(XmlNode node)
    {
      if (node == null) return;

      // The id is not taken from the UID element that ToXML writes. Every load produces a fresh
      // Guid, so ids differ between loads, and the tree lookups in ToXML depend on the value
      // generated here.
      m_id = Guid.NewGuid();

      m_definitionName = GlobalDefinitions.GetTextNodeValue(node, "DefinitionName");
      m_name = GlobalDefinitions.GetTextNodeValue(node, "Name");
      m_costType = GlobalDefinitions.GetTextNodeValue(node, "CostType");
      // IsFolder is derived from DefinitionName by exact, case-sensitive comparison with Folder
      // rather than read from the IsFolder element ToXML writes. A lowercase folder therefore
      // gives false.
      if (m_definitionName == "Folder")
      {
        m_isFolder = true;
      }
      else
      {
        m_isFolder = false;
      }
      m_worksheetSet = GlobalDefinitions.GetTextNodeValue(node, "WorksheetSet");
      m_worksheetsetInherited = GlobalDefinitions.GetBooleanNodeValue(node, "WorksheetSetInherited");
      m_correlation = GlobalDefinitions.GetTextNodeValue(node, "Correlation");
      m_notes = GlobalDefinitions.GetTextNodeValue(node, "Notes");

      // Each nested collection reads from its own named child, and a missing child leaves that
      // collection as it was.
      XmlNode inputsNode = node.SelectSingleNode("CostObjectInputs");
      m_inputs.FromXML(inputsNode);

      XmlNode outputsNode = node.SelectSingleNode("CostObjectOutputs");
      m_outputs.FromXML(outputsNode);

      XmlNode attributesNode = node.SelectSingleNode("Attributes");
      m_attributes.FromXML(attributesNode);
    }

    public void ToXML(XmlWriter writer, bool withChildren)
    {
      if (writer == null) return;

      writer.WriteStartElement("CostObject");
      GlobalDefinitions.WriteXMLElementValue(writer, "UID", m_id);
      GlobalDefinitions.WriteXMLElementValue(writer, "DefinitionName", m_definitionName);
      GlobalDefinitions.WriteXMLElementValue(writer, "Name", m_name);
      GlobalDefinitions.WriteXMLElementValue(writer, "CostType", m_costType);
      GlobalDefinitions.WriteXMLElementValue(writer, "IsFolder", m_isFolder);
      GlobalDefinitions.WriteXMLElementValue(writer, "WorksheetSet", m_worksheetSet);
      GlobalDefinitions.WriteXMLElementValue(writer, "WorksheetSetInherited", m_worksheetsetInherited);
      GlobalDefinitions.WriteXMLElementValue(writer, "Correlation", m_correlation);
      GlobalDefinitions.WriteXMLElementValue(writer, "Notes", m_notes);

      m_inputs.ToXML(writer);
      m_outputs.ToXML(writer);
      m_attributes.ToXML(writer);

      // Children are located by asking GetTreeNode for the node that matches this object's id
      // string, under the first root node of CostObjectIdTree.
      if (withChildren)
      {
        // Add children..
        TreeNode area = ApplicationSpace.Workspace.Project.GetTreeNode(ApplicationSpace.Workspace.Project.CostObjectIdTree.Nodes[0], m_id.ToString());
        // The CostObjects wrapper is opened only when the tree node has child nodes. If it has
        // some but none pass the row check below, an empty CostObjects element is still written.
        if (area != null && area.Nodes.Count > 0)
        {
          writer.WriteStartElement("CostObjects");
          foreach (TreeNode node in area.Nodes)
          {
            // Each child tree node's text holds the child's Guid. Text that is not in a Guid
            // format makes this constructor throw FormatException.
            Guid childNodeId = new Guid(node.Text);
            // Only children that still have a row in the workspace's grid table, found by primary
            // key, are written; the others are skipped.
            if (ApplicationSpace.Workspace.DataGridDataTable.Rows.Find(childNodeId) != null)
            {
              CostObject costObject = (CostObject)ApplicationSpace.Workspace.Project.CostObjects[childNodeId];
              // Passes withChildren on, so the whole subtree is written depth first, with each
              // child nested inside its parent's CostObjects element.
              costObject.ToXML(writer, withChildren);
            }
          }
          writer.WriteEndElement();
        }
      }

      writer.WriteEndElement();
    }
  }
}
