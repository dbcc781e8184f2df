// Stand-in for SpreadsheetGear's IRange (SpreadsheetGear namespace) and its data and validation members
// (SpreadsheetGear.Data): a block of cells on an in-memory worksheet, indexed from 0 relative to its top-left cell.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using SpreadsheetGear.Data;

namespace SpreadsheetGear.Data
{
    [Flags] public enum GetDataFlags { None = 0, FormattedText = 1, ColumnHeaderNamesInFirstRow = 2, NoColumnHeaders = 4 }
    [Flags] public enum SetDataFlags { None = 0, NoColumnHeaders = 1, AllText = 2 }
}

namespace SpreadsheetGear
{
    public enum DeleteShiftDirection { Left, Up }
    public enum ValidationType { InputOnly, WholeNumber, Decimal, List, Date, Time, TextLength, Custom }
    public enum ValidationAlertStyle { Stop, Warning, Information }
    public enum ValidationOperator { Default, Between, NotBetween, Equal, NotEqual, Greater, Less, GreaterOrEqual, LessOrEqual }

    public interface IFont
    {
        bool Bold { get; set; }
        bool Italic { get; set; }
        Color Color { get; set; }
    }

    public interface IInterior { Color Color { get; set; } }

    public interface IValidation
    {
        ValidationType Type { get; }
        string Formula1 { get; }
        string InputMessage { get; set; }
        void Add(ValidationType type, ValidationAlertStyle alertStyle, ValidationOperator validationOperator, string formula1, string formula2);
        void Delete();
    }

    internal sealed class Validation : IValidation
    {
        public ValidationType Type { get; set; }
        public ValidationAlertStyle AlertStyle;
        public ValidationOperator Operator;
        public string Formula1 { get; set; }
        public string Formula2;
        public string InputMessage { get; set; }
        /// <summary>
        /// Add and Delete do nothing on this object, whereas SpreadsheetGear's IValidation.Add sets
        /// a validation and Delete removes it. Here only the validation reached through a range's
        /// Validation property stores or clears one.
        /// </summary>
        public void Add(ValidationType type, ValidationAlertStyle alertStyle, ValidationOperator validationOperator, string formula1, string formula2) { }
        public void Delete() { }
        public Validation Clone() { return (Validation)MemberwiseClone(); }
    }

    public interface IRange : IEnumerable
    {
        IRange this[int row, int column] { get; }
        IRange this[int row1, int column1, int row2, int column2] { get; }
        IRange this[string address] { get; }
        IWorksheet Worksheet { get; }
        int Row { get; }
        int Column { get; }
        int RowCount { get; }
        int ColumnCount { get; }
        string Address { get; }
        IRange Cells { get; }
        IRange Range { get; }
        bool IsEntireRows { get; }
        IRange Rows { get; }
        IRange Columns { get; }
        IRange EntireRow { get; }
        IRange EntireColumn { get; }
        IRange CurrentRegion { get; }
        object Value { get; set; }
        string Text { get; }
        string Entry { get; set; }
        string Formula { get; set; }
        string NumberFormat { get; set; }
        ValueType ValueType { get; }
        IFont Font { get; }
        IInterior Interior { get; }
        IValidation Validation { get; }
        bool Locked { get; set; }
        bool WrapText { get; set; }
        bool Hidden { get; set; }
        HAlign HorizontalAlignment { get; set; }
        int IndentLevel { get; set; }
        double ColumnWidth { get; set; }
        void AutoFit();
        void AutoFilter();
        void Group();
        void ClearOutline();
        void Merge();
        void Select();
        void Activate();
        void Clear();
        void ClearContents();
        void Delete();
        void Delete(DeleteShiftDirection shiftDirection);
        void Insert();
        void Copy(IRange destination);
        void Copy(IRange destination, PasteType pasteType, PasteOperation pasteOperation, bool skipBlanks, bool transpose);
        IRange Find(object what, IRange after, FindLookIn lookIn, LookAt lookAt, SearchOrder searchOrder, SearchDirection searchDirection, bool matchCase);
        void CopyFromDataTable(DataTable dataTable, SetDataFlags flags);
        DataTable GetDataTable(GetDataFlags flags);
        DataSet GetDataSet(GetDataFlags flags);
    }

