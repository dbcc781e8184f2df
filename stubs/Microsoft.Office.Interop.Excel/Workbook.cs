// Stand-in for Excel's Workbook and _Workbook (Microsoft.Office.Interop.Excel): one ClosedXML
// workbook, saved as .xlsx.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ClosedXML.Excel;

namespace Microsoft.Office.Interop.Excel
{
    public interface _Workbook
    {
        string Name { get; }
        string FullName { get; }
        string Path { get; }
        Application Application { get; }
        Sheets Worksheets { get; }
        Sheets Sheets { get; }
        dynamic ActiveSheet { get; }
        bool Saved { get; set; }
        void Activate();
        void Save();
        void SaveAs(object Filename = null, object FileFormat = null, object Password = null, object WriteResPassword = null,
            object ReadOnlyRecommended = null, object CreateBackup = null, XlSaveAsAccessMode AccessMode = XlSaveAsAccessMode.xlNoChange,
            object ConflictResolution = null, object AddToMru = null, object TextCodepage = null, object TextVisualLayout = null, object Local = null);
        void Close(object SaveChanges = null, object Filename = null, object RouteWorkbook = null);
    }

    public interface Workbook : _Workbook
    {
    }

    public class WorkbookClass : Workbook
    {
        private readonly Dictionary<IXLWorksheet, WorksheetClass> sheets = new Dictionary<IXLWorksheet, WorksheetClass>();
        private readonly string newName;
        private WorksheetClass active;

        internal WorkbookClass(ApplicationClass app, XLWorkbook xl, string fullName, string newName)
        {
            App = app;
            Xl = xl;
            this.newName = newName;
            FullName = fullName ?? newName;
            Saved = fullName != null;
            var tab = xl.Worksheets.FirstOrDefault(w => w.TabActive) ?? xl.Worksheets.FirstOrDefault();
            active = tab == null ? null : Wrap(tab);
        }

        internal ApplicationClass App { get; }
        internal XLWorkbook Xl { get; }
        internal bool ReadOnly { get; set; }

        public string FullName { get; private set; }
        public string Name => newName != null && FullName == newName ? newName : System.IO.Path.GetFileName(FullName);
        public string Path => FullName == newName ? string.Empty : System.IO.Path.GetDirectoryName(FullName);
        public Application Application => App;
        public Sheets Worksheets => new Sheets(this);
        public Sheets Sheets => Worksheets;
        public dynamic ActiveSheet => active;
        public bool Saved { get; set; }

        public void Activate() => App.ActiveWorkbook = this;

        public void Save()
        {
            if (FullName == newName)
            {
                SaveAs(System.IO.Path.Combine(Environment.CurrentDirectory, newName + ".xlsx"));
                return;
            }

            if (ReadOnly)
            {
                throw new IOException(Name + " was opened read-only; save it under another name.");
            }

            Xl.SaveAs(FullName);
            Saved = true;
        }

        /// <summary>
        /// This stub reads only Filename: FileFormat, Password, AccessMode and the other arguments
        /// have no effect, and the file is always written by ClosedXML, whereas Excel applies them.
        /// </summary>
        public void SaveAs(object Filename = null, object FileFormat = null, object Password = null, object WriteResPassword = null,
            object ReadOnlyRecommended = null, object CreateBackup = null, XlSaveAsAccessMode AccessMode = XlSaveAsAccessMode.xlNoChange,
            object ConflictResolution = null, object AddToMru = null, object TextCodepage = null, object TextVisualLayout = null, object Local = null)
        {
            if (!(Filename is string file) || file.Length == 0)
            {
                Save();
                return;
            }

            if (!System.IO.Path.HasExtension(file))
            {
                file += ".xlsx";
            }

            FullName = System.IO.Path.GetFullPath(file);
            Xl.SaveAs(FullName);
            Saved = true;
            ReadOnly = false;
        }

        /// <summary>SaveChanges true saves (to Filename when given) before the book leaves the application.</summary>
        public void Close(object SaveChanges = null, object Filename = null, object RouteWorkbook = null)
        {
            // When SaveChanges is omitted the stub closes without saving and without asking,
            // whereas Excel asks the user whether to save a changed workbook.
            if (SaveChanges is bool save && save)
            {
                SaveAs(Filename);
            }

            App.Workbooks.Remove(this);
        }

        internal WorksheetClass Wrap(IXLWorksheet ws)
        {
            if (!sheets.TryGetValue(ws, out var sheet))
            {
                sheet = new WorksheetClass(this, ws);
                sheets.Add(ws, sheet);
            }

            return sheet;
        }

        internal void SetActive(WorksheetClass sheet)
        {
            active = sheet;
            sheet.Xl.SetTabActive();
            App.ActiveWorkbook = this;
        }
    }
}
