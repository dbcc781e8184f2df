// Stand-in for SpreadsheetGear's workbook model (SpreadsheetGear namespace): workbooks, worksheets, defined names,
// colours and the Factory, kept in memory; files are read and written as .xlsx through ClosedXML.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using ClosedXML.Excel;

namespace SpreadsheetGear
{
    public enum FileFormat { Excel8, OpenXMLWorkbook }
    public enum SheetVisibility { Visible, Hidden, VeryHidden }
    public enum HAlign { General, Left, Center, Right }
    public enum ValueType { Empty, Number, Text, Logical, Error }
    public enum PasteType { All, Values, Formats, FormatsAndValues }
    public enum PasteOperation { None, Add, Subtract, Multiply, Divide }
    public enum FindLookIn { Formulas, Values }
    public enum LookAt { Whole, Part }
    public enum SearchOrder { ByRows, ByColumns }
    public enum SearchDirection { Next, Previous }

    public struct Color : IEquatable<Color>
    {
        public byte A, R, G, B;
        public static Color FromArgb(int a, int r, int g, int b) { return new Color { A = (byte)a, R = (byte)r, G = (byte)g, B = (byte)b }; }
        public static Color FromArgb(int r, int g, int b) { return FromArgb(255, r, g, b); }
        public int ToArgb() { return (A << 24) | (R << 16) | (G << 8) | B; }
        public bool Equals(Color other) { return ToArgb() == other.ToArgb(); }
        public override bool Equals(object obj) { return obj is Color && Equals((Color)obj); }
        public override int GetHashCode() { return ToArgb(); }
        public static bool operator ==(Color a, Color b) { return a.Equals(b); }
        public static bool operator !=(Color a, Color b) { return !a.Equals(b); }
    }

    public static class Colors
    {
        public static readonly Color Black = Color.FromArgb(0, 0, 0);
        public static readonly Color Gray = Color.FromArgb(128, 128, 128);
        public static readonly Color Orange = Color.FromArgb(255, 165, 0);
        public static readonly Color Red = Color.FromArgb(255, 0, 0);
        public static readonly Color Transparent = Color.FromArgb(0, 255, 255, 255);
    }

    /// <summary>Makes workbooks: a new one with one sheet "Sheet1", or one read from an .xlsx file.</summary>
    public static class Factory
    {
        public static IWorkbook GetWorkbook() { return GetWorkbook(CultureInfo.CurrentCulture); }
        public static IWorkbook GetWorkbook(CultureInfo culture)
        {
            var book = new Workbook(culture);
            book.Worksheets.Add();
            return book;
        }
        public static IWorkbook GetWorkbook(string fileName) { return GetWorkbook(fileName, CultureInfo.CurrentCulture); }
        /// <summary>
        /// The file is read through ClosedXML, so only Open XML workbooks (.xlsx) open here, while
        /// SpreadsheetGear also opens .xls and .csv files.
        /// </summary>
        public static IWorkbook GetWorkbook(string fileName, CultureInfo culture)
        {
            var book = new Workbook(culture) { FullName = Path.GetFullPath(fileName) };
            using (var stream = File.OpenRead(fileName))
            using (var xl = new XLWorkbook(stream))
            {
                foreach (var xs in xl.Worksheets)
                {
                    var sheet = (Worksheet)book.Worksheets.Add();
                    sheet.Name = xs.Name;
                    // A very hidden sheet is read as merely hidden here, whereas SpreadsheetGear
                    // keeps SheetVisibility.VeryHidden.
                    sheet.Visible = xs.Visibility == XLWorksheetVisibility.Visible ? SheetVisibility.Visible : SheetVisibility.Hidden;
                    // Only values, formulas, number formats and bold are read here.
                    // SpreadsheetGear also loads the file's other cell formats, column widths,
                    // hidden rows and columns, and merged cells.
                    foreach (var xc in xs.CellsUsed(XLCellsUsedOptions.Contents))
                    {
                        var cell = sheet.GetCell(xc.Address.RowNumber - 1, xc.Address.ColumnNumber - 1, true);
                        if (xc.HasFormula) cell.Formula = "=" + xc.FormulaA1;
                        else
                        {
                            cell.Value = Workbook.FromXL(xc.Value);
                            if (xc.Value.IsDateTime) cell.NumberFormat = "m/d/yyyy";
                        }
                        string format = xc.Style.NumberFormat.Format;
                        if (format != "" && format != "General") cell.NumberFormat = format;
                        cell.Bold = xc.Style.Font.Bold;
                    }
                    // AddName ignores its scope, so names scoped to a sheet become workbook names,
                    // and a name already present is skipped. A workbook name that matches an
                    // earlier sheet's name is therefore dropped. SpreadsheetGear keeps sheet-level
                    // names with their sheet.
                    foreach (var xn in xs.DefinedNames) book.AddName(xn.Name, xn.RefersTo, sheet);
                }
                foreach (var xn in xl.DefinedNames) book.AddName(xn.Name, xn.RefersTo, null);
            }
            if (book.Worksheets.Count > 0) book.ActiveWorksheet = book.Worksheets[0];
            return book;
        }
    }

