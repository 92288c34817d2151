// Stand-in for the offline driver of the cash register of part 012 (the COM server Mini_OffOLE, used through
// its interop types IOffLine / OffLine). It is neither the register nor its driver: the register on serial
// port N is a folder COM<N> in the working folder (the host's program folder), which keeps
//   goods.txt  the goods the driver sends (SetGoods_; DelAllGds_ empties it), lines "artic;code;name;price;quantity;dep;tax;sale1"
//   sales.txt  the register's counters, given by the run: lines "artic;sold qty;sold sum;returned qty;returned sum"
//   ecr.txt    the register's number (GetEcrNumber_), given by the run; without it the number is empty.
// A session (OpenSes_) needs that folder; each call outside a session fails and sets LastErr.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;

namespace Mini_OffOLE
{
	public interface IOffLine
	{
		object LastErr { get; }
		bool OpenSes_(int port, int baudRate, string user, string password);
		bool CloseSes_(string user, string password);
		bool DelAllGds_();
		bool SetGoods_(int artic, string code, string name, double price, int quantity, int dep, int taxGroup, int sale1);
		bool GetGoods_(string plu, int mode, out int artic, out string code, out string name, out double price, out double quantity,
			out int dep, out int taxGroup, out double qntSale, out double sumSale, out double qntDisburse, out double sumDisburse, out int sale1);
		string GetEcrNumber_();
	}

	[ComVisible(true)]
	[ProgId("Mini_OffOLE.OffLine")]
	public class OffLine : IOffLine
	{
		private static readonly CultureInfo inv = CultureInfo.InvariantCulture;
		private string register;

		public object LastErr { get; private set; } = "";

		private string GoodsFile
		{
			get { return Path.Combine(register, "goods.txt"); }
		}

		public bool OpenSes_(int port, int baudRate, string user, string password)
		{
			string folder = Path.Combine(Directory.GetCurrentDirectory(), "COM" + port);
			if (!Directory.Exists(folder))
				return Fail("No register on COM" + port);
			register = folder;
			LastErr = "";
			return true;
		}

		public bool CloseSes_(string user, string password)
		{
			register = null;
			return true;
		}

		public bool DelAllGds_()
		{
			if (register == null) return Fail("No session");
			File.WriteAllText(GoodsFile, "");
			return true;
		}

		public bool SetGoods_(int artic, string code, string name, double price, int quantity, int dep, int taxGroup, int sale1)
		{
			if (register == null) return Fail("No session");
			Dictionary<int, string> goods = Goods();
			goods[artic] = string.Join(";", artic, code, name.Replace(";", ","), price.ToString(inv), quantity, dep, taxGroup, sale1);
			File.WriteAllLines(GoodsFile, new List<string>(goods.Values).ToArray());
			return true;
		}

		public bool GetGoods_(string plu, int mode, out int artic, out string code, out string name, out double price, out double quantity,
			out int dep, out int taxGroup, out double qntSale, out double sumSale, out double qntDisburse, out double sumDisburse, out int sale1)
		{
			artic = dep = taxGroup = sale1 = 0;
			code = name = "";
			price = quantity = qntSale = sumSale = qntDisburse = sumDisburse = 0;
			if (register == null) return Fail("No session");
			string line;
			if (!int.TryParse(plu, out artic) || !Goods().TryGetValue(artic, out line))
				return Fail("No article " + plu);
			string[] g = line.Split(';');
			code = g[1];
			name = g[2];
			price = double.Parse(g[3], inv);
			quantity = double.Parse(g[4], inv);
			dep = int.Parse(g[5]);
			taxGroup = int.Parse(g[6]);
			sale1 = int.Parse(g[7]);
			string sales = Path.Combine(register, "sales.txt");
			if (File.Exists(sales))
				foreach (string s in File.ReadAllLines(sales))
				{
					string[] f = s.Split(';');
					if (f.Length < 5 || f[0].Trim() != artic.ToString()) continue;
					qntSale += double.Parse(f[1], inv);
					sumSale += double.Parse(f[2], inv);
					qntDisburse += double.Parse(f[3], inv);
					sumDisburse += double.Parse(f[4], inv);
				}
			return true;
		}

		public string GetEcrNumber_()
		{
			string file = register == null ? null : Path.Combine(register, "ecr.txt");
			return file != null && File.Exists(file) ? File.ReadAllText(file).Trim() : "";
		}

		private Dictionary<int, string> Goods()
		{
			var goods = new Dictionary<int, string>();
			if (File.Exists(GoodsFile))
				foreach (string line in File.ReadAllLines(GoodsFile))
					if (line.Length > 0)
						goods[int.Parse(line.Split(';')[0])] = line;
			return goods;
		}

		private bool Fail(string error)
		{
			LastErr = error;
			return false;
		}
	}
}
