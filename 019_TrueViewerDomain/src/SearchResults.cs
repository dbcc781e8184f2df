/*
 * Carries one search hit: a cost object's Id, name and Order, plus the project holding it with its
 * path, version and extension.
 */
namespace TrueViewerDomain
{
    public class SearchResults
    {
        // ID from view
        public int COId { get; set; }
        public string COName { get; set; }
        public int Order { get; set; }

        // Project for the CO
        public int ProjectId { get; set; }
        public string ProjectName { get; set; }
        public string ProjectPath { get; set; }
        public string ProjectVersion { get; set; }
        public string ProjectExtension { get; set; }
    }
}