    internal sealed class CellRange : IRange, IFont, IInterior, IValidation
    {
        private readonly Worksheet _sheet;
        private readonly int _r1, _c1, _r2, _c2;

        internal CellRange(Worksheet sheet, int row1, int col1, int row2, int col2)
        {
            _sheet = sheet;
            _r1 = Math.Min(row1, row2); _r2 = Math.Max(row1, row2);
            _c1 = Math.Min(col1, col2); _c2 = Math.Max(col1, col2);
            _r2 = Math.Min(_r2, SpreadsheetGear.Worksheet.MaxRows - 1);
            _c2 = Math.Min(_c2, SpreadsheetGear.Worksheet.MaxColumns - 1);
        }

        public IRange this[int row, int column] { get { return new CellRange(_sheet, _r1 + row, _c1 + column, _r1 + row, _c1 + column); } }
        public IRange this[int row1, int column1, int row2, int column2] { get { return new CellRange(_sheet, _r1 + row1, _c1 + column1, _r1 + row2, _c1 + column2); } }

        /// <summary>An A1 reference such as "B3", "$A$1:$C$9", "A:A" or "2:2", relative to this range's top-left cell.</summary>
        public IRange this[string address]
        {
            get
            {
                string[] parts = address.Replace("$", "").Split(':');
                int r1, c1, r2, c2;
                ParseRef(parts[0], out r1, out c1, true);
                ParseRef(parts.Length > 1 ? parts[1] : parts[0], out r2, out c2, false);
                return new CellRange(_sheet, _r1 + r1, _c1 + c1, _r1 + r2, _c1 + c2);
            }
        }

        private static void ParseRef(string text, out int row, out int col, bool first)
        {
            var m = Regex.Match(text.Trim(), "^([A-Za-z]*)([0-9]*)$");
            if (!m.Success) throw new ArgumentException("Bad cell reference: " + text);
            string letters = m.Groups[1].Value.ToUpperInvariant(), digits = m.Groups[2].Value;
            col = 0;
            foreach (char ch in letters) col = col * 26 + (ch - 'A' + 1);
            col = letters.Length == 0 ? (first ? 0 : SpreadsheetGear.Worksheet.MaxColumns - 1) : col - 1;
            row = digits.Length == 0 ? (first ? 0 : SpreadsheetGear.Worksheet.MaxRows - 1) : int.Parse(digits) - 1;
        }

        internal static string ColumnName(int col)
        {
            string name = "";
            for (col++; col > 0; col = (col - 1) / 26) name = (char)('A' + (col - 1) % 26) + name;
            return name;
        }

        public IWorksheet Worksheet { get { return _sheet; } }
        public int Row { get { return _r1; } }
        public int Column { get { return _c1; } }
        public int RowCount { get { return _r2 - _r1 + 1; } }
        public int ColumnCount { get { return _c2 - _c1 + 1; } }
        public string Address
        {
            get
            {
                string first = "$" + ColumnName(_c1) + "$" + (_r1 + 1);
                return _r1 == _r2 && _c1 == _c2 ? first : first + ":$" + ColumnName(_c2) + "$" + (_r2 + 1);
            }
        }
        public IRange Cells { get { return this; } }
        public IRange Range { get { return this; } }
        public bool IsEntireRows { get { return WholeRows; } }
        /// <summary>
        /// Rows and Columns return this same range, so enumerating them yields single cells, as
        /// Cells does. SpreadsheetGear instead yields one range per row or per column.
        /// </summary>
        public IRange Rows { get { return this; } }
        public IRange Columns { get { return this; } }
        public IRange EntireRow { get { return new CellRange(_sheet, _r1, 0, _r2, SpreadsheetGear.Worksheet.MaxColumns - 1); } }
        public IRange EntireColumn { get { return new CellRange(_sheet, 0, _c1, SpreadsheetGear.Worksheet.MaxRows - 1, _c2); } }

        private bool Filled(int row, int col) { return row >= 0 && col >= 0 && _sheet.GetValue(row, col) != null; }

