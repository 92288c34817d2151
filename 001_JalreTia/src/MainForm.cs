using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace JalreTia
{
    // The host's main window: the configured servers, the settings grid of the selected one
    // and the commands that drive ServerManager and SectionManager.
    public class MainForm : Form
    {
        private readonly ListView serverList = new ListView();
        private readonly PropertyGrid propertyGrid = new PropertyGrid();
        private readonly MenuStrip menu = new MenuStrip();
        private readonly List<DeviceServer> subscribed = new List<DeviceServer>();

        public MainForm()
        {
            Text = "Utility Center";
            Size = new Size(900, 560);
            serverList.Dock = DockStyle.Left;
            serverList.Width = 440;
            serverList.View = View.Details;
            serverList.FullRowSelect = true;
            serverList.MultiSelect = false;
            serverList.HideSelection = false;
            serverList.SelectedIndexChanged += delegate { ShowSelected(); };
            propertyGrid.Dock = DockStyle.Fill;
            propertyGrid.PropertyValueChanged += delegate { SaveSelected(); };
            Controls.Add(propertyGrid);
            Controls.Add(serverList);
            Controls.Add(menu);
            MainMenuStrip = menu;
            Translate();
            RefreshList();
        }

        private static string L(string key)
        {
            return GlobalData.TranslateManager.Localize(key);
        }

        public string SelectedId
        {
            get { return serverList.SelectedItems.Count == 0 ? null : (string)serverList.SelectedItems[0].Tag; }
        }

        private ToolStripMenuItem Item(string key, EventHandler click)
        {
            return new ToolStripMenuItem(L(key), null, click) { Name = key };
        }

        // Captions and menus in the language of the Culture setting.
        public void Translate()
        {
            serverList.Columns.Clear();
            serverList.Columns.Add(L("ServerName"), 120);
            serverList.Columns.Add(L("ServerType"), 110);
            serverList.Columns.Add(L("Started"), 90);
            serverList.Columns.Add(L("Description"), 200);

            ToolStripMenuItem manage = Item("Manage", null);
            manage.DropDownItems.AddRange(new ToolStripItem[] {
                Item("New", delegate { NewServer(); }),
                Item("Delete", delegate { DeleteServer(SelectedId); }),
                new ToolStripSeparator(),
                Item("Start", delegate { if (SelectedId != null) GlobalData.ServerManager.StartServer(SelectedId); RefreshList(); }),
                Item("Stop", delegate { if (SelectedId != null) GlobalData.ServerManager.StopServer(SelectedId); RefreshList(); }),
                Item("StartAll", delegate { GlobalData.ServerManager.StartServers(true); RefreshList(); }),
                Item("StopAll", delegate { GlobalData.ServerManager.StopServers(); RefreshList(); }),
                Item("RestartAll", delegate { GlobalData.ServerManager.RestartServers(); RefreshList(); }),
                new ToolStripSeparator(),
                Item("Exit", delegate { Close(); }) });

            ToolStripMenuItem language = Item("Language", null);
            foreach (string culture in GlobalData.TranslateManager.supportedCultures.Keys)
            {
                string c = culture;
                language.DropDownItems.Add(new ToolStripMenuItem(c, null, delegate { SetCulture(c); }) { Name = c });
            }
            ToolStripMenuItem settings = Item("Settings", null);
            settings.DropDownItems.AddRange(new ToolStripItem[] {
                Item("DeviceProperties", delegate { DeviceServer ds = Selected(); if (ds != null) ds.ConfigServer(); propertyGrid.Refresh(); }),
                Item("Driver", delegate { DeviceServer ds = Selected(); if (ds != null) ds.OpenDriverSettings(); }),
                language,
                Item("Licensing", delegate { new LicenseForm().ShowDialog(this); }) });

            menu.Items.Clear();
            menu.Items.Add(manage);
            menu.Items.Add(settings);
        }

        public void SetCulture(string culture)
        {
            GlobalData.UpdateProperty("Culture", GlobalData.TranslateManager.supportedCultures[culture].Name);
            Translate();
            RefreshList();
            // the grid's names and categories are taken in the language of the moment
            propertyGrid.Refresh();
        }

        private DeviceServer Selected()
        {
            return SelectedId == null ? null : GlobalData.ServerManager.GetServer(SelectedId);
        }

        // One row per configured server, kept current through the servers' events.
        public void RefreshList()
        {
            if (InvokeRequired)
            {
                BeginInvoke(new MethodInvoker(RefreshList));
                return;
            }
            string selected = SelectedId;
            serverList.BeginUpdate();
            serverList.Items.Clear();
            foreach (DeviceServer ds in GlobalData.ServerCollection)
            {
                if (!subscribed.Contains(ds))
                {
                    ds.ServerActiveStateChanged += ServerChanged;
                    ds.ServerMessageChanged += ServerChanged;
                    ds.ServerStopped += ServerChanged;
                    subscribed.Add(ds);
                }
                ListViewItem item = new ListViewItem(new string[] {
                    ds.ServerName, ds.ServerType, L(ds.ServerActiveState.ToString()), ds.ServerMessage });
                item.Tag = ds.ServerId;
                serverList.Items.Add(item);
                item.Selected = ds.ServerId == selected;
            }
            serverList.EndUpdate();
        }

        private void ServerChanged(object sender, EventArgs args)
        {
            if (IsHandleCreated) RefreshList();
        }

        private void ShowSelected()
        {
            if (SelectedId == null) return;
            GlobalData.CurrentSection = SelectedId;
            propertyGrid.SelectedObject = GlobalData.Config.GetSection(SelectedId);
        }

        private void SaveSelected()
        {
            string id = GlobalData.CurrentSection;
            GlobalData.SectionManager.UpdateInfo(id);
            if (GlobalData.ServerManager.IsServerStarted(id))
                GlobalData.ServerManager.ReloadServer(id);
            else
                GlobalData.ServerManager.InitializeServer(id);
            RefreshList();
            // the settings that the change turns on or off (DynamicPropertyAttributesProvider)
            propertyGrid.Refresh();
        }

        private void NewServer()
        {
            using (Form dialog = new Form())
            {
                ComboBox types = new ComboBox { Dock = DockStyle.Top, DropDownStyle = ComboBoxStyle.DropDownList };
                types.Items.AddRange(new List<string>(GlobalData.ServerDictionary.Keys).ToArray());
                // the server's name, the type's name unless the user gives another
                TextBox name = new TextBox { Dock = DockStyle.Top };
                types.SelectedIndexChanged += delegate { if (!name.Modified) name.Text = (string)types.SelectedItem; };
                Button ok = new Button { Text = L("Ok"), DialogResult = DialogResult.OK, Dock = DockStyle.Bottom };
                dialog.Text = L("New");
                dialog.ClientSize = new Size(320, 84);
                dialog.Controls.Add(name);
                dialog.Controls.Add(types);
                dialog.Controls.Add(ok);
                dialog.AcceptButton = ok;
                if (types.Items.Count > 0) types.SelectedIndex = 0;
                if (dialog.ShowDialog(this) == DialogResult.OK && types.SelectedItem != null)
                    AddServer((string)types.SelectedItem, name.Text);
            }
        }

        // A new section of the chosen type and name, saved to the settings file and listed.
        public string AddServer(string serverType, string serverName)
        {
            string id = "Server" + DateTime.Now.Ticks;
            GlobalData.SectionManager.CreateSection(id, serverName);
            GlobalData.CurrentSection = id;
            ServerSectionConfig section = (ServerSectionConfig)GlobalData.Config.GetSection(id);
            section.ServerType = serverType;
            GlobalData.SectionManager.UpdateInfo(id);
            RefreshList();
            foreach (ListViewItem item in serverList.Items)
                item.Selected = (string)item.Tag == id;
            return id;
        }

        public void DeleteServer(string id)
        {
            if (id == null) return;
            GlobalData.ServerManager.RemoveServer(id);
            GlobalData.SectionManager.DeleteSection(id);
            propertyGrid.SelectedObject = null;
            RefreshList();
        }
    }
}
