// Stand-in for the cash register that part 011 (011_DatecsDP500Plus) drives over TCP. It is not the device:
// a plain listener on 127.0.0.1 that speaks the driver's framing as DatecsDP500Plus.cs defines it
// ([LEN][SET][COP][EXTRA][LOGN][ERR][DATA...], LEN = bytes - 1, DATA text fields joined by ';'):
// - it answers every frame the driver sends on the Program set, and OpenSet/CloseSet on any set, with one frame;
// - "90;1;" (journal state) answers the last record number of the journal the run gives it, "80;N;" the
//   journal line of record N ("80;N;<96 bytes as hex>;", the lines of an EJ file) or "E000", "16;1;" its ECR id;
// - it pushes the frames the run queues (items sold, department sale, discount, payment, close, pay-in/out,
//   look-ups) one at a time, once the driver has asked for the journal state and the line has been quiet;
// - it keeps every frame the driver sends ("SS CC text", SET and COP in hex) in Received and in a log file.
//
//   mono out/DatecsRegister.exe <port> [--journal EJfile] [--script file] [--log file] [--id DT000001] [--codepage 1251]
//
// A script line is "SS CC text" (a frame to push), empty lines and lines starting with '#' are skipped.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace DatecsRegister
{
	public class Register
	{
		private const byte SetProgram = 0x05;
		private readonly TcpListener listener;
		private readonly Queue<byte[]> pushes = new Queue<byte[]>();
		private readonly object sync = new object();
		private Socket client;
		private bool online;
		private bool stopped;
		private DateTime lastReceived = DateTime.MinValue;
		private DateTime lastPush = DateTime.MinValue;
		private int quietMs = 300;

		public Register(int port, string ecrId, int codePage)
		{
			listener = new TcpListener(IPAddress.Loopback, port);
			EcrId = ecrId;
			Encoding = Encoding.GetEncoding(codePage);
			Journal = new SortedDictionary<int, string>();
			Received = new List<string>();
		}

		public string EcrId { get; set; }
		public Encoding Encoding { get; private set; }
		/// <summary>Journal lines by record number.</summary>
		public SortedDictionary<int, string> Journal { get; private set; }
		/// <summary>Frames the driver sent, "SS CC text".</summary>
		public List<string> Received { get; private set; }
		public string LogFile { get; set; }

		/// <summary>Frames queued and not pushed yet.</summary>
		public int Pending
		{
			get { lock (sync) return pushes.Count; }
		}

		/// <summary>Reads an electronic-journal file: lines "80;N;hex;".</summary>
		public void LoadJournal(string file)
		{
			foreach (string line in File.ReadAllLines(file))
				AddJournal(line);
		}

		public void AddJournal(string line)
		{
			string[] f = line.Trim().Split(';');
			if (f.Length > 2)
				Journal[int.Parse(f[1])] = line.Trim();
		}

		public void Push(int set, int cop, string text)
		{
			lock (sync) pushes.Enqueue(Frame((byte)set, (byte)cop, 0, text));
		}

		public void Start()
		{
			listener.Start();
			new Thread(Accept) { IsBackground = true }.Start();
			new Thread(Pusher) { IsBackground = true }.Start();
		}

		public void Stop()
		{
			stopped = true;
			listener.Stop();
			lock (sync)
				if (client != null) client.Close();
		}

		private byte[] Frame(byte set, byte cop, byte err, string text)
		{
			var frame = new List<byte> { 0, set, cop, 0, 1, err };
			frame.AddRange(Encoding.GetBytes(text ?? ""));
			frame[0] = (byte)(frame.Count - 1);
			return frame.ToArray();
		}

		private void Accept()
		{
			while (!stopped)
			{
				Socket s;
				try { s = listener.AcceptSocket(); }
				catch (Exception) { return; }
				lock (sync) { client = s; online = false; }
				try { Serve(s); }
				catch (Exception) { }
				lock (sync) { if (client == s) client = null; }
				s.Close();
			}
		}

		private static bool Fill(Socket s, byte[] buffer, int count)
		{
			int read = 0;
			while (read < count)
			{
				int n = s.Receive(buffer, read, count - read, SocketFlags.None);
				if (n == 0) return false;
				read += n;
			}
			return true;
		}

		private void Serve(Socket s)
		{
			var head = new byte[1];
			while (Fill(s, head, 1))
			{
				var rest = new byte[head[0]];
				if (!Fill(s, rest, rest.Length)) return;
				byte set = rest[0], cop = rest[1];
				string text = rest.Length > 5 ? Encoding.GetString(rest, 5, rest.Length - 5) : "";
				Keep(string.Format("{0:X2} {1:X2} {2}", set, cop, text));
				if (cop != 0x01 && cop != 0x02 && set != SetProgram)
				{
					Touch();
					continue; // the driver's answers to look-ups
				}
				string answer = "";
				byte err = 0;
				if (cop == 0x04)
				{
					string[] f = text.Split(';');
					if (f[0] == "90")
					{
						int last = Journal.Count == 0 ? 0 : new List<int>(Journal.Keys)[Journal.Count - 1];
						answer = "90;1;" + (Journal.Count == 0 ? 0 : new List<int>(Journal.Keys)[0]) + ";0;0;" + last + ";";
						lock (sync) online = true;
					}
					else if (f[0] == "80" && f.Length > 1)
					{
						int n;
						if (int.TryParse(f[1], out n) && Journal.ContainsKey(n))
							answer = Journal[n];
						else
						{
							answer = "E000;";
							err = 1;
						}
					}
					else if (f[0] == "16")
						answer = "16;1;" + EcrId + ";";
				}
				lock (sync) s.Send(Frame(set, cop, err, answer));
				Touch();
			}
		}

		private void Touch()
		{
			lock (sync) lastReceived = DateTime.Now;
		}

		private void Keep(string line)
		{
			lock (sync)
			{
				Received.Add(line);
				if (!string.IsNullOrEmpty(LogFile))
					File.AppendAllText(LogFile, line + Environment.NewLine, Encoding.UTF8);
			}
		}

		private void Pusher()
		{
			while (!stopped)
			{
				Thread.Sleep(20);
				lock (sync)
				{
					if (client == null || !online || pushes.Count == 0) continue;
					DateTime now = DateTime.Now;
					if ((now - lastReceived).TotalMilliseconds < quietMs || (now - lastPush).TotalMilliseconds < quietMs) continue;
					byte[] frame = pushes.Dequeue();
					try { client.Send(frame); }
					catch (Exception) { continue; }
					lastPush = now;
					// after a receipt is closed the driver asks for the ECR id, books and asks for the journal state
					quietMs = frame[2] == 0x92 || frame[2] == 0x8F ? 1500 : 300;
				}
			}
		}

		private static int Main(string[] args)
		{
			if (args.Length < 1)
			{
				Console.Error.WriteLine("usage: DatecsRegister <port> [--journal EJfile] [--script file] [--log file] [--id DT000001] [--codepage 1251]");
				return 2;
			}
			var options = new Dictionary<string, string>();
			for (int i = 1; i + 1 < args.Length; i += 2)
				options[args[i]] = args[i + 1];
			string value;
			var register = new Register(int.Parse(args[0]), options.TryGetValue("--id", out value) ? value : "DT000001",
				options.TryGetValue("--codepage", out value) ? int.Parse(value) : 1251);
			if (options.TryGetValue("--log", out value)) register.LogFile = value;
			if (options.TryGetValue("--journal", out value)) register.LoadJournal(value);
			if (options.TryGetValue("--script", out value))
				foreach (string line in File.ReadAllLines(value))
				{
					if (line.Trim().Length < 5 || line.StartsWith("#")) continue;
					register.Push(Convert.ToInt32(line.Substring(0, 2), 16), Convert.ToInt32(line.Substring(3, 2), 16), line.Substring(6));
				}
			register.Start();
			Console.WriteLine("register " + register.EcrId + " on 127.0.0.1:" + args[0] + ", journal records " + register.Journal.Count);
			Thread.Sleep(Timeout.Infinite);
			return 0;
		}
	}
}