        /// <summary>The block around the top-left cell bounded by empty rows and columns.</summary>
        public IRange CurrentRegion
        {
            get
            {
                int r1 = _r1, c1 = _c1, r2 = _r1, c2 = _c1;
                for (bool grown = true; grown;)
                {
                    grown = false;
                    if (r1 > 0 && Enumerable.Range(c1 - 1, c2 - c1 + 3).Any(c => Filled(r1 - 1, c))) { r1--; grown = true; }
                    if (Enumerable.Range(c1 - 1, c2 - c1 + 3).Any(c => Filled(r2 + 1, c))) { r2++; grown = true; }
                    if (c1 > 0 && Enumerable.Range(r1 - 1, r2 - r1 + 3).Any(r => Filled(r, c1 - 1))) { c1--; grown = true; }
                    if (Enumerable.Range(r1 - 1, r2 - r1 + 3).Any(r => Filled(r, c2 + 1))) { c2++; grown = true; }
                }
                return new CellRange(_sheet, r1, c1, r2, c2);
            }
        }

        /// <summary>The cells of this range; of a range of over a million cells only those up to the last row and column in use.</summary>
        private IEnumerable<CellKey> Keys()
        {
            int r2 = _r2, c2 = _c2;
            if (RowCount * (long)ColumnCount > 1000000)
            {
                var used = _sheet.CellMap.Keys.ToList();
                r2 = Math.Min(r2, used.Count == 0 ? _r1 : used.Max(k => k.Row));
                c2 = Math.Min(c2, used.Count == 0 ? _c1 : used.Max(k => k.Col));
            }
            for (int r = _r1; r <= r2; r++)
                for (int c = _c1; c <= c2; c++)
                    yield return new CellKey(r, c);
        }

        public IEnumerator GetEnumerator() { return Keys().Select(k => (IRange)new CellRange(_sheet, k.Row, k.Col, k.Row, k.Col)).ToList().GetEnumerator(); }

        private Cell First(bool create) { return _sheet.GetCell(_r1, _c1, create); }
        private void Set(Action<Cell> change) { foreach (var k in Keys()) change(_sheet.GetCell(k.Row, k.Col, true)); }

        /// <summary>Numbers are kept as double and dates as their serial number, as a workbook stores them.</summary>
        internal static object Normalize(object value)
        {
            if (value == null || value is DBNull) return null;
            if (value is string && (string)value == "") return null;
            if (value is DateTime) return ((DateTime)value).ToOADate();
            if (value is bool || value is string || value is double) return value;
            if (value is IConvertible && value.GetType().IsPrimitive || value is decimal) return Convert.ToDouble(value, CultureInfo.InvariantCulture);
            return value.ToString();
        }

        /// <summary>One cell's value; for a block of cells an object[rows, columns] array of the values.</summary>
        public object Value
        {
            get
            {
                if (RowCount == 1 && ColumnCount == 1) return _sheet.GetValue(_r1, _c1);
                var keys = Keys().ToList();
                var values = new object[keys.Max(k => k.Row) - _r1 + 1, keys.Max(k => k.Col) - _c1 + 1];
                foreach (var k in keys) values[k.Row - _r1, k.Col - _c1] = _sheet.GetValue(k.Row, k.Col);
                return values;
            }
            set
            {
                var values = value as object[,];
                if (values != null)
                {
                    for (int r = 0; r < values.GetLength(0); r++)
                        for (int c = 0; c < values.GetLength(1); c++)
                            this[r, c].Value = values[r, c];
                    return;
                }
                object v = Normalize(value);
                string formula = v is string && ((string)v).Length > 1 && ((string)v)[0] == '=' ? (string)v : null;
                Set(c =>
                {
                    c.Formula = formula;
                    c.Value = formula == null ? v : null;
                    if (value is DateTime && string.IsNullOrEmpty(c.NumberFormat)) c.NumberFormat = "m/d/yyyy";
                });
            }
        }

        private static bool IsDateFormat(string format)
        {
            return !string.IsNullOrEmpty(format) && format != "General" && Regex.IsMatch(format.Replace("\"", ""), "[dy]|m/|/m|h:mm", RegexOptions.IgnoreCase) && !format.Contains("0");
        }

