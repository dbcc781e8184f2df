// Stand-in for Word (Microsoft.Office.Interop.Word): writes the document model as a .docx file
// with DocumentFormat.OpenXml.
using System;
using System.IO;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using W = DocumentFormat.OpenXml.Wordprocessing;
using A = DocumentFormat.OpenXml.Drawing;
using DW = DocumentFormat.OpenXml.Drawing.Wordprocessing;
using PIC = DocumentFormat.OpenXml.Drawing.Pictures;

namespace Microsoft.Office.Interop.Word
{
    internal static class DocxWriter
    {
        public static void Write(DocumentClass doc, string file)
        {
            using (var package = WordprocessingDocument.Create(file, WordprocessingDocumentType.Document))
            {
                var main = package.AddMainDocumentPart();
                main.AddNewPart<StyleDefinitionsPart>().Styles = Styles(doc);
                var settings = main.AddNewPart<DocumentSettingsPart>();
                settings.Settings = new Settings();
                if (doc.UpdateFields)
                {
                    settings.Settings.Append(new UpdateFieldsOnOpen { Val = true });
                }

                var body = new Body();
                foreach (var block in doc.Body.Blocks)
                {
                    body.Append(Block(main, doc, block));
                }

                var page = (PageSetupClass)doc.PageSetup;
                var section = new SectionProperties();
                if (doc.Footer.Blocks.Count > 0)
                {
                    var footerPart = main.AddNewPart<FooterPart>();
                    var footer = new Footer();
                    foreach (var block in doc.Footer.Blocks)
                    {
                        footer.Append(Block(footerPart, doc, block));
                    }

                    footerPart.Footer = footer;
                    section.Append(new FooterReference { Type = HeaderFooterValues.Default, Id = main.GetIdOfPart(footerPart) });
                }

                section.Append(new PageSize { Width = Twips(page.PageWidth), Height = Twips(page.PageHeight) });
                section.Append(new PageMargin
                {
                    Left = Twips(page.LeftMargin), Right = Twips(page.RightMargin),
                    Top = (int)Twips(page.TopMargin).Value, Bottom = (int)Twips(page.BottomMargin).Value,
                });
                body.Append(section);
                main.Document = new DocumentFormat.OpenXml.Wordprocessing.Document(body);
            }
        }

        private static UInt32Value Twips(float points) => (uint)Math.Round(points * 20);

        private static OpenXmlElement Block(OpenXmlPartContainer part, DocumentClass doc, Block block) =>
            block is Para p ? Paragraph(part, doc, p) : (OpenXmlElement)Table(part, doc, (TableBlock)block);

        private static Styles Styles(DocumentClass doc)
        {
            var d = doc.Defaults;
            var paraDefaults = new ParagraphPropertiesBaseStyle(new SpacingBetweenLines
            {
                After = ((int)Math.Round((d.SpaceAfter ?? 8) * 20)).ToString(),
                Line = d.LineSpacing == WdLineSpacing.wdLineSpaceDouble ? "480" : d.LineSpacing == WdLineSpacing.wdLineSpace1pt5 ? "360" : "240",
                LineRule = LineSpacingRuleValues.Auto,
            });
            var styles = new Styles(new DocDefaults(
                new RunPropertiesDefault(new RunPropertiesBaseStyle(
                    new RunFonts { Ascii = d.FontName ?? "Calibri", HighAnsi = d.FontName ?? "Calibri" },
                    new FontSize { Val = ((int)Math.Round((d.Size ?? 11) * 2)).ToString() })),
                new ParagraphPropertiesDefault(paraDefaults)));
            styles.Append(new Style(new StyleName { Val = "Normal" }, new PrimaryStyle()) { Type = StyleValues.Paragraph, StyleId = "Normal", Default = true });
            for (int level = 1; level <= 4; level++)
            {
                styles.Append(new Style(
                    new StyleName { Val = "heading " + level }, new BasedOn { Val = "Normal" }, new NextParagraphStyle { Val = "Normal" }, new PrimaryStyle(),
                    new StyleParagraphProperties(new KeepNext(), new SpacingBetweenLines { Before = "240", After = "60" }, new OutlineLevel { Val = level - 1 }),
                    new StyleRunProperties(new Bold(), new FontSize { Val = (36 - level * 4).ToString() }))
                { Type = StyleValues.Paragraph, StyleId = "Heading" + level });
            }

            return styles;
        }

