// Stand-in for Word's interop interfaces and enums (Microsoft.Office.Interop.Word). They are COM
// imports, as in Word's own assembly, so callers may leave out or pass by value their optional
// ref arguments; the classes in Document.cs implement them. They hold every member of the partial
// copy in 027_CalmeBexApiBL.
using System.Collections;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    public enum WdLineStyle
    {
        wdLineStyleNone, wdLineStyleSingle, wdLineStyleDot, wdLineStyleDashSmallGap, wdLineStyleDashLargeGap, wdLineStyleDashDot,
        wdLineStyleDashDotDot, wdLineStyleDouble, wdLineStyleTriple, wdLineStyleThinThickSmallGap, wdLineStyleThickThinSmallGap,
        wdLineStyleThinThickThinSmallGap, wdLineStyleThinThickMedGap, wdLineStyleThickThinMedGap, wdLineStyleThinThickThinMedGap,
        wdLineStyleThinThickLargeGap, wdLineStyleThickThinLargeGap, wdLineStyleThinThickThinLargeGap, wdLineStyleSingleWavy,
        wdLineStyleDoubleWavy, wdLineStyleDashDotStroked, wdLineStyleEmboss3D, wdLineStyleEngrave3D, wdLineStyleOutset, wdLineStyleInset
    }

    /// <summary>Eighths of a point.</summary>
    public enum WdLineWidth
    {
        wdLineWidth025pt = 2, wdLineWidth050pt = 4, wdLineWidth075pt = 6, wdLineWidth100pt = 8, wdLineWidth150pt = 12,
        wdLineWidth225pt = 18, wdLineWidth300pt = 24, wdLineWidth450pt = 36, wdLineWidth600pt = 48
    }

    public enum WdRulerStyle { wdAdjustNone, wdAdjustProportional, wdAdjustFirstColumn, wdAdjustSameWidth }
    public enum WdParagraphAlignment { wdAlignParagraphLeft = 0, wdAlignParagraphCenter = 1, wdAlignParagraphRight = 2, wdAlignParagraphJustify = 3 }
    /// <summary>
    /// Word's WdColor has many more named colors; this stub keeps only these six, though any other
    /// BGR value cast from int still passes through the writer's color conversion.
    /// </summary>
    public enum WdColor { wdColorAutomatic = -16777216, wdColorBlack = 0, wdColorWhite = 16777215, wdColorRed = 255, wdColorBlue = 16711680, wdColorGray25 = 12632256 }
    public enum WdSeekView { wdSeekMainDocument = 0, wdSeekPrimaryHeader = 1, wdSeekPrimaryFooter = 4, wdSeekCurrentPageHeader = 9, wdSeekCurrentPageFooter = 10 }
    public enum WdFieldType { wdFieldEmpty = -1, wdFieldTOC = 13, wdFieldNumPages = 26, wdFieldPage = 33 }
    public enum WdLineSpacing { wdLineSpaceSingle = 0, wdLineSpace1pt5 = 1, wdLineSpaceDouble = 2 }
    public enum WdBreakType { wdSectionBreakNextPage = 2, wdLineBreak = 6, wdPageBreak = 7 }
    public enum WdSaveFormat { wdFormatDocument = 0, wdFormatXMLDocument = 12, wdFormatDocumentDefault = 16 }
    public enum WdAutoFitBehavior { wdAutoFitFixed = 0, wdAutoFitContent = 1, wdAutoFitWindow = 2 }
    public enum WdSaveOptions { wdDoNotSaveChanges = 0, wdPromptToSaveChanges = -2, wdSaveChanges = -1 }

    /// <summary>
    /// This interface declares only these five members, far fewer than Word's own _Application, so
    /// code using other members such as Selection or Options will not compile against this stub.
    /// </summary>
    [ComImport, Guid("00020970-0000-0000-C000-000000000046")]
    public interface _Application
    {
        string Name { get; }
        Documents Documents { get; }
        Window ActiveWindow { get; }
        bool Visible { get; set; }
        void Quit([Optional] ref object SaveChanges, [Optional] ref object OriginalFormat, [Optional] ref object RouteDocument);
    }

    [ComImport, Guid("000209FF-0000-0000-C000-000000000046"), CoClass(typeof(ApplicationClass))]
    public interface Application : _Application
    {
    }

    [ComImport, Guid("0002096C-0000-0000-C000-000000000046")]
    public interface Documents : IEnumerable
    {
        int Count { get; }
        Document this[int Index] { get; }
        Document Add([Optional] ref object Template, [Optional] ref object NewTemplate, [Optional] ref object DocumentType, [Optional] ref object Visible);
    }

    /// <summary>
    /// Only these members of Word's much larger _Document are declared here; calls to others, such
    /// as Save, Sections or Fields, do not compile against the stub.
    /// </summary>
    [ComImport, Guid("0002096B-0000-0000-C000-000000000046")]
    public interface _Document
    {
        string Name { get; }
        string FullName { get; }
        Application Application { get; }
        Window ActiveWindow { get; }
        Range Content { get; }
        Paragraphs Paragraphs { get; }
        Tables Tables { get; }
        TablesOfContents TablesOfContents { get; }
        PageSetup PageSetup { get; }
        Range Range([Optional] ref object Start, [Optional] ref object End);
        void SaveAs([Optional] ref object FileName, [Optional] ref object FileFormat, [Optional] ref object LockComments, [Optional] ref object Password,
            [Optional] ref object AddToRecentFiles, [Optional] ref object WritePassword, [Optional] ref object ReadOnlyRecommended,
            [Optional] ref object EmbedTrueTypeFonts, [Optional] ref object SaveNativePictureFormat, [Optional] ref object SaveFormsData,
            [Optional] ref object SaveAsAOCELetter, [Optional] ref object Encoding, [Optional] ref object InsertLineBreaks,
            [Optional] ref object AllowSubstitutions, [Optional] ref object LineEnding, [Optional] ref object AddBiDiMarks);
        void SaveAs2([Optional] ref object FileName, [Optional] ref object FileFormat, [Optional] ref object LockComments, [Optional] ref object Password,
            [Optional] ref object AddToRecentFiles, [Optional] ref object WritePassword, [Optional] ref object ReadOnlyRecommended,
            [Optional] ref object EmbedTrueTypeFonts, [Optional] ref object SaveNativePictureFormat, [Optional] ref object SaveFormsData,
            [Optional] ref object SaveAsAOCELetter, [Optional] ref object Encoding, [Optional] ref object InsertLineBreaks,
            [Optional] ref object AllowSubstitutions, [Optional] ref object LineEnding, [Optional] ref object AddBiDiMarks, [Optional] ref object CompatibilityMode);
        void Close([Optional] ref object SaveChanges, [Optional] ref object OriginalFormat, [Optional] ref object RouteDocument);
    }

    [ComImport, Guid("00020906-0000-0000-C000-000000000046")]
    public interface Document : _Document
    {
    }

    /// <summary>
    /// Range has none of Word's Start, End, Collapse or Find members here, so code can reach text
    /// only through Text, paragraphs, tables and the other collections listed.
    /// </summary>
    [ComImport, Guid("0002095E-0000-0000-C000-000000000046")]
    public interface Range
    {
        string Text { get; set; }
        Font Font { get; set; }
        ParagraphFormat ParagraphFormat { get; set; }
        Paragraphs Paragraphs { get; }
        InlineShapes InlineShapes { get; }
        Tables Tables { get; }
        Hyperlinks Hyperlinks { get; }
        Shading Shading { get; }
        object Style { get; set; }
        void InsertBreak([Optional] ref object Type);
        void InsertParagraphAfter();
    }

    [ComImport, Guid("00020957-0000-0000-C000-000000000046")]
    public interface Paragraph
    {
        Range Range { get; }
        ParagraphFormat Format { get; set; }
        WdParagraphAlignment Alignment { get; set; }
        object Style { get; set; }
    }

    [ComImport, Guid("00020958-0000-0000-C000-000000000046")]
    public interface Paragraphs : IEnumerable
    {
        int Count { get; }
        Paragraph this[int Index] { get; }
        Paragraph First { get; }
        Paragraph Last { get; }
        WdParagraphAlignment Alignment { get; set; }
        ParagraphFormat Format { get; set; }
        Paragraph Add([Optional] ref object Range);
    }

    [ComImport, Guid("000209A9-0000-0000-C000-000000000046")]
    public interface InlineShapes : IEnumerable
    {
        int Count { get; }
        InlineShape AddPicture(string FileName, [Optional] ref object LinkToFile, [Optional] ref object SaveWithDocument, [Optional] ref object Range);
    }

    [ComImport, Guid("000209A8-0000-0000-C000-000000000046")]
    public interface InlineShape
    {
        float Width { get; set; }
        float Height { get; set; }
    }

    [ComImport, Guid("00020951-0000-0000-C000-000000000046")]
    public interface Table
    {
        Range Range { get; }
        Columns Columns { get; }
        Rows Rows { get; }
        Borders Borders { get; set; }
        Cell Cell(int Row, int Column);
        object Style { get; set; }
        bool ApplyStyleHeadingRows { get; set; }
        bool ApplyStyleLastRow { get; set; }
        bool ApplyStyleFirstColumn { get; set; }
        bool ApplyStyleLastColumn { get; set; }
        bool ApplyStyleRowBands { get; set; }
        bool ApplyStyleColumnBands { get; set; }
        bool AllowAutoFit { get; set; }
        bool AllowPageBreaks { get; set; }
        void AutoFitBehavior(WdAutoFitBehavior Behavior);
    }

    [ComImport, Guid("0002094D-0000-0000-C000-000000000046")]
    public interface Tables : IEnumerable
    {
        int Count { get; }
        Table this[int Index] { get; }
        Table Add(Range Range, int NumRows, int NumColumns, [Optional] ref object DefaultTableBehavior, [Optional] ref object AutoFitBehavior);
    }

    [ComImport, Guid("0002094E-0000-0000-C000-000000000046")]
    public interface Cell
    {
        Range Range { get; }
        Shading Shading { get; }
        float Width { get; set; }
    }

    [ComImport, Guid("0002094F-0000-0000-C000-000000000046")]
    public interface Column
    {
        float Width { get; set; }
        void SetWidth(float ColumnWidth, WdRulerStyle RulerStyle);
    }

    [ComImport, Guid("0002094B-0000-0000-C000-000000000046")]
    public interface Columns : IEnumerable
    {
        int Count { get; }
        Column this[int Index] { get; }
        void AutoFit();
    }

    [ComImport, Guid("00020950-0000-0000-C000-000000000046")]
    public interface Row
    {
        int HeadingFormat { get; set; }
        Range Range { get; }
    }

    [ComImport, Guid("0002094C-0000-0000-C000-000000000046")]
    public interface Rows : IEnumerable
    {
        int Count { get; }
        Row this[int Index] { get; }
    }

    [ComImport, Guid("0002093C-0000-0000-C000-000000000046")]
    public interface Borders : IEnumerable
    {
        int Enable { get; set; }
        WdLineStyle InsideLineStyle { get; set; }
        WdLineStyle OutsideLineStyle { get; set; }
        WdLineWidth InsideLineWidth { get; set; }
        WdLineWidth OutsideLineWidth { get; set; }
    }

    [ComImport, Guid("00020913-0000-0000-C000-000000000046")]
    public interface TablesOfContents : IEnumerable
    {
        int Count { get; }
        TableOfContents this[int Index] { get; }
        TableOfContents Add(Range Range, [Optional] ref object UseHeadingStyles, [Optional] ref object UpperHeadingLevel, [Optional] ref object LowerHeadingLevel,
            [Optional] ref object UseFields, [Optional] ref object TableID, [Optional] ref object RightAlignPageNumbers, [Optional] ref object IncludePageNumbers,
            [Optional] ref object AddedStyles, [Optional] ref object UseHyperlinks, [Optional] ref object HidePageNumbersInWeb, [Optional] ref object UseOutlineLevels);
    }

    [ComImport, Guid("00020914-0000-0000-C000-000000000046")]
    public interface TableOfContents
    {
        Range Range { get; }
        void Update();
    }

    [ComImport, Guid("0002099C-0000-0000-C000-000000000046")]
    public interface Hyperlinks : IEnumerable
    {
        int Count { get; }
        Hyperlink Add(object Anchor, [Optional] ref object Address, [Optional] ref object SubAddress, [Optional] ref object ScreenTip,
            [Optional] ref object TextToDisplay, [Optional] ref object Target);
    }

    [ComImport, Guid("0002099D-0000-0000-C000-000000000046")]
    public interface Hyperlink
    {
        string Address { get; }
        string SubAddress { get; }
    }

    [ComImport, Guid("00020930-0000-0000-C000-000000000046")]
    public interface Fields : IEnumerable
    {
        int Count { get; }
        /// <summary>
        /// Word's own Fields has only this Add; the overload below that takes Missing-typed ref
        /// arguments exists only in this stub, and code written against it will not compile against
        /// Word.
        /// </summary>
        Field Add(Range Range, [Optional] ref object Type, [Optional] ref object Text, [Optional] ref object PreserveFormatting);

        /// <summary>Takes Missing.Value held in a Missing-typed local for the options left at Word's defaults.</summary>
        Field Add(Range Range, ref object Type, ref System.Reflection.Missing Text, ref System.Reflection.Missing PreserveFormatting);
    }

    [ComImport, Guid("0002092F-0000-0000-C000-000000000046")]
    public interface Field
    {
        WdFieldType Type { get; }
    }

    [ComImport, Guid("00020962-0000-0000-C000-000000000046")]
    public interface Window
    {
        Pane ActivePane { get; }
        Selection Selection { get; }
    }

    [ComImport, Guid("00020960-0000-0000-C000-000000000046")]
    public interface Pane
    {
        View View { get; }
        Selection Selection { get; }
    }

    [ComImport, Guid("00020965-0000-0000-C000-000000000046")]
    public interface View
    {
        WdSeekView SeekView { get; set; }
    }

    [ComImport, Guid("00020975-0000-0000-C000-000000000046")]
    public interface Selection
    {
        Range Range { get; }
        Fields Fields { get; }
        Paragraphs Paragraphs { get; }
        ParagraphFormat ParagraphFormat { get; set; }
        Font Font { get; set; }
        void TypeText(string Text);
        void TypeParagraph();
    }

    [ComImport, Guid("00020952-0000-0000-C000-000000000046")]
    public interface Font
    {
        float Size { get; set; }
        int Bold { get; set; }
        int Italic { get; set; }
        string Name { get; set; }
        WdColor Color { get; set; }
    }

    [ComImport, Guid("00020953-0000-0000-C000-000000000046")]
    public interface ParagraphFormat
    {
        WdParagraphAlignment Alignment { get; set; }
        float SpaceAfter { get; set; }
        float SpaceBefore { get; set; }
        WdLineSpacing LineSpacingRule { get; set; }
    }

    [ComImport, Guid("000209A6-0000-0000-C000-000000000046")]
    public interface Shading
    {
        WdColor BackgroundPatternColor { get; set; }
    }

    /// <summary>
    /// Word's PageSetup also carries orientation, gutter, header and footer distances and more;
    /// this stub keeps only page size and the four margins.
    /// </summary>
    [ComImport, Guid("00020971-0000-0000-C000-000000000046")]
    public interface PageSetup
    {
        float PageWidth { get; set; }
        float PageHeight { get; set; }
        float LeftMargin { get; set; }
        float RightMargin { get; set; }
        float TopMargin { get; set; }
        float BottomMargin { get; set; }
    }
}
