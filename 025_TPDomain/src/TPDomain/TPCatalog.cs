/*
 * A named catalog of input definitions, with lookups by input name for existence, default value,
 * id and column number.
 */
using System;
using System.Collections.Generic;
using System.Linq;   


namespace TPDomain
{
  public class TPCatalog
  {
    public string Name { get; set; }
    public string InternalName { get; set; }
    public List<TPInputDef> inputs;

    public TPCatalog()
    {
      this.inputs = new List<TPInputDef>();
    }

    /// <summary>
    /// True only for exactly one match, so a duplicated name reports false.
    /// </summary>
    public bool inputExistis(string inputDefName)
    {
      if (this.inputs.Where(q => q.Name == inputDefName).Count() == 1)
        return true;

      return false;
    }

    /// <summary>
    /// Each of these lookups takes the first match and throws InvalidOperationException when no
    /// input has that name.
    /// </summary>
    public string GetDefaultValue(string inputName)
    {
      return this.inputs.Where(q => q.Name == inputName).First().DefaultValue;
    }

    public Guid GetInputId(string inputName)
    {
      return this.inputs.Where(q => q.Name == inputName).First().Id;
    }

    public int GetInputColId(string inputName)
    {
      return this.inputs.Where(q => q.Name == inputName).First().ColId;

    }
  }
}
