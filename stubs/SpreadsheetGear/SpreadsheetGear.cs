// Stand-in for SpreadsheetGear (commercial spreadsheet engine, not available here): only the members the
// program calls, handed on to ClosedXML, so workbooks are really read and written (as OpenXML workbooks).
using System;
using System.Data;
using System.Globalization;
using System.IO;
using ClosedXML.Excel;
using ExcelNumberFormat;
using SpreadsheetGear.Data;

namespace SpreadsheetGear.Data
{
    [Flags] public enum SetDataFlags { None = 0 }
    [Flags] public enum GetDataFlags { NoColumnTypes = 1, FormattedText = 2 }
}

namespace SpreadsheetGear
{
    public enum FileFormat { Excel8 }

    public static class Factory
    {
        // A new workbook holds one sheet, as the callers expect.
        public static IWorkbook GetWorkbook(CultureInfo culture)
        {
            // The culture argument is not read, while SpreadsheetGear makes it the workbook's
            // culture for parsing and formatting; text from GetDataTable here follows the thread's
            // current culture instead.
            var wb = new XLWorkbook();
            wb.AddWorksheet("Sheet1");
            return new Workbook(wb);
        }

        // Read from a stream: ClosedXML refuses a name ending in .xls even when the content is OpenXML.
        public static IWorkbook GetWorkbook(string fileName) => new Workbook(new XLWorkbook(new MemoryStream(File.ReadAllBytes(fileName))));
    }

    public interface IWorkbook
    {
        IWorksheets Worksheets { get; }
        DataSet GetDataSet(GetDataFlags flags);
        void SaveAs(string fileName, FileFormat fileFormat);
        void Close();
    }

    public interface IWorksheets
    {
        IWorksheet Add();
        IWorksheet this[int index] { get; }
        IWorksheet this[string name] { get; }
    }

    public interface IWorksheet
    {
        string Name { get; set; }
        IRange Cells { get; }
        IRange UsedRange { get; }
    }

    public interface IRange
    {
        IRange this[string address] { get; }
        IFont Font { get; }
        IRange EntireColumn { get; }
        IRange Columns { get; }
        string NumberFormat { get; set; }
        void AutoFit();
        void CopyFromDataTable(DataTable dataTable, SetDataFlags flags);
        DataTable GetDataTable(GetDataFlags flags);
    }

    public interface IFont { bool Bold { get; set; } }

    internal sealed class Workbook : IWorkbook, IWorksheets
    {
        readonly XLWorkbook wb;
        internal Workbook(XLWorkbook wb) { this.wb = wb; }

        public IWorksheets Worksheets => this;
        public IWorksheet Add() => new Worksheet(wb.AddWorksheet("Sheet" + (wb.Worksheets.Count + 1)));
        public IWorksheet this[int index] => new Worksheet(wb.Worksheet(index + 1));
        public IWorksheet this[string name] => new Worksheet(wb.Worksheet(name));

        public DataSet GetDataSet(GetDataFlags flags)
        {
            var ds = new DataSet();
            foreach (var ws in wb.Worksheets)
            {
                var dt = new Worksheet(ws).UsedRange.GetDataTable(flags);
                dt.TableName = ws.Name;
                ds.Tables.Add(dt);
            }
            return ds;
        }

        // ClosedXML writes only OpenXML, so the file holds an OpenXML workbook whatever its name.
        public void SaveAs(string fileName, FileFormat fileFormat)
        {
            // fileFormat is never read: in SpreadsheetGear Excel8 writes the Excel 97-2003 binary
            // format, which a file saved here never holds.
            using (var ms = new MemoryStream()) { wb.SaveAs(ms); File.WriteAllBytes(fileName, ms.ToArray()); }
        }

        public void Close() => wb.Dispose();
    }

    internal sealed class Worksheet : IWorksheet
    {
        readonly IXLWorksheet ws;
        internal Worksheet(IXLWorksheet ws) { this.ws = ws; }

        public string Name { get => ws.Name; set => ws.Name = value; }
        /// <summary>
        /// Cells here is cell A1 alone, where SpreadsheetGear's Cells covers every cell of the
        /// sheet, so a font or number format set on Cells itself reaches only A1; an address such
        /// as Cells["B2"] still reaches any cell, since the indexer works from the sheet.
        /// </summary>
        public IRange Cells => new Range(ws.Range("A1"));
        public IRange UsedRange => new Range(ws.RangeUsed() ?? ws.Range("A1"));
    }