    public interface IWorkbook
    {
        IWorksheets Worksheets { get; }
        IWorksheet ActiveWorksheet { get; }
        INames Names { get; }
        string FullName { get; }
        string Name { get; }
        void SaveAs(string fileName, FileFormat fileFormat);
        void Save();
        void Close();
        DataSet GetDataSet(Data.GetDataFlags flags);
    }

    internal sealed class Workbook : IWorkbook
    {
        internal readonly CultureInfo Culture;
        private readonly Worksheets _sheets;
        private readonly Names _names;
        private IWorksheet _active;
        internal Workbook(CultureInfo culture) { Culture = culture; _sheets = new Worksheets(this); _names = new Names(this); }
        public IWorksheets Worksheets { get { return _sheets; } }
        public IWorksheet ActiveWorksheet
        {
            get { return _active ?? (_sheets.Count > 0 ? _sheets[0] : null); }
            set { _active = value; }
        }
        public INames Names { get { return _names; } }
        public string FullName { get; set; }
        public string Name { get { return FullName == null ? "Book1" : Path.GetFileName(FullName); } }
        /// <summary>
        /// Close does nothing here; in SpreadsheetGear it closes the workbook and takes it out of
        /// its workbook set.
        /// </summary>
        public void Close() { }
        public void Save() { SaveAs(FullName, FileFormat.OpenXMLWorkbook); }

        internal void AddName(string name, string refersTo, Worksheet scope)
        {
            if (!_names.Contains(name)) _names.Add(name, refersTo.StartsWith("=") ? refersTo : "=" + refersTo);
        }

        internal static object FromXL(XLCellValue v)
        {
            if (v.IsNumber) return v.GetNumber();
            if (v.IsDateTime) return v.GetDateTime().ToOADate();
            if (v.IsTimeSpan) return v.GetTimeSpan().TotalDays;
            if (v.IsBoolean) return v.GetBoolean();
            if (v.IsText) return v.GetText() == "" ? null : v.GetText();
            return v.IsError ? v.GetError().ToString() : null;
        }

        /// <summary>The workbook as a ClosedXML workbook: sheets, values, formulas, formats, widths and names.
        /// Formulas that the calculation could not read are written as #VALUE! when skipBad says so.</summary>
        private XLWorkbook ToXL(ICollection<string> skipBad = null)
        {
            var xl = new XLWorkbook();
            foreach (Worksheet sheet in _sheets)
            {
                var xs = xl.Worksheets.Add(sheet.Name);
                // A very hidden sheet is also written as merely hidden.
                if (sheet.Visible != SheetVisibility.Visible) xs.Visibility = XLWorksheetVisibility.Hidden;
                foreach (var pair in sheet.CellMap)
                {
                    var cell = pair.Value;
                    var xc = xs.Cell(pair.Key.Row + 1, pair.Key.Col + 1);
                    if (cell.Formula != null && skipBad != null && skipBad.Contains(cell.Formula)) xc.Value = "#VALUE!";
                    else if (cell.Formula != null) xc.FormulaA1 = cell.Formula.Substring(1);
                    else if (cell.Value is double) xc.Value = (double)cell.Value;
                    else if (cell.Value is bool) xc.Value = (bool)cell.Value;
                    else if (cell.Value != null) xc.Value = cell.Value.ToString();
                    if (!string.IsNullOrEmpty(cell.NumberFormat)) xc.Style.NumberFormat.Format = cell.NumberFormat;
                    if (cell.Bold) xc.Style.Font.Bold = true;
                    if (cell.Italic) xc.Style.Font.Italic = true;
                }
                foreach (var width in sheet.ColumnWidths) xs.Column(width.Key + 1).Width = width.Value;
                foreach (int column in sheet.HiddenColumns) xs.Column(column + 1).Hide();
                foreach (int row in sheet.HiddenRows) xs.Row(row + 1).Hide();
                foreach (var merged in sheet.Merged) xs.Range(merged.Row + 1, merged.Column + 1, merged.Row + merged.RowCount, merged.Column + merged.ColumnCount).Merge();
            }
            foreach (IName name in _names)
                xl.DefinedNames.Add(name.Name, name.RefersTo.TrimStart('='));
            return xl;
        }

