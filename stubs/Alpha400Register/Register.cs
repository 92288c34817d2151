// Stand-in for the Alpha-400K cash register (USB HID, vendor 0x0C70) that parts 013/019/018 drive. It is not the
// device: a pseudo-terminal whose slave end (linked at --link) the library opens as the HID device file, registered
// where the library's HID layer lists devices (HKLM\SYSTEM\CurrentControlSet\Enum\HID\VID_0C70&PID_0000\<name>:
// HardwareID, DevicePath; Process, its own id, so that entries left by an ended process are dropped).
// It speaks the library's framing (EcrDevice.cs): reports of 1 id byte + 64 bytes; a request
// [cmd][len u16][body], an answer [status][len u16][data]; status 0 ok, 1 wrong password, 2 bad address/value,
// 5 unknown command. It serves the memory map the service objects read and keeps what it is sent:
// - protected memory 0..11: serial number (ASCII); bank 0 address 0x7FFC: firmware version (major, minor, build u16);
// - bank 7 address 0x8000: the 8 KB options block (written by OPTIONS_WRITE); the service (CTO) password is in it at
//   offset 470 and must be given (PASSWORD) before options, goods pages or journal are read or written;
// - flash pages of 528 bytes: 0-1279 goods records (8 x 64 bytes, names in code page 1251, and 16 status bytes;
//   formatted: records zero, status 0xFF = free), 1280.. index, 4094 properties;
// - journal from bank 3 address 0x8000 (32 KB banks): shift header, receipts chained by their next-receipt links,
//   erased (0xFF) memory after the last receipt.
// The goods and the journal a run gives it are text (see AddPlu, AddJournal):
//   plu BARCODE;NAME;PRICE;DEPT[;TAXMASK]
//   shift N yyyy-MM-dd HH:mm
//   receipt sale|refund N yyyy-MM-dd HH:mm USER          report x|z N yyyy-MM-dd HH:mm
//   item BARCODE COUNT COST [return|cancel]              (a goods line; the register counts it in its Z totals)
//   dept DEPT COST | discount COST | markup COST | cash COST
//
//   mono out/Alpha400Register.exe --link /tmp/alpha400 [--serial 000000000001] [--firmware 1.0.60]
//        [--options file] [--goods file] [--journal file] [--save-goods file] [--save-options file]
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using Microsoft.Win32;

namespace Alpha400Register
{
	public class Register
	{
		public const int PageSize = 528, RecordPages = 1280, IndexFirst = 1280, PropertiesPage = 4094, BankSize = 0x8000;
		const int CtoPassword = 470;
		static readonly string[] HardwareIds = { @"HID\Vid_0c70&Pid_0000&Rev_0100", @"HID\Vid_0c70&Pid_0000" };
		const string EnumKey = @"SYSTEM\CurrentControlSet\Enum\HID\VID_0C70&PID_0000";

		readonly byte[] flash = new byte[4096 * PageSize];
		readonly List<byte[]> banks = new List<byte[]>();
		readonly string link;
		int master = -1, slave = -1;
		Thread thread;
		bool loggedIn;
		volatile bool stopped;
		int journalEnd = -1;

		public Register(string link, string serial, string firmware)
		{
			this.link = link;
			Serial = serial;
			Firmware = new Version(firmware);
			Options = new byte[8192];
			Options[CtoPassword - 1] = 0x01;
			Encoding.ASCII.GetBytes("000400").CopyTo(Options, CtoPassword);
			for (int i = 0; i < flash.Length; i++) flash[i] = 0xFF;
			for (int page = 0; page < RecordPages; page++)
				for (int i = 0; i < 512; i++) flash[page * PageSize + i] = 0;
			for (int i = 0; i < PageSize; i++) flash[PropertiesPage * PageSize + i] = 0;
			Received = new List<string>();
		}

		public string Serial { get; set; }
		public Version Firmware { get; set; }
		/// <summary>The options block (bank 7, 0x8000).</summary>
		public byte[] Options { get; set; }
		/// <summary>Requests received: "CC body-length".</summary>
		public List<string> Received { get; private set; }
		public string InstanceName { get { return Path.GetFileName(link); } }

		#region Goods and journal
		int PluCount { get { return BitConverter.ToUInt16(flash, PropertiesPage * PageSize); } }

		int RecordOffset(int index) { return (index / 8) * PageSize + (index % 8) * 64; }
		int StatusOffset(int index) { return (index / 8) * PageSize + 512 + (index % 8) * 2; }
		int IndexEntry(int n) { return (IndexFirst + n / 264) * PageSize + (n % 264) * 2; }

