// Stand-in for Infragistics.Documents.Excel (not the real product): only the members the add-on
// calls, as a thin layer over NPOI, which does the real reading and writing of .xls and .xlsx.
using System;
using System.Globalization;
using System.IO;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;
using NPOI.SS.Util;
using NPOI.XSSF.UserModel;

namespace Infragistics.Documents.Excel
{
    public enum WorkbookFormat { Excel97To2003, Excel2007 }

    public class Workbook
    {
        internal readonly IWorkbook Book;
        ICellStyle dateStyle;

        // Excel97To2003 is .xls (HSSF), Excel2007 is .xlsx (XSSF); Save writes the same kind.
        public Workbook(WorkbookFormat format)
            : this(format == WorkbookFormat.Excel2007 ? (IWorkbook)new XSSFWorkbook() : new HSSFWorkbook()) { }

        Workbook(IWorkbook book) { Book = book; Worksheets = new WorksheetCollection(this); }

        // The format comes from the content: a zip (PK) is .xlsx, anything else is read as .xls.
        public static Workbook Load(string path)
        {
            var bytes = File.ReadAllBytes(path);
            var ms = new MemoryStream(bytes);
            return new Workbook(bytes.Length > 1 && bytes[0] == 0x50 && bytes[1] == 0x4B
                ? (IWorkbook)new XSSFWorkbook(ms) : new HSSFWorkbook(ms));
        }

        public WorksheetCollection Worksheets { get; }

        public void Save(string path)
        {
            using (var fs = File.Create(path)) Book.Write(fs, false);
        }

        // One shared date style per workbook, made on first use.
        internal ICellStyle DateStyle
        {
            get
            {
                if (dateStyle == null)
                {
                    dateStyle = Book.CreateCellStyle();
                    dateStyle.DataFormat = Book.CreateDataFormat().GetFormat("yyyy-mm-dd hh:mm:ss");
                }
                return dateStyle;
            }
        }
    }

    public class WorksheetCollection
    {
        readonly Workbook wb;
        internal WorksheetCollection(Workbook wb) { this.wb = wb; }
        public Worksheet Add(string name) => new Worksheet(wb, wb.Book.CreateSheet(name));
        public Worksheet this[int index] => new Worksheet(wb, wb.Book.GetSheetAt(index));
    }

    // Indexed view used for Rows and Cells; items are made on access and touch nothing.
    public class IndexedItems<T>
    {
        readonly Func<int, T> get;
        internal IndexedItems(Func<int, T> get) { this.get = get; }
        public T this[int index] => get(index);
    }

    public class Worksheet
    {
        internal readonly Workbook Book;
        internal readonly ISheet Sheet;
        internal Worksheet(Workbook book, ISheet sheet) { Book = book; Sheet = sheet; }

        public IndexedItems<WorksheetRow> Rows => new IndexedItems<WorksheetRow>(r => new WorksheetRow(this, r));

        public WorksheetCell GetCell(string address)
        {
            var r = new CellReference(address);
            return new WorksheetCell(this, r.Row, r.Col);
        }
    }

    public class WorksheetRow
    {
        readonly Worksheet ws;
        readonly int row;
        internal WorksheetRow(Worksheet ws, int row) { this.ws = ws; this.row = row; }
        public IndexedItems<WorksheetCell> Cells => new IndexedItems<WorksheetCell>(c => new WorksheetCell(ws, row, c));
    }

    public class WorksheetCell
    {
        readonly Worksheet ws;
        readonly int row, col;
        internal WorksheetCell(Worksheet ws, int row, int col) { this.ws = ws; this.row = row; this.col = col; }

        ICell Find() => ws.Sheet.GetRow(row)?.GetCell(col);

        // Null for a missing or blank cell; string, double, bool, or DateTime for date-formatted
        // numbers; a formula gives its cached value. NPOI rows and cells are only made on set.
        public object Value
        {
            get
            {
                var c = Find();
                if (c == null) return null;
                switch (c.CellType == CellType.Formula ? c.CachedFormulaResultType : c.CellType)
                {
                    case CellType.String: return c.StringCellValue;
                    case CellType.Boolean: return c.BooleanCellValue;
                    case CellType.Numeric:
                        return DateUtil.IsCellDateFormatted(c) ? (object)c.DateCellValue : c.NumericCellValue;
                    default: return null;
                }
            }
            set
            {
                if (value == null)
                {
                    var old = Find();
                    if (old != null) old.Row.RemoveCell(old);
                    return;
                }
                var r = ws.Sheet.GetRow(row) ?? ws.Sheet.CreateRow(row);
                var c = r.GetCell(col) ?? r.CreateCell(col);
                c.CellStyle = value is DateTime ? ws.Book.DateStyle : null;
                if (value is string s) c.SetCellValue(s);
                else if (value is bool b) c.SetCellValue(b);
                else if (value is DateTime d) c.SetCellValue(d);
                else c.SetCellValue(Convert.ToDouble(value, CultureInfo.InvariantCulture));
            }
        }
    }
}
