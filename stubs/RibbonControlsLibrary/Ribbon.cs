// Stand-in for the ribbon library RibbonControlsLibrary: the controls its callers name, each
// derived from the framework's own ribbon control that does the same work.
namespace Microsoft.Windows.Controls.Ribbon
{
    public class RibbonWindow : System.Windows.Controls.Ribbon.RibbonWindow { }

    public class Ribbon : System.Windows.Controls.Ribbon.Ribbon { }

    public class RibbonTab : System.Windows.Controls.Ribbon.RibbonTab { }

    public class RibbonGroup : System.Windows.Controls.Ribbon.RibbonGroup { }

    public class RibbonButton : System.Windows.Controls.Ribbon.RibbonButton { }

    public class RibbonSplitButton : System.Windows.Controls.Ribbon.RibbonSplitButton { }
}