		static void Bcd(byte[] b, int at, int size, decimal value)
		{
			ulong v = (ulong)Math.Round(value);
			for (int i = 0; i < size; i++, v /= 100) b[at + i] = (byte)((((int)(v % 100) / 10) << 4) | (int)(v % 10));
		}

		static decimal FromBcd(byte[] b, int at, int size)
		{
			decimal v = 0;
			for (int i = size - 1; i >= 0; i--) v = v * 100 + (b[at + i] >> 4) * 10 + (b[at + i] & 15);
			return v;
		}

		static readonly Encoding Names = Encoding.GetEncoding(1251);

		static void Text(byte[] b, int at, int size, string s)
		{
			byte[] t = Names.GetBytes(s);
			for (int i = 0; i < size; i++) b[at + i] = i < Math.Min(t.Length, size - 1) ? t[i] : (byte)0;
		}

		static string Text(byte[] b, int at, int size)
		{
			int n = 0;
			while (n < size && b[at + n] != 0) n++;
			return Names.GetString(b, at, n);
		}

		/// <summary>Index of the goods record with this barcode (13 digits), or -1.</summary>
		public int FindPlu(string barcode)
		{
			barcode = barcode.PadLeft(13, '0');
			for (int n = 0; n < PluCount; n++)
			{
				int index = BitConverter.ToUInt16(flash, IndexEntry(n));
				if (Text(flash, RecordOffset(index), 14) == barcode) return index;
			}
			return -1;
		}

		/// <summary>Programs a goods record, as at the register's keyboard: "BARCODE;NAME;PRICE;DEPT[;TAXMASK]".</summary>
		public void AddPlu(string line)
		{
			string[] f = line.Split(';');
			int index = 0;
			while (flash[StatusOffset(index)] == 1) index++;
			int r = RecordOffset(index);
			for (int i = 0; i < 64; i++) flash[r + i] = 0;
			Text(flash, r, 14, f[0].PadLeft(13, '0'));
			Text(flash, r + 14, 21, f[1]);
			Bcd(flash, r + 35, 5, decimal.Parse(f[2], CultureInfo.InvariantCulture) * 100);
			flash[r + 40] = byte.Parse(f[3]);
			flash[r + 42] = f.Length > 4 ? byte.Parse(f[4]) : (byte)1;
			flash[r + 55] = 3;
			flash[StatusOffset(index)] = 1;
			List<int> order = new List<int>();
			for (int n = 0; n < PluCount; n++) order.Add(BitConverter.ToUInt16(flash, IndexEntry(n)));
			order.Add(index);
			order.Sort((a, b) => string.CompareOrdinal(Text(flash, RecordOffset(a), 14), Text(flash, RecordOffset(b), 14)));
			for (int n = 0; n < order.Count; n++) BitConverter.GetBytes((ushort)order[n]).CopyTo(flash, IndexEntry(n));
			BitConverter.GetBytes((ushort)order.Count).CopyTo(flash, PropertiesPage * PageSize);
		}

		/// <summary>The goods table as the register keeps it: "BARCODE;NAME;PRICE;DEPT;TYPE;TAXMASK;SOLD;COUNT;Z" by index.</summary>
		public List<string> Goods()
		{
			List<string> list = new List<string>();
			for (int n = 0; n < PluCount; n++)
			{
				int index = BitConverter.ToUInt16(flash, IndexEntry(n)), r = RecordOffset(index);
				decimal count = FromBcd(flash, r + 48, 7);
				for (int d = 0; d < flash[r + 55]; d++) count /= 10;
				list.Add(string.Format(CultureInfo.InvariantCulture, "{0};{1};{2:0.00};{3};{4};{5};{6:0.00};{7:0.###};{8}",
					Text(flash, r, 14), Text(flash, r + 14, 21), FromBcd(flash, r + 35, 5) / 100, flash[r + 40], flash[r + 41], flash[r + 42],
					FromBcd(flash, r + 43, 5) / 100, count, flash[StatusOffset(index) + 1] == 0 ? "Z" : "-"));
			}
			return list;
		}

		byte[] Bank(int bank)
		{
			while (banks.Count <= bank - 3)
			{
				byte[] b = new byte[BankSize];
				for (int i = 0; i < b.Length; i++) b[i] = 0xFF;
				banks.Add(b);
			}
			return banks[bank - 3];
		}

		void Journal(int position, params byte[] data)
		{
			foreach (byte b in data)
			{
				Bank(3 + position / BankSize)[position % BankSize] = b;
				position++;
			}
		}