    internal sealed class Range : IRange, IFont
    {
        readonly IXLRange r;
        internal Range(IXLRange r) { this.r = r; }

        IXLWorksheet Ws => r.Worksheet;
        int C1 => r.RangeAddress.FirstAddress.ColumnNumber;
        int C2 => r.RangeAddress.LastAddress.ColumnNumber;
        bool WholeColumns => r.RangeAddress.FirstAddress.RowNumber == 1 && r.RangeAddress.LastAddress.RowNumber == XLHelper.MaxRowNumber;
        IXLStyle Style => WholeColumns ? Ws.Columns(C1, C2).Style : r.Style;

        public IRange this[string address] => new Range(Ws.Range(address));
        public IFont Font => this;
        public bool Bold { get => r.Style.Font.Bold; set => Style.Font.Bold = value; }
        public IRange EntireColumn => new Range(Ws.Range(1, C1, XLHelper.MaxRowNumber, C2));
        public IRange Columns => this;
        public string NumberFormat { get => r.Style.NumberFormat.Format; set => Style.NumberFormat.Format = value; }

        public void AutoFit()
        {
            if (WholeColumns) Ws.Columns(C1, C2).AdjustToContents();
            else Ws.Columns(C1, C2).AdjustToContents(r.RangeAddress.FirstAddress.RowNumber, r.RangeAddress.LastAddress.RowNumber);
        }

        // Column names in the first row, then one row per DataRow, from this range's first cell.
        public void CopyFromDataTable(DataTable dataTable, SetDataFlags flags)
        {
            var first = r.FirstCell();
            for (int c = 0; c < dataTable.Columns.Count; c++)
            {
                first.CellRight(c).SetValue(dataTable.Columns[c].ColumnName);
                for (int i = 0; i < dataTable.Rows.Count; i++)
                    Put(first.CellBelow(i + 1).CellRight(c), dataTable.Rows[i][c]);
            }
        }

        static void Put(IXLCell cell, object v)
        {
            switch (v)
            {
                case null: case DBNull _: break;
                case string s: cell.SetValue(s); break;
                case DateTime d when d.Year >= 1900: cell.SetValue(d); break; // earlier dates stay text
                case bool b: cell.SetValue(b); break;
                case TimeSpan t: cell.SetValue(t); break;
                case IConvertible n when n.GetTypeCode() >= TypeCode.SByte && n.GetTypeCode() <= TypeCode.Decimal:
                    cell.SetValue(Convert.ToDouble(n, CultureInfo.InvariantCulture)); break;
                default: cell.SetValue(Convert.ToString(v, CultureInfo.CurrentCulture)); break;
            }
        }

        // First row gives the column names; FormattedText gives string columns of the displayed
        // text, NoColumnTypes object columns of the raw values (number, date, text, boolean).
        public DataTable GetDataTable(GetDataFlags flags)
        {
            bool text = (flags & GetDataFlags.FormattedText) != 0;
            var dt = new DataTable();
            int rows = r.RowCount(), cols = r.ColumnCount();
            for (int c = 1; c <= cols; c++)
                dt.Columns.Add(Formatted(r.Cell(1, c)), text ? typeof(string) : typeof(object));
            for (int i = 2; i <= rows; i++)
            {
                var row = dt.NewRow();
                for (int c = 1; c <= cols; c++)
                {
                    var cell = r.Cell(i, c);
                    if (cell.IsEmpty()) continue;
                    row[c - 1] = text ? Formatted(cell) : cell.Value;
                }
                dt.Rows.Add(row);
            }
            return dt;
        }

        // The text a cell shows. ClosedXML 0.95.4's own GetFormattedString calls an ExcelNumberFormat
        // method that the served 1.1.0 no longer has, so the number format is applied here.
        static string Formatted(IXLCell cell)
        {
            var v = cell.Value;
            var f = cell.Style.NumberFormat.Format;
            if (v is string s) return s;
            if (v is bool b) return b ? "TRUE" : "FALSE";
            if (string.IsNullOrEmpty(f) && v is DateTime d) return d.ToString(d.TimeOfDay == TimeSpan.Zero ? "d" : "g", CultureInfo.CurrentCulture);
            var nf = new NumberFormat(string.IsNullOrEmpty(f) ? "General" : f);
            return nf.IsValid ? nf.Format(v, CultureInfo.CurrentCulture, false) : Convert.ToString(v, CultureInfo.CurrentCulture);
        }
    }
}
