using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Configuration;
using System.Drawing.Design;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Windows.Forms.Design;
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

        static MainForm StartHost(params string[] plugins)
        {
            TestHost.NewDatabase();
            string drivers = Path.Combine(Application.StartupPath, "DeviceDrivers");
            Directory.CreateDirectory(drivers);
            foreach (string dll in plugins.Concat(new[] { PluginDll }))
                File.Copy(Path.Combine(TestHost.Out, "DeviceDrivers", dll), Path.Combine(drivers, dll), true);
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
                string id = form.AddServer(PluginType, PluginType);
                PropertyGrid grid = form.Controls.OfType<PropertyGrid>().Single();
                string settings = string.Join(",", TestHost.GridItems(grid).Select(i => i.Label));
                form.SetCulture("ru");
                Assert.Equal("ru-RU", GlobalData.GetApplicationProperty("Culture", "en"));
                Assert.Equal(GlobalData.TranslateManager.Localize("StartAll"), Caption(form, "StartAll"));
                Assert.NotEqual("Start all", Caption(form, "StartAll"));
                Assert.NotEqual(settings, string.Join(",", TestHost.GridItems(grid).Select(i => i.Label)));
                form.SetCulture("en");
                form.DeleteServer(id);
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

        // Opens the device list of the grid's server in its editor, as the grid's button does, after edit has changed
        // the list (as the user does in the editor), and closes the editor with the button named.
        static void EditDevices(PropertyGrid grid, string button, Action<List<Client>> edit)
        {
            GridItem devices = TestHost.GridItems(grid).Single(i => i.PropertyDescriptor.Name == "Clients");
            List<Client> list = (List<Client>)devices.Value;
            edit(list);
            Func<Control, IEnumerable<Control>> all = null;
            all = c => new[] { c }.Concat(c.Controls.Cast<Control>().SelectMany(all));
            var services = new ServiceContainer();
            services.AddService(typeof(IWindowsFormsEditorService), all(grid).OfType<IWindowsFormsEditorService>().Single());
            Timer timer = new Timer { Interval = 100 };
            timer.Tick += delegate
            {
                foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList())
                    all(f).OfType<Button>().Single(b => b.Text == button).PerformClick();
            };
            timer.Start();
            using (timer)
                ((UITypeEditor)devices.PropertyDescriptor.GetEditor(typeof(UITypeEditor))).EditValue((ITypeDescriptorContext)devices, services, list);
        }

        [Fact]
        public void DevicesEditedInTheGridAreSavedAndReadAfterRestart()
        {
            // a plug-in with a device list
            string[] mercury = { "IncotexMercuryECROffline.dll", "MercuryCOM.dll" };
            string id;
            using (MainForm form = StartHost(mercury))
            {
                id = form.AddServer("Incotex Mercury ECR Offline", "Till 2");
                PropertyGrid grid = form.Controls.OfType<PropertyGrid>().Single();
                EditDevices(grid, "OK", list => { list.Add(new Client("A1", "", "", "", "", "")); list.Add(new Client("B2", "", "", "", "", "")); });
                // a device kept in the list keeps its settings section; one taken out loses it
                EditDevices(grid, "OK", list => { list.RemoveAll(c => c.ECRSerialNumber == "B2"); list[0].Partner = list[0].Object = "Default"; });
            }
            using (MainForm form = StartHost(mercury))
            {
                List<Client> devices = ((ServerSectionConfig)GlobalData.Config.GetSection(id)).Clients;
                Assert.Equal(new[] { "A1 Default Default " + id }, devices.Select(c => c.ECRSerialNumber + " " + c.Partner + " " + c.Object + " " + c.ServerId));
                GlobalData.SectionManager.DeleteSection(devices[0].RecordId);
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