        private int _calculatedAt = -1;

        private static bool Parses(string formula)
        {
            using (var xl = new XLWorkbook())
            {
                var xc = xl.Worksheets.Add("Check").Cell(1, 1);
                xc.FormulaA1 = formula.Substring(1);
                try { xl.RecalculateAllFormulas(); } catch (ClosedXML.Excel.CalcEngine.ExpressionParseException) { return false; } catch (Exception) { }
                return true;
            }
        }

        /// <summary>A ClosedXML copy of the workbook with its formulas worked out. A formula that cannot be read shows
        /// #VALUE!, as in a spreadsheet, and leaves the others to be worked out.</summary>
        private XLWorkbook CalculatedCopy(List<Cell> formulas)
        {
            var xl = ToXL();
            try { xl.RecalculateAllFormulas(); }
            catch (ClosedXML.Excel.CalcEngine.ExpressionParseException)
            {
                xl.Dispose();
                xl = ToXL(new HashSet<string>(formulas.Select(c => c.Formula).Distinct().Where(f => !Parses(f))));
            }
            catch (InvalidOperationException) { }
            return xl;
        }

        private List<Cell> Formulas() { return ((Worksheets)Worksheets).List.SelectMany(sheet => sheet.CellMap.Values).Where(c => c.Formula != null).ToList(); }

        /// <summary>Works out the values of the formula cells, once after each change.</summary>
        internal void Calculate()
        {
            var sheets = ((Worksheets)Worksheets).List;
            int stamp = sheets.Sum(sheet => sheet.Version) + 7919 * sheets.Count;
            if (stamp == _calculatedAt) return;
            _calculatedAt = stamp;
            var formulas = Formulas();
            if (formulas.Count == 0) return;
            using (var xl = CalculatedCopy(formulas))
                foreach (Worksheet sheet in _sheets)
                    foreach (var pair in sheet.CellMap.Where(p => p.Value.Formula != null))
                    {
                        // A formula in a cycle has no value.
                        try { pair.Value.Value = FromXL(xl.Worksheet(sheet.Name).Cell(pair.Key.Row + 1, pair.Key.Col + 1).Value); }
                        catch (InvalidOperationException) { pair.Value.Value = "#VALUE!"; }
                    }
        }

        internal object Evaluate(Worksheet sheet, string formula)
        {
            using (var xl = CalculatedCopy(Formulas())) return FromXL(xl.Worksheet(sheet.Name).Evaluate(formula));
        }

        /// <summary>Writes the workbook as .xlsx content, whichever format is asked for, since ClosedXML writes no .xls.</summary>
        public void SaveAs(string fileName, FileFormat fileFormat)
        {
            using (var xl = ToXL())
            using (var stream = File.Create(fileName))
                xl.SaveAs(stream);
            FullName = Path.GetFullPath(fileName);
        }

        public DataSet GetDataSet(Data.GetDataFlags flags)
        {
            var ds = new DataSet();
            foreach (IWorksheet sheet in _sheets)
            {
                var table = sheet.UsedRange.GetDataTable(flags);
                table.TableName = sheet.Name;
                ds.Tables.Add(table);
            }
            return ds;
        }
    }

    public interface IWorksheets : IEnumerable
    {
        int Count { get; }
        IWorksheet this[int index] { get; }
        IWorksheet this[string name] { get; }
        IWorksheet Add();
    }

