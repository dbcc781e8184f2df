/*
 * Holds one cost object's order, level, name and definition name, plus its input and metric lists,
 * both created empty by the constructor so additions work on a new instance.
 */
using System.Collections.Generic;
using TruePlanningXLDomain;

namespace TruePlanningXLDomain
{
    public class TPCostObject
    {
        public TPCostObject()
        {
            myInputs = new List<TPInput>();
            myMetrics = new List<TPMetric>();
        }
        public int Order { get; set; }
        public int Level { get; set; }
        public string Name { get; set; }
        public string DefinitionName { get; set; }
        public List<TPInput> myInputs { get; set; }
        public List<TPMetric> myMetrics { get; set; }
    }
}
