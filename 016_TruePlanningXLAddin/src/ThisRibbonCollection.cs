namespace TruePlanningXLAddin
{
    using Microsoft.Office.Tools.Ribbon;
    
    [System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")]
    internal sealed class ThisRibbonCollection : Microsoft.Office.Tools.Ribbon.RibbonCollectionBase
    {
        internal TpXlRibbon TpXlRibbon
        {
            get
            {
                return this.GetRibbon<TpXlRibbon>();
            }
        }

        internal ThisRibbonCollection(RibbonFactory factory) : 
            base(factory)
        {
        }
    }
}