    internal sealed class Worksheets : IWorksheets
    {
        private readonly Workbook _book;
        internal readonly List<Worksheet> List = new List<Worksheet>();
        internal Worksheets(Workbook book) { _book = book; }
        public int Count { get { return List.Count; } }
        public IWorksheet this[int index] { get { return List[index]; } }
        public IWorksheet this[string name] { get { return List.FirstOrDefault(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase)); } }
        public IWorksheet Add()
        {
            int n = List.Count + 1;
            while (this["Sheet" + n] != null) n++;
            var sheet = new Worksheet(_book, "Sheet" + n);
            List.Add(sheet);
            _book.ActiveWorksheet = sheet;
            return sheet;
        }
        public IEnumerator GetEnumerator() { return List.ToList().GetEnumerator(); }
    }

    public interface IWindowInfo
    {
        int ScrollColumn { get; set; }
        int ScrollRow { get; set; }
        int SplitColumns { get; set; }
        int SplitRows { get; set; }
        bool FreezePanes { get; set; }
    }

    internal sealed class WindowInfo : IWindowInfo
    {
        public int ScrollColumn { get; set; }
        public int ScrollRow { get; set; }
        public int SplitColumns { get; set; }
        public int SplitRows { get; set; }
        public bool FreezePanes { get; set; }
    }

    public interface IAutoFilter { void ShowAllData(); }

    public enum SummaryRow { Above, Below }
    public interface IOutline { SummaryRow SummaryRow { get; set; } }

    public interface IWorksheet
    {
        string Name { get; set; }
        int Index { get; }
        IWorkbook Workbook { get; }
        IRange Cells { get; }
        IRange Range { get; }
        IRange UsedRange { get; }
        SheetVisibility Visible { get; set; }
        bool ProtectContents { get; set; }
        bool AutoFilterMode { get; set; }
        IWindowInfo WindowInfo { get; }
        IAutoFilter AutoFilter { get; }
        IOutline Outline { get; }
        object EvaluateValue(string formula);
        void Delete();
        void Select();
    }

    internal struct CellKey : IEquatable<CellKey>
    {
        public readonly int Row, Col;
        public CellKey(int row, int col) { Row = row; Col = col; }
        public bool Equals(CellKey other) { return Row == other.Row && Col == other.Col; }
        public override bool Equals(object obj) { return obj is CellKey && Equals((CellKey)obj); }
        public override int GetHashCode() { return Row * 16411 + Col; }
    }

    /// <summary>One cell's value and format.</summary>
    internal sealed class Cell
    {
        public object Value;
        /// <summary>The formula ("=..."), whose worked-out value Value then caches.</summary>
        public string Formula;
        public string NumberFormat;
        public bool Bold, Italic, Locked = true, WrapText;
        public Color FontColor = Colors.Black;
        public Color InteriorColor = Colors.Transparent;
        public HAlign HorizontalAlignment;
        public int IndentLevel;
        public Validation Validation;
        public Cell Clone() { var c = (Cell)MemberwiseClone(); c.Validation = Validation == null ? null : Validation.Clone(); return c; }
    }

    internal sealed class Worksheet : IWorksheet, IAutoFilter, IOutline
    {
        internal const int MaxRows = 1048576, MaxColumns = 16384;
        private Dictionary<CellKey, Cell> _cells = new Dictionary<CellKey, Cell>();
        /// <summary>Counts the changes that may move the used range, so it is found again only after one.</summary>
        internal int Version;
        private int _usedVersion = -1;
        private IRange _used;
        internal Dictionary<CellKey, Cell> CellMap { get { return _cells; } set { _cells = value; Version++; } }
        internal Dictionary<int, double> ColumnWidths = new Dictionary<int, double>();
        internal HashSet<int> HiddenColumns = new HashSet<int>(), HiddenRows = new HashSet<int>();
        internal readonly List<IRange> Merged = new List<IRange>();
        private readonly Workbook _book;
        private readonly WindowInfo _window = new WindowInfo();
        internal Worksheet(Workbook book, string name) { _book = book; Name = name; }
        public string Name { get; set; }
        public int Index { get { return ((Worksheets)_book.Worksheets).List.IndexOf(this); } }
        public IWorkbook Workbook { get { return _book; } }
        public IRange Cells { get { return new CellRange(this, 0, 0, MaxRows - 1, MaxColumns - 1); } }
        public IRange Range { get { return Cells; } }
        public SheetVisibility Visible { get; set; }
        public bool ProtectContents { get; set; }
        public bool AutoFilterMode { get; set; }
        public IWindowInfo WindowInfo { get { return _window; } }
        public IAutoFilter AutoFilter { get { return this; } }
        void IAutoFilter.ShowAllData() { HiddenRows.Clear(); }
        public IOutline Outline { get { return this; } }
        /// <summary>The value of a formula (with or without its "=") worked out on this sheet.</summary>
        public object EvaluateValue(string formula) { return _book.Evaluate(this, formula.TrimStart('=')); }
        SummaryRow IOutline.SummaryRow { get; set; }
        public void Delete() { ((Worksheets)_book.Worksheets).List.Remove(this); if (_book.ActiveWorksheet == this) _book.ActiveWorksheet = null; }
        public void Select() { _book.ActiveWorksheet = this; }

        /// <summary>The smallest block holding every cell with a value; A1 on an empty sheet.</summary>
        public IRange UsedRange
        {
            get
            {
                if (_usedVersion == Version) return _used;
                var used = CellMap.Where(p => p.Value.Value != null || p.Value.Formula != null).Select(p => p.Key).ToList();
                _used = used.Count == 0 ? new CellRange(this, 0, 0, 0, 0)
                    : new CellRange(this, used.Min(k => k.Row), used.Min(k => k.Col), used.Max(k => k.Row), used.Max(k => k.Col));
                _usedVersion = Version;
                return _used;
            }
        }

        internal Cell GetCell(int row, int col, bool create)
        {
            Cell cell;
            if (create) Version++;
            if (!CellMap.TryGetValue(new CellKey(row, col), out cell) && create)
                CellMap[new CellKey(row, col)] = cell = new Cell();
            return cell;
        }

        internal object GetValue(int row, int col)
        {
            var cell = GetCell(row, col, false);
            if (cell != null && cell.Formula != null) _book.Calculate();
            return cell == null ? null : cell.Value;
        }

        /// <summary>Moves the cells at or past an index by count rows (or columns); a negative count deletes.</summary>
        internal void Shift(bool rows, int at, int count)
        {
            var moved = new Dictionary<CellKey, Cell>();
            foreach (var pair in CellMap)
            {
                int index = rows ? pair.Key.Row : pair.Key.Col;
                if (index < at) { moved[pair.Key] = pair.Value; continue; }
                if (count < 0 && index < at - count) continue;
                moved[rows ? new CellKey(pair.Key.Row + count, pair.Key.Col) : new CellKey(pair.Key.Row, pair.Key.Col + count)] = pair.Value;
            }
            CellMap = moved;
            if (!rows)
            {
                ColumnWidths = ColumnWidths.Where(p => p.Key < at || count > 0 || p.Key >= at - count).ToDictionary(p => p.Key < at ? p.Key : p.Key + count, p => p.Value);
                HiddenColumns = new HashSet<int>(HiddenColumns.Where(c => c < at || count > 0 || c >= at - count).Select(c => c < at ? c : c + count));
            }
            else HiddenRows = new HashSet<int>(HiddenRows.Where(r => r < at || count > 0 || r >= at - count).Select(r => r < at ? r : r + count));
        }
    }

    public interface IName
    {
        string Name { get; }
        int Index { get; }
        string RefersTo { get; set; }
        IRange RefersToRange { get; }
        void Delete();
    }

    internal sealed class DefinedName : IName
    {
        private readonly Names _names;
        internal DefinedName(Names names, string name, string refersTo) { _names = names; Name = name; RefersTo = refersTo; }
        string IName.Name { get { return Name; } }
        internal string Name;
        public string RefersTo { get; set; }
        public int Index { get { return _names.List.IndexOf(this); } }
        public void Delete() { _names.List.Remove(this); }

        /// <summary>The range of a reference such as =Sheet1!$A$1:$B$4.</summary>
        public IRange RefersToRange
        {
            get
            {
                string text = RefersTo.TrimStart('=');
                int bang = text.LastIndexOf('!');
                if (bang < 0) return null;
                var sheet = _names.Book.Worksheets[text.Substring(0, bang).Trim('\'')];
                return sheet == null ? null : sheet.Cells[text.Substring(bang + 1)];
            }
        }
    }

    public interface INames : IEnumerable
    {
        int Count { get; }
        IName this[int index] { get; }
        IName this[string name] { get; }
        IName Add(string name, string refersTo);
    }

    internal sealed class Names : INames
    {
        internal readonly Workbook Book;
        internal readonly List<DefinedName> List = new List<DefinedName>();
        internal Names(Workbook book) { Book = book; }
        public int Count { get { return List.Count; } }
        public IName this[int index] { get { return List[index]; } }
        public IName this[string name] { get { return List.FirstOrDefault(n => string.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase)); } }
        internal bool Contains(string name) { return this[name] != null; }
        public IName Add(string name, string refersTo)
        {
            var existing = (DefinedName)this[name];
            if (existing != null) { existing.RefersTo = refersTo; return existing; }
            var added = new DefinedName(this, name, refersTo);
            List.Add(added);
            return added;
        }
        public IEnumerator GetEnumerator() { return List.ToList().GetEnumerator(); }
    }
}

namespace SpreadsheetGear
{
    public interface IWorkbooks { IWorkbook Add(); }
    public interface IWorkbookSet { IWorkbooks Workbooks { get; } }

    /// <summary>The workbooks a view works on; the last one added or shown is the active one.</summary>
    public sealed class WorkbookSet : IWorkbookSet, IWorkbooks
    {
        public IWorkbooks Workbooks { get { return this; } }
        public IWorkbook ActiveWorkbook { get; set; }
        /// <summary>
        /// The new workbook replaces the active one and no list is kept, unlike SpreadsheetGear's
        /// workbook set, which holds every workbook added to it.
        /// </summary>
        public IWorkbook Add() { return ActiveWorkbook = Factory.GetWorkbook(); }
    }
}
