// Stand-in for the offline driver of the cash registers of part 027 (the COM server MercuryCOM, used through its
// interop class KKMOffLineClass). It is neither the registers nor their driver: the registers are the sub-folders
// of the folder MercuryOffline in the working folder (the host's program folder), one per register, named by its id:
//   in/        the register's goods exchange folder (InBoxDir): UpdateWares takes in/data.xml into wares.xml
//   out/       the register's report exchange folder (OutBoxDir): CollectReport writes out/data.xml
//   wares.xml  the goods the register holds (its last update)
//   sales.txt  the register's receipts, given by the run: "R;doc no;dd.MM.yyyy;HH:mm:ss;type;cashier no;cashier name;
//              client;total" (type 1 sale, 2 refund, 3 pay-in, 4 pay-out, 5 annulled), each followed by its lines
//              "I;barcode;price;count;sum"; without it there is nothing to report (LastError).
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Xml;

namespace MercuryCOM
{
	[ComVisible(true)]
	[ProgId("MercuryCOM.KKMOffLine")]
	public class KKMOffLineClass
	{
		private string register;

		public string InBoxDir { get; private set; } = "";
		public string OutBoxDir { get; private set; } = "";
		public string LastError { get; private set; } = "";

		private static string Root
		{
			get { return Path.Combine(Directory.GetCurrentDirectory(), "MercuryOffline"); }
		}

		/// <summary>The ids of the registers, each followed by CR LF.</summary>
		public void GeGroupsAndECRs(out object list)
		{
			var ids = new StringBuilder();
			if (Directory.Exists(Root))
				foreach (string folder in Directory.GetDirectories(Root))
					ids.Append(Path.GetFileName(folder)).Append("\r\n");
			list = ids.ToString();
		}

		public void Open(string ecrId)
		{
			register = null;
			InBoxDir = OutBoxDir = "";
			string folder = Path.Combine(Root, ecrId ?? "");
			if (string.IsNullOrEmpty(ecrId) || !Directory.Exists(folder))
			{
				LastError = "Unknown register " + ecrId;
				return;
			}
			register = folder;
			InBoxDir = Directory.CreateDirectory(Path.Combine(folder, "in")).FullName;
			OutBoxDir = Directory.CreateDirectory(Path.Combine(folder, "out")).FullName;
			LastError = "";
		}

		public void Close()
		{
			register = null;
		}

		public void UpdateWares()
		{
			string update = Path.Combine(InBoxDir, "data.xml");
			if (register == null || !File.Exists(update))
			{
				LastError = register == null ? "No register open" : "No goods to send";
				return;
			}
			var doc = new XmlDocument();
			try
			{
				doc.Load(update);
			}
			catch (XmlException ex)
			{
				LastError = ex.Message;
				return;
			}
			if (doc.DocumentElement.Name != "INCOTEX_MERCURY_ECR_OFFLINE_UPDATE")
			{
				LastError = "Not a goods update: " + doc.DocumentElement.Name;
				return;
			}
			doc.Save(Path.Combine(register, "wares.xml"));
			File.Delete(update);
			LastError = "";
		}

		public void CollectReport()
		{
			string sales = register == null ? null : Path.Combine(register, "sales.txt");
			if (sales == null || !File.Exists(sales))
			{
				LastError = sales == null ? "No register open" : "No sales";
				return;
			}
			var settings = new XmlWriterSettings { Indent = true, Encoding = Encoding.GetEncoding(1251) };
			using (XmlWriter w = XmlWriter.Create(Path.Combine(OutBoxDir, "data.xml"), settings))
			{
				w.WriteStartElement("INCOTEX_MERCURY_CASHER_OFFLINE_REPORT");
				w.WriteStartElement("REGISTER");
				w.WriteAttributeString("ECR", Path.GetFileName(register));
				w.WriteStartElement("RECEIPTS");
				bool open = false;
				foreach (string line in File.ReadAllLines(sales, Encoding.UTF8))
				{
					string[] f = line.Split(';');
					if (f[0] == "R" && f.Length >= 9)
					{
						if (open) w.WriteEndElement();
						w.WriteStartElement("RECEIPT");
						string[] names = { "DOC_NO", "DATE", "TIME", "CHK_TYPE", "CASHIER_NO", "CASHIER_NAME", "CLIENT_NAME", "CHK_SUM" };
						for (int i = 0; i < names.Length; i++)
							w.WriteAttributeString(names[i], f[i + 1]);
						open = true;
					}
					else if (f[0] == "I" && f.Length >= 5 && open)
					{
						w.WriteStartElement("LINE");
						w.WriteAttributeString("PLU", f[1]);
						w.WriteAttributeString("PRICE", f[2]);
						w.WriteAttributeString("COUNT", f[3]);
						w.WriteAttributeString("OPER_SUM", f[4]);
						w.WriteEndElement();
					}
				}
				if (open) w.WriteEndElement();
				w.WriteEndElement();
				w.WriteEndElement();
				w.WriteEndElement();
			}
			LastError = "";
		}
	}

	/// <summary>
	/// The scales' offline driver: part 027 only declares a field of this type.
	/// </summary>
	public class ScaleOffLine
	{
	}
}
