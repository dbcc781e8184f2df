// Stand-in for Excel's Sheets collection (Microsoft.Office.Interop.Excel): the worksheets of one
// workbook, 1-based, by position or name.
using System;
using System.Collections;
using System.Linq;
using ClosedXML.Excel;

namespace Microsoft.Office.Interop.Excel
{
    public class Sheets : IEnumerable
    {
        private readonly WorkbookClass book;

        internal Sheets(WorkbookClass book)
        {
            this.book = book;
        }

        public int Count => book.Xl.Worksheets.Count;

        public dynamic this[object Index] =>
            Index is string name ? book.Wrap(book.Xl.Worksheet(name)) : book.Wrap(book.Xl.Worksheet(Convert.ToInt32(Index)));

        /// <summary>Adds Count new sheets before Before, after After, or before the active sheet; returns the last one added, now active.</summary>
        public dynamic Add(object Before = null, object After = null, object Count = null, object Type = null)
        {
            int count = Count is int n ? n : 1;
            int position = Before is WorksheetClass before ? before.Xl.Position
                : After is WorksheetClass after ? after.Xl.Position + 1
                : ((WorksheetClass)book.ActiveSheet)?.Xl.Position ?? 1;
            WorksheetClass added = null;
            for (int i = 0; i < count; i++)
            {
                added = book.Wrap(book.Xl.Worksheets.Add(NewName(), position));
            }

            book.SetActive(added);
            return added;
        }

        public IEnumerator GetEnumerator() => book.Xl.Worksheets.Select(book.Wrap).ToList().GetEnumerator();

        private string NewName()
        {
            int i = book.Xl.Worksheets.Count + 1;
            while (book.Xl.Worksheets.Contains("Sheet" + i))
            {
                i++;
            }

            return "Sheet" + i;
        }
    }
}