        private static string FormatNumber(double d, string format, CultureInfo culture)
        {
            if (IsDateFormat(format)) return DateTime.FromOADate(d).ToString(format.Replace("m/", "M/").Replace("/m", "/M").Replace("AM/PM", "tt"), culture);
            if (string.IsNullOrEmpty(format) || format == "General" || format == "@") return d.ToString(culture);
            try { return d.ToString(format.Replace("\\", "").Replace("_)", "").Replace("_(", ""), culture); } catch (FormatException) { return d.ToString(culture); }
        }

        private CultureInfo Culture { get { return ((Workbook)_sheet.Workbook).Culture; } }

        public string Text
        {
            get
            {
                var cell = First(false);
                object v = _sheet.GetValue(_r1, _c1);
                if (v == null) return "";
                if (v is double) return FormatNumber((double)v, cell.NumberFormat, Culture);
                if (v is bool) return (bool)v ? "TRUE" : "FALSE";
                return v.ToString();
            }
        }

        /// <summary>The text a user would type to give the cell its value: dates as dates, numbers unformatted.</summary>
        public string Entry
        {
            get
            {
                var cell = First(false);
                if (cell != null && cell.Formula != null) return cell.Formula;
                if (cell == null || cell.Value == null) return "";
                if (cell.Value is double)
                {
                    double d = (double)cell.Value;
                    return IsDateFormat(cell.NumberFormat) ? DateTime.FromOADate(d).ToString(Culture.DateTimeFormat.ShortDatePattern, Culture) : d.ToString(Culture);
                }
                return Text;
            }
            set
            {
                double d; bool b; DateTime dt;
                if (string.IsNullOrEmpty(value)) Value = null;
                else if (value[0] == '=' || NumberFormat == "@") Value = value;
                else if (double.TryParse(value, NumberStyles.Float | NumberStyles.AllowThousands, Culture, out d)) Value = d;
                else if (bool.TryParse(value, out b)) Value = b;
                else if (value.Any(char.IsDigit) && DateTime.TryParse(value, Culture, DateTimeStyles.None, out dt)) Value = dt;
                else Value = value;
            }
        }

        /// <summary>The formula of a formula cell ("=..."), else its entry; a text starting with "=" sets a formula.</summary>
        public string Formula { get { return Entry; } set { Entry = value; } }

        public string NumberFormat
        {
            get { var cell = First(false); return cell == null || cell.NumberFormat == null ? "General" : cell.NumberFormat; }
            set { Set(c => c.NumberFormat = value); }
        }

        public ValueType ValueType
        {
            get
            {
                object v = Value;
                return v == null ? ValueType.Empty : v is double ? ValueType.Number : v is bool ? ValueType.Logical : ValueType.Text;
            }
        }

        public IFont Font { get { return this; } }
        bool IFont.Bold { get { var c = First(false); return c != null && c.Bold; } set { Set(c => c.Bold = value); } }
        bool IFont.Italic { get { var c = First(false); return c != null && c.Italic; } set { Set(c => c.Italic = value); } }
        Color IFont.Color { get { var c = First(false); return c == null ? Colors.Black : c.FontColor; } set { Set(c => c.FontColor = value); } }
        public IInterior Interior { get { return this; } }
        Color IInterior.Color { get { var c = First(false); return c == null ? Colors.Transparent : c.InteriorColor; } set { Set(c => c.InteriorColor = value); } }

        public IValidation Validation { get { return this; } }
        ValidationType IValidation.Type { get { var v = FirstValidation; return v == null ? ValidationType.InputOnly : v.Type; } }
        string IValidation.Formula1 { get { var v = FirstValidation; return v == null ? null : v.Formula1; } }
        string IValidation.InputMessage
        {
            get { var v = FirstValidation; return v == null ? null : v.InputMessage; }
            set { Set(c => (c.Validation ?? (c.Validation = new Validation())).InputMessage = value); }
        }
        private Validation FirstValidation { get { var c = First(false); return c == null ? null : c.Validation; } }
        void IValidation.Add(ValidationType type, ValidationAlertStyle alertStyle, ValidationOperator validationOperator, string formula1, string formula2)
        {
            Set(c => c.Validation = new Validation { Type = type, AlertStyle = alertStyle, Operator = validationOperator, Formula1 = formula1, Formula2 = formula2, InputMessage = c.Validation == null ? null : c.Validation.InputMessage });
        }
        void IValidation.Delete() { Set(c => c.Validation = null); }