        private static W.Paragraph Paragraph(OpenXmlPartContainer part, DocumentClass doc, Para p)
        {
            var props = new ParagraphProperties();
            if (!string.IsNullOrEmpty(p.Style))
            {
                props.Append(new ParagraphStyleId { Val = p.Style.Replace(" ", string.Empty) });
            }

            if (p.Shading.HasValue)
            {
                props.Append(new W.Shading { Val = ShadingPatternValues.Clear, Fill = Hex(p.Shading.Value) });
            }

            if (p.SpaceAfter.HasValue || p.SpaceBefore.HasValue || p.LineSpacing.HasValue)
            {
                var spacing = new SpacingBetweenLines();
                if (p.SpaceAfter.HasValue)
                {
                    spacing.After = ((int)Math.Round(p.SpaceAfter.Value * 20)).ToString();
                }

                if (p.SpaceBefore.HasValue)
                {
                    spacing.Before = ((int)Math.Round(p.SpaceBefore.Value * 20)).ToString();
                }

                if (p.LineSpacing.HasValue)
                {
                    spacing.Line = p.LineSpacing == WdLineSpacing.wdLineSpaceDouble ? "480" : p.LineSpacing == WdLineSpacing.wdLineSpace1pt5 ? "360" : "240";
                    spacing.LineRule = LineSpacingRuleValues.Auto;
                }

                props.Append(spacing);
            }

            if (p.Alignment.HasValue)
            {
                props.Append(new Justification
                {
                    Val = p.Alignment == WdParagraphAlignment.wdAlignParagraphCenter ? JustificationValues.Center
                        : p.Alignment == WdParagraphAlignment.wdAlignParagraphRight ? JustificationValues.Right
                        : p.Alignment == WdParagraphAlignment.wdAlignParagraphJustify ? JustificationValues.Both : JustificationValues.Left,
                });
            }

            var para = new W.Paragraph(props);
            OpenXmlElement target = para;
            if (p.Link != null)
            {
                var link = new DocumentFormat.OpenXml.Wordprocessing.Hyperlink { History = true };
                if (!string.IsNullOrEmpty(p.Link.SubAddress) || string.IsNullOrEmpty(p.Link.Address))
                {
                    link.Anchor = p.Link.SubAddress ?? p.Link.Address;
                }
                else
                {
                    link.Id = part.AddHyperlinkRelationship(new Uri(p.Link.Address, UriKind.RelativeOrAbsolute), true).Id;
                }

                para.Append(link);
                target = link;
            }

            foreach (var run in p.Runs)
            {
                foreach (var r in Runs(part, doc, p, run))
                {
                    target.Append(r);
                }
            }

            return para;
        }

        private static RunProperties RunProps(Para p)
        {
            var rp = new RunProperties();
            if (p.FontName != null)
            {
                rp.Append(new RunFonts { Ascii = p.FontName, HighAnsi = p.FontName });
            }

            if (p.Bold.HasValue)
            {
                rp.Append(new Bold { Val = p.Bold.Value != 0 });
            }

            if (p.Italic.HasValue)
            {
                rp.Append(new Italic { Val = p.Italic.Value != 0 });
            }

            if (p.Color.HasValue && p.Color != WdColor.wdColorAutomatic)
            {
                rp.Append(new Color { Val = Hex(p.Color.Value) });
            }

            if (p.Size.HasValue)
            {
                rp.Append(new FontSize { Val = ((int)Math.Round(p.Size.Value * 2)).ToString() });
            }

            return rp;
        }

