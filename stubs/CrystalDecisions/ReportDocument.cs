// Stand-in for the report renderer's runtime (CrystalDecisions.*), a Windows-only vendor runtime that
// can't be had here. Only the members the parts call. A ReportDocument loads a report template file
// (the parts' .rpt files are blank placeholders), takes the data table to show, and "prints" it:
// each print job writes the report's data as text to a new file in the folder "Printed" beside the
// template, named <template>_<printer>_<time>_<nnnn>.txt ("default" for the default printer; nnnn the job number,
// so that the names sort in print order), so that a run shows what would have been printed: template, printer,
// copies, then one tab-separated line per data row under a line of column names.
using System;
using System.Data;
using System.Globalization;
using System.IO;
using System.Text;
using System.Threading;
using CrystalDecisions.ReportAppServer.ClientDoc;

namespace CrystalDecisions.CrystalReports.Engine
{
	public class LoadSaveReportException : Exception
	{
		public LoadSaveReportException(string message) : base(message)
		{
		}
	}

	public class PrintOptions
	{
		/// <summary>Printer the next PrintToPrinter uses; empty for the default printer.</summary>
		public string PrinterName { get; set; } = "";
	}

	public class ReportDocument : System.ComponentModel.Component
	{
		private static int jobs;

		public ReportDocument()
		{
			PrintOptions = new PrintOptions();
			ReportClientDocument = new ReportClientDocument(this);
		}

		public string FileName { get; private set; }
		public DataTable DataSource { get; private set; }
		public PrintOptions PrintOptions { get; private set; }
		public ReportClientDocument ReportClientDocument { get; private set; }

		/// <summary>
		/// Opens the template; Windows paths (backslashes) are taken as they are on Windows.
		/// </summary>
		public void Load(string filename)
		{
			string path = filename.Replace('\\', Path.DirectorySeparatorChar);
			if (!File.Exists(path))
				throw new LoadSaveReportException("Load report failed: " + filename);
			FileName = Path.GetFullPath(path);
		}

		/// <summary>Closes the template; the document prints nothing until it is loaded again.</summary>
		public void Close()
		{
			FileName = null;
			DataSource = null;
		}

		public void SetDataSource(DataTable dataTable)
		{
			DataSource = dataTable;
		}

		public void PrintToPrinter(int nCopies, bool collated, int startPageN, int endPageN)
		{
			Print(PrintOptions.PrinterName, nCopies);
		}

		/// <summary>
		/// Writes one print job; returns the file written.
		/// </summary>
		internal string Print(string printerName, int copies)
		{
			if (FileName == null)
				throw new InvalidOperationException("No report loaded");
			string printer = string.IsNullOrEmpty(printerName) ? "default" : printerName;
			string folder = Path.Combine(Path.GetDirectoryName(FileName), "Printed");
			Directory.CreateDirectory(folder);
			string safe = printer;
			foreach (char c in Path.GetInvalidFileNameChars())
				safe = safe.Replace(c, '_');
			string file = Path.Combine(folder, Path.GetFileNameWithoutExtension(FileName) + "_" + safe.Replace('\\', '_') + "_" +
				DateTime.Now.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture) + "_" + Interlocked.Increment(ref jobs).ToString("0000") + ".txt");

			StringBuilder sb = new StringBuilder();
			sb.AppendLine("Report: " + FileName);
			sb.AppendLine("Printer: " + printer);
			sb.AppendLine("Copies: " + copies);
			if (DataSource != null)
			{
				string[] names = new string[DataSource.Columns.Count];
				for (int i = 0; i < names.Length; i++)
					names[i] = DataSource.Columns[i].ColumnName;
				sb.AppendLine(string.Join("\t", names));
				foreach (DataRow row in DataSource.Rows)
				{
					string[] values = new string[names.Length];
					for (int i = 0; i < values.Length; i++)
						values[i] = Convert.ToString(row[i], CultureInfo.InvariantCulture).Replace('\t', ' ').Replace('\r', ' ').Replace('\n', ' ');
					sb.AppendLine(string.Join("\t", values));
				}
			}
			File.WriteAllText(file, sb.ToString(), Encoding.UTF8);
			return file;
		}
	}
}

namespace CrystalDecisions.Windows.Forms
{
	/// <summary>The report viewer: holds the report it would show.</summary>
	public class CrystalReportViewer : System.ComponentModel.Component
	{
		public object ReportSource { get; set; }
	}
}

namespace CrystalDecisions.ReportAppServer.ClientDoc
{
	using CrystalDecisions.CrystalReports.Engine;
	using CrystalDecisions.ReportAppServer.Controllers;

	public class ReportClientDocument
	{
		internal ReportClientDocument(ReportDocument report)
		{
			PrintOutputController = new PrintOutputControllerClass(report);
		}

		public PrintOutputController PrintOutputController { get; private set; }
	}
}

namespace CrystalDecisions.ReportAppServer.Controllers
{
	using CrystalDecisions.CrystalReports.Engine;

	public interface PrintReportOptions
	{
		string PrinterName { get; set; }
	}

	public class PrintReportOptionsClass : PrintReportOptions
	{
		public string PrinterName { get; set; } = "";
	}

	public interface PrintOutputController
	{
		void PrintReport(PrintReportOptions options);
	}

	/// <summary>Prints the report it belongs to; one made with New belongs to none.</summary>
	public class PrintOutputControllerClass : PrintOutputController
	{
		private readonly ReportDocument report;

		public PrintOutputControllerClass()
		{
		}

		internal PrintOutputControllerClass(ReportDocument report)
		{
			this.report = report;
		}

		public void PrintReport(PrintReportOptions options)
		{
			if (report == null)
				throw new InvalidOperationException("The controller belongs to no report");
			report.Print(options.PrinterName, 1);
		}
	}
}
