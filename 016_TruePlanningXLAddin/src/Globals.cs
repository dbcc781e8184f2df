namespace TruePlanningXLAddin
{
    /// <summary>
    /// The add-in's shared objects: the add-in itself, the factory Excel hands it, and its ribbons.
    /// </summary>
    internal sealed partial class Globals
    {
        private static ThisRibbonCollection ribbons;

        internal static ThisAddIn ThisAddIn { get; set; }

        internal static Microsoft.Office.Tools.Excel.ApplicationFactory Factory { get; set; }

        internal static ThisRibbonCollection Ribbons
        {
            get { return ribbons ?? (ribbons = new ThisRibbonCollection(Factory.GetRibbonFactory())); }
        }
    }
}