        private static OpenXmlElement[] Runs(OpenXmlPartContainer part, DocumentClass doc, Para p, Run run)
        {
            if (run.PageBreak)
            {
                return new OpenXmlElement[] { new DocumentFormat.OpenXml.Wordprocessing.Run(new Break { Type = BreakValues.Page }) };
            }

            if (run.Toc)
            {
                // The table of contents is written as a field holding only this prompt text and
                // marked dirty, so its entries appear only once the reader updates fields; Word's
                // TablesOfContents.Add builds the entries at once.
                return Field(p, "TOC \\o \"1-4\" \\h \\z \\u", "Right-click to update the table of contents.");
            }

            if (run.Field.HasValue)
            {
                // Page fields show a fixed "1" until fields are updated, where Word shows the real
                // page or page count; any field type other than these two gets an empty field
                // code.
                return Field(p, run.Field == WdFieldType.wdFieldNumPages ? "NUMPAGES" : run.Field == WdFieldType.wdFieldPage ? "PAGE" : string.Empty, "1");
            }

            if (run.Picture != null)
            {
                return new OpenXmlElement[] { new DocumentFormat.OpenXml.Wordprocessing.Run(Picture(part, doc, run.Picture)) };
            }

            var r = new DocumentFormat.OpenXml.Wordprocessing.Run(RunProps(p));
            var lines = run.Text.Replace("\r\n", "\n").Replace('\r', '\n').Replace("\a", string.Empty).Split('\n');
            for (int i = 0; i < lines.Length; i++)
            {
                if (i > 0)
                {
                    r.Append(new Break());
                }

                var tabs = lines[i].Split('\t');
                for (int j = 0; j < tabs.Length; j++)
                {
                    if (j > 0)
                    {
                        r.Append(new TabChar());
                    }

                    r.Append(new Text(tabs[j]) { Space = SpaceProcessingModeValues.Preserve });
                }
            }

            return new OpenXmlElement[] { r };
        }

        private static OpenXmlElement[] Field(Para p, string code, string shown) => new OpenXmlElement[]
        {
            new DocumentFormat.OpenXml.Wordprocessing.Run(RunProps(p), new FieldChar { FieldCharType = FieldCharValues.Begin, Dirty = true }),
            new DocumentFormat.OpenXml.Wordprocessing.Run(RunProps(p), new FieldCode(" " + code + " ") { Space = SpaceProcessingModeValues.Preserve }),
            new DocumentFormat.OpenXml.Wordprocessing.Run(RunProps(p), new FieldChar { FieldCharType = FieldCharValues.Separate }),
            new DocumentFormat.OpenXml.Wordprocessing.Run(RunProps(p), new Text(shown)),
            new DocumentFormat.OpenXml.Wordprocessing.Run(RunProps(p), new FieldChar { FieldCharType = FieldCharValues.End }),
        };

        private static W.Table Table(OpenXmlPartContainer part, DocumentClass doc, TableBlock t)
        {
            var b = t.Borders;
            // Only None and Double keep their look; every other Word line style, such as dotted,
            // triple or wavy, is written as a single line, whereas Word draws each style as set.
            BorderValues Line(WdLineStyle s) => s == WdLineStyle.wdLineStyleNone ? BorderValues.None : s == WdLineStyle.wdLineStyleDouble ? BorderValues.Double : BorderValues.Single;
            uint Size(WdLineWidth w) => (uint)w;
            var props = new TableProperties(
                new TableStyle { Val = string.IsNullOrEmpty(t.Style) ? "TableGrid" : t.Style.Replace(" ", string.Empty) },
                new TableWidth { Type = TableWidthUnitValues.Auto, Width = "0" },
                new TableBorders(
                    new TopBorder { Val = Line(b.OutsideLineStyle), Size = Size(b.OutsideLineWidth) },
                    new LeftBorder { Val = Line(b.OutsideLineStyle), Size = Size(b.OutsideLineWidth) },
                    new BottomBorder { Val = Line(b.OutsideLineStyle), Size = Size(b.OutsideLineWidth) },
                    new RightBorder { Val = Line(b.OutsideLineStyle), Size = Size(b.OutsideLineWidth) },
                    new InsideHorizontalBorder { Val = Line(b.InsideLineStyle), Size = Size(b.InsideLineWidth) },
                    new InsideVerticalBorder { Val = Line(b.InsideLineStyle), Size = Size(b.InsideLineWidth) }));
            var table = new W.Table(props);
            var grid = new TableGrid();
            foreach (var w in t.Widths)
            {
                grid.Append(w.HasValue ? new GridColumn { Width = ((int)Math.Round(w.Value * 20)).ToString() } : new GridColumn());
            }

            table.Append(grid);
            for (int r = 0; r < t.Rows.Count; r++)
            {
                var row = new TableRow();
                if (t.HeadingRows.Contains(r))
                {
                    row.Append(new TableRowProperties(new TableHeader()));
                }

                for (int c = 0; c < t.Rows[r].Count; c++)
                {
                    var cellProps = new TableCellProperties();
                    if (t.Widths[c].HasValue)
                    {
                        cellProps.Append(new TableCellWidth { Type = TableWidthUnitValues.Dxa, Width = ((int)Math.Round(t.Widths[c].Value * 20)).ToString() });
                    }

                    row.Append(new TableCell(cellProps, Paragraph(part, doc, t.Rows[r][c].Para)));
                }

                table.Append(row);
            }

            return table;
        }

