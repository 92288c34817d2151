// Stand-in for the xlsgen spreadsheet engine, a Windows COM component that can't be had here (its interop
// assembly xlsgen.dll sat in DeviceDrivers, which the host skips). Only the members that 005's ExcelExport.Exporter
// and 019's service objects call, over NPOI: real Excel 97-2003 (.xls) workbooks (.xlsx by the file's extension).
// Rows and columns are counted from 1; a workbook made by New or opened by Open is written on Close when changed.
// Cell types: text cells are enumDataTypeText; numeric cells are dates, currency or two-decimal numbers by their
// format, else enumDataTypeNumber. The objects are plain .NET objects, not COM objects.
using System;
using System.IO;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;
using NPOI.SS.Util;
using NPOI.XSSF.UserModel;

namespace xlsgen
{
	public enum enumDataType
	{
		enumDataTypeText,
		enumDataTypeNumber,
		enumDataTypeNumberWithTwoDecimalPlaces,
		enumDataTypeCurrency,
		enumDataTypeTextDate,
		enumDataTypeShortDate,
		enumDataTypeLongDate
	}

	public interface IXlsWorksheetDimensions
	{
		int FirstRow { get; }
		int LastRow { get; }
		int FirstColumn { get; }
		int LastColumn { get; }
	}

	public interface IXlsWorksheet
	{
		IXlsWorksheetDimensions Dimensions { get; }
		void set_Label(int row, int col, string value);
		void set_Number(int row, int col, int value);
		string get_Label(int row, int col);
		enumDataType get_CellType(int row, int col);
		double get_Float(int row, int col);
		int get_Number(int row, int col);
		DateTime get_Date(int row, int col);
		string get_CellToRangeAX(int row, int col);
	}

	public interface IXlsWorkbook
	{
		IXlsWorksheet get_WorksheetByName(string name);
		IXlsWorksheet AddWorksheet(string name);
		void Close();
	}

	public interface CoXlsEngine
	{
		IXlsWorkbook New(string fileName);
	}

	public class CoXlsEngineClass : CoXlsEngine
	{
		/// <summary> Opens file; Close writes the workbook to outputFile when it was changed. </summary>
		public IXlsWorkbook Open(string file, string outputFile)
		{
			using (FileStream fs = File.OpenRead(file))
				return new Workbook(WorkbookFactory.Create(fs), outputFile);
		}

		/// <summary> A new empty workbook, written to file on Close. </summary>
		public IXlsWorkbook New(string file)
		{
			IWorkbook wb = file.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase) ? (IWorkbook)new XSSFWorkbook() : new HSSFWorkbook();
			return new Workbook(wb, file) { Changed = true };
		}
	}

	internal class Workbook : IXlsWorkbook
	{
		private readonly IWorkbook workbook;
		private readonly string file;

		public Workbook(IWorkbook workbook, string file)
		{
			this.workbook = workbook;
			this.file = file;
		}

		public bool Changed { get; set; }

		public IXlsWorksheet get_WorksheetByName(string name)
		{
			ISheet sheet = workbook.GetSheet(name);
			return sheet == null ? null : new Worksheet(this, sheet);
		}

		public IXlsWorksheet AddWorksheet(string name)
		{
			Changed = true;
			return new Worksheet(this, workbook.CreateSheet(name));
		}

		public void Close()
		{
			if (!Changed) return;
			using (FileStream fs = File.Create(file))
				workbook.Write(fs);
			Changed = false;
		}
	}

	internal class Worksheet : IXlsWorksheet, IXlsWorksheetDimensions
	{
		private readonly Workbook book;
		private readonly ISheet sheet;

		public Worksheet(Workbook book, ISheet sheet)
		{
			this.book = book;
			this.sheet = sheet;
		}

		private ICell Cell(int row, int col, bool create)
		{
			IRow r = sheet.GetRow(row - 1);
			if (r == null && create) r = sheet.CreateRow(row - 1);
			if (r == null) return null;
			ICell c = r.GetCell(col - 1);
			if (c == null && create) c = r.CreateCell(col - 1);
			return c;
		}

		public IXlsWorksheetDimensions Dimensions
		{
			get { return this; }
		}

		public int FirstRow
		{
			get { return sheet.FirstRowNum + 1; }
		}

		public int LastRow
		{
			get { return sheet.LastRowNum + 1; }
		}

		public int FirstColumn
		{
			get
			{
				int first = int.MaxValue;
				for (int i = sheet.FirstRowNum; i <= sheet.LastRowNum; i++)
					if (sheet.GetRow(i) != null && sheet.GetRow(i).FirstCellNum >= 0) first = Math.Min(first, sheet.GetRow(i).FirstCellNum);
				return first == int.MaxValue ? 1 : first + 1;
			}
		}

		public int LastColumn
		{
			get
			{
				int last = 0;
				for (int i = sheet.FirstRowNum; i <= sheet.LastRowNum; i++)
					if (sheet.GetRow(i) != null) last = Math.Max(last, (int)sheet.GetRow(i).LastCellNum);
				return last;
			}
		}

		public void set_Label(int row, int col, string value)
		{
			Cell(row, col, true).SetCellValue(value);
			book.Changed = true;
		}

		public void set_Number(int row, int col, int value)
		{
			Cell(row, col, true).SetCellValue(value);
			book.Changed = true;
		}

		public string get_Label(int row, int col)
		{
			ICell c = Cell(row, col, false);
			if (c == null) return string.Empty;
			switch (c.CellType == CellType.Formula ? c.CachedFormulaResultType : c.CellType)
			{
				case CellType.Numeric:
					return c.NumericCellValue.ToString();
				case CellType.Boolean:
					return c.BooleanCellValue.ToString();
				case CellType.String:
					return c.StringCellValue;
				default:
					return string.Empty;
			}
		}

		public enumDataType get_CellType(int row, int col)
		{
			ICell c = Cell(row, col, false);
			if (c == null || (c.CellType == CellType.Formula ? c.CachedFormulaResultType : c.CellType) != CellType.Numeric)
				return enumDataType.enumDataTypeText;
			if (DateUtil.IsCellDateFormatted(c)) return enumDataType.enumDataTypeShortDate;
			string format = c.CellStyle == null ? "" : c.CellStyle.GetDataFormatString() ?? "";
			if (format.Contains("$") || format.Contains("\u20BD") || format.Contains("[$")) return enumDataType.enumDataTypeCurrency;
			if (format.Contains("0.00")) return enumDataType.enumDataTypeNumberWithTwoDecimalPlaces;
			return enumDataType.enumDataTypeNumber;
		}

		public double get_Float(int row, int col)
		{
			ICell c = Cell(row, col, false);
			return c == null ? 0 : c.NumericCellValue;
		}

		public int get_Number(int row, int col)
		{
			return (int)Math.Round(get_Float(row, col));
		}

		public DateTime get_Date(int row, int col)
		{
			ICell c = Cell(row, col, false);
			return c == null ? DateTime.MinValue : c.DateCellValue ?? DateTime.MinValue;
		}

		public string get_CellToRangeAX(int row, int col)
		{
			return new CellReference(row - 1, col - 1).FormatAsString();
		}
	}
}
