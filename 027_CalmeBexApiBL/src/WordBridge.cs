/*
 * Builds a Word document from a list of activities and saves it under the given path. CreateBOE
 * starts Word and adds one document. For each activity it appends paragraphs and tables through
 * AddText and AddTable, then a picture for each chart whose file exists. Each addition goes at the
 * document's end, so the output follows list order. Word is closed and quit in finally whether or
 * not the save succeeded.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.Office.Interop.Word;
using TPDomain;

namespace CalmeBexApiBL
{
    /// <summary>
    /// Writes a basis-of-estimate document through Word: for each activity a heading (cost object
    /// and activity), its description, a table of its inputs, a table of its resources, and its
    /// sensitivity charts with their trend lines.
    /// </summary>
    public class WordBridge : IWordBridge
    {
        /// <summary>
        /// Word's COM methods take optional parameters by ref, and passing Missing.Value leaves
        /// each one at its default.
        /// </summary>
        private object missing = System.Reflection.Missing.Value;

        public void CreateBOE(List<TPBOEAct> actList, string fileName)
        {
            Application app = new Application();
            // The try starts after the document exists, so the finally always has a document to
            // close.
            Document doc = app.Documents.Add(ref missing, ref missing, ref missing, ref missing);
            try
            {
                foreach (TPBOEAct act in actList)
                {
                    AddText(doc, act.COName + " - " + act.Name, true);
                    AddText(doc, act.Description, false);

                    List<string> inputHeaders = TPBOEInput.GetInputHeader();
                    // Each input becomes one row whose cells are read by header name, in header
                    // order. With 3 headers every row holds 3 strings, which is what AddTable
                    // indexes.
                    AddTable(doc, inputHeaders, act.inputs.Select(i => inputHeaders.Select(i.GetValueByName).ToList()).ToList());
                    List<string> resHeaders = TPBOERes.GetResourceHeaders();
                    AddTable(doc, resHeaders, act.myRes.Select(r => resHeaders.Select(r.GetValueByName).ToList()).ToList());

                    // Charts whose image file is missing are skipped, and they get no caption
                    // either.
                    foreach (ChartData chart in act.ChartInfoList.Where(c => File.Exists(c.fileName)))
                    {
                        Paragraph picture = doc.Paragraphs.Add(ref missing);
                        picture.Range.InlineShapes.AddPicture(chart.fileName, ref missing, ref missing, ref missing);
                        picture.Range.InsertParagraphAfter();
                        AddText(doc, chart.ChartName + ": " + chart.trendLine, false);
                    }
                }
                object file = fileName;
                doc.SaveAs2(ref file, ref missing, ref missing, ref missing, ref missing, ref missing, ref missing, ref missing, ref missing,
                    ref missing, ref missing, ref missing, ref missing, ref missing, ref missing, ref missing, ref missing);
            }
            finally
            {
                // Passing false closes without saving again, so a failure before SaveAs2 writes
                // nothing.
                object save = false;
                doc.Close(ref save, ref missing, ref missing);
                app.Quit(ref save, ref missing, ref missing);
            }
        }

        private void AddText(Document doc, string text, bool bold)
        {
            Paragraph para = doc.Paragraphs.Add(ref missing);
            para.Range.Text = text ?? string.Empty;
            para.Range.Font.Bold = bold ? 1 : 0;
            para.Range.InsertParagraphAfter();
        }

        /// <summary>
        /// A bordered table with the headers in its first row.
        /// </summary>
        private void AddTable(Document doc, List<string> headers, List<List<string>> rows)
        {
            Paragraph para = doc.Paragraphs.Add(ref missing);
            // One extra row holds the headers. Word cells are 1-based, so 2 inputs and 4 headers
            // give a 3 by 4 table with the data starting in row 2.
            Table table = doc.Tables.Add(para.Range, rows.Count + 1, headers.Count, ref missing, ref missing);
            table.Borders.InsideLineStyle = WdLineStyle.wdLineStyleSingle;
            table.Borders.OutsideLineStyle = WdLineStyle.wdLineStyleSingle;
            for (int c = 0; c < headers.Count; c++)
            {
                table.Cell(1, c + 1).Range.Text = headers[c];
                table.Cell(1, c + 1).Range.Font.Bold = 1;
                for (int r = 0; r < rows.Count; r++)
                {
                    table.Cell(r + 2, c + 1).Range.Text = rows[r][c] ?? string.Empty;
                }
            }
            // An empty paragraph follows the table and separates it from whatever is added next.
            doc.Paragraphs.Add(ref missing);
        }
    }
}
