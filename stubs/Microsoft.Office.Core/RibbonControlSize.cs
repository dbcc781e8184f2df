// Stand-in for Office's shared type library (office.dll, Microsoft.Office.Core): the ribbon control sizes.
namespace Microsoft.Office.Core
{
    public enum RibbonControlSize
    {
        RibbonControlSizeRegular = 0,
        RibbonControlSizeLarge = 1,
    }
}
