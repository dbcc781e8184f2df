using System.Drawing;

namespace EvroRix
{
    /// <summary>The saved window sizes and positions that AppOptions keeps.</summary>
    public enum FormSizeAndPositionEnum
    {
        MainFormCurrent,
        MainFormDefault,
        OptionsFormCurrent,
        OptionsFormDefault
    }

    /// <summary>One window's size and top-left position.</summary>
    public class FormSizeAndPosition
    {
        public Size Size { get; set; }
        public Point Position { get; set; }
    }
}
