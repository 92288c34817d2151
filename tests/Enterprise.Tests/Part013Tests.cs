using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace Enterprise.Tests
{
    // The register library (013) and its service objects (019) sit in the program's folder, where the library's explorer
    // scans for them in a domain of its own: for the tests that folder is the test's, so they (and what they use that
    // the test's folder lacks) are copied there from out/.
    // The register is the stand-in out/Alpha400Register.exe behind a pseudo-terminal, registered as a HID device.
    public static class Alpha400
    {
        static Assembly library;

        public static Assembly Library
        {
            get
            {
                if (library != null) return library;
                foreach (string dll in Directory.GetFiles(TestHost.Out, "*.dll"))
                {
                    string copy = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Path.GetFileName(dll));
                    bool ours = Path.GetFileName(dll).StartsWith("Lanvarel.") || Path.GetFileName(dll).StartsWith("alpha400") || Path.GetFileName(dll).StartsWith("xlsgen");
                    if (!File.Exists(copy) || ours && File.GetLastWriteTimeUtc(copy) < File.GetLastWriteTimeUtc(dll)) File.Copy(dll, copy, true);
                }
                return library = Assembly.Load("Lanvarel.alpha400Net");
            }
        }

        // A started stand-in register with the goods lines and journal lines given.
        public static dynamic Register(string name, string serial, string firmware, string[] goods = null, string[] journal = null)
        {
            Type t = Assembly.LoadFrom(Path.Combine(TestHost.Out, "Alpha400Register.exe")).GetType("Alpha400Register.Register");
            dynamic r = Activator.CreateInstance(t, "/tmp/p013" + name, serial, firmware);
            foreach (string g in goods ?? new string[0]) r.AddPlu(g);
            if (journal != null) r.AddJournal(journal);
            r.Start();
            return r;
        }

        // The service object the explorer picks for the register at /tmp/p013<name>, opened with the password.
        public static dynamic Open(string name, string password = "000400")
        {
            SynchronizationContext.SetSynchronizationContext(new WindowsFormsSynchronizationContext());
            dynamic explorer = Activator.CreateInstance(Library.GetType("Lanvarel.alpha400Net.EcrExplorer"));
            foreach (dynamic info in explorer.GetDevices())
                if (((string)info.HardwarePath).EndsWith("/p013" + name))
                {
                    dynamic device = explorer.CreateInstance(info);
                    device.Password = password;
                    device.Open();
                    return device;
                }
            throw new InvalidOperationException("no register " + name);
        }

        // Runs a job of the device on its worker and waits for it, as the plug-in does.
        public static void Run(object target, Action job)
        {
            dynamic device = target;
            job();
            DateTime end = DateTime.Now.AddSeconds(60);
            while ((bool)device.IsBusy && DateTime.Now < end) { Application.DoEvents(); Thread.Sleep(5); }
            Application.DoEvents();
        }

        public static string[] Goods(object register) => ((List<string>)((dynamic)register).Goods()).ToArray();

        public static readonly string[] Shop = { "4600000000017;Soap;2.50;1;1", "4600000000024;Tea;4.00;2;2" };

        public static readonly string[] Day =
        {
            "receipt sale 7 2024-06-15 10:25 1", "item 4600000000017 2 4.50", "item 4600000000024 1 4.00", "cash 8.50",
            "receipt refund 8 2024-06-15 10:40 1", "item 4600000000024 1 4.00",
            "receipt sale 9 2024-06-15 11:00 1", "item 4600000000017 1 2.50 cancel", "dept 3 1.00",
            "report z 1 2024-06-15 20:00",
        };
    }

    // Part 013: finding the register, picking its service object by firmware, the exchange and its refusals.
    public class Part013Tests
    {
        [Fact]
        public void ExplorerOpensTheRegisterWithTheServiceObjectOfItsFirmware()
        {
            dynamic reg = Alpha400.Register("a", "000000012345", "1.0.43");
            try
            {
                dynamic device = Alpha400.Open("a");
                Assert.Equal("alpha400Net_1_0_43", device.GetType().Name);
                Assert.Equal("000000012345", (string)device.SerialNum);
                Assert.Equal(new Version(1, 0, 43), (Version)device.FwVersion);
                device.Close();
            }
            finally { reg.Stop(); }
        }

        [Fact]
        public void UnknownFirmwareGetsTheFallbackThatRefusesEveryJob()
        {
            dynamic reg = Alpha400.Register("b", "000000000002", "1.0.99");
            try
            {
                dynamic device = Alpha400.Open("b", null);
                Assert.Equal("alpha400Net_Default", device.GetType().Name);
                Exception e = Assert.ThrowsAny<Exception>(() => { device.ReadPLU(); });
                Assert.Contains("сервис недоступен", e.Message);
            }
            finally { reg.Stop(); }
        }

        [Fact]
        public void WrongPasswordIsRefusedAndNothingIsReadWithoutIt()
        {
            dynamic reg = Alpha400.Register("c", "000000000003", "1.0.60", Alpha400.Shop);
            try
            {
                Exception e = Assert.ThrowsAny<Exception>(() => { Alpha400.Open("c", "000999"); });
                Assert.Equal("Неверный пароль.", e.Message);
                dynamic device = Alpha400.Open("c", null);
                Alpha400.Run((object)device, () => device.ReadPLU());
                Assert.Null(device.EcrPLU);
                Assert.Contains("04 6", string.Join("|", (List<string>)reg.Received));
            }
            finally { reg.Stop(); }
        }
    }
}
