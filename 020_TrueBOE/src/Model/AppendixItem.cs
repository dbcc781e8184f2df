/*
 * Groups the items of one appendix into three lists: inputs, activities and resources, each a pair
 * of a name and a description. The constructor creates all three lists empty, so callers can add
 * items at once without null checks.
 */
using System.Collections.Generic;

namespace TrueBOE.Model
{
    public class AppendixItem
    {
       public List<InputItem> InputItems { get; set; }
       public List<ActItem> ActItems { get; set; }
       public List<ResItem> ResItems { get; set; }

       public AppendixItem()
       {
            this.InputItems = new List<InputItem>();
            this.ActItems = new List<ActItem>();
            this.ResItems = new List<ResItem>();
       }
    }

    /// <summary>
    /// InputItem is keyed by Name, while ActItem and ResItem use DefName. All three have empty
    /// constructors, so their strings stay null until they are assigned.
    /// </summary>
    public class InputItem
    {
        public string Name { get; set; }
        public string Description { get; set; }

        public InputItem()
        {
        }
    }

    public class ActItem
    {
        public string DefName { get; set; }
        public string Description { get; set; }

        public ActItem()
        {
        }
    }

    public class ResItem
    {
        public string DefName { get; set; }
        public string Description { get; set; }

        public ResItem()
        {
        }
    }
   
}
