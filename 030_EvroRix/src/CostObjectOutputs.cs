/*
 * Keeps a workspace's cost object outputs in an ordered dictionary keyed by short name, in XML
 * order. FromXML builds each output from a CostObjectOutput node and adds only visible ones that
 * end up with a key. ToXML writes them back in insertion order, and Delete removes one by the same
 * key rule used when adding.
 */
using System;
using System.Xml;
using System.Collections;
using System.Collections.Generic; 
using System.Collections.Specialized; 

namespace EvroRix
{
	public class CostObjectOutputs : OrderedDictionary
	{
		public CostObjectOutputs() {}


        public void FromXML(XmlNode outputsNode)
        {
            if (outputsNode == null) return;

            XmlNodeList outputNodeList = outputsNode.SelectNodes("CostObjectOutput");
            foreach (XmlNode outputNode in outputNodeList)
            {
                CostObjectOutput output = new CostObjectOutput();
                output.FromXML(outputNode);
                // Hidden outputs, including separators, are not added.
                if (output.VisibleFlag)
                {
                    // A currency output with no stored output year is given the current date and
                    // time.
                    if (output.OutputYear == DateTime.MinValue && ApplicationSpace.Workspace.DataTypes.IsCurrency(output.DataType))
                    {
                        output.OutputYear = DateTime.Now;
                    }
                    // Name becomes the key when ShortName is empty, and an output with neither is
                    // skipped.
                    if (output.ShortName == "" && output.Name != "")
                    {
                        output.ShortName = output.Name;
                    }
                    if (output.ShortName != "")
                    {
                        // A second output with an existing short name makes Add throw
                        // ArgumentException and ends the load there.
                        this.Add(output.ShortName, output);
                    }
                }
            }

        }


        public void ToXML(XmlWriter writer)
        {
            if (writer == null) return;

            writer.WriteStartElement("CostObjectOutputs");

            IDictionaryEnumerator idenum = this.GetEnumerator();
            while (idenum.MoveNext())
            {
                CostObjectOutput outputValue = (CostObjectOutput)idenum.Value;
                outputValue.ToXML(writer);
            }

            writer.WriteEndElement();
        }

		/// <summary>
		/// Removes by ShortName, or by Name when ShortName is empty. A key that is not present is
		/// ignored by OrderedDictionary.Remove.
		/// </summary>
		public void Delete(CostObjectOutput output)
		{
			if (output.ShortName != "")
			{
				this.Remove(output.ShortName);
				return;
			}
			this.Remove(output.Name);
		}

	}
}
