using System.Reflection;
using Microsoft.Office.Interop.Word;

namespace TrueBOE.Model
{
    /// <summary>How a data table is written into the report: its layout and its Word format.</summary>
    public class TableConfiguration
    {
        public FormatAndStyle FormatAndStyle { get; set; } = new FormatAndStyle();
        /// <summary>Each column becomes a row of name and value.</summary>
        public bool Transpose { get; set; }
        /// <summary>One-based column whose cells link to the bookmark of their text; -1 for none.</summary>
        public int ColumnIndexForBookmarkLink { get; set; } = -1;
        public bool IsCERData { get; set; }
        public bool IsCostDrivers { get; set; }
        public bool IsHistoricalDataTable { get; set; }
    }

    /// <summary>
    /// A Word table's style settings. A setting left at Missing.Value keeps Word's or the style's
    /// own value.
    /// </summary>
    public class FormatAndStyle
    {
        public object StyleName { get; set; } = "Table Grid";
        public object HeadingFormat { get; set; } = -1;
        public object ApplyStyleHeadingRows { get; set; } = true;
        public object ApplyStyleLastRow { get; set; } = true;
        public object ApplyStyleFirstColumn { get; set; } = Missing.Value;
        public object ApplyStyleLastColumn { get; set; } = Missing.Value;
        public object ApplyStyleRowBands { get; set; } = Missing.Value;
        public object ApplyStyleColumnBands { get; set; } = Missing.Value;
        public object AllowAutoFit { get; set; } = true;
        public object AllowPageBreaks { get; set; } = true;
        public object AutoFitColumns { get; set; } = true;
        public WdParagraphAlignment ParagraphAlignment { get; set; } = WdParagraphAlignment.wdAlignParagraphLeft;
    }

    /// <summary>The font and paragraph of a line of report text.</summary>
    public class TextConfiguration
    {
        public float FontSize { get; set; }
        public int Bold { get; set; }
        public string StyleName { get; set; }
        public WdParagraphAlignment Alignment { get; set; }

        public TextConfiguration(float fontSize, int bold, string styleName, WdParagraphAlignment alignment)
        {
            FontSize = fontSize;
            Bold = bold;
            StyleName = styleName;
            Alignment = alignment;
        }

        public TextConfiguration(TextConfiguration other)
            : this(other.FontSize, other.Bold, other.StyleName, other.Alignment)
        {
        }
    }
}
