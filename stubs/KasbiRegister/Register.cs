// Stand-in for the cash registers (scale controllers) that part 028 (028_Kasbi02MFOnline) polls on one serial
// line. It is not the device: socat makes a pseudo-terminal pair, one end linked as the driver's port file
// (COM<n> in the driver's working folder), the other end read and written here. It speaks the driver's framing
// as Kasbi_02MF_Online.cs defines it: [ADDR][LEN][CMD][DATA x LEN][CHK], ADDR the register number as two BCD
// digits, CHK = 0xFF - sum of the bytes before it (low byte); numbers big-endian binary.
// - a poll (CMD 0x18) to a register it stands for is answered with that register's next queued request
//   (item look-up 0x08/0x09, event 0x1E, receipt close 0x21) when that request is the next one of the run
//   (requests go out in the order queued, over all registers), else with an idle 0x18 frame; polls to other
//   addresses get no answer;
// - every frame the driver sends that is not a poll is kept ("AA CC data-hex") in Received and in the log file.
//
//   mono out/KasbiRegister.exe <COM link> [--ecr 1,2] [--script file] [--log file] [--decimals 2]
//
// A script line is "ecr lookup code qty", "ecr barcode code qty", "ecr event type section qty price sum
// [discount flag]" or "ecr close receipt type paid"; empty lines and lines starting with '#' are skipped.
// The process ends when its input ends (or on Ctrl+C) and takes socat with it.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Text;
using System.Threading;

namespace KasbiRegister
{
	public class Register
	{
		private readonly string comLink;
		private readonly string deviceLink;
		private readonly object sync = new object();
		private readonly HashSet<int> ecrs = new HashSet<int>();
		private readonly Queue<KeyValuePair<int, byte[]>> requests = new Queue<KeyValuePair<int, byte[]>>();
		private Process socat;
		private FileStream line;
		private volatile bool stopped;

		public Register(string comLink)
		{
			this.comLink = Path.GetFullPath(comLink);
			deviceLink = this.comLink + ".ecr";
			Received = new List<string>();
			Polls = new Dictionary<int, int>();
			DecimalPlaces = 2;
		}

		/// <summary>Frames the driver sent other than polls: "AA CC data-hex".</summary>
		public List<string> Received { get; private set; }
		/// <summary>Polls seen, by register number.</summary>
		public Dictionary<int, int> Polls { get; private set; }
		public int DecimalPlaces { get; set; }
		public string LogFile { get; set; }

		/// <summary>Requests queued and not sent yet.</summary>
		public int Pending
		{
			get
			{
				lock (sync) return requests.Count;
			}
		}

		/// <summary>The register answers polls to this number (the driver's ECRSerialNumber).</summary>
		public void AddEcr(int ecr)
		{
			lock (sync) ecrs.Add(ecr);
		}

		public void Lookup(int ecr, string code, double qtty)
		{
			Queue(ecr, 0x08, Concat(Encoding.ASCII.GetBytes(code.PadLeft(13, '0')), Number((long)Math.Round(qtty * 1000), 4)));
		}

		public void LookupBarcode(int ecr, string barcode, double qtty)
		{
			Queue(ecr, 0x09, Concat(Encoding.ASCII.GetBytes(barcode.PadLeft(13, '0')), Number((long)Math.Round(qtty * 1000), 4)));
		}

		/// <summary>Event 0x1E: type (1 sale, 2 refund, 4/5 storno, 7 with discount, 0x0A void all), section, quantity, price, sum.</summary>
		public void Event(int ecr, int type, int section, double qtty, double price, double sum, double discount = 0, int discountFlag = 0)
		{
			Queue(ecr, 0x1E, Concat(new byte[] { (byte)type, (byte)section }, Number((long)Math.Round(qtty * 1000), 4), Money(price, 4),
				Money(discount, 2), new byte[] { (byte)discountFlag }, Money(sum, 4)));
		}

		/// <summary>Receipt close 0x21: receipt number, receipt type (1 sale, 3 refund, 4 pay-in, 5 pay-out), sum paid.</summary>
		public void Close(int ecr, int receipt, int type, double paid)
		{
			byte[] data = new byte[17];
			Array.Copy(Number(receipt, 2), 0, data, 1, 2);
			data[11] = (byte)type;
			Array.Copy(Money(paid, 4), 0, data, 13, 4);
			Queue(ecr, 0x21, data);
		}

		public void Start()
		{
			if (File.Exists(comLink) || File.Exists(deviceLink)) throw new IOException(comLink + " is in use");
			socat = Process.Start(new ProcessStartInfo("socat",
				"pty,link=\"" + comLink + "\",raw,echo=0 pty,link=\"" + deviceLink + "\",raw,echo=0") { UseShellExecute = false });
			DateTime end = DateTime.Now.AddSeconds(10);
			while (!(File.Exists(comLink) && File.Exists(deviceLink)) && DateTime.Now < end && !socat.HasExited) Thread.Sleep(20);
			if (!File.Exists(deviceLink)) throw new IOException("socat made no pseudo-terminal at " + deviceLink);
			line = new FileStream(deviceLink, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1);
			new Thread(Serve) { IsBackground = true }.Start();
		}

		public void Stop()
		{
			stopped = true;
			try
			{
				if (socat != null && !socat.HasExited) { socat.Kill(); socat.WaitForExit(5000); }
			}
			catch (Exception) { }
			try { if (line != null) line.Dispose(); }
			catch (Exception) { }
			File.Delete(comLink);
			File.Delete(deviceLink);
		}

