/*
 * Holds a project's descriptive fields, including cost values and a file name, as plain strings
 * with no behaviour.
 */
namespace EMViewerLib.Domain
{
    public class TPProjectDetails
    {
        public string Name { get; set; }
        public string Owner { get; set; }
        public string EstimatedCost { get; set; }
        public string Calculated { get; set; }
        public string TPVersion { get; set; }
        public string FileName { get; set; }
    }
}
