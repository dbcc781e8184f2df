// Stand-in for Excel's Range (Microsoft.Office.Interop.Excel): a block of cells of one ClosedXML
// worksheet, read and written as Excel does (1-based arrays, typed text parsed like typed input).
// Late-bound member names are matched without regard to case, as Excel's IDispatch does.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Dynamic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using ClosedXML.Excel;

namespace Microsoft.Office.Interop.Excel
{
    internal enum RangeKind { Cells, Rows, Columns }

    public class Range : DynamicObject, IEnumerable
    {
        private readonly RangeKind kind;

        internal Range(WorksheetClass sheet, int row1, int col1, int row2, int col2, RangeKind kind = RangeKind.Cells)
        {
            Sheet = sheet;
            Row1 = Math.Min(row1, row2);
            Col1 = Math.Min(col1, col2);
            Row2 = Math.Max(row1, row2);
            Col2 = Math.Max(col1, col2);
            this.kind = kind;
        }

        internal WorksheetClass Sheet { get; }
        internal int Row1 { get; }
        internal int Col1 { get; }
        internal int Row2 { get; }
        internal int Col2 { get; }
        private int Height => Row2 - Row1 + 1;
        private int Width => Col2 - Col1 + 1;

        public Worksheet Worksheet => Sheet;
        public Application Application => Sheet.Book.App;
        public int Row => Row1;
        public int Column => Col1;

        /// <summary>Cells, or rows or columns for a Rows or Columns range.</summary>
        public int Count => kind == RangeKind.Rows ? Height : kind == RangeKind.Columns ? Width : (int)Math.Min((long)Height * Width, int.MaxValue);

        public Range Cells => new Range(Sheet, Row1, Col1, Row2, Col2);
        public Range Rows => new Range(Sheet, Row1, Col1, Row2, Col2, RangeKind.Rows);
        public Range Columns => new Range(Sheet, Row1, Col1, Row2, Col2, RangeKind.Columns);
        public Range EntireRow => new Range(Sheet, Row1, 1, Row2, XLHelper.MaxColumnNumber, RangeKind.Rows);
        public Range EntireColumn => new Range(Sheet, 1, Col1, XLHelper.MaxRowNumber, Col2, RangeKind.Columns);
        public string Address => XlRange().RangeAddress.ToStringFixed();

        /// <summary>range[row, column] counts from the range's top-left cell; range[n] is the n-th row, column or cell.</summary>
        public dynamic this[object RowIndex, object ColumnIndex = null]
        {
            get
            {
                if (ColumnIndex == null || ColumnIndex == Type.Missing)
                {
                    int n = Convert.ToInt32(RowIndex);
                    if (kind == RangeKind.Rows)
                    {
                        return new Range(Sheet, Row1 + n - 1, Col1, Row1 + n - 1, Col2, RangeKind.Rows);
                    }

                    if (kind == RangeKind.Columns)
                    {
                        return new Range(Sheet, Row1, Col1 + n - 1, Row2, Col1 + n - 1, RangeKind.Columns);
                    }

                    int w = Width;
                    return Cell(Row1 + (n - 1) / w, Col1 + (n - 1) % w);
                }

                int col = ColumnIndex is string letters ? XLHelper.GetColumnNumberFromLetter(letters) : Convert.ToInt32(ColumnIndex);
                return Cell(Row1 + Convert.ToInt32(RowIndex) - 1, Col1 + col - 1);
            }
        }

        /// <summary>A cell's value with dates as dates, or a 1-based array for a block.</summary>
        public dynamic Value { get => Read(false); set => Write(value); }

        /// <summary>A cell's value with dates as serial numbers, or a 1-based array for a block.</summary>
        public dynamic Value2 { get => Read(true); set => Write(value); }

        /// <summary>The top-left cell's text as shown.</summary>
        public dynamic Text => Sheet.Xl.Cell(Row1, Col1).GetFormattedString();

        public dynamic Formula
        {
            get => Sheet.Xl.Cell(Row1, Col1).HasFormula ? "=" + Sheet.Xl.Cell(Row1, Col1).FormulaA1 : Convert.ToString(Read(false), CultureInfo.InvariantCulture);
            set => Write(value);
        }

        /// <summary>
        /// NumberFormat reads only the top-left cell here, unlike Excel, which gives null for a
        /// range whose cells have different formats.
        /// </summary>
        public dynamic NumberFormat { get => Sheet.Xl.Cell(Row1, Col1).Style.NumberFormat.Format; set => XlRange().Style.NumberFormat.Format = (string)value; }

