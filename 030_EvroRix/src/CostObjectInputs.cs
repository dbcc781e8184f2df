/*
 * Keeps a workspace's cost object inputs in an ordered dictionary keyed by short name, preserving
 * the order in which they appear in the XML. FromXML builds each input from a CostObjectInput node
 * and keeps only visible ones that end up with a key. ToXML writes them back in the same order.
 */
using System;
using System.Xml;
using System.Collections;
using System.Collections.Generic; 
using System.Collections.Specialized; 

namespace EvroRix
{
	public class CostObjectInputs : OrderedDictionary
	{

		public CostObjectInputs() {}

		public void FromXML(XmlNode inputsNode)
		{
			if (inputsNode == null) return;

			XmlNodeList inputNodeList = inputsNode.SelectNodes("CostObjectInput");
			foreach (XmlNode inputNode in inputNodeList)
			{
				CostObjectInput costObjectInput = new CostObjectInput();
				costObjectInput.FromXML(inputNode);
				// Hidden inputs, including separators that never set VisibleFlag, are not added.
				if (costObjectInput.VisibleFlag)
				{
					// A currency input with no stored base year is given the current date and
					// time.
					if (costObjectInput.EconomicBaseYear == DateTime.MinValue && ApplicationSpace.Workspace.DataTypes.IsCurrency(costObjectInput.DataType))
					{
						costObjectInput.EconomicBaseYear = DateTime.Now;
					}
					// Name stands in as the key when ShortName is empty, and an input with neither
					// is skipped.
					if (costObjectInput.ShortName == "" && costObjectInput.Name != "")
					{
						costObjectInput.ShortName = costObjectInput.Name;
					}
					if (costObjectInput.ShortName != "")
					{
						// OrderedDictionary.Add throws ArgumentException when the key already
						// exists, which stops loading at the second input sharing a short name.
						this.Add(costObjectInput.ShortName, costObjectInput);
					}
				}
			}
		}


		public void ToXML(XmlWriter writer)
		{
			if (writer == null) return;

			writer.WriteStartElement("CostObjectInputs");
			IDictionaryEnumerator idenum = this.GetEnumerator();
			while (idenum.MoveNext())
			{
				CostObjectInput input = (CostObjectInput)idenum.Value;
				input.ToXML(writer);
			}
			writer.WriteEndElement();
		}

		/// <summary>
		/// Removes by ShortName, or by Name when ShortName is empty. OrderedDictionary.Remove does
		/// nothing when the key is absent.
		/// </summary>
		public void Delete(CostObjectInput input)
		{
			if (input.ShortName != "")
			{
				this.Remove(input.ShortName);
				return;
			}
			this.Remove(input.Name);
		}

	}
}
