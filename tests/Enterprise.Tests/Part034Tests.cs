using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using JalreTia;
using JalreTia.Managers;
using Xunit;

namespace Enterprise.Tests
{
    // Part 034: the serial reader against the stand-in reader (out/SerialScanner.exe) on a pseudo-terminal linked as
    // COM<n> in the working folder (serial ports on pseudo-terminals open under Mono with out/libptymodem.so preloaded).
    // Typing into the active window needs Windows: here the keys handed to the window are in the program log.
    public class Part034Tests
    {
        // The reader set as the settings grid would (the grid's defaults, Interface as given), then changed by set.
        static DeviceServer Server(int port, Interfaces kind, Action<DeviceServer> set)
        {
            TestHost.Start();
            DeviceServer s = TestHost.Plugin("SerialReader.dll", "Reader/Scanner");
            s.ServerName = "p034";
            s.Interface = kind;
            s.PortNumber = port;
            s.BaudRate = 9600;
            s.DataBits = 8;
            s.Parity = System.IO.Ports.Parity.None;
            s.StopBit = System.IO.Ports.StopBits.One;
            s.RequestInterval = 100;
            s.Prefix = s.Suffix = s.ReplacementString = s.ReplacingString = "<Default>";
            s.UseExtraSymbols = s.UseEnter = true;
            s.StringStartIndex = 1;
            s.TerminatorKeyCount = s.PredictorKeyCount = 1;
            set(s);
            return s;
        }

        // Runs the reader on COM<port> in a temporary working folder, the stand-in reader sending codes; gives the keys
        // handed to the active window ("F2 X A ... Enter"), one string a code.
        static List<string> Typed(Interfaces kind, Action<DeviceServer> set, params string[] codes)
        {
            int port = 340;
            TestHost.Start();
            string cwd = Directory.GetCurrentDirectory(), folder = Path.Combine(Path.GetTempPath(), "p034" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            Directory.SetCurrentDirectory(folder);
            Type t = Assembly.LoadFrom(Path.Combine(TestHost.Out, "SerialScanner.exe")).GetType("SerialScanner.Scanner");
            dynamic reader = Activator.CreateInstance(t, "COM" + port);
            DeviceServer server = Server(port, kind, set);
            long from = File.Exists(Logger.LogFilePath) ? new FileInfo(Logger.LogFilePath).Length : 0;
            try
            {
                reader.Start();
                server.StartWorking();
                List<string> typed = new List<string>();
                int seen = 0;
                foreach (string code in codes)
                {
                    reader.Send(code);
                    DateTime end = DateTime.Now.AddSeconds(10), quiet = DateTime.MaxValue;
                    int count = seen;
                    while (DateTime.Now < end && DateTime.Now < quiet)
                    {
                        Application.DoEvents();
                        Thread.Sleep(10);
                        int now = Keys(from).Count;
                        if (now != count) { count = now; quiet = DateTime.Now.AddMilliseconds(500); }
                    }
                    typed.Add(string.Join(" ", Keys(from).Skip(seen)));
                    seen = count;
                }
                return typed;
            }
            finally
            {
                server.StopWorking();
                reader.Stop();
                Directory.SetCurrentDirectory(cwd);
                Directory.Delete(folder, true);
            }
        }

        // The keys and texts handed to the window since the log had the given length.
        static List<string> Keys(long from)
        {
            using (FileStream f = new FileStream(Logger.LogFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                f.Seek(from, SeekOrigin.Begin);
                const string mark = "needs Windows): ";
                return new StreamReader(f).ReadToEnd().Split('\n').Where(l => l.Contains("SerialReader.Hook") && l.Contains(mark))
                    .Select(l => l.Substring(l.IndexOf(mark) + mark.Length).Trim().Replace("key ", "").Replace("text ", "")).ToList();
            }
        }

        [Fact]
        public void EachCodeReadIsFilteredAndHandedToTheWindowBetweenPrefixAndSuffix()
        {
            List<string> typed = Typed(Interfaces.Serial, s =>
            {
                s.SymbolFilterType = SymbolFilterTypes.AlphaNumeric;
                s.UsePrefixes = s.UseSuffixes = true;
                s.Prefix = "<KeyF2>X";
                s.Suffix = "<Sleep5>Y";
            }, "ab-12", "9Z");

            Assert.Equal(new[] { "F2 X A B D1 D2 Y Enter", "F2 X D9 Z Y Enter" }, typed);
        }

        [Fact]
        public void InHexModeTheCodeIsReplacedCutAndReadAsANumber()
        {
            List<string> typed = Typed(Interfaces.SerialHex, s =>
            {
                s.ReplacementString = "^FF";
                s.ReplacingString = "<Default>";
                s.StringStartIndex = 2;
                s.StringLengthOut = 3;
                s.AlternativeUnload = true;
                s.UseTerminatorKey = true;
                s.TerminatorKey = System.Windows.Forms.Keys.Tab;
                s.UseEnter = false;
            }, "\u00FF\u0001\u00A2\u0003");

            // 01 A2 03 0D 0A without the leading FF: "01A2030D0A", from the 2nd character 3 long: "1A2" = 418
            Assert.Equal(new[] { "D4 D1 D8 Tab" }, typed);
        }

        [Fact]
        public void ClientAndUserPrefixesComeFromTheLightProgramsSettings()
        {
            string light = Path.Combine(Path.GetTempPath(), "p034light" + Guid.NewGuid().ToString("N")) + "/";
            Directory.CreateDirectory(light);
            File.WriteAllLines(light + "LiteApp.config", new[] { "[PrefixUsers]", "Value=U", "[PrefixClients]", "Value = C" });
            using (Microsoft.Win32.RegistryKey k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@"Software\Telbebex\Warehouse Pro Light"))
                k.SetValue("Install Path", light);
            try
            {
                List<string> typed = Typed(Interfaces.Serial, s =>
                {
                    s.SymbolFilterType = SymbolFilterTypes.Numeric;
                    s.UsePrefixes = true;
                    s.Prefix = "<Client><CHR75><User>";
                }, "7");
                Assert.Equal(new[] { "C K U D7 Enter" }, typed);
            }
            finally
            {
                Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(@"Software\Telbebex\Warehouse Pro Light");
                Directory.Delete(light, true);
            }
        }

        [Fact]
        public void AnUnknownKeyNameInThePrefixIsLeftOut()
        {
            List<string> typed = Typed(Interfaces.Serial, s =>
            {
                s.SymbolFilterType = SymbolFilterTypes.Numeric;
                s.UsePrefixes = true;
                s.Prefix = "<KeyNoSuchKey>X";
            }, "7a7");

            Assert.Equal(new[] { "X D7 D7 Enter" }, typed);
        }

        [Fact]
        public void AMissingPortIsReportedAndTheReaderStops()
        {
            DeviceServer server = Server(349, Interfaces.Serial, s => { });
            List<string> boxes = TestHost.Answer(DialogResult.OK, () => server.StartWorking());
            Assert.Single(boxes);
            Assert.False(server.Started);
        }
    }
}