        private static string Hex(WdColor color)
        {
            int bgr = (int)color & 0xFFFFFF;
            return string.Format("{0:X2}{1:X2}{2:X2}", bgr & 0xFF, (bgr >> 8) & 0xFF, (bgr >> 16) & 0xFF);
        }

        private static Drawing Picture(OpenXmlPartContainer part, DocumentClass doc, InlineShapeClass shape)
        {
            string ext = Path.GetExtension(shape.File).ToLowerInvariant();
            // The picture format is taken from the file extension alone, and any extension other
            // than .png, .gif or .bmp (for example .tif) is stored as JPEG whatever the bytes
            // hold, while Word reads the image's own format.
            var type = ext == ".png" ? ImagePartType.Png : ext == ".gif" ? ImagePartType.Gif : ext == ".bmp" ? ImagePartType.Bmp : ImagePartType.Jpeg;
            string relId;
            if (part is MainDocumentPart main)
            {
                var image = main.AddImagePart(type);
                image.FeedData(new MemoryStream(doc.Pictures[shape]));
                relId = main.GetIdOfPart(image);
            }
            else
            {
                var image = ((FooterPart)part).AddImagePart(type);
                image.FeedData(new MemoryStream(doc.Pictures[shape]));
                relId = ((FooterPart)part).GetIdOfPart(image);
            }

            // Points become EMUs at 12700 per point, so a 72-point-wide picture gives cx = 914400;
            // Word's InlineShape sizes are also in points, but here the size comes only from the
            // Width and Height already set on the shape.
            long cx = (long)(shape.Width * 12700), cy = (long)(shape.Height * 12700);
            uint id = (uint)doc.Pictures.Keys.ToList().IndexOf(shape) + 1;
            return new Drawing(new DW.Inline(
                new DW.Extent { Cx = cx, Cy = cy },
                new DW.DocProperties { Id = id, Name = "Picture " + id },
                new A.Graphic(new A.GraphicData(new PIC.Picture(
                    new PIC.NonVisualPictureProperties(new PIC.NonVisualDrawingProperties { Id = id, Name = Path.GetFileName(shape.File) }, new PIC.NonVisualPictureDrawingProperties()),
                    new PIC.BlipFill(new A.Blip { Embed = relId }, new A.Stretch(new A.FillRectangle())),
                    new PIC.ShapeProperties(new A.Transform2D(new A.Offset { X = 0, Y = 0 }, new A.Extents { Cx = cx, Cy = cy }), new A.PresetGeometry { Preset = A.ShapeTypeValues.Rectangle })))
                { Uri = "http://schemas.openxmlformats.org/drawingml/2006/picture" }))
            { DistanceFromTop = 0U, DistanceFromBottom = 0U, DistanceFromLeft = 0U, DistanceFromRight = 0U });
        }
    }
}
