// Stand-in for Excel's Worksheet and _Worksheet (Microsoft.Office.Interop.Excel): one ClosedXML
// worksheet. It holds every member of the partial copy in 027_CalmeBexApiBL.
using System;
using System.Collections;
using System.Collections.Generic;
using ClosedXML.Excel;

namespace Microsoft.Office.Interop.Excel
{
    public interface _Worksheet
    {
        string Name { get; set; }
        void Select(object Replace = null);
        XlSheetVisibility Visible { get; set; }
        Range Cells { get; }
        Range Columns { get; }
        Range Rows { get; }
        Range this[object Cell1, object Cell2 = null] { get; }
        Range UsedRange { get; }

        /// <summary>Excel's indexed Range property: sheet.Range["A1"] or sheet.Range[cell1, cell2].</summary>
        SheetRange Range { get; }
        Range get_Range(object Cell1, object Cell2 = null);
        Application Application { get; }
        dynamic Parent { get; }
        int Index { get; }
        CustomProperties CustomProperties { get; }
        void Activate();
        void Copy(object Before = null, object After = null);
        void Protect(object Password = null, object DrawingObjects = null, object Contents = null, object Scenarios = null,
            object UserInterfaceOnly = null, object AllowFormattingCells = null, object AllowFormattingColumns = null,
            object AllowFormattingRows = null, object AllowInsertingColumns = null, object AllowInsertingRows = null,
            object AllowInsertingHyperlinks = null, object AllowDeletingColumns = null, object AllowDeletingRows = null,
            object AllowSorting = null, object AllowFiltering = null, object AllowUsingPivotTables = null);
    }

    public interface Worksheet : _Worksheet
    {
    }

    /// <summary>What sheet.Range[...] reads: a cell, an address such as "A1:C4", or the block between two ranges.</summary>
    public sealed class SheetRange
    {
        private readonly WorksheetClass sheet;

        internal SheetRange(WorksheetClass sheet)
        {
            this.sheet = sheet;
        }

        public Range this[object Cell1, object Cell2 = null] => sheet.get_Range(Cell1, Cell2);
    }

    public class WorksheetClass : Worksheet
    {
        internal WorksheetClass(WorkbookClass book, IXLWorksheet xl)
        {
            Book = book;
            Xl = xl;
            CustomProperties = new CustomProperties();
        }

        internal WorkbookClass Book { get; }
        internal IXLWorksheet Xl { get; }
        internal Range Selection { get; set; }

        public string Name { get => Xl.Name; set => Xl.Name = value; }
        public Application Application => Book.App;
        public dynamic Parent => Book;
        public int Index => Xl.Position;
        public CustomProperties CustomProperties { get; }

        public XlSheetVisibility Visible
        {
            get => Xl.Visibility == XLWorksheetVisibility.Visible ? XlSheetVisibility.xlSheetVisible
                : Xl.Visibility == XLWorksheetVisibility.Hidden ? XlSheetVisibility.xlSheetHidden : XlSheetVisibility.xlSheetVeryHidden;
            set => Xl.Visibility = value == XlSheetVisibility.xlSheetVisible ? XLWorksheetVisibility.Visible
                : value == XlSheetVisibility.xlSheetHidden ? XLWorksheetVisibility.Hidden : XLWorksheetVisibility.VeryHidden;
        }

        public Range Cells => new Range(this, 1, 1, XLHelper.MaxRowNumber, XLHelper.MaxColumnNumber);
        public Range Rows => new Range(this, 1, 1, XLHelper.MaxRowNumber, XLHelper.MaxColumnNumber, RangeKind.Rows);
        public Range Columns => new Range(this, 1, 1, XLHelper.MaxRowNumber, XLHelper.MaxColumnNumber, RangeKind.Columns);

        public Range UsedRange
        {
            get
            {
                var used = Xl.RangeUsed();
                if (used == null)
                {
                    return new Range(this, 1, 1, 1, 1);
                }

                var a = used.RangeAddress;
                return new Range(this, a.FirstAddress.RowNumber, a.FirstAddress.ColumnNumber, a.LastAddress.RowNumber, a.LastAddress.ColumnNumber);
            }
        }

