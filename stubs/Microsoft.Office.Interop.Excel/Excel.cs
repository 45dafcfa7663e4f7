// Stand-in for Microsoft.Office.Interop.Excel (Excel automation). There is no COM here: Application is a plain
// class (ProgId "Excel.Application", so CreateObject finds it) and workbooks are opened and saved through ClosedXML.
// Only .xlsx/.xlsm workbooks can be read (ClosedXML's formats).
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using ClosedXML.Excel;

namespace Microsoft.Office.Interop.Excel
{
    public enum XlCellType { xlCellTypeLastCell = 11 }
    public enum XlFileFormat { xlOpenXMLWorkbook = 51, xlOpenXMLWorkbookMacroEnabled = 52 }

    [ProgId("Excel.Application")]
    public partial class Application
    {
        public Application() { Workbooks = new Workbooks(this); }
        public Workbooks Workbooks { get; }
        public bool Visible { get; set; }
        public bool DisplayAlerts { get; set; } = true;
        public bool Interactive { get; set; } = true;
        public bool ScreenUpdating { get; set; } = true;
        public bool Ready { get { return true; } }
        /// <summary>Version of the workbook engine that stands in for Excel.</summary>
        public string Version { get { return typeof(XLWorkbook).Assembly.GetName().Version.ToString(2); } }
        public int Build { get { return typeof(XLWorkbook).Assembly.GetName().Version.Build; } }
        public string DefaultFilePath { get { return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments); } }
        public string StartupPath { get { return AppDomain.CurrentDomain.BaseDirectory; } }
        public string AltStartupPath { get; set; } = string.Empty;

