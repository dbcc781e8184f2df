/*
 * Holds one selected item's order, type, name and full path; Name is a public field, not a
 * property.
 */
namespace TruePlanningXLDomain {
    public class InputMetricSelection {
        public int Order { get; set; }
        public string Type { get; set; }
        public string Name;
        public string FullPath { get; set; }
        public InputMetricSelection() {
        }
    }
}
