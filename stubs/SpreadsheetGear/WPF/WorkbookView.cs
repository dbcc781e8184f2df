// Stand-in for SpreadsheetGear's WPF controls (SpreadsheetGear.Windows.Controls): the WorkbookView and FormulaBar that
// the WPF windows place. They hold and change the workbook as the WinForms view does; WPF itself does not run here.
using System;
using System.Windows;
using System.Windows.Controls;
using SpreadsheetGear.Commands;

namespace SpreadsheetGear.Windows.Controls
{
    public class CellEndEditEventArgs : EventArgs
    {
        public CellEndEditEventArgs(string entry) { Entry = entry; }
        public string Entry { get; set; }
        public bool Cancel { get; set; }
    }

    public class RangeChangedEventArgs : EventArgs
    {
        public RangeChangedEventArgs(IRange range) { Range = range; }
        public IRange Range { get; private set; }
    }

    public class RangeSelectionChangedEventArgs : EventArgs
    {
        public RangeSelectionChangedEventArgs(IRange rangeSelection) { RangeSelection = rangeSelection; }
        public IRange RangeSelection { get; private set; }
    }

    public class WorkbookView : Control
    {
        private readonly WorkbookSet _set = new WorkbookSet();
        private readonly CommandManager _commands = new CommandManager();
        private IRange _selection, _clipboard;
        private bool _cut;

        public event EventHandler<CellEndEditEventArgs> CellEndEdit;
        public event EventHandler<RangeChangedEventArgs> RangeChanged;
        public event EventHandler<RangeSelectionChangedEventArgs> RangeSelectionChanged;

        public WorkbookView() { _set.Add(); }

        public IWorkbook ActiveWorkbook { get { return _set.ActiveWorkbook; } set { _set.ActiveWorkbook = value; _selection = null; } }
        public IWorksheet ActiveWorksheet { get { return ActiveWorkbook.ActiveWorksheet; } set { value.Select(); _selection = null; } }
        public IWorkbookSet ActiveWorkbookSet { get { return _set; } }
        public CommandManager ActiveCommandManager { get { return _commands; } }
        public bool AllowEditCommands { get; set; }
        public IRange ActiveCell { get { return RangeSelection[0, 0]; } }

        public IRange RangeSelection
        {
            get { return _selection ?? ActiveWorksheet.Cells[0, 0]; }
            set { _selection = value; if (RangeSelectionChanged != null) RangeSelectionChanged(this, new RangeSelectionChangedEventArgs(value)); }
        }

        /// <summary>
        /// Both do nothing here; in SpreadsheetGear they take and release the workbook set's lock
        /// that guards it from other threads.
        /// </summary>
        public void GetLock() { }
        public void ReleaseLock() { }

        /// <summary>
        /// Copy and Cut here only remember the selection inside this view, whereas SpreadsheetGear
        /// puts the cells on the system clipboard.
        /// </summary>
        public void Copy() { _clipboard = RangeSelection; _cut = false; }
        public void Cut() { _clipboard = RangeSelection; _cut = true; }

        public void Paste()
        {
            if (_clipboard == null) return;
            _clipboard.Copy(RangeSelection);
            if (_cut) { _clipboard.Clear(); _clipboard = null; }
            if (RangeChanged != null) RangeChanged(this, new RangeChangedEventArgs(RangeSelection));
        }
    }

    public class FormulaBar : Control
    {
        public static readonly DependencyProperty WorkbookViewProperty =
            DependencyProperty.Register("WorkbookView", typeof(WorkbookView), typeof(FormulaBar));
        public WorkbookView WorkbookView
        {
            get { return (WorkbookView)GetValue(WorkbookViewProperty); }
            set { SetValue(WorkbookViewProperty, value); }
        }
    }
}
