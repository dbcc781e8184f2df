// Stand-in for Excel's Application (Microsoft.Office.Interop.Excel): `new Application()` and
// CreateObject("Excel.Application") make an ApplicationClass, which holds workbooks in memory
// through ClosedXML and raises Excel's application events for them.
using System;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    public delegate void AppEvents_WorkbookOpenEventHandler(Workbook Wb);
    public delegate void AppEvents_NewWorkbookEventHandler(Workbook Wb);
    public delegate void AppEvents_WorkbookBeforeCloseEventHandler(Workbook Wb, ref bool Cancel);
    public delegate void AppEvents_SheetChangeEventHandler(object Sh, Range Target);

    public interface _Application
    {
        Workbooks Workbooks { get; }
        Workbook ActiveWorkbook { get; }
        dynamic ActiveSheet { get; }
        Range ActiveCell { get; }
        dynamic Selection { get; }
        int SheetsInNewWorkbook { get; set; }
        bool Visible { get; set; }
        string Path { get; }
        void Quit();
    }

    public interface AppEvents_Event
    {
        event AppEvents_WorkbookOpenEventHandler WorkbookOpen;
        event AppEvents_NewWorkbookEventHandler NewWorkbook;
        event AppEvents_WorkbookBeforeCloseEventHandler WorkbookBeforeClose;
        event AppEvents_SheetChangeEventHandler SheetChange;
    }

    [ComImport, Guid("000208D5-0000-0000-C000-000000000046"), CoClass(typeof(ApplicationClass))]
    public interface Application : _Application, AppEvents_Event
    {
    }

    [ProgId("Excel.Application"), ComVisible(true)]
    public class ApplicationClass : Application
    {
        private readonly Workbooks workbooks;

        public ApplicationClass()
        {
            workbooks = new Workbooks(this);
        }

        public event AppEvents_WorkbookOpenEventHandler WorkbookOpen;
        public event AppEvents_NewWorkbookEventHandler NewWorkbook;
        public event AppEvents_WorkbookBeforeCloseEventHandler WorkbookBeforeClose;
        public event AppEvents_SheetChangeEventHandler SheetChange;

        public Workbooks Workbooks => workbooks;
        public Workbook ActiveWorkbook { get; internal set; }
        public dynamic ActiveSheet => ActiveWorkbook?.ActiveSheet;

        /// <summary>The active sheet's selection (A1 until a range is selected), and its top-left cell.</summary>
        public dynamic Selection => ((WorksheetClass)(object)ActiveSheet)?.SelectionOrA1();
        public Range ActiveCell => ((WorksheetClass)(object)ActiveSheet)?.SelectionOrA1().TopLeft;
        public int SheetsInNewWorkbook { get; set; } = 1;
        public bool Visible { get; set; }

        /// <summary>The folder of the running program stands for Excel's install folder.</summary>
        public string Path => AppDomain.CurrentDomain.BaseDirectory.TrimEnd('/', '\\');

        public void Quit()
        {
            workbooks.Clear();
        }

        internal void OnWorkbookOpen(Workbook wb) => WorkbookOpen?.Invoke(wb);
        internal void OnNewWorkbook(Workbook wb) => NewWorkbook?.Invoke(wb);

        internal bool OnWorkbookBeforeClose(Workbook wb)
        {
            bool cancel = false;
            WorkbookBeforeClose?.Invoke(wb, ref cancel);
            return cancel;
        }

        /// <summary>Raised by the add-in host when it changes cells as a user would.</summary>
        internal void OnSheetChange(Worksheet sheet, Range target) => SheetChange?.Invoke(sheet, target);
    }
}
