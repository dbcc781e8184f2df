/*
 * Plain data holder with three settable properties and no validation.
 */
namespace CalmeBexApiModel
{
    public class TPProject
    {
        public string Name { get; set; }
        public string Owner { get; set; }
        public double EstimatedCost { get; set; }
    }
}
