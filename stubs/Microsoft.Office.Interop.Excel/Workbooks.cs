// Stand-in for Excel's Workbooks collection (Microsoft.Office.Interop.Excel): opens .xlsx files and
// creates new workbooks through ClosedXML.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ClosedXML.Excel;

namespace Microsoft.Office.Interop.Excel
{
    public class Workbooks : IEnumerable
    {
        private readonly ApplicationClass app;
        private readonly List<WorkbookClass> books = new List<WorkbookClass>();
        private int newCount;

        internal Workbooks(ApplicationClass app)
        {
            this.app = app;
        }

        public int Count => books.Count;

        /// <summary>
        /// An unknown name gives null in this stub, unlike Excel, which raises an error.
        /// </summary>
        public Workbook this[object Index] =>
            Index is string name
                ? books.FirstOrDefault(b => string.Equals(b.Name, name, StringComparison.OrdinalIgnoreCase))
                : books[Convert.ToInt32(Index) - 1];

        public Application Application => app;

        /// <summary>Template may be a file to copy from; otherwise a book of SheetsInNewWorkbook sheets is made.</summary>
        public Workbook Add(object Template = null)
        {
            XLWorkbook xl;
            if (Template is string file && File.Exists(file))
            {
                xl = new XLWorkbook(file);
            }
            else
            {
                xl = new XLWorkbook();
                // Any XlWBATemplate value gives one worksheet here, whereas Excel makes a chart
                // sheet for xlWBATChart.
                int sheets = Template is XlWBATemplate ? 1 : Math.Max(1, app.SheetsInNewWorkbook);
                for (int i = 1; i <= sheets; i++)
                {
                    xl.AddWorksheet("Sheet" + i);
                }
            }

            var wb = new WorkbookClass(app, xl, null, "Book" + (++newCount));
            Register(wb);
            app.OnNewWorkbook(wb);
            return wb;
        }

        /// <summary>Opens an .xlsx file; only Filename and ReadOnly are read, the rest are Excel's options.</summary>
        public Workbook Open(string Filename, object UpdateLinks = null, object ReadOnly = null, object Format = null,
            object Password = null, object WriteResPassword = null, object IgnoreReadOnlyRecommended = null,
            object Origin = null, object Delimiter = null, object Editable = null, object Notify = null,
            object Converter = null, object AddToMru = null, object Local = null, object CorruptLoad = null)
        {
            string full = Path.GetFullPath(Filename);
            XLWorkbook xl;
            using (var stream = new FileStream(full, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                xl = new XLWorkbook(stream);
            }

            var wb = new WorkbookClass(app, xl, full, null);
            wb.ReadOnly = ReadOnly is bool ro && ro;
            Register(wb);
            app.OnWorkbookOpen(wb);
            return wb;
        }

        public IEnumerator GetEnumerator() => books.ToList().GetEnumerator();

        private void Register(WorkbookClass wb)
        {
            books.Add(wb);
            app.ActiveWorkbook = wb;
        }

        internal bool Remove(WorkbookClass wb)
        {
            if (app.OnWorkbookBeforeClose(wb))
            {
                return false;
            }

            books.Remove(wb);
            if (app.ActiveWorkbook == wb)
            {
                app.ActiveWorkbook = books.LastOrDefault();
            }

            return true;
        }

        internal void Clear()
        {
            books.Clear();
            app.ActiveWorkbook = null;
        }
    }
}
