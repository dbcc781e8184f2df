/*
 * Builds the report's Word document piece by piece through Word interop, and each writer adds its
 * content after the document's last paragraph. Every writer that adds content ends with
 * InsertParagraphAfter, so the last paragraph is left empty for the next writer to fill.
 * WriteTable first turns a DataTable into a grid of cells, then writes the text of each Word cell.
 * It records which cells hold numbers, line breaks, tabs or pictures, and hands those sets to the
 * formatting and picture helpers.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using TrueBOE.Model;
using Word = Microsoft.Office.Interop.Word;

namespace TrueBOE
{
    /// <summary>
    /// The report engine's writers of the document's parts: lines of text, tables, page breaks,
    /// narratives, the summary and the table of contents, each appended at the document's end.
    /// </summary>
    public partial class ReportEngine
    {
        private void InsertLine(Word.Document document, string text, TextConfiguration textConfiguration)
        {
            // Paragraphs.Add appends a new paragraph at the end of the document, so the lines come
            // out in the order of the calls.
            Word.Paragraph paragraph = document.Content.Paragraphs.Add();
            paragraph.Range.Text = text;
            // The style is set before the font size and bold, so those two stay as direct
            // formatting on top of the style and are not reset by it.
            paragraph.Range.Style = textConfiguration.StyleName;
            paragraph.Range.Font.Size = textConfiguration.FontSize;
            paragraph.Range.Font.Bold = textConfiguration.Bold;
            paragraph.Alignment = textConfiguration.Alignment;
            // Ending with an empty paragraph keeps the next writer's text out of this one's
            // paragraph and formatting.
            paragraph.Range.InsertParagraphAfter();
        }

        private void InsertPageBreak(Word.Document document)
        {
            object pageBreak = Word.WdBreakType.wdPageBreak;
            // The break goes into the last, empty paragraph left by the previous writer, so the
            // next content starts on a new page.
            document.Content.Paragraphs.Last.Range.InsertBreak(ref pageBreak);
        }

        /// <summary>Appends a narrative given as RTF, as its plain text.</summary>
        private void AppendNarrative(Word.Document document, string narrativeRtf)
        {
            // The \b stops the match at control words that only begin with par: in "A\par B" the
            // \par becomes a newline, but "\pard" stays and is removed by the next line.
            string text = System.Text.RegularExpressions.Regex.Replace(narrativeRtf, @"\\par\b", "\n");
            // Removes every remaining control word, with its optional number and one trailing
            // space, and every brace. For "{\rtf1\ansi Hello\n World}" this leaves "Hello\n
            // World".
            text = System.Text.RegularExpressions.Regex.Replace(text, @"\\[a-z]+-?\d* ?|[{}]", string.Empty).Replace("\\'", "'").Trim();
            InsertLine(document, text + "\n", Global.NormalStyle);
        }

        /// <summary>The title page: the report's title, the project and the date.</summary>
        private void WriteDocumentSummary(Word.Document document)
        {
            // The three lines are written in order: title style for the report's name, then normal
            // style for the project file name and today's long date.
            InsertLine(document, NameDefinition.BOEReport, Global.TitleStyle);
            InsertLine(document, _reportDataSource.ProjectFileName, Global.NormalStyle);
            InsertLine(document, DateTime.Now.ToLongDateString(), Global.NormalStyle);
        }

        private void AddTableOfContents(Word.Document document)
        {
            Word.Range range = document.Content.Paragraphs.Last.Range;
            object useHeadingStyles = true;
            object upperHeadingLevel = 1;
            // The contents list headings of levels 1 to 2, or levels 1 to 3 when the ActivityTOC
            // option is on.
            object lowerHeadingLevel = _reportConfiguration.UserConfiguration.Options.ActivityTOC ? 3 : 2;
            document.TablesOfContents.Add(range, ref useHeadingStyles, ref upperHeadingLevel, ref lowerHeadingLevel);
            // The paragraph after the contents field keeps later text from being inserted inside
            // the field's range.
            range.InsertParagraphAfter();
        }

        /// <summary>
        /// Writes a data table as a Word table with a heading row, or, transposed, as rows of a
        /// column's name and its values. Numbers are formatted by their column, text keeps its
        /// line breaks and tabs, and chart bytes become pictures.
        /// </summary>
        private void WriteTable(Word.Document document, DataTable dataTable, TableConfiguration tableConfiguration)
        {
            var cells = new List<List<object>>();
            // Transposed, each data column becomes one row of cells. For 3 columns and 4 rows,
            // that gives 3 rows of 5 cells: the name followed by the 4 values.
            if (tableConfiguration.Transpose)
            {
                foreach (DataColumn column in dataTable.Columns)
                {
                    var line = new List<object> { column.ColumnName };
                    line.AddRange(dataTable.Rows.Cast<DataRow>().Select(r => r[column]));
                    cells.Add(line);
                }
            }
            else
            {
                // Not transposed, the heading row of column names comes first, then one row of
                // cells per data row. For 3 columns and 4 rows, that gives 5 rows of 3 cells.
                cells.Add(dataTable.Columns.Cast<DataColumn>().Select(c => (object)c.ColumnName).ToList());
                cells.AddRange(dataTable.Rows.Cast<DataRow>().Select(r => r.ItemArray.ToList()));
            }
            // The table is sized to the longest cell row. A table with no columns gives a count of
            // 0 and writes nothing.
            int columnCount = cells.Max(l => l.Count);
            if (columnCount == 0)
            {
                return;
            }

            Word.Range range = document.Content.Paragraphs.Last.Range;
            // Word's table is sized cells.Count by columnCount and placed in the last paragraph.
            // Its cells count from 1, while the coordinate sets below count from 0.
            Word.Table table = document.Tables.Add(range, cells.Count, columnCount);
            var newLineHashSet = new HashSet<Tuple<int, int>>();
            var tabHashSet = new HashSet<Tuple<int, int>>();
            var doubleValueHashSet = new HashSet<Tuple<int, int>>();
            var coordinatesToImageDict = new Dictionary<Tuple<int, int>, System.Drawing.Image>();
            for (int row = 0; row < cells.Count; row++)
            {
                for (int col = 0; col < cells[row].Count; col++)
                {
                    object value = cells[row][col];
                    // The cell's column name is the first cell of its row when transposed, or the
                    // heading cell above it otherwise. The formatter looks up the number format by
                    // this name.
                    string columnName = tableConfiguration.Transpose ? cells[row][0].ToString() : cells[0][col].ToString();
                    string text;
                    // Empty values write an empty cell rather than the text of DBNull.
                    if (value == null || value == DBNull.Value)
                    {
                        text = string.Empty;
                    }
                    else if (value is byte[] bytes)
                    {
                        // A byte array is decoded into a picture and kept by its coordinates. The
                        // cell's text stays empty until FillImage places the picture.
                        coordinatesToImageDict.Add(new Tuple<int, int>(row, col), ByteArrayToImage(bytes));
                        text = string.Empty;
                    }
                    else if (value is double && (tableConfiguration.Transpose ? col > 0 : row > 0))
                    {
                        // Only doubles outside the name column or heading row are formatted. Their
                        // coordinates are recorded so SetTableAlignmentFormat can align them.
                        text = GetValueWithFormat(columnName, value, tableConfiguration);
                        doubleValueHashSet.Add(new Tuple<int, int>(row, col));
                    }
                    else
                    {
                        // AdjustStringValue receives the coordinate sets, so it can record cells
                        // with line breaks or tabs that UpdateTableValues restores later.
                        text = AdjustStringValue(value.ToString(), row, col, newLineHashSet, tabHashSet);
                    }
                    table.Cell(row + 1, col + 1).Range.Text = text;
                }
            }

            // The sets are applied only after all cell text has been written. Styling comes next,
            // then the numbers' alignment, then the pictures.
            UpdateTableValues(table, newLineHashSet, tabHashSet, tableConfiguration);
            SetTableFormatAndStyle(table, tableConfiguration.FormatAndStyle, coordinatesToImageDict);
            SetTableAlignmentFormat(table, doubleValueHashSet);
            FillImage(document, table, tableConfiguration, coordinatesToImageDict);
            // The empty paragraph after the table lets the next writer add its content outside the
            // table.
            document.Content.Paragraphs.Last.Range.InsertParagraphAfter();
        }
    }
}
