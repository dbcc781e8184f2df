// Stand-in for Word (Microsoft.Office.Interop.Word): the document model behind the interfaces.
// A document is a list of paragraphs and tables; a Range stands for a whole paragraph, table cell,
// table or story, not for a span of characters.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace Microsoft.Office.Interop.Word
{
    internal abstract class Block
    {
    }

    internal sealed class Para : Block
    {
        public readonly List<Run> Runs = new List<Run>();
        public string Style;
        public float? Size;
        public int? Bold;
        public int? Italic;
        public string FontName;
        public WdColor? Color;
        public WdParagraphAlignment? Alignment;
        public float? SpaceAfter;
        public float? SpaceBefore;
        public WdLineSpacing? LineSpacing;
        public WdColor? Shading;
        public HyperlinkClass Link;

        public string Text => string.Concat(Runs.Select(r => r.Text));
        public bool IsBlank => Runs.Count == 0;

        public void SetText(string text)
        {
            Runs.Clear();
            if (!string.IsNullOrEmpty(text))
            {
                Runs.Add(new Run { Text = text.TrimEnd('\r') });
            }
        }
    }

    internal sealed class Run
    {
        public string Text = string.Empty;
        public bool PageBreak;
        public WdFieldType? Field;
        public bool Toc;
        public InlineShapeClass Picture;
    }

    internal sealed class TableBlock : Block
    {
        public readonly List<List<CellModel>> Rows = new List<List<CellModel>>();
        public readonly BordersClass Borders = new BordersClass();
        public readonly List<float?> Widths = new List<float?>();
        public string Style;
        public readonly HashSet<int> HeadingRows = new HashSet<int>();
    }

    internal sealed class CellModel
    {
        public readonly Para Para = new Para();
    }

    /// <summary>A list of blocks: the body or the footer.</summary>
    internal sealed class Story
    {
        public readonly List<Block> Blocks = new List<Block>();

        public IEnumerable<Para> Paras => Blocks.OfType<Para>();

        public Para LastPara()
        {
            if (!(Blocks.LastOrDefault() is Para p))
            {
                p = new Para();
                Blocks.Add(p);
            }

            return p;
        }

        /// <summary>Index of the block after which new content goes, for content anchored at para.</summary>
        public int IndexAfter(Para para)
        {
            int i = Blocks.IndexOf(para);
            return i < 0 ? Blocks.Count : i + 1;
        }
    }

    /// <summary>What a Range covers: some paragraphs of a story, or a table.</summary>
    [ComVisible(true)]
    internal sealed class RangeClass : Range
    {
        private readonly DocumentClass doc;
        private readonly Story story;
        private readonly Para para;
        private readonly TableBlock table;
        private readonly bool cell;

        public RangeClass(DocumentClass doc, Story story, Para para = null, TableBlock table = null, bool cell = false)
        {
            this.doc = doc;
            this.story = story;
            this.para = para;
            this.table = table;
            this.cell = cell;
        }

        internal Para Anchor => para ?? (table != null ? null : story.LastPara());
        internal Story Story => story;
        internal TableBlock TableBlock => table;
        internal DocumentClass Doc => doc;

        internal IEnumerable<Para> Covered =>
            para != null ? new[] { para } : table != null ? table.Rows.SelectMany(r => r.Select(c => c.Para)) : story.Paras.ToList();

        /// <summary>A cell's text ends with Word's end-of-cell mark "\r\a", a paragraph's with "\r".</summary>
        public string Text
        {
            get => cell ? para.Text + "\r\a" : para != null ? para.Text + "\r" : string.Join("\r", Covered.Select(p => p.Text)) + "\r";
            // Setting the text of a table range does nothing here, whereas Word replaces the
            // range's contents with the new text.
            set
            {
                if (para != null)
                {
                    para.SetText(value);
                }
                else if (table == null)
                {
                    story.Blocks.Clear();
                    story.LastPara().SetText(value);
                }
            }
        }

        /// <summary>Setting a font or format copies its settings onto the range.</summary>
        public Font Font
        {
            get => new FontClass(this);
            // Only size, bold, italic, name and color are copied here, while Word applies every
            // character setting of the given font.
            set
            {
                var f = new FontClass(this);
                f.Size = value.Size;
                f.Bold = value.Bold;
                f.Italic = value.Italic;
                f.Name = value.Name;
                f.Color = value.Color;
            }
        }

        public ParagraphFormat ParagraphFormat
        {
            get => new ParagraphFormatClass(Covered);
            set => ParagraphFormatClass.Copy(value, Covered);
        }
        /// <summary>
        /// For a table range this lists every paragraph of the story, not the table's cell
        /// paragraphs, unlike Word, whose Paragraphs covers only the range.
        /// </summary>
        public Paragraphs Paragraphs => new ParagraphsClass(doc, story, para ?? (table == null ? null : table.Rows[0][0].Para), para != null ? new[] { para } : null);
        public InlineShapes InlineShapes => new InlineShapesClass(this);
        /// <summary>
        /// This gives all tables of the story whatever the range covers, while Word's Range.Tables
        /// holds only tables within the range.
        /// </summary>
        public Tables Tables => new TablesClass(doc, story);
        public Hyperlinks Hyperlinks => new HyperlinksClass(this);
        public Shading Shading => new ShadingClass(Covered);

        public object Style
        {
            get => Anchor?.Style;
            set
            {
                foreach (var p in Covered)
                {
                    p.Style = Convert.ToString(value);
                }
            }
        }

        /// <summary>A page break goes into a new paragraph after the range, so later content starts on a new page.</summary>
        public void InsertBreak([Optional] ref object Type)
        {
            // Every break type except a line break becomes a page break here, and the range's text
            // is kept, whereas Word replaces a non-collapsed range with the break.
            var brk = new Para();
            brk.Runs.Add(Type is WdBreakType t && t == WdBreakType.wdLineBreak ? new Run { Text = "\n" } : new Run { PageBreak = true });
            story.Blocks.Insert(InsertIndex(), brk);
        }

        public void InsertParagraphAfter()
        {
            // For a cell range the new paragraph goes at the end of the story, not inside the cell
            // as in Word.
            story.Blocks.Insert(InsertIndex(), new Para());
        }

        private int InsertIndex() => para != null && !cell ? story.IndexAfter(para) : table != null ? story.IndexAfter(null) : story.Blocks.Count;
    }

    internal sealed class ParagraphClass : Paragraph
    {
        private readonly DocumentClass doc;
        private readonly Story story;

        public ParagraphClass(DocumentClass doc, Story story, Para para)
        {
            this.doc = doc;
            this.story = story;
            Para = para;
        }

        internal Para Para { get; }
        public Range Range => new RangeClass(doc, story, Para);
        public ParagraphFormat Format { get => new ParagraphFormatClass(new[] { Para }); set => ParagraphFormatClass.Copy(value, new[] { Para }); }
        public WdParagraphAlignment Alignment { get => Para.Alignment ?? WdParagraphAlignment.wdAlignParagraphLeft; set => Para.Alignment = value; }
        public object Style { get => Para.Style; set => Para.Style = Convert.ToString(value); }
    }

    internal sealed class ParagraphsClass : Paragraphs
    {
        private readonly DocumentClass doc;
        private readonly Story story;
        private readonly Para after;
        private readonly IList<Para> only;

        public ParagraphsClass(DocumentClass doc, Story story, Para after = null, IList<Para> only = null)
        {
            this.doc = doc;
            this.story = story;
            this.after = after;
            this.only = only;
        }

        private IList<Para> List => only ?? story.Paras.ToList();
        public int Count => List.Count;
        public Paragraph this[int Index] => new ParagraphClass(doc, story, List[Index - 1]);
        public Paragraph First => this[1];
        public Paragraph Last => this[Count];

        public WdParagraphAlignment Alignment
        {
            get => List.FirstOrDefault()?.Alignment ?? WdParagraphAlignment.wdAlignParagraphLeft;
            set
            {
                foreach (var p in List)
                {
                    p.Alignment = value;
                }
            }
        }

        public ParagraphFormat Format { get => new ParagraphFormatClass(List); set => ParagraphFormatClass.Copy(value, List); }

        /// <summary>Adds a blank paragraph at the end, or takes the blank one already there.</summary>
        public Paragraph Add([Optional] ref object Range)
        {
            Para p;
            if (Range is RangeClass r && r.Anchor != null && r.Story.Blocks.Contains(r.Anchor))
            {
                p = new Para();
                r.Story.Blocks.Insert(r.Story.Blocks.IndexOf(r.Anchor), p);
                return new ParagraphClass(doc, r.Story, p);
            }

            // Without a range, a trailing blank paragraph is reused instead of adding one, whereas
            // Word always adds a new paragraph at the end.
            p = story.Blocks.LastOrDefault() as Para;
            if (p == null || !p.IsBlank)
            {
                p = new Para();
                story.Blocks.Add(p);
            }

            return new ParagraphClass(doc, story, p);
        }

        public IEnumerator GetEnumerator() => List.Select(p => (Paragraph)new ParagraphClass(doc, story, p)).ToList().GetEnumerator();
    }

    internal sealed class FontClass : Font
    {
        private readonly RangeClass range;

        public FontClass(RangeClass range)
        {
            this.range = range;
        }

        /// <summary>
        /// Getters read only the first covered paragraph, where Word returns wdUndefined (9999999)
        /// for a range whose paragraphs differ.
        /// </summary>
        private Para First => range.Covered.FirstOrDefault() ?? new Para();
        private void Each(Action<Para> set)
        {
            foreach (var p in range.Covered)
            {
                set(p);
            }
        }

        public float Size { get => First.Size ?? 11; set => Each(p => p.Size = value); }
        public int Bold { get => First.Bold ?? 0; set => Each(p => p.Bold = value); }
        public int Italic { get => First.Italic ?? 0; set => Each(p => p.Italic = value); }
        public string Name { get => First.FontName ?? "Calibri"; set => Each(p => p.FontName = value); }
        public WdColor Color { get => First.Color ?? WdColor.wdColorAutomatic; set => Each(p => p.Color = value); }
    }

    internal sealed class ParagraphFormatClass : ParagraphFormat
    {
        private readonly IEnumerable<Para> paras;

        public ParagraphFormatClass(IEnumerable<Para> paras)
        {
            this.paras = paras;
        }

        private Para First => paras.FirstOrDefault() ?? new Para();
        private void Each(Action<Para> set)
        {
            foreach (var p in paras)
            {
                set(p);
            }
        }

        /// <summary>
        /// Only alignment, spacing after, spacing before and the line-spacing rule are copied,
        /// while Word applies all settings of the given format.
        /// </summary>
        internal static void Copy(ParagraphFormat from, IEnumerable<Para> to)
        {
            var f = new ParagraphFormatClass(to.ToList());
            f.Alignment = from.Alignment;
            f.SpaceAfter = from.SpaceAfter;
            f.SpaceBefore = from.SpaceBefore;
            f.LineSpacingRule = from.LineSpacingRule;
        }

        public WdParagraphAlignment Alignment { get => First.Alignment ?? WdParagraphAlignment.wdAlignParagraphLeft; set => Each(p => p.Alignment = value); }
        public float SpaceAfter { get => First.SpaceAfter ?? 0; set => Each(p => p.SpaceAfter = value); }
        public float SpaceBefore { get => First.SpaceBefore ?? 0; set => Each(p => p.SpaceBefore = value); }
        public WdLineSpacing LineSpacingRule { get => First.LineSpacing ?? WdLineSpacing.wdLineSpaceSingle; set => Each(p => p.LineSpacing = value); }
    }

    internal sealed class ShadingClass : Shading
    {
        private readonly IEnumerable<Para> paras;

        public ShadingClass(IEnumerable<Para> paras)
        {
            this.paras = paras;
        }

        public WdColor BackgroundPatternColor
        {
            get => paras.FirstOrDefault()?.Shading ?? WdColor.wdColorAutomatic;
            set
            {
                foreach (var p in paras)
                {
                    p.Shading = value;
                }
            }
        }
    }

    internal sealed class InlineShapeClass : InlineShape
    {
        public string File;
        public float Width { get; set; }
        public float Height { get; set; }
    }

    internal sealed class InlineShapesClass : InlineShapes
    {
        private readonly RangeClass range;

        public InlineShapesClass(RangeClass range)
        {
            this.range = range;
        }

        private IEnumerable<InlineShapeClass> All => range.Covered.SelectMany(p => p.Runs).Where(r => r.Picture != null).Select(r => r.Picture);
        public int Count => All.Count();

        /// <summary>The picture is read now and embedded when the document is saved; its size starts at the image's own at 96 dpi.</summary>
        public InlineShape AddPicture(string FileName, [Optional] ref object LinkToFile, [Optional] ref object SaveWithDocument, [Optional] ref object Range)
        {
            // LinkToFile, SaveWithDocument and Range are ignored here, and the picture always goes
            // at the end of this range's paragraph.
            var shape = new InlineShapeClass { File = FileName, Width = 100, Height = 100 };
            try
            {
                using (var img = System.Drawing.Image.FromFile(FileName))
                {
                    shape.Width = img.Width * 72f / 96f;
                    shape.Height = img.Height * 72f / 96f;
                }
            }
            catch (Exception)
            {
            }

            range.Doc.Pictures[shape] = System.IO.File.ReadAllBytes(FileName);
            (range.Anchor ?? range.Covered.First()).Runs.Add(new Run { Picture = shape });
            return shape;
        }

        public IEnumerator GetEnumerator() => All.ToList().GetEnumerator();
    }

    internal sealed class CellClass : Cell
    {
        private readonly DocumentClass doc;
        private readonly Story story;
        private readonly TableBlock table;
        private readonly int col;

        public CellClass(DocumentClass doc, Story story, TableBlock table, CellModel cell, int col)
        {
            this.doc = doc;
            this.story = story;
            this.table = table;
            Model = cell;
            this.col = col;
        }

        internal CellModel Model { get; }
        public Range Range => new RangeClass(doc, story, Model.Para, null, true);
        public Shading Shading => new ShadingClass(new[] { Model.Para });
        /// <summary>
        /// Width is kept per column here, so setting one cell's width sets it for every cell of its
        /// column, unlike Word.
        /// </summary>
        public float Width { get => table.Widths[col - 1] ?? 0; set => table.Widths[col - 1] = value; }
    }

    internal sealed class TableClass : Table
    {
        private readonly DocumentClass doc;
        private readonly Story story;

        public TableClass(DocumentClass doc, Story story, TableBlock table)
        {
            this.doc = doc;
            this.story = story;
            Model = table;
        }

        internal TableBlock Model { get; }
        public Range Range => new RangeClass(doc, story, null, Model);
        public Columns Columns => new ColumnsClass(this);
        public Rows Rows => new RowsClass(this);
        public Borders Borders
        {
            get => Model.Borders;
            set
            {
                Model.Borders.InsideLineStyle = value.InsideLineStyle;
                Model.Borders.OutsideLineStyle = value.OutsideLineStyle;
                Model.Borders.InsideLineWidth = value.InsideLineWidth;
                Model.Borders.OutsideLineWidth = value.OutsideLineWidth;
            }
        }
        public Cell Cell(int Row, int Column) => new CellClass(doc, story, Model, Model.Rows[Row - 1][Column - 1], Column);
        public object Style { get => Model.Style; set => Model.Style = Convert.ToString(value); }
        public bool ApplyStyleHeadingRows { get; set; } = true;
        public bool ApplyStyleLastRow { get; set; }
        public bool ApplyStyleFirstColumn { get; set; } = true;
        public bool ApplyStyleLastColumn { get; set; }
        public bool ApplyStyleRowBands { get; set; } = true;
        public bool ApplyStyleColumnBands { get; set; }
        public bool AllowAutoFit { get; set; } = true;
        public bool AllowPageBreaks { get; set; } = true;

        /// <summary>Column widths are left to Word, which fits them to the contents.</summary>
        public void AutoFitBehavior(WdAutoFitBehavior Behavior)
        {
            // The Behavior argument is ignored, so even wdAutoFitFixed clears the widths, while in
            // Word it fixes them.
            for (int i = 0; i < Model.Widths.Count; i++)
            {
                Model.Widths[i] = null;
            }
        }

        internal Story Story => story;
        internal DocumentClass Doc => doc;
    }

    internal sealed class ColumnClass : Column
    {
        private readonly TableBlock table;
        private readonly int index;

        public ColumnClass(TableBlock table, int index)
        {
            this.table = table;
            this.index = index;
        }

        public float Width { get => table.Widths[index] ?? 468f / table.Widths.Count; set => table.Widths[index] = value; }
        /// <summary>
        /// RulerStyle is ignored here, whereas in Word it decides how neighbouring cells change.
        /// </summary>
        public void SetWidth(float ColumnWidth, WdRulerStyle RulerStyle) => Width = ColumnWidth;
    }

    internal sealed class ColumnsClass : Columns
    {
        private readonly TableClass table;

        public ColumnsClass(TableClass table)
        {
            this.table = table;
        }

        public int Count => table.Model.Widths.Count;
        public Column this[int Index] => new ColumnClass(table.Model, Index - 1);
        public void AutoFit() => table.AutoFitBehavior(WdAutoFitBehavior.wdAutoFitContent);
        public IEnumerator GetEnumerator() => Enumerable.Range(1, Count).Select(i => this[i]).ToList().GetEnumerator();
    }

    internal sealed class RowClass : Row
    {
        private readonly TableClass table;
        private readonly int index;

        public RowClass(TableClass table, int index)
        {
            this.table = table;
            this.index = index;
        }

        /// <summary>True (-1) or 1 repeats the row as a heading on each page.</summary>
        public int HeadingFormat
        {
            get => table.Model.HeadingRows.Contains(index) ? -1 : 0;
            set
            {
                if (value != 0)
                {
                    table.Model.HeadingRows.Add(index);
                }
                else
                {
                    table.Model.HeadingRows.Remove(index);
                }
            }
        }

        /// <summary>
        /// This range covers only the row's first cell paragraph, while Word's row range covers the
        /// whole row.
        /// </summary>
        public Range Range => new RangeClass(table.Doc, table.Story, table.Model.Rows[index][0].Para);
    }

    internal sealed class RowsClass : Rows
    {
        private readonly TableClass table;

        public RowsClass(TableClass table)
        {
            this.table = table;
        }

        public int Count => table.Model.Rows.Count;
        public Row this[int Index] => new RowClass(table, Index - 1);
        public IEnumerator GetEnumerator() => Enumerable.Range(1, Count).Select(i => this[i]).ToList().GetEnumerator();
    }

    internal sealed class BordersClass : Borders
    {
        public int Enable { get => OutsideLineStyle == WdLineStyle.wdLineStyleNone ? 0 : 1; set => InsideLineStyle = OutsideLineStyle = value == 0 ? WdLineStyle.wdLineStyleNone : WdLineStyle.wdLineStyleSingle; }
        public WdLineStyle InsideLineStyle { get; set; } = WdLineStyle.wdLineStyleSingle;
        public WdLineStyle OutsideLineStyle { get; set; } = WdLineStyle.wdLineStyleSingle;
        public WdLineWidth InsideLineWidth { get; set; } = WdLineWidth.wdLineWidth050pt;
        public WdLineWidth OutsideLineWidth { get; set; } = WdLineWidth.wdLineWidth050pt;
        public IEnumerator GetEnumerator() => Enumerable.Empty<object>().GetEnumerator();
    }

    internal sealed class TablesClass : Tables
    {
        private readonly DocumentClass doc;
        private readonly Story story;

        public TablesClass(DocumentClass doc, Story story)
        {
            this.doc = doc;
            this.story = story;
        }

        private List<TableBlock> List => story.Blocks.OfType<TableBlock>().ToList();
        public int Count => List.Count;
        public Table this[int Index] => new TableClass(doc, story, List[Index - 1]);

        /// <summary>The table takes the place of a blank paragraph, or goes after the range's paragraph; a paragraph always follows it.</summary>
        public Table Add(Range Range, int NumRows, int NumColumns, [Optional] ref object DefaultTableBehavior, [Optional] ref object AutoFitBehavior)
        {
            // DefaultTableBehavior and AutoFitBehavior are ignored, and a non-blank range is kept,
            // whereas Word replaces a non-collapsed range with the table.
            var t = new TableBlock();
            for (int r = 0; r < NumRows; r++)
            {
                t.Rows.Add(Enumerable.Range(0, NumColumns).Select(_ => new CellModel()).ToList());
            }

            t.Widths.AddRange(Enumerable.Repeat<float?>(null, NumColumns));
            var anchor = (Range as RangeClass)?.Anchor;
            int at = anchor == null || !story.Blocks.Contains(anchor) ? story.Blocks.Count : story.Blocks.IndexOf(anchor);
            if (anchor != null && story.Blocks.Contains(anchor) && anchor.IsBlank)
            {
                story.Blocks.RemoveAt(at);
            }
            else if (anchor != null && story.Blocks.Contains(anchor))
            {
                at++;
            }

            story.Blocks.Insert(at, t);
            if (at + 1 >= story.Blocks.Count || !(story.Blocks[at + 1] is Para))
            {
                story.Blocks.Insert(at + 1, new Para());
            }

            return new TableClass(doc, story, t);
        }

        public IEnumerator GetEnumerator() => List.Select(t => (Table)new TableClass(doc, story, t)).ToList().GetEnumerator();
    }

    internal sealed class TableOfContentsClass : TableOfContents
    {
        private readonly RangeClass range;

        public TableOfContentsClass(RangeClass range)
        {
            this.range = range;
        }

        public Range Range => range;

        /// <summary>The saved file asks Word to refresh its fields, the table of contents among them, when it is opened.</summary>
        public void Update() => range.Doc.UpdateFields = true;
    }

    internal sealed class TablesOfContentsClass : TablesOfContents
    {
        private readonly DocumentClass doc;

        public TablesOfContentsClass(DocumentClass doc)
        {
            this.doc = doc;
        }

        public int Count => doc.Tocs.Count;
        public TableOfContents this[int Index] => doc.Tocs[Index - 1];

        public TableOfContents Add(Range Range, [Optional] ref object UseHeadingStyles, [Optional] ref object UpperHeadingLevel, [Optional] ref object LowerHeadingLevel,
            [Optional] ref object UseFields, [Optional] ref object TableID, [Optional] ref object RightAlignPageNumbers, [Optional] ref object IncludePageNumbers,
            [Optional] ref object AddedStyles, [Optional] ref object UseHyperlinks, [Optional] ref object HidePageNumbersInWeb, [Optional] ref object UseOutlineLevels)
        {
            // Every option of a Word table of contents, such as heading levels, hyperlinks and
            // page numbers, is ignored here.
            var r = (RangeClass)Range;
            var p = r.Anchor ?? r.Story.LastPara();
            p.Runs.Add(new Run { Toc = true });
            var toc = new TableOfContentsClass(new RangeClass(doc, r.Story, p));
            doc.Tocs.Add(toc);
            doc.UpdateFields = true;
            return toc;
        }

        public IEnumerator GetEnumerator() => doc.Tocs.ToList().GetEnumerator();
    }

    internal sealed class HyperlinkClass : Hyperlink
    {
        public string Address { get; set; }
        public string SubAddress { get; set; }
    }

    internal sealed class HyperlinksClass : Hyperlinks
    {
        private readonly RangeClass range;

        public HyperlinksClass(RangeClass range)
        {
            this.range = range;
        }

        private IEnumerable<HyperlinkClass> All => range.Covered.Where(p => p.Link != null).Select(p => p.Link);
        public int Count => All.Count();

        /// <summary>Links the anchor's paragraph to Address (a file or web address) or to SubAddress (a bookmark).</summary>
        public Hyperlink Add(object Anchor, [Optional] ref object Address, [Optional] ref object SubAddress, [Optional] ref object ScreenTip,
            [Optional] ref object TextToDisplay, [Optional] ref object Target)
        {
            // ScreenTip and Target are ignored here, unlike Word.
            var link = new HyperlinkClass { Address = Address as string, SubAddress = SubAddress as string };
            var anchor = (RangeClass)Anchor;
            var p = anchor.Anchor ?? anchor.Covered.First();
            if (TextToDisplay is string text)
            {
                p.SetText(text);
            }

            p.Link = link;
            return link;
        }

        public IEnumerator GetEnumerator() => All.ToList().GetEnumerator();
    }

    internal sealed class FieldClass : Field
    {
        public WdFieldType Type { get; set; }
    }

    internal sealed class FieldsClass : Fields
    {
        private readonly SelectionClass selection;

        public FieldsClass(SelectionClass selection)
        {
            this.selection = selection;
        }

        public int Count => selection.Story.Paras.SelectMany(p => p.Runs).Count(r => r.Field != null);

        public Field Add(Range Range, [Optional] ref object Type, [Optional] ref object Text, [Optional] ref object PreserveFormatting)
        {
            // Text and PreserveFormatting are ignored, and the returned field is not tied to the
            // run that is added.
            var type = Type is WdFieldType t ? t : WdFieldType.wdFieldEmpty;
            ((Range as RangeClass)?.Anchor ?? selection.Story.LastPara()).Runs.Add(new Run { Field = type });
            return new FieldClass { Type = type };
        }

        public Field Add(Range Range, ref object Type, ref System.Reflection.Missing Text, ref System.Reflection.Missing PreserveFormatting)
        {
            object text = Text, preserve = PreserveFormatting;
            return Add(Range, ref Type, ref text, ref preserve);
        }

        /// <summary>
        /// Enumeration yields nothing here, although Count counts the fields; Word enumerates its
        /// fields.
        /// </summary>
        public IEnumerator GetEnumerator() => Enumerable.Empty<object>().GetEnumerator();
    }

    /// <summary>The insertion point at the end of the body, or of the footer while the view is there.</summary>
    internal sealed class SelectionClass : Selection
    {
        private readonly DocumentClass doc;

        public SelectionClass(DocumentClass doc)
        {
            this.doc = doc;
        }

        internal Story Story => doc.InFooter ? doc.Footer : doc.Body;
        public Range Range => new RangeClass(doc, Story, Story.LastPara());
        public Fields Fields => new FieldsClass(this);
        public Paragraphs Paragraphs => new ParagraphsClass(doc, Story, null, new[] { Story.LastPara() });
        /// <summary>In the body, the selection's paragraph and font settings are the document's defaults.</summary>
        public ParagraphFormat ParagraphFormat
        {
            get => new ParagraphFormatClass(new[] { Target });
            set => ParagraphFormatClass.Copy(value, new[] { Target });
        }

        public Font Font { get => new RangeClass(doc, Story, Target).Font; set => new RangeClass(doc, Story, Target).Font = value; }
        private Para Target => doc.InFooter ? Story.LastPara() : doc.Defaults;
        public void TypeText(string Text) => Story.LastPara().Runs.Add(new Run { Text = Text });
        public void TypeParagraph() => Story.Blocks.Add(new Para());
    }

    internal sealed class ViewClass : View
    {
        private readonly DocumentClass doc;

        public ViewClass(DocumentClass doc)
        {
            this.doc = doc;
        }

        public WdSeekView SeekView
        {
            get => doc.InFooter ? WdSeekView.wdSeekCurrentPageFooter : WdSeekView.wdSeekMainDocument;
            // Any other view, such as a header, goes to the main document here, where Word moves
            // to that view.
            set => doc.InFooter = value == WdSeekView.wdSeekCurrentPageFooter || value == WdSeekView.wdSeekPrimaryFooter;
        }
    }

    internal sealed class WindowClass : Window, Pane
    {
        private readonly DocumentClass doc;

        public WindowClass(DocumentClass doc)
        {
            this.doc = doc;
        }

        public Pane ActivePane => this;
        public View View => new ViewClass(doc);
        public Selection Selection => new SelectionClass(doc);
    }

    internal sealed class PageSetupClass : PageSetup
    {
        public float PageWidth { get; set; } = 612;
        public float PageHeight { get; set; } = 792;
        public float LeftMargin { get; set; } = 72;
        public float RightMargin { get; set; } = 72;
        public float TopMargin { get; set; } = 72;
        public float BottomMargin { get; set; } = 72;
    }
}
