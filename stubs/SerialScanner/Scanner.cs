// Stand-in for the serial barcode or card reader that part 034 (034_SerialReader, Interface Serial or SerialHex)
// reads. It is not the device: socat makes a pseudo-terminal pair, one end linked as the driver's port file
// (COM<n> in the program's folder), the other end written here. Like a reader in serial mode it sends each code
// it is given as it was read, followed by the terminator (CR LF unless another is given); what the driver sends
// back (a reader is not spoken to) is kept in Received and in the log file.
//
//   mono out/SerialScanner.exe <COM link> [--terminator hex] [--log file]
//
// Each line of its input is one code to send; the process ends when its input ends and takes socat with it.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Threading;

namespace SerialScanner
{
	public class Scanner
	{
		private readonly string comLink;
		private readonly string deviceLink;
		private Process socat;
		private FileStream line;
		private volatile bool stopped;

		public Scanner(string comLink)
		{
			this.comLink = Path.GetFullPath(comLink);
			deviceLink = this.comLink + ".reader";
			Terminator = new byte[] { 0x0D, 0x0A };
			Received = new List<byte>();
		}

		/// <summary>Bytes sent after each code.</summary>
		public byte[] Terminator { get; set; }
		/// <summary>Bytes the driver sent.</summary>
		public List<byte> Received { get; private set; }
		public string LogFile { get; set; }

		public void Start()
		{
			if (File.Exists(comLink) || File.Exists(deviceLink)) throw new IOException(comLink + " is in use");
			socat = Process.Start(new ProcessStartInfo("socat",
				"pty,link=\"" + comLink + "\",raw,echo=0 pty,link=\"" + deviceLink + "\",raw,echo=0") { UseShellExecute = false });
			DateTime end = DateTime.Now.AddSeconds(10);
			while (!(File.Exists(comLink) && File.Exists(deviceLink)) && DateTime.Now < end && !socat.HasExited) Thread.Sleep(20);
			if (!File.Exists(deviceLink)) throw new IOException("socat made no pseudo-terminal at " + deviceLink);
			line = new FileStream(deviceLink, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1);
			new Thread(Listen) { IsBackground = true }.Start();
		}

		/// <summary>Sends one code (its characters as Latin-1 bytes) and the terminator.</summary>
		public void Send(string code)
		{
			byte[] bytes = Encoding.GetEncoding(28591).GetBytes(code);
			line.Write(bytes, 0, bytes.Length);
			line.Write(Terminator, 0, Terminator.Length);
			line.Flush();
			Log("sent " + code);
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

		private void Listen()
		{
			byte[] chunk = new byte[256];
			while (!stopped)
			{
				int n;
				try { n = line.Read(chunk, 0, chunk.Length); }
				catch (Exception) { if (stopped) return; Thread.Sleep(20); continue; }
				if (n <= 0) { Thread.Sleep(10); continue; }
				lock (Received)
					for (int i = 0; i < n; i++) Received.Add(chunk[i]);
				Log("received " + BitConverter.ToString(chunk, 0, n));
			}
		}

		private void Log(string text)
		{
			if (!string.IsNullOrEmpty(LogFile))
				lock (this) File.AppendAllText(LogFile, DateTime.Now.ToString("HH:mm:ss.fff ") + text + Environment.NewLine);
		}

		private static int Main(string[] args)
		{
			if (args.Length < 1)
			{
				Console.Error.WriteLine("usage: SerialScanner <COM link> [--terminator hex] [--log file]");
				return 2;
			}
			var options = new Dictionary<string, string>();
			for (int i = 1; i + 1 < args.Length; i += 2)
				options[args[i]] = args[i + 1];
			string value;
			var scanner = new Scanner(args[0]);
			if (options.TryGetValue("--log", out value)) scanner.LogFile = value;
			if (options.TryGetValue("--terminator", out value))
			{
				byte[] t = new byte[value.Length / 2];
				for (int i = 0; i < t.Length; i++) t[i] = Convert.ToByte(value.Substring(i * 2, 2), 16);
				scanner.Terminator = t;
			}
			Console.CancelKeyPress += delegate { scanner.Stop(); };
			scanner.Start();
			Console.WriteLine("reader on " + scanner.comLink + "; one code a line");
			string code;
			while ((code = Console.ReadLine()) != null)
				if (code.Length > 0) scanner.Send(code);
			Thread.Sleep(500);
			scanner.Stop();
			return 0;
		}
	}
}
