/*
 * Holds a named item's estimated cost and hours as plain settable values.
 */
namespace CalmeBexApiDomain
{
    public class TPCostObject
    {
        public string Name { get; set; }
        public double EstimatedCost { get; set; }
        public double Hours { get; set; }
    }
}