		private void Queue(int ecr, byte cmd, byte[] data)
		{
			lock (sync)
			{
				ecrs.Add(ecr);
				requests.Enqueue(new KeyValuePair<int, byte[]>(ecr, Frame(Bcd(ecr), cmd, data)));
			}
		}

		private static byte Bcd(int ecr)
		{
			return Convert.ToByte((ecr % 100).ToString("00"), 16);
		}

		private static byte Check(List<byte> frame)
		{
			long sum = 0;
			foreach (byte b in frame) sum += b;
			return (byte)((0xFF - sum) & 0xFF);
		}

		private static byte[] Frame(byte addr, byte cmd, byte[] data)
		{
			List<byte> frame = new List<byte> { addr, (byte)data.Length, cmd };
			frame.AddRange(data);
			frame.Add(Check(frame));
			return frame.ToArray();
		}

		private static byte[] Number(long value, int bytes)
		{
			byte[] b = new byte[bytes];
			for (int i = bytes - 1; i >= 0; i--, value >>= 8) b[i] = (byte)(value & 0xFF);
			return b;
		}

		private byte[] Money(double value, int bytes)
		{
			return Number((long)Math.Round(value * Math.Pow(10, DecimalPlaces)), bytes);
		}

		private static byte[] Concat(params byte[][] parts)
		{
			List<byte> all = new List<byte>();
			foreach (byte[] p in parts) all.AddRange(p);
			return all.ToArray();
		}

		private void Serve()
		{
			List<byte> buffer = new List<byte>();
			byte[] chunk = new byte[256];
			while (!stopped)
			{
				int n;
				try { n = line.Read(chunk, 0, chunk.Length); }
				catch (Exception) { if (stopped) return; Thread.Sleep(20); continue; }
				if (n <= 0) { Thread.Sleep(10); continue; }
				for (int i = 0; i < n; i++) buffer.Add(chunk[i]);
				while (buffer.Count >= 4 && buffer.Count >= buffer[1] + 4)
				{
					int size = buffer[1] + 4;
					List<byte> frame = buffer.GetRange(0, size);
					buffer.RemoveRange(0, size);
					if (Check(frame.GetRange(0, size - 1)) != frame[size - 1]) { buffer.Clear(); break; }
					Answer(frame);
				}
			}
		}

		private void Answer(List<byte> frame)
		{
			byte addr = frame[0], cmd = frame[2];
			int ecr = int.Parse(addr.ToString("X2"), NumberStyles.Integer);
			byte[] answer = null;
			lock (sync)
			{
				if (cmd != 0x18)
				{
					Keep(string.Format("{0:X2} {1:X2} {2}", addr, cmd, BitConverter.ToString(frame.GetRange(3, frame.Count - 4).ToArray())));
					return;
				}
				if (!ecrs.Contains(ecr)) return;
				int polls;
				Polls.TryGetValue(ecr, out polls);
				Polls[ecr] = polls + 1;
				answer = requests.Count > 0 && requests.Peek().Key == ecr ? requests.Dequeue().Value : Frame(addr, 0x18, new byte[] { 0x00 });
			}
			line.Write(answer, 0, answer.Length);
			line.Flush();
		}

		private void Keep(string text)
		{
			Received.Add(text);
			if (!string.IsNullOrEmpty(LogFile))
				File.AppendAllText(LogFile, DateTime.Now.ToString("HH:mm:ss.fff ") + text + Environment.NewLine);
		}

		private static double D(string s)
		{
			return double.Parse(s, CultureInfo.InvariantCulture);
		}

		private void Script(string text)
		{
			string[] f = text.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
			if (f.Length < 2 || f[0].StartsWith("#")) return;
			int ecr = int.Parse(f[0]);
			switch (f[1])
			{
				case "lookup": Lookup(ecr, f[2], D(f[3])); break;
				case "barcode": LookupBarcode(ecr, f[2], D(f[3])); break;
				case "event": Event(ecr, int.Parse(f[2]), int.Parse(f[3]), D(f[4]), D(f[5]), D(f[6]), f.Length > 7 ? D(f[7]) : 0, f.Length > 8 ? int.Parse(f[8]) : 0); break;
				case "close": Close(ecr, int.Parse(f[2]), int.Parse(f[3]), D(f[4])); break;
				default: throw new ArgumentException("unknown script line: " + text);
			}
		}

		private static int Main(string[] args)
		{
			if (args.Length < 1)
			{
				Console.Error.WriteLine("usage: KasbiRegister <COM link> [--ecr 1,2] [--script file] [--log file] [--decimals 2]");
				return 2;
			}
			var options = new Dictionary<string, string>();
			for (int i = 1; i + 1 < args.Length; i += 2)
				options[args[i]] = args[i + 1];
			string value;
			var register = new Register(args[0]);
			if (options.TryGetValue("--decimals", out value)) register.DecimalPlaces = int.Parse(value);
			if (options.TryGetValue("--log", out value)) register.LogFile = value;
			foreach (string ecr in (options.TryGetValue("--ecr", out value) ? value : "1").Split(','))
				register.AddEcr(int.Parse(ecr));
			if (options.TryGetValue("--script", out value))
				foreach (string l in File.ReadAllLines(value))
					register.Script(l);
			Console.CancelKeyPress += delegate { register.Stop(); };
			register.Start();
			Console.WriteLine("registers " + (options.TryGetValue("--ecr", out value) ? value : "1") + " on " + register.comLink + ", requests queued " + register.Pending);
			while (Console.ReadLine() != null) { }
			register.Stop();
			return 0;
		}
	}
}