        /// <summary>Moves from the top-left cell to the edge of its block of filled cells, as Ctrl+arrow does.</summary>
        public Range End(XlDirection Direction)
        {
            bool vertical = Direction == XlDirection.xlUp || Direction == XlDirection.xlDown;
            int step = Direction == XlDirection.xlUp || Direction == XlDirection.xlToLeft ? -1 : 1;
            int pos = vertical ? Row1 : Col1;
            int max = vertical ? XLHelper.MaxRowNumber : XLHelper.MaxColumnNumber;
            var filled = new HashSet<int>(vertical
                ? Sheet.Xl.Column(Col1).CellsUsed().Select(c => c.Address.RowNumber)
                : Sheet.Xl.Row(Row1).CellsUsed().Select(c => c.Address.ColumnNumber));
            int next = pos + step;
            if (filled.Contains(pos) && next >= 1 && next <= max && filled.Contains(next))
            {
                while (next + step >= 1 && next + step <= max && filled.Contains(next + step))
                {
                    next += step;
                }
            }
            else
            {
                var ahead = filled.Where(p => step > 0 ? p > pos : p < pos).ToList();
                next = ahead.Count == 0 ? (step > 0 ? max : 1) : (step > 0 ? ahead.Min() : ahead.Max());
            }

            return vertical ? Cell(next, Col1) : Cell(Row1, next);
        }

        /// <summary>Finds the first filled cell after After (or before it, searching back) whose text matches What; null when none.</summary>
        public Range Find(object What, object After = null, object LookIn = null, object LookAt = null, object SearchOrder = null,
            XlSearchDirection SearchDirection = XlSearchDirection.xlNext, object MatchCase = null, object MatchByte = null, object SearchFormat = null)
        {
            // An omitted LookAt, LookIn or SearchOrder falls back to fixed defaults here (part,
            // formulas, by rows), unlike Excel, which reuses the settings of the previous Find.
            bool whole = LookAt is XlLookAt at && at == XlLookAt.xlWhole;
            bool byColumns = SearchOrder is XlSearchOrder order && order == XlSearchOrder.xlByColumns;
            bool formulas = !(LookIn is XlFindLookIn li) || li == XlFindLookIn.xlFormulas;
            // A tilde is not an escape here, unlike Excel, where ~* and ~? match a literal
            // asterisk or question mark.
            string pattern = Regex.Escape(Convert.ToString(What, CultureInfo.InvariantCulture)).Replace(@"\*", ".*").Replace(@"\?", ".");
            var regex = new Regex(whole ? "^" + pattern + "$" : pattern, MatchCase is bool mc && mc ? RegexOptions.None : RegexOptions.IgnoreCase);

            var found = XlRange().CellsUsed(c => !c.IsEmpty())
                .Where(c => regex.IsMatch(formulas && c.HasFormula ? "=" + c.FormulaA1 : c.GetFormattedString()))
                .Select(c => (row: c.Address.RowNumber, col: c.Address.ColumnNumber))
                .OrderBy(c => byColumns ? c.col : c.row).ThenBy(c => byColumns ? c.row : c.col)
                .ToList();
            if (found.Count == 0)
            {
                return null;
            }

            var start = After as Range ?? Cell(Row1, Col1);
            var key = byColumns ? (start.Col1, start.Row1) : (start.Row1, start.Col1);
            Func<(int row, int col), (int, int)> keyOf = c => byColumns ? (c.col, c.row) : (c.row, c.col);
            var hit = SearchDirection == XlSearchDirection.xlPrevious
                ? found.LastOrDefault(c => keyOf(c).CompareTo(key) < 0)
                : found.FirstOrDefault(c => keyOf(c).CompareTo(key) > 0);
            if (hit == default)
            {
                hit = SearchDirection == XlSearchDirection.xlPrevious ? found.Last() : found.First();
            }

            return Cell(hit.row, hit.col);
        }

        public dynamic Clear()
        {
            XlRange().Clear();
            return true;
        }

        public dynamic ClearContents()
        {
            XlRange().Clear(XLClearOptions.Contents);
            return true;
        }

        /// <summary>Fits the widths of the range's columns, or the heights of its rows, to their contents.</summary>
        public dynamic AutoFit()
        {
            if (kind == RangeKind.Rows)
            {
                Sheet.Xl.Rows(Row1, Row2).AdjustToContents();
            }
            else
            {
                // A plain cell range is fitted as columns here, unlike Excel, where AutoFit fails
                // on a range that is not made of whole rows or columns.
                Sheet.Xl.Columns(Col1, Col2).AdjustToContents(Row1, Math.Min(Row2, LastUsedRow()));
            }

            return true;
        }

        /// <summary>Makes the range the sheet's selection, its top-left cell the active cell, and the sheet active.</summary>
        public dynamic Select()
        {
            // Excel's Select fails on a sheet that is not active. Here the sheet is activated
            // first, so selecting on an inactive sheet works.
            Sheet.Activate();
            Sheet.Selection = this;
            return true;
        }

        /// <summary>
        /// Activate selects the whole range here. In Excel, activating a cell inside the current
        /// selection keeps that selection and only moves the active cell.
        /// </summary>
        public dynamic Activate() => Select();

        public IEnumerator GetEnumerator()
        {
            int count = Count;
            for (int i = 1; i <= count; i++)
            {
                yield return this[i];
            }
        }

