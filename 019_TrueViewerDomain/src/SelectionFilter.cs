namespace TrueViewerDomain
{
    /// <summary>
    /// Links a cost object input to the names used for one generic selection criterion.
    /// </summary>
    public class SelectionFilter
    {
        public string COName { get; set; }
        public string InputName { get; set; }
        // Short Name for the popup window in TV that shows which
        // actual input COs that will go into the generic selection
        // criteria.
        public string ShortName { get; set; }
        // Generic name for the selection criteria shown at the top of the SearchWindow
        public string DispName { get; set; }
    }
}