        /// <summary>Closes every open workbook without saving.</summary>
        public void Quit() { foreach (var wb in Workbooks.Items.ToList()) wb.Close(false); }
    }

    public partial class Workbooks : IEnumerable
    {
        private readonly Application _app;
        internal readonly List<Workbook> Items = new List<Workbook>();
        internal Workbooks(Application app) { _app = app; }
        public int Count { get { return Items.Count; } }
        public Workbook this[object index] { get { return index is string ? Items.First(w => w.Name == (string)index) : Items[Convert.ToInt32(index) - 1]; } }

        /// <summary>Opens a workbook file (read-only when asked: it is then never written back).</summary>
        public Workbook Open(object Filename, object UpdateLinks = null, object ReadOnly = null, object Format = null, object Password = null,
            object WriteResPassword = null, object IgnoreReadOnlyRecommended = null, object Origin = null, object Delimiter = null,
            object Editable = null, object Notify = null, object Converter = null, object AddToMru = null, object Local = null, object CorruptLoad = null)
        {
            var path = Path.GetFullPath(Convert.ToString(Filename));
            XLWorkbook book;
            using (var fs = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                book = new XLWorkbook(fs);
            var wb = new Workbook(this, book, path, ReadOnly != null && Convert.ToBoolean(ReadOnly));
            Items.Add(wb);
            return wb;
        }

        public IEnumerator GetEnumerator() { return Items.GetEnumerator(); }
    }

    public partial class Workbook
    {
        private readonly Workbooks _owner;
        internal readonly XLWorkbook Book;
        internal Workbook(Workbooks owner, XLWorkbook book, string fullName, bool readOnly)
        {
            _owner = owner; Book = book; FullName = fullName; ReadOnly = readOnly;
            Worksheets = new Sheets(this);
        }
        public string FullName { get; private set; }
        public string Name { get { return System.IO.Path.GetFileName(FullName); } }
        public string Path { get { return System.IO.Path.GetDirectoryName(FullName); } }
        public bool ReadOnly { get; }
        public bool Saved { get; set; } = true;
        public XlFileFormat FileFormat
        {
            get { return FullName.EndsWith(".xlsm", StringComparison.OrdinalIgnoreCase) ? XlFileFormat.xlOpenXMLWorkbookMacroEnabled : XlFileFormat.xlOpenXMLWorkbook; }
        }
        public Sheets Worksheets { get; }
        public Sheets Sheets { get { return Worksheets; } }

        public void Save() { Book.SaveAs(FullName); Saved = true; }
        public void SaveAs(object Filename) { FullName = System.IO.Path.GetFullPath(Convert.ToString(Filename)); Save(); }

        /// <summary>Closes the workbook; saves it first when SaveChanges is true and it may be written.</summary>
        public void Close(object SaveChanges = null, object Filename = null, object RouteWorkbook = null)
        {
            if (SaveChanges != null && Convert.ToBoolean(SaveChanges) && !ReadOnly)
            {
                if (Filename != null) SaveAs(Filename); else Save();
            }
            _owner.Items.Remove(this);
            Book.Dispose();
        }
    }

    public partial class Sheets : IEnumerable
    {
        private readonly Workbook _book;
        internal Sheets(Workbook book) { _book = book; }
        private IEnumerable<Worksheet> All { get { return _book.Book.Worksheets.Select(ws => new Worksheet(ws)); } }
        public int Count { get { return _book.Book.Worksheets.Count; } }

        /// <summary>A sheet by its 1-based position or its name.</summary>
        public object this[object index]
        {
            get
            {
                var name = index as string;
                return new Worksheet(name != null ? _book.Book.Worksheet(name) : _book.Book.Worksheet(Convert.ToInt32(index)));
            }
        }
        public IEnumerator GetEnumerator() { return All.GetEnumerator(); }
    }

    public partial class Worksheet
    {
        internal readonly IXLWorksheet Sheet;
        internal Worksheet(IXLWorksheet sheet) { Sheet = sheet; }
        public string Name { get { return Sheet.Name; } set { Sheet.Name = value; } }

        /// <summary>All cells of the sheet; index it with (row, column).</summary>
        public Range Cells { get { return new Range(this, 1, 1, XLHelper.MaxRowNumber, XLHelper.MaxColumnNumber); } }

        /// <summary>A cell or block by its address ("B4", "A1:C3"), or the block between two corners.</summary>
        public Range Range(object Cell1, object Cell2 = null)
        {
            var r = Sheet.Range(Cell2 == null ? Convert.ToString(Cell1) : Convert.ToString(Cell1) + ":" + Convert.ToString(Cell2));
            return new Range(this, r.RangeAddress.FirstAddress.RowNumber, r.RangeAddress.FirstAddress.ColumnNumber,
                r.RangeAddress.LastAddress.RowNumber, r.RangeAddress.LastAddress.ColumnNumber);
        }
    }

    public partial class Range
    {
        private readonly Worksheet _sheet;
        private readonly int _row, _col, _lastRow, _lastCol;
        internal Range(Worksheet sheet, int row, int col, int lastRow, int lastCol) { _sheet = sheet; _row = row; _col = col; _lastRow = lastRow; _lastCol = lastCol; }

        public int Row { get { return _row; } }
        public int Column { get { return _col; } }
        public Worksheet Worksheet { get { return _sheet; } }

        /// <summary>The cell at (row, column) counted from this block's top left corner (1-based).</summary>
        public Range this[object RowIndex, object ColumnIndex = null]
        {
            get
            {
                int r = _row + Convert.ToInt32(RowIndex) - 1;
                int c = _col + (ColumnIndex == null ? 0 : Convert.ToInt32(ColumnIndex) - 1);
                return new Range(_sheet, r, c, r, c);
            }
        }

        /// <summary>The block's cells as its top left cell: text, number (double), boolean or date; Nothing when empty.</summary>
        public object Value { get { return Read(false); } set { Write(value); } }

        /// <summary>As Value, with dates as serial numbers.</summary>
        public object Value2 { get { return Read(true); } set { Write(value); } }

        public string Text { get { return Convert.ToString(Read(false)); } }

        /// <summary>Only the last-cell kind: the last used row and the last used column of the sheet.</summary>
        public Range SpecialCells(XlCellType Type, object Value = null)
        {
            var ws = _sheet.Sheet;
            int r = ws.LastRowUsed()?.RowNumber() ?? 1;
            int c = ws.LastColumnUsed()?.ColumnNumber() ?? 1;
            return new Range(_sheet, r, c, r, c);
        }

        private object Read(bool dateAsNumber)
        {
            var cell = _sheet.Sheet.Cell(_row, _col);
            if (cell.IsEmpty()) return null;
            var v = cell.Value;
            if (v is DateTime) return dateAsNumber ? (object)((DateTime)v).ToOADate() : v;
            if (v is TimeSpan) return ((TimeSpan)v).TotalDays;
            if (v is string || v is bool || v is double) return v;
            return Convert.ToDouble(v, System.Globalization.CultureInfo.InvariantCulture);
        }

        private void Write(object value)
        {
            for (int r = _row; r <= _lastRow; r++)
                for (int c = _col; c <= _lastCol; c++)
                    _sheet.Sheet.Cell(r, c).Value = value;
        }
    }
}