        public bool Locked { get { var c = First(false); return c == null || c.Locked; } set { Set(c => c.Locked = value); } }
        public bool WrapText { get { var c = First(false); return c != null && c.WrapText; } set { Set(c => c.WrapText = value); } }
        public HAlign HorizontalAlignment { get { var c = First(false); return c == null ? HAlign.General : c.HorizontalAlignment; } set { Set(c => c.HorizontalAlignment = value); } }
        public int IndentLevel { get { var c = First(false); return c == null ? 0 : c.IndentLevel; } set { Set(c => c.IndentLevel = value); } }

        private bool WholeColumns { get { return _r1 == 0 && _r2 == SpreadsheetGear.Worksheet.MaxRows - 1; } }
        private bool WholeRows { get { return _c1 == 0 && _c2 == SpreadsheetGear.Worksheet.MaxColumns - 1; } }

        /// <summary>Hidden rows when the range spans whole rows only, else hidden columns.</summary>
        public bool Hidden
        {
            get { return ByRows ? _sheet.HiddenRows.Contains(_r1) : _sheet.HiddenColumns.Contains(_c1); }
            set
            {
                var set = ByRows ? _sheet.HiddenRows : _sheet.HiddenColumns;
                for (int i = ByRows ? _r1 : _c1; i <= (ByRows ? _r2 : _c2); i++) { if (value) set.Add(i); else set.Remove(i); }
            }
        }
        private bool ByRows { get { return WholeRows && !WholeColumns; } }

        public double ColumnWidth
        {
            get { double w; return _sheet.ColumnWidths.TryGetValue(_c1, out w) ? w : 8.43; }
            set { for (int c = _c1; c <= _c2; c++) _sheet.ColumnWidths[c] = value; }
        }

        /// <summary>Sets each column's width to its longest text.</summary>
        public void AutoFit()
        {
            for (int c = _c1; c <= _c2 && c < SpreadsheetGear.Worksheet.MaxColumns; c++)
            {
                int col = c;
                var lengths = _sheet.CellMap.Where(p => p.Key.Col == col && p.Key.Row >= _r1 && p.Key.Row <= _r2)
                    .Select(p => new CellRange(_sheet, p.Key.Row, col, p.Key.Row, col).Text.Length).ToList();
                if (lengths.Count > 0) _sheet.ColumnWidths[col] = Math.Max(8.43, lengths.Max() + 1.5);
                if (c > _sheet.CellMap.Keys.Select(k => k.Col).DefaultIfEmpty(0).Max()) break;
            }
        }

        public void AutoFilter() { _sheet.AutoFilterMode = !_sheet.AutoFilterMode; }
        /// <summary>
        /// Group and ClearOutline have empty bodies here, so no outline is created or removed. In
        /// SpreadsheetGear they group the rows or columns and clear that outline.
        /// </summary>
        public void Group() { }
        public void ClearOutline() { }
        public void Merge() { if (!_sheet.Merged.Contains(this)) _sheet.Merged.Add(this); }
        public void Select() { _sheet.Select(); }
        public void Activate() { Select(); }

        public void Clear() { foreach (var k in Keys().ToList()) _sheet.CellMap.Remove(k); _sheet.Version++; }
        public void ClearContents() { foreach (var k in Keys()) { var c = _sheet.GetCell(k.Row, k.Col, false); if (c != null) { c.Value = null; c.Formula = null; } } _sheet.Version++; }

        /// <summary>Deletes whole rows or columns, shifting the rest up or left; a block of cells is removed and the cells below shift up.</summary>
        public void Delete() { Delete(WholeColumns ? DeleteShiftDirection.Left : DeleteShiftDirection.Up); }