        public Range this[object Cell1, object Cell2 = null] => get_Range(Cell1, Cell2);
        public SheetRange Range => new SheetRange(this);

        public Range get_Range(object Cell1, object Cell2 = null)
        {
            Range first = ToRange(Cell1);
            Range second = Cell2 == null || Cell2 == Type.Missing ? null : ToRange(Cell2);
            return second == null ? first : first.Union(second);
        }

        /// <summary>
        /// Replace is ignored and the sheet is only activated, whereas Excel with Replace false
        /// adds the sheet to the sheets already selected.
        /// </summary>
        public void Select(object Replace = null) => Activate();
        internal Range SelectionOrA1() => Selection ?? new Range(this, 1, 1, 1, 1);
        public void Activate() => Book.SetActive(this);

        /// <summary>Copies the sheet, also into another workbook, before Before or after After; the copy becomes active.</summary>
        public void Copy(object Before = null, object After = null)
        {
            var target = (Before as WorksheetClass) ?? (After as WorksheetClass);
            var book = target?.Book ?? Book;
            // With neither Before nor After the copy goes to the end of this workbook, whereas
            // Excel puts it in a new workbook.
            int position = Before is WorksheetClass b ? b.Xl.Position : After is WorksheetClass a ? a.Xl.Position + 1 : book.Xl.Worksheets.Count + 1;
            string name = Xl.Name;
            for (int i = 2; book.Xl.Worksheets.Contains(name); i++)
            {
                name = Xl.Name + " (" + i + ")";
            }

            var copy = book.Wrap(Xl.CopyTo(book.Xl, name, position));
            foreach (CustomProperty p in CustomProperties)
            {
                copy.CustomProperties.Add(p.Name, p.Value);
            }

            book.SetActive(copy);
        }

        /// <summary>
        /// Only Password is read; DrawingObjects, UserInterfaceOnly and every Allow flag are
        /// ignored here, whereas Excel applies them to the protection.
        /// </summary>
        public void Protect(object Password = null, object DrawingObjects = null, object Contents = null, object Scenarios = null,
            object UserInterfaceOnly = null, object AllowFormattingCells = null, object AllowFormattingColumns = null,
            object AllowFormattingRows = null, object AllowInsertingColumns = null, object AllowInsertingRows = null,
            object AllowInsertingHyperlinks = null, object AllowDeletingColumns = null, object AllowDeletingRows = null,
            object AllowSorting = null, object AllowFiltering = null, object AllowUsingPivotTables = null)
        {
            if (Password is string password)
            {
                Xl.Protect(password);
            }
            else
            {
                Xl.Protect();
            }
        }

        private Range ToRange(object cell)
        {
            if (cell is Range r)
            {
                return r;
            }

            string address = Convert.ToString(cell).Replace("$", string.Empty);
            // A sheet name before ! is dropped and the address is read on this sheet, whereas
            // Excel raises an error when the address names another sheet.
            if (address.Contains("!"))
            {
                address = address.Substring(address.LastIndexOf('!') + 1);
            }

            var a = Xl.Range(address.Contains(":") ? address : address + ":" + address).RangeAddress;
            return new Range(this, a.FirstAddress.RowNumber, a.FirstAddress.ColumnNumber, a.LastAddress.RowNumber, a.LastAddress.ColumnNumber);
        }
    }

    public class CustomProperty
    {
        public string Name { get; internal set; }
        public dynamic Value { get; set; }
        public void Delete() => Owner.Items.Remove(this);
        internal CustomProperties Owner { get; set; }
    }

    /// <summary>A worksheet's custom properties, kept with the worksheet while the application runs.</summary>
    public class CustomProperties : IEnumerable
    {
        internal List<CustomProperty> Items { get; } = new List<CustomProperty>();

        public int Count => Items.Count;
        public CustomProperty this[object Index] => Index is string name ? Items.Find(p => p.Name == name) : Items[Convert.ToInt32(Index) - 1];

        public CustomProperty Add(string Name, object Value)
        {
            var p = new CustomProperty { Name = Name, Value = Value, Owner = this };
            Items.Add(p);
            return p;
        }

        public IEnumerator GetEnumerator() => Items.ToArray().GetEnumerator();
    }
}
