using System;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using JalreTia;
using Microsoft.Win32;
using Xunit;

namespace Enterprise.Tests
{
    // The host's jobs: start with its plug-ins and window, keep servers in the settings file, drive them,
    // language, licence gate, command line.
    public class HostTests
    {
        // A plug-in of the tree that requires the licence, copied where the host looks for plug-ins.
        const string PluginDll = "DatecsDP500Plus.dll";
        const string PluginType = "Datecs DP 500+";

        static MainForm StartHost()
        {
            TestHost.NewDatabase();
            string drivers = Path.Combine(Application.StartupPath, "DeviceDrivers");
            Directory.CreateDirectory(drivers);
            File.Copy(Path.Combine(TestHost.Out, "DeviceDrivers", PluginDll), Path.Combine(drivers, PluginDll), true);
            GlobalData.Instance(new string[0]);
            GlobalData.UpdateProperty("Culture", "en-US");
            MainForm form = new MainForm();
            form.Show();
            return form;
        }

        static string Caption(MainForm form, string key)
        {
            foreach (ToolStripMenuItem top in form.MainMenuStrip.Items)
                foreach (ToolStripItem item in top.DropDownItems)
                    if (item.Name == key) return item.Text;
            return null;
        }

        [Fact]
        public void StartListsPluginTypesAndShowsTheWindowInTheChosenLanguage()
        {
            using (MainForm form = StartHost())
            {
                Assert.Contains(PluginType, GlobalData.ServerDictionary.Keys);
                Assert.Equal("Start all", Caption(form, "StartAll"));
                form.SetCulture("ru");
                Assert.Equal("ru-RU", GlobalData.GetApplicationProperty("Culture", "en"));
                Assert.Equal(GlobalData.TranslateManager.Localize("StartAll"), Caption(form, "StartAll"));
                Assert.NotEqual("Start all", Caption(form, "StartAll"));
                form.SetCulture("en");
            }
        }

        [Fact]
        public void NewServerIsSavedAndListedAgainAfterRestart()
        {
            string id;
            using (MainForm form = StartHost())
            {
                id = form.AddServer(PluginType, "Till 1");
                ServerSectionConfig section = (ServerSectionConfig)GlobalData.Config.GetSection(id);
                section.IPAddress = "127.0.0.1";
                section.UseExtraSymbols = true;
                section.BaudRate = BaudRates.bps19200;
                GlobalData.SectionManager.UpdateInfo(id);
            }
            Assert.Contains(id, File.ReadAllText(GlobalData.Config.FilePath));

            using (MainForm form = StartHost())
            {
                DeviceServer server = GlobalData.ServerCollection.Find(s => s.ServerId == id);
                Assert.Equal("Till 1", server.ServerName);
                Assert.Equal("127.0.0.1", server.IPAddress);
                Assert.True(server.UseExtraSymbols);
                Assert.Equal(19200, server.BaudRate);
                form.DeleteServer(id);
            }
            Assert.DoesNotContain("<" + id + " ", File.ReadAllText(GlobalData.Config.FilePath));
            StartHost().Dispose();
            Assert.DoesNotContain(GlobalData.ServerCollection, s => s.ServerId == id);
        }

        [Fact]
        public void AGridChangeShowsTheSettingsItTurnsOn()
        {
            using (MainForm form = StartHost())
            {
                string id = form.AddServer(PluginType, PluginType);
                PropertyGrid grid = form.Controls.OfType<PropertyGrid>().Single();
                Assert.Contains("IPAddress", TestHost.GridSettings(grid));
                Assert.DoesNotContain("GlobalExchangeFolderIn", TestHost.GridSettings(grid));
                ((ServerSectionConfig)grid.SelectedObject).Interface = Interfaces.File;
                // as the grid does after the user's edit
                typeof(PropertyGrid).GetMethod("OnPropertyValueChanged", BindingFlags.NonPublic | BindingFlags.Instance)
                    .Invoke(grid, new object[] { new PropertyValueChangedEventArgs(grid.SelectedGridItem, Interfaces.Network) });
                Assert.Contains("GlobalExchangeFolderIn", TestHost.GridSettings(grid));
                Assert.DoesNotContain("IPAddress", TestHost.GridSettings(grid));
                form.DeleteServer(id);
            }
        }

        [Fact]
        public void ServersStartAndStopThroughTheLicenceGate()
        {
            using (MainForm form = StartHost())
            {
                string id = form.AddServer(PluginType, PluginType);
                DeviceServer server = GlobalData.ServerManager.GetServer(id);
                // a trial or an expired licence: the host asks; cancelling blocks only an expired one
                int status = LicenseForm.GetLicenseStatus();
                Assert.True(status == 0 || status == -1);
                TestHost.Answer(DialogResult.Cancel, () => GlobalData.ServerManager.StartServers(true));
                Assert.Equal(status == 0, server.ServerActiveState != ServerActiveState.Stopped);
                GlobalData.ServerManager.StopServers();
                Assert.Equal(ServerActiveState.Stopped, server.ServerActiveState);
                Assert.False(server.Started);
                form.DeleteServer(id);
            }
        }

        [Fact]
        public void LicenceDialogRefusesANumber()
        {
            StartHost().Dispose();
            LicenseForm.GetLicenseStatus();
            using (LicenseForm form = new LicenseForm())
            {
                form.Show();
                for (int i = 1; i <= 5; i++)
                    ((TextBox)typeof(LicenseForm).GetField("txtLN" + i, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form)).Text = "12345";
                var seen = TestHost.Answer(DialogResult.OK, () =>
                    typeof(LicenseForm).GetMethod("btnOK_Click", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(form, new object[] { null, EventArgs.Empty }));
                Assert.Equal(new[] { GlobalData.TranslateManager.Localize("MBC_ATTENTION") }, seen);
                Assert.NotEqual(DialogResult.OK, form.DialogResult);
            }
            Assert.NotEqual(1, LicenseForm.GetLicenseStatus());
        }

        [Fact]
        public void CommandLineIsParsedWithDefaults()
        {
            StartupParameters p = new StartupParameters(new[] { "-servername:Till 1", "-startdate:2026-01-02", "plain", "-flag" });
            Assert.Equal("Till 1", p.ServerName);
            Assert.Equal("2026-01-02", p.StartDate);
            Assert.Equal(DateTime.Now.ToString("yyyy-MM-dd"), p.EndDate);
            Assert.Equal("NoServer", new StartupParameters(new string[0]).ServerName);
        }

        [Fact]
        public void LocalizeFallsBackToTheKeyAndMapsTextBackToIt()
        {
            StartHost().Dispose();
            DictionaryResource tr = GlobalData.TranslateManager;
            Assert.Equal("No such key", tr.Localize("No such key"));
            Assert.Equal("StartAll", tr.Localize("Start all"));
            GlobalData.UpdateProperty("Culture", "de");
            Assert.Equal("Start all", tr.Localize("StartAll"));
            GlobalData.UpdateProperty("Culture", "en-US");
        }
    }
}