		static byte[] Rtc(DateTime d)
		{
			Func<int, byte> bcd = v => (byte)(((v / 10) << 4) | (v % 10));
			return new[] { bcd(d.Second), bcd(d.Minute), bcd(d.Hour), bcd(d.Day), bcd(d.Month), bcd(d.Year % 100) };
		}

		static byte[] Cat(params object[] parts)
		{
			List<byte> all = new List<byte>();
			foreach (object p in parts)
				if (p is byte[]) all.AddRange((byte[])p);
				else if (p is ushort) all.AddRange(BitConverter.GetBytes((ushort)p));
				else all.Add(Convert.ToByte(p));
			return all.ToArray();
		}

		static byte[] BcdBytes(int size, decimal value)
		{
			byte[] b = new byte[size];
			Bcd(b, 0, size, value);
			return b;
		}

		/// <summary>Writes the journal from its text lines (see the top of the file); receipts follow each other.</summary>
		public void AddJournal(IEnumerable<string> lines)
		{
			int pos = journalEnd < 0 ? 16 : journalEnd, receipt = -1;
			bool sale = false;
			if (journalEnd < 0) Journal(0, Cat((ushort)1, Rtc(DateTime.Today), new byte[8]));
			foreach (string raw in lines)
			{
				string[] f = raw.Trim().Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
				if (f.Length == 0 || f[0].StartsWith("#")) continue;
				Func<int, decimal> num = i => decimal.Parse(f[i], CultureInfo.InvariantCulture);
				Func<int, DateTime> date = i => DateTime.ParseExact(f[i] + " " + f[i + 1], "yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture);
				byte[] item = null;
				switch (f[0])
				{
					case "shift":
						Journal(0, Cat((ushort)int.Parse(f[1]), Rtc(date(2)), new byte[8]));
						continue;
					case "receipt":
					case "report":
						if (receipt >= 0) Close(receipt, pos);
						receipt = pos;
						bool report = f[0] == "report";
						byte type = report ? (f[1] == "z" ? (byte)9 : (byte)8) : (byte)3;
						byte flags = f[1] == "refund" ? (byte)1 : (byte)0;
						sale = f[1] == "sale";
						Journal(pos, Cat(type, flags, (byte)0, (ushort)0, (ushort)int.Parse(f[2]), Rtc(date(3)),
							report ? (byte)0 : byte.Parse(f[5]), (byte)0, (byte)0));
						Journal(pos + 16, report ? Cat(f[1] == "z" ? (byte)1 : (byte)0, (ushort)int.Parse(f[2]), (byte)0, (byte)0, (byte)0)
							: new byte[] { 0x12, 0x34, 0x56, 0x78, 0x90, 0x12 });
						pos += 22;
						continue;
					case "item":
						int index = FindPlu(f[1]);
						if (index < 0) throw new ArgumentException("no goods record " + f[1]);
						byte itemFlags = f.Length > 4 ? (f[4] == "return" ? (byte)1 : (byte)2) : (byte)0;
						decimal count = num(2), cost = num(3);
						int r = RecordOffset(index);
						item = Cat((byte)1, itemFlags, BcdBytes(5, cost * 100), flash[r + 40], (ushort)index, BcdBytes(7, count * 1000), (byte)3);
						if (itemFlags == 0 && sale)
						{
							decimal scale = 1;
							for (int d = 0; d < flash[r + 55]; d++) scale *= 10;
							decimal sold = FromBcd(flash, r + 43, 5) + cost * 100, counted = FromBcd(flash, r + 48, 7) + count * scale;
							Bcd(flash, r + 43, 5, sold);
							Bcd(flash, r + 48, 7, counted);
							flash[StatusOffset(index) + 1] = 0;
						}
						break;
					case "dept":
						item = Cat((byte)2, (byte)0, BcdBytes(5, num(2) * 100), byte.Parse(f[1]));
						break;
					case "discount":
					case "markup":
						item = Cat(f[0] == "discount" ? (byte)4 : (byte)5, (byte)0, BcdBytes(5, num(1) * 100), (byte)0);
						break;
					case "cash":
						item = Cat((byte)9, (byte)0, BcdBytes(5, num(1) * 100));
						break;
					default:
						throw new ArgumentException("journal line: " + raw);
				}
				Journal(pos, item);
				pos += item.Length;
			}
			if (receipt >= 0) Close(receipt, pos);
			journalEnd = pos;
		}

		void Close(int receipt, int next)
		{
			int bank = 3 + next / BankSize, address = BankSize + next % BankSize;
			Journal(receipt + 2, Cat((byte)bank, (ushort)address));
		}
		#endregion

		#region Device
		[DllImport("libc", SetLastError = true)] static extern int posix_openpt(int flags);
		[DllImport("libc")] static extern int grantpt(int fd);
		[DllImport("libc")] static extern int unlockpt(int fd);
		[DllImport("libc")] static extern IntPtr ptsname(int fd);
		[DllImport("libc")] static extern int tcgetattr(int fd, byte[] termios);
		[DllImport("libc")] static extern int tcsetattr(int fd, int when, byte[] termios);
		[DllImport("libc")] static extern void cfmakeraw(byte[] termios);
		[DllImport("libc", SetLastError = true)] static extern int open(string path, int flags);
		[DllImport("libc", SetLastError = true)] static extern int read(int fd, byte[] buffer, IntPtr count);
		[DllImport("libc", SetLastError = true)] static extern int write(int fd, byte[] buffer, IntPtr count);
		[DllImport("libc")] static extern int close(int fd);
		[DllImport("libc")] static extern int symlink(string target, string link);

		/// <summary>Makes the pseudo-terminal, links it and registers the device.</summary>
		public void Start()
		{
			master = posix_openpt(2 | 0x100);
			if (master < 0 || grantpt(master) != 0 || unlockpt(master) != 0) throw new IOException("no pseudo-terminal");
			string name = Marshal.PtrToStringAnsi(ptsname(master));
			slave = open(name, 2 | 0x100);
			byte[] termios = new byte[256];
			tcgetattr(slave, termios);
			cfmakeraw(termios);
			tcsetattr(slave, 0, termios);
			File.Delete(link);
			symlink(name, link);
			using (RegistryKey all = Registry.LocalMachine.CreateSubKey(EnumKey))
				foreach (string name2 in all.GetSubKeyNames())
					using (RegistryKey old = all.OpenSubKey(name2))
						if (!(old.GetValue("Process") is int) || !Directory.Exists("/proc/" + (int)old.GetValue("Process")))
							all.DeleteSubKeyTree(name2, false);
			using (RegistryKey key = Registry.LocalMachine.CreateSubKey(EnumKey + "\\" + InstanceName))
			{
				key.SetValue("Process", System.Diagnostics.Process.GetCurrentProcess().Id);
				key.SetValue("HardwareID", HardwareIds, RegistryValueKind.MultiString);
				key.SetValue("DevicePath", link);
			}
			thread = new Thread(Serve) { IsBackground = true, Name = "Alpha400Register" };
			thread.Start();
		}

		/// <summary>Unregisters the device; the serving thread closes the pseudo-terminal (not before, so that no
		/// descriptor number is reused under it).</summary>
		public void Stop()
		{
			using (RegistryKey key = Registry.LocalMachine.OpenSubKey(EnumKey, true))
				if (key != null) key.DeleteSubKeyTree(InstanceName, false);
			try { File.Delete(link); } catch (IOException) { }
			if (stopped || slave < 0) return;
			stopped = true;
			write(slave, new byte[65], (IntPtr)65);
			thread.Join(5000);
		}

		bool ReadReport(byte[] report)
		{
			int done = 0;
			while (done < report.Length)
			{
				byte[] part = new byte[report.Length - done];
				int n = read(master, part, (IntPtr)part.Length);
				if (n <= 0) return false;
				Array.Copy(part, 0, report, done, n);
				done += n;
			}
			return true;
		}

		void Serve()
		{
			try
			{
				Exchange();
			}
			finally
			{
				close(slave);
				close(master);
			}
		}

		void Exchange()
		{
			byte[] report = new byte[65];
			while (ReadReport(report) && !stopped)
			{
				int length = report[2] | (report[3] << 8);
				byte[] message = new byte[3 + length];
				int got = Math.Min(64, message.Length);
				Array.Copy(report, 1, message, 0, got);
				while (got < message.Length)
				{
					if (!ReadReport(report)) return;
					int n = Math.Min(64, message.Length - got);
					Array.Copy(report, 1, message, got, n);
					got += n;
				}
				byte[] body = new byte[length];
				Array.Copy(message, 3, body, 0, length);
				byte status = 0;
				byte[] answer;
				lock (Received) Received.Add(message[0].ToString("X2") + " " + length);
				try
				{
					answer = Answer(message[0], body, ref status);
				}
				catch (Exception)
				{
					status = 2;
					answer = new byte[0];
				}
				byte[] reply = new byte[3 + answer.Length];
				reply[0] = status;
				reply[1] = (byte)answer.Length;
				reply[2] = (byte)(answer.Length >> 8);
				answer.CopyTo(reply, 3);
				for (int pos = 0; pos < reply.Length || pos == 0; pos += 64)
				{
					byte[] outReport = new byte[65];
					Array.Copy(reply, pos, outReport, 1, Math.Min(64, reply.Length - pos));
					if (write(master, outReport, (IntPtr)65) != 65) return;
				}
			}
		}

		byte[] Answer(byte cmd, byte[] body, ref byte status)
		{
			Func<int, int> u16 = i => body[i] | (body[i + 1] << 8);
			switch (cmd)
			{
				case 0x02:
					return Slice(Encoding.ASCII.GetBytes(Serial.PadRight(12).Substring(0, 12)), u16(0), u16(2));
				case 0x06:
					loggedIn = Encoding.ASCII.GetString(body, 0, 6) == Encoding.ASCII.GetString(Options, CtoPassword, 6);
					if (!loggedIn) status = 1;
					return new byte[0];
				case 0x01:
					int bank = body[0], address = u16(1), length = u16(3);
					if (bank == 0 && address == 0x7FFC)
						return Slice(Cat((byte)Firmware.Major, (byte)Firmware.Minor, (ushort)Firmware.Build), 0, length);
					if (!loggedIn) { status = 1; return new byte[0]; }
					if (bank == 7 && address >= BankSize) return Slice(Options, address - BankSize, length);
					if (bank >= 3 && address >= BankSize) return Slice(Bank(bank), address - BankSize, length);
					status = 2;
					return new byte[0];
				case 0x03:
					if (!loggedIn) { status = 1; return new byte[0]; }
					Array.Copy(body, 2, Options, 0, Math.Min(u16(0), Options.Length));
					return new byte[0];
				case 0x04:
					if (!loggedIn) { status = 1; return new byte[0]; }
					return Slice(flash, u16(0) * PageSize + u16(2), u16(4));
				case 0x05:
					if (!loggedIn) { status = 1; return new byte[0]; }
					if (u16(2) + u16(4) > PageSize) { status = 2; return new byte[0]; }
					Array.Copy(body, 6, flash, u16(0) * PageSize + u16(2), u16(4));
					return new byte[0];
				default:
					status = 5;
					return new byte[0];
			}
		}

		static byte[] Slice(byte[] from, int offset, int length)
		{
			if (offset < 0 || offset + length > from.Length) throw new ArgumentOutOfRangeException("offset");
			byte[] b = new byte[length];
			Array.Copy(from, offset, b, 0, length);
			return b;
		}
		#endregion

		static int Main(string[] args)
		{
			Dictionary<string, string> a = new Dictionary<string, string>();
			for (int i = 0; i + 1 < args.Length; i += 2) a[args[i]] = args[i + 1];
			if (!a.ContainsKey("--link"))
			{
				Console.Error.WriteLine("usage: Alpha400Register.exe --link PATH [--serial S] [--firmware 1.0.60] [--options FILE] [--goods FILE] [--journal FILE] [--save-goods FILE] [--save-options FILE]");
				return 2;
			}
			Register r = new Register(a["--link"], a.ContainsKey("--serial") ? a["--serial"] : "000000000001",
				a.ContainsKey("--firmware") ? a["--firmware"] : "1.0.60");
			if (a.ContainsKey("--options")) r.Options = File.ReadAllBytes(a["--options"]);
			if (a.ContainsKey("--goods"))
				foreach (string line in File.ReadAllLines(a["--goods"]))
					if (line.Trim() != "" && !line.StartsWith("#")) r.AddPlu(line.Trim());
			if (a.ContainsKey("--journal")) r.AddJournal(File.ReadAllLines(a["--journal"]));
			r.Start();
			Console.WriteLine("Alpha-400K " + r.Serial + " firmware " + r.Firmware + " at " + a["--link"] + "; Enter or end of input stops it");
			ManualResetEvent stop = new ManualResetEvent(false);
			Console.CancelKeyPress += (s, e) => { e.Cancel = true; stop.Set(); };
			new Thread(() => { Console.In.ReadToEnd(); stop.Set(); }) { IsBackground = true }.Start();
			while (!stop.WaitOne(1000))
				Save(r, a);
			Save(r, a);
			r.Stop();
			return 0;
		}

		static void Save(Register r, Dictionary<string, string> a)
		{
			if (a.ContainsKey("--save-goods")) File.WriteAllLines(a["--save-goods"], r.Goods().ToArray());
			if (a.ContainsKey("--save-options")) File.WriteAllBytes(a["--save-options"], r.Options);
		}
	}
}