        /// <summary>Late-bound calls may name a property in any case (range.value2, range.text).</summary>
        public override bool TryGetMember(GetMemberBinder binder, out object result)
        {
            var p = GetType().GetProperty(binder.Name, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
            bool found = p != null && p.GetIndexParameters().Length == 0;
            result = found ? p.GetValue(this) : null;
            return found;
        }

        public override bool TrySetMember(SetMemberBinder binder, object value)
        {
            var p = GetType().GetProperty(binder.Name, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
            if (p == null || !p.CanWrite || p.GetIndexParameters().Length > 0)
            {
                return false;
            }

            p.SetValue(this, value);
            return true;
        }

        internal Range Union(Range other) =>
            new Range(Sheet, Math.Min(Row1, other.Row1), Math.Min(Col1, other.Col1), Math.Max(Row2, other.Row2), Math.Max(Col2, other.Col2));

        internal Range TopLeft => Cell(Row1, Col1);

        private Range Cell(int row, int col) => new Range(Sheet, row, col, row, col);

        private IXLRange XlRange() => Sheet.Xl.Range(Row1, Col1, Row2, Col2);

        private int LastUsedRow() => Sheet.Xl.LastRowUsed()?.RowNumber() ?? Row1;

        private object Read(bool serialDates)
        {
            if (Row1 == Row2 && Col1 == Col2)
            {
                return ReadCell(Sheet.Xl.Cell(Row1, Col1), serialDates);
            }

            var values = Array.CreateInstance(typeof(object), new[] { Height, Width }, new[] { 1, 1 });
            foreach (var cell in XlRange().CellsUsed())
            {
                values.SetValue(ReadCell(cell, serialDates), cell.Address.RowNumber - Row1 + 1, cell.Address.ColumnNumber - Col1 + 1);
            }

            return values;
        }

        private static object ReadCell(IXLCell cell, bool serialDates)
        {
            XLCellValue v;
            try
            {
                v = cell.Value;
            }
            catch (Exception)
            {
                v = cell.CachedValue;
            }

            switch (v.Type)
            {
                case XLDataType.Blank: return null;
                case XLDataType.Boolean: return v.GetBoolean();
                case XLDataType.Number: return v.GetNumber();
                case XLDataType.Text: return v.GetText();
                case XLDataType.DateTime: return serialDates ? (object)v.GetUnifiedNumber() : v.GetDateTime();
                case XLDataType.TimeSpan: return serialDates ? (object)v.GetUnifiedNumber() : v.GetTimeSpan();
                // Error values such as #DIV/0! come back as text here, unlike Excel, which returns
                // them as Int32 error codes.
                default: return v.ToString();
            }
        }

        /// <summary>An array fills the cells by position; any other value goes into every cell.</summary>
        private void Write(object value)
        {
            if (value is Array array && array.Rank == 2)
            {
                int rows = Math.Min(Height, array.GetLength(0));
                int cols = Math.Min(Width, array.GetLength(1));
                int lb0 = array.GetLowerBound(0), lb1 = array.GetLowerBound(1);
                for (int i = 0; i < rows; i++)
                {
                    for (int j = 0; j < cols; j++)
                    {
                        WriteCell(Sheet.Xl.Cell(Row1 + i, Col1 + j), array.GetValue(lb0 + i, lb1 + j));
                    }
                }

                return;
            }

            if (value is Array line && line.Rank == 1)
            {
                for (int j = 0; j < Math.Min(Width, line.Length); j++)
                {
                    for (int i = Row1; i <= Row2; i++)
                    {
                        WriteCell(Sheet.Xl.Cell(i, Col1 + j), line.GetValue(line.GetLowerBound(0) + j));
                    }
                }

                return;
            }

            for (int i = Row1; i <= Row2; i++)
            {
                for (int j = Col1; j <= Col2; j++)
                {
                    WriteCell(Sheet.Xl.Cell(i, j), value);
                }
            }
        }

        /// <summary>Text is taken as Excel takes typed input: "=..." is a formula, a leading ' keeps text, numbers become numbers.</summary>
        private static void WriteCell(IXLCell cell, object value)
        {
            switch (value)
            {
                case null:
                case DBNull _:
                    cell.Clear(XLClearOptions.Contents);
                    break;
                case string s when s.StartsWith("=") && s.Length > 1:
                    cell.FormulaA1 = s.Substring(1);
                    break;
                case string s when s.StartsWith("'"):
                    cell.Value = s.Substring(1);
                    break;
                case string s when double.TryParse(s, NumberStyles.Float, CultureInfo.CurrentCulture, out double d):
                    cell.Value = d;
                    break;
                case string s:
                    cell.Value = s;
                    break;
                case bool b:
                    cell.Value = b;
                    break;
                case DateTime dt:
                    cell.Value = dt;
                    break;
                case TimeSpan ts:
                    cell.Value = ts;
                    break;
                case IConvertible c when !(value is char):
                    cell.Value = c.ToDouble(CultureInfo.InvariantCulture);
                    break;
                default:
                    cell.Value = value.ToString();
                    break;
            }
        }
    }
}
