/*
 * Holds only a resource name, the element type of an activity's resource list.
 */
namespace TruePlanningXLDomain
{
    public class TPResource
    {
        public string Name { get; set; }
    }
}
