/*
 * Holds a metric's order, display and internal names, value and unit, with the value kept as text.
 */
namespace TruePlanningXLDomain
{
    public class TPMetric
    {
        public int Order { get; set; }
        public string Name { get; set; }
        public string InternalName { get; set; }
        public string Value { get; set; }
        public string Unit { get; set; }
    }
}
