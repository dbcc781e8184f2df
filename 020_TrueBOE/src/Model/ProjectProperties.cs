/*
 * Holds a project's type; the constructor calls Clear, which resets ProjectType to
 * ProjectTypes.UNKNOWN, so every new instance starts unknown.
 */
using Xceed.Wpf.Toolkit.PropertyGrid.Attributes;
using static TrueBOE.Model.Global;

namespace TrueBOE.Model
{
    public class ProjectProperties
    {
        #region Properties
        public ProjectTypes ProjectType { get; set; }
        #endregion Properties

        #region Functions
        public ProjectProperties()
        {
            Clear();
        }
        public void Clear()
        {
            ProjectType = ProjectTypes.UNKNOWN;
        }
        #endregion Functions

    }
}
