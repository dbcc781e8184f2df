using System;

namespace EMViewerLib.Domain
{
    /// <summary>
    /// One mapping of a PBS resource onto a WBS element: the element and the percentages (or hours)
    /// of the resource's labor and non-labor cost it takes. Generic assignments (read from a map
    /// file before the PBS is known) name the cost object, activity and resource by internal name.
    /// </summary>
    public class PbsTreeWbsAssignmentElement
    {
        public enum PbsTreeWbsAssignmentElementType
        {
            Undefined,
            CostObject,
            ActivityInstance,
            ResourceInstance,
            Global
        }

        public Guid WbsElementId { get; set; }
        public int WbsElementOrder { get; set; }
        public string WbsElementName { get; set; }
        public PbsTreeWbsAssignmentElementType AssignmentType { get; set; }
        public double PercentLabor { get; set; }
        public double PercentNonLabor { get; set; }
        public bool HoursSpecified { get; set; }
        public double Hours { get; set; }
        public string CostObjectInternalName { get; set; }
        public string ActivityInternalName { get; set; }
        public string ResourceInternalName { get; set; }
    }
}