        public void Delete(DeleteShiftDirection shiftDirection)
        {
            if (WholeColumns) _sheet.Shift(false, _c1, -ColumnCount);
            else if (WholeRows) _sheet.Shift(true, _r1, -RowCount);
            else
            {
                bool left = shiftDirection == DeleteShiftDirection.Left;
                var moved = new Dictionary<CellKey, Cell>();
                foreach (var p in _sheet.CellMap)
                {
                    var k = p.Key;
                    bool inBand = left ? k.Row >= _r1 && k.Row <= _r2 : k.Col >= _c1 && k.Col <= _c2;
                    if (inBand && k.Row >= _r1 && k.Row <= _r2 && k.Col >= _c1 && k.Col <= _c2) continue;
                    if (inBand && left && k.Col > _c2) k = new CellKey(k.Row, k.Col - ColumnCount);
                    else if (inBand && !left && k.Row > _r2) k = new CellKey(k.Row - RowCount, k.Col);
                    moved[k] = p.Value;
                }
                _sheet.CellMap = moved;
            }
        }

        /// <summary>Inserts whole rows or columns before this one; a block of cells shifts the cells below down.</summary>
        public void Insert()
        {
            if (WholeColumns) _sheet.Shift(false, _c1, ColumnCount);
            else if (WholeRows) _sheet.Shift(true, _r1, RowCount);
            else
            {
                var moved = new Dictionary<CellKey, Cell>();
                foreach (var p in _sheet.CellMap)
                {
                    var k = p.Key;
                    moved[k.Col >= _c1 && k.Col <= _c2 && k.Row >= _r1 ? new CellKey(k.Row + RowCount, k.Col) : k] = p.Value;
                }
                _sheet.CellMap = moved;
            }
        }

        public void Copy(IRange destination) { Copy(destination, PasteType.All, PasteOperation.None, false, false); }

        /// <summary>
        /// The pasteOperation argument is ignored, so copied values replace the target's values.
        /// SpreadsheetGear would instead combine them with the target's values, for example by
        /// adding them, when an operation other than None is given.
        /// </summary>
        public void Copy(IRange destination, PasteType pasteType, PasteOperation pasteOperation, bool skipBlanks, bool transpose)
        {
            ((Workbook)_sheet.Workbook).Calculate();
            var dest = (CellRange)destination;
            var copies = Keys().Select(k => new { k, cell = _sheet.GetCell(k.Row, k.Col, false) }).ToList();
            foreach (var item in copies)
            {
                if (item.cell == null || skipBlanks && item.cell.Value == null) continue;
                int dr = item.k.Row - _r1, dc = item.k.Col - _c1;
                int row = dest._r1 + (transpose ? dc : dr), col = dest._c1 + (transpose ? dr : dc);
                var target = dest._sheet.GetCell(row, col, true);
                var source = item.cell.Clone();
                if (pasteType == PasteType.Values) { target.Value = source.Value; continue; }
                if (pasteType == PasteType.Formats) source.Value = target.Value;
                dest._sheet.CellMap[new CellKey(row, col)] = source;
            }
            if (WholeColumns && dest.WholeColumns)
                for (int c = _c1; c <= _c2; c++) { double w; if (_sheet.ColumnWidths.TryGetValue(c, out w)) dest._sheet.ColumnWidths[dest._c1 + c - _c1] = w; }
        }

        /// <summary>The first cell whose text equals (or, with LookAt.Part, contains) what is sought; null if none.</summary>
        public IRange Find(object what, IRange after, FindLookIn lookIn, LookAt lookAt, SearchOrder searchOrder, SearchDirection searchDirection, bool matchCase)
        {
            string sought = Convert.ToString(what, CultureInfo.InvariantCulture);
            var comparison = matchCase ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
            var keys = Keys().Where(k => _sheet.GetValue(k.Row, k.Col) != null);
            keys = searchOrder == SearchOrder.ByRows ? keys.OrderBy(k => k.Row).ThenBy(k => k.Col) : keys.OrderBy(k => k.Col).ThenBy(k => k.Row);
            if (searchDirection == SearchDirection.Previous) keys = keys.Reverse();
            foreach (var k in keys)
            {
                var cell = new CellRange(_sheet, k.Row, k.Col, k.Row, k.Col);
                string text = lookIn == FindLookIn.Values ? cell.Text : cell.Entry;
                if (lookAt == LookAt.Whole ? string.Equals(text, sought, comparison) : text.IndexOf(sought, comparison) >= 0) return cell;
            }
            return null;
        }

