/*
 * Declares embedded Word COM interop types, cut down to the members listed here, for building a
 * document: the application and its document collection, ranges with text, fonts, paragraphs,
 * pictures and breaks, and tables with cells, columns and borders, plus the enums those take. Each
 * TypeIdentifier type is treated by the runtime as equivalent to the Word type with the same GUID
 * or type-library name, so objects Word returns can be used through these interfaces. Navigation
 * runs from _Application to Documents, from a Table, Cell or Paragraph to its Range, and from a
 * Range to its Font, Paragraphs and InlineShapes. No accessor has a managed body; the runtime
 * dispatches each call to the COM object.
 */
using System.Collections;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word {   

    /// <summary>
    /// Line style and width for a table's inside and outside edges; each is marshaled as a 4-byte
    /// int, so the enum members below reach Word as their plain numbers.
    /// </summary>
    [ComImport, Guid("0002093C-0000-0000-C000-000000000046"), TypeIdentifier]
    [DefaultMember("Item")]
    public interface Borders : IEnumerable
    {
        [DispId(6)]
        WdLineStyle InsideLineStyle { [return: MarshalAs(UnmanagedType.I4)][DispId(6)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; [param: In][param: MarshalAs(UnmanagedType.I4)][DispId(6)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] set; }

        [DispId(7)]
        WdLineStyle OutsideLineStyle { [return: MarshalAs(UnmanagedType.I4)][DispId(7)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; [param: In][param: MarshalAs(UnmanagedType.I4)][DispId(7)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] set; }

        [DispId(8)]
        WdLineWidth InsideLineWidth { [return: MarshalAs(UnmanagedType.I4)][DispId(8)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; [param: In][param: MarshalAs(UnmanagedType.I4)][DispId(8)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] set; }

        [DispId(9)]
        WdLineWidth OutsideLineWidth { [return: MarshalAs(UnmanagedType.I4)][DispId(9)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; [param: In][param: MarshalAs(UnmanagedType.I4)][DispId(9)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] set; }
    }

    /// <summary>
    /// Range sits at DispId 0, the COM default member, which is why DefaultMember names it;
    /// Paragraph and Table follow the same pattern to reach their text range.
    /// </summary>
    [ComImport, DefaultMember("Range"), Guid("0002094E-0000-0000-C000-000000000046"), TypeIdentifier]
    public interface Cell
    {
        [DispId(0)]
        Range Range { [return: MarshalAs(UnmanagedType.Interface)][DispId(0x0)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
    }

    /// <summary>
    /// SetWidth passes the width as a float plus one of the WdRulerStyle modes declared below.
    /// </summary>
    [ComImport, Guid("0002094F-0000-0000-C000-000000000046"), TypeIdentifier]
    public interface Column
    {
        [DispId(201)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void SetWidth([In] float ColumnWidth, [In] WdRulerStyle RulerStyle);
    }

    /// <summary>
    /// The DispId 0 indexer returns one Column for an int index, numbered as Word numbers table
    /// columns.
    /// </summary>
    [ComImport, Guid("0002094B-0000-0000-C000-000000000046"), TypeIdentifier]
    public interface Columns : IEnumerable
    {
        [DispId(0)]
        Column this[[In] int Index] { [return: MarshalAs(UnmanagedType.Interface)][DispId(0x0)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
    }

    /// <summary>
    /// Add's four parameters are optional by-ref objects; because the interface is ComImport, C#
    /// lets callers omit them or pass them without ref.
    /// </summary>
    [ComImport, Guid("0002096C-0000-0000-C000-000000000046"), TypeIdentifier]
    [DefaultMember("Item")]
    public interface Documents : IEnumerable
    {
        [DispId(14)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Interface)]
        Document Add([In][Optional][MarshalAs(UnmanagedType.Struct)] ref object Template, [In][Optional][MarshalAs(UnmanagedType.Struct)] ref object NewTemplate, [In][Optional][MarshalAs(UnmanagedType.Struct)] ref object DocumentType, [In][Optional][MarshalAs(UnmanagedType.Struct)] ref object Visible);
    }

    /// <summary>
    /// FileName is sent as a BSTR; the three optional by-ref objects, including the Range to place
    /// the picture in, may be omitted.
    /// </summary>
    [ComImport, Guid("000209A9-0000-0000-C000-000000000046"), TypeIdentifier]    
    [DefaultMember("Item")]
    public interface InlineShapes : IEnumerable
    {
        [DispId(100)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Interface)]
        InlineShape AddPicture([In][MarshalAs(UnmanagedType.BStr)] string FileName, [In][Optional][MarshalAs(UnmanagedType.Struct)] ref object LinkToFile, [In][Optional][MarshalAs(UnmanagedType.Struct)] ref object SaveWithDocument, [In][Optional][MarshalAs(UnmanagedType.Struct)] ref object Range);
    }

    [ComImport, TypeIdentifier, DefaultMember("Range"), Guid("00020957-0000-0000-C000-000000000046")]
    public interface Paragraph
    {
        [DispId(0)]
        Range Range { [return: MarshalAs(UnmanagedType.Interface)][DispId(0x0)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
    }

    /// <summary>
    /// Add takes an optional by-ref Range and returns the new Paragraph, whose Range can then be
    /// filled.
    /// </summary>
    [ComImport, TypeIdentifier, DefaultMember("Item"), Guid("00020958-0000-0000-C000-000000000046")]
    public interface Paragraphs : IEnumerable
    {
        [DispId(5)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Interface)]
        Paragraph Add([In][Optional][MarshalAs(UnmanagedType.Struct)] ref object Range);
    }

    /// <summary>
    /// Text is DispId 0 and the DefaultMember, so using the range as a value reads or writes its
    /// text.
    /// </summary>
    [ComImport, Guid("0002095E-0000-0000-C000-000000000046"), TypeIdentifier, DefaultMember("Text")]
    public interface Range
    {
        [DispId(0)]
        string Text { [return: MarshalAs(UnmanagedType.BStr)][DispId(0x0)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; [param: In][param: MarshalAs(UnmanagedType.BStr)][DispId(0x0)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] set; }

        [DispId(5)]
        Font Font { [return: MarshalAs(UnmanagedType.Interface)][DispId(5)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; [param: In][param: MarshalAs(UnmanagedType.Interface)][DispId(5)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] set; }

        [DispId(59)]
        Paragraphs Paragraphs { [return: MarshalAs(UnmanagedType.Interface)][DispId(0x3b)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }

        [DispId(0x13f)]
        InlineShapes InlineShapes { [return: MarshalAs(UnmanagedType.Interface)][DispId(0x13f)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }

        /// <summary>
        /// Type is an optional by-ref object, so the break kind is passed boxed or left out.
        /// </summary>
        [DispId(122)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void InsertBreak([In][Optional][MarshalAs(UnmanagedType.Struct)] ref object Type);
    }

    /// <summary>
    /// A table exposes its Range, Columns and settable Borders, and Cell(Row, Column) returns one
    /// cell to fill through that cell's Range.
    /// </summary>
    [ComImport, DefaultMember("Range"), Guid("00020951-0000-0000-C000-000000000046"), TypeIdentifier]
    public interface Table
    {
        [DispId(0)]
        Range Range { [return: MarshalAs(UnmanagedType.Interface)][DispId(0x0)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }

        [DispId(100)]
        Columns Columns { [return: MarshalAs(UnmanagedType.Interface)][DispId(100)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }

        [DispId(0x44c)]
        Borders Borders { [return: MarshalAs(UnmanagedType.Interface)][DispId(0x44c)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; [param: In][param: MarshalAs(UnmanagedType.Interface)][DispId(0x44c)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] set; }

        [DispId(0x11)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Interface)]
        Cell Cell([In] int Row, [In] int Column);
    }

    /// <summary>
    /// Members take implicit values from 0 upward in declaration order: wdLineStyleNone is 0,
    /// wdLineStyleSingle 1, wdLineStyleInset 24. Word receives these numbers unchanged, so
    /// inserting or reordering a member changes the style sent.
    /// </summary>
    [TypeIdentifier("00020905-0000-0000-c000-000000000046", "Microsoft.Office.Interop.Word.WdLineStyle")]
    public enum WdLineStyle
    {
        wdLineStyleNone,
        wdLineStyleSingle,
        wdLineStyleDot,
        wdLineStyleDashSmallGap,
        wdLineStyleDashLargeGap,
        wdLineStyleDashDot,
        wdLineStyleDashDotDot,
        wdLineStyleDouble,
        wdLineStyleTriple,
        wdLineStyleThinThickSmallGap,
        wdLineStyleThickThinSmallGap,
        wdLineStyleThinThickThinSmallGap,
        wdLineStyleThinThickMedGap,
        wdLineStyleThickThinMedGap,
        wdLineStyleThinThickThinMedGap,
        wdLineStyleThinThickLargeGap,
        wdLineStyleThickThinLargeGap,
        wdLineStyleThinThickThinLargeGap,
        wdLineStyleSingleWavy,
        wdLineStyleDoubleWavy,
        wdLineStyleDashDotStroked,
        wdLineStyleEmboss3D,
        wdLineStyleEngrave3D,
        wdLineStyleOutset,
        wdLineStyleInset
    }

    /// <summary>
    /// Each value is eight times the point width in its name, i.e. eighths of a point:
    /// wdLineWidth025pt is 2 (0.25 × 8), wdLineWidth225pt is 0x12 = 18 (2.25 × 8), wdLineWidth600pt
    /// is 0x30 = 48 (6 × 8).
    /// </summary>
    [TypeIdentifier("00020905-0000-0000-c000-000000000046", "Microsoft.Office.Interop.Word.WdLineWidth")]
    public enum WdLineWidth
    {
        wdLineWidth025pt = 2,
        wdLineWidth050pt = 4,
        wdLineWidth075pt = 6,
        wdLineWidth100pt = 8,
        wdLineWidth150pt = 12,
        wdLineWidth225pt = 0x12,
        wdLineWidth300pt = 0x18,
        wdLineWidth450pt = 0x24,
        wdLineWidth600pt = 0x30
    }

    /// <summary>
    /// Implicit values 0 to 3 in declaration order, wdAdjustNone being 0; Column.SetWidth takes one
    /// of these.
    /// </summary>
    [TypeIdentifier("00020905-0000-0000-c000-000000000046", "Microsoft.Office.Interop.Word.WdRulerStyle")]
    public enum WdRulerStyle
    {
        wdAdjustNone,
        wdAdjustProportional,
        wdAdjustFirstColumn,
        wdAdjustSameWidth
    }

    /// <summary>
    /// Name is the default member at DispId 0; Documents leads to the document collection and Quit
    /// ends the application.
    /// </summary>
    [DefaultMember("Name")]
    [ComImport, TypeIdentifier, Guid("00020970-0000-0000-C000-000000000046")]
    public interface _Application
    {
        [DispId(0)]
        string Name { [return: MarshalAs(UnmanagedType.BStr)][DispId(0x0)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }

        [DispId(6)]
        Documents Documents { [return: MarshalAs(UnmanagedType.Interface)][DispId(6)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }

        /// <summary>
        /// Marshaled as VARIANT_BOOL, the COM boolean where true is -1 and false is 0, so the
        /// managed bool converts in both directions.
        /// </summary>
        [DispId(0x17)]
        bool Visible { [return: MarshalAs(UnmanagedType.VariantBool)][DispId(0x17)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; [param: In][param: MarshalAs(UnmanagedType.VariantBool)][DispId(0x17)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] set; }

        /// <summary>
        /// Quit's three parameters are optional by-ref objects, each of which may be omitted.
        /// </summary>
        [DispId(0x451)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void Quit([In][Optional][MarshalAs(UnmanagedType.Struct)] ref object SaveChanges, [In][Optional][MarshalAs(UnmanagedType.Struct)] ref object OriginalFormat, [In][Optional][MarshalAs(UnmanagedType.Struct)] ref object RouteDocument);
    }
}
