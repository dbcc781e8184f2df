/*
 * Holds a name, an order, a type and a full path; Name is a field, the other three are properties.
 */
using System;

namespace TruePlanningXLDomain
{
    public class CalculatorSelection
    {
        public string Name;
        public int Order { get; set; }
        public string Type { get; set; }
        public string FullPath { get; set; }
     }
}