        /// <summary>Writes a header row of column names (unless NoColumnHeaders) and then the rows, from this range's top-left cell.</summary>
        public void CopyFromDataTable(DataTable dataTable, SetDataFlags flags)
        {
            int row = _r1;
            if ((flags & SetDataFlags.NoColumnHeaders) == 0)
            {
                for (int c = 0; c < dataTable.Columns.Count; c++) _sheet.GetCell(row, _c1 + c, true).Value = dataTable.Columns[c].ColumnName;
                row++;
            }
            foreach (DataRow dataRow in dataTable.Rows)
            {
                if (dataRow.RowState == DataRowState.Deleted) continue;
                for (int c = 0; c < dataTable.Columns.Count; c++)
                {
                    object v = dataRow[c];
                    var cell = _sheet.GetCell(row, _c1 + c, true);
                    cell.Formula = null;
                    if ((flags & SetDataFlags.AllText) != 0) { cell.Value = v == null || v is DBNull || v.ToString() == "" ? null : Convert.ToString(v, Culture); cell.NumberFormat = "@"; continue; }
                    cell.Value = Normalize(v);
                    if (v is DateTime && string.IsNullOrEmpty(cell.NumberFormat)) cell.NumberFormat = "m/d/yyyy";
                }
                row++;
            }
        }

        /// <summary>Reads the range into a table whose column names come from its first row (unless NoColumnHeaders).
        /// Columns of numbers only become double (DateTime where all are dates), else text; FormattedText gives each cell's shown text.</summary>
        public DataTable GetDataTable(GetDataFlags flags)
        {
            ((Workbook)_sheet.Workbook).Calculate();
            var table = new DataTable(_sheet.Name);
            bool headers = (flags & GetDataFlags.NoColumnHeaders) == 0;
            bool formatted = (flags & GetDataFlags.FormattedText) != 0;
            int firstData = headers ? _r1 + 1 : _r1;
            int lastRow = Math.Min(_r2, _sheet.CellMap.Keys.Select(k => k.Row).DefaultIfEmpty(_r1).Max());
            int lastCol = Math.Min(_c2, _sheet.CellMap.Keys.Select(k => k.Col).DefaultIfEmpty(_c1).Max());
            for (int c = _c1; c <= lastCol; c++)
            {
                string name = headers ? new CellRange(_sheet, _r1, c, _r1, c).Text : "";
                if (name == "") name = "Column" + (c - _c1 + 1);
                string unique = name;
                for (int n = 1; table.Columns.Contains(unique); n++) unique = name + n;
                var cells = Enumerable.Range(firstData, Math.Max(0, lastRow - firstData + 1)).Select(r => _sheet.GetCell(r, c, false)).Where(x => x != null && x.Value != null).ToList();
                bool numeric = !formatted && cells.Count > 0 && cells.All(x => x.Value is double);
                table.Columns.Add(unique, !numeric ? typeof(string) : cells.All(x => IsDateFormat(x.NumberFormat)) ? typeof(DateTime) : typeof(double));
            }
            for (int r = firstData; r <= lastRow; r++)
            {
                var values = new object[table.Columns.Count];
                for (int c = 0; c < values.Length; c++)
                {
                    object v = _sheet.GetValue(r, _c1 + c);
                    var type = table.Columns[c].DataType;
                    values[c] = v == null ? (object)DBNull.Value : type == typeof(double) ? v : type == typeof(DateTime) ? DateTime.FromOADate((double)v) : (object)new CellRange(_sheet, r, _c1 + c, r, _c1 + c).Text;
                }
                table.Rows.Add(values);
            }
            return table;
        }

        public DataSet GetDataSet(GetDataFlags flags)
        {
            var ds = new DataSet();
            ds.Tables.Add(GetDataTable(flags));
            return ds;
        }

        public override bool Equals(object obj)
        {
            var other = obj as CellRange;
            return other != null && other._sheet == _sheet && other._r1 == _r1 && other._c1 == _c1 && other._r2 == _r2 && other._c2 == _c2;
        }
        public override int GetHashCode() { return _r1 * 31 + _c1 * 17 + _r2 * 7 + _c2; }
        public override string ToString() { return Address; }
    }
}
