/*
 * Builds and runs DeviceServer objects from the server sections of the shared configuration. Each
 * server section names a serverType, which GlobalData.ServerDictionary maps to a class. That class
 * is created through its parameterless constructor, filled by RefreshServerData, and stored in
 * GlobalData.ServerCollection, which the other methods search by ServerId. Starting a server stops
 * it if it is running, may pass a license check, recopies its settings from configuration and,
 * unless the check is refused, calls StartWorking. Lookups by id that find no server fall back to
 * AddServer, so they can grow the collection from configuration.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Configuration;
using System.Windows.Forms;
using System.Reflection;

namespace JalreTia
{
  public class ServerManager
  {
    private SectionManager sm;
    public ServerManager()
    {
      // Replaces the shared list, so servers held in any earlier list are no longer reachable
      // through GlobalData.
      GlobalData.ServerCollection = new List<DeviceServer>();
      // GlobalData.SectionManager must already be assigned, because LoadServers below enumerates
      // its sections through Initialize.
      sm = GlobalData.SectionManager;
      LoadServers();
    }
    #region Initializing Methods

    public void Initialize()
    {
      foreach (ConfigurationSection cs in sm.Sections())
      {
        // Sections whose type defines a serverName property are treated as server sections; client
        // sections are passed over.
        if (cs.ElementInformation.Properties["serverName"] != null)
        {
          if (cs.ElementInformation.Properties["serverType"].Value.ToString() != "")
          {
            Type type;
            // A serverType with no entry in ServerDictionary is skipped without notice.
            if (GlobalData.ServerDictionary.TryGetValue(cs.ElementInformation.Properties["serverType"].Value.ToString(), out type))
            {
              Type[] types = new Type[0];
              // Looks up the public parameterless constructor; ci.Invoke(null) then creates the
              // instance.
              ConstructorInfo ci = type.GetConstructor(types);
              DeviceServer newServer = (DeviceServer)ci.Invoke(null);
              ServerSectionConfig sectionConfig = (ServerSectionConfig)cs;
              RefreshServerData(sectionConfig, newServer);
              GlobalData.ServerCollection.Add(newServer);
            }
          }
        }
      }
    }
    public void InitializeServer(string serverId)
    {
      // Recopies configuration into the first server with this id; if no server has the id,
      // nothing changes.
      ServerSectionConfig ssc = (ServerSectionConfig)GlobalData.Config.GetSection(serverId);

      foreach (DeviceServer server in GlobalData.ServerCollection)
      {
        if (server.ServerId == serverId)
        {
          RefreshServerData(ssc, server);
          break;
        }
      }
    }
    #endregion
    #region Server Control Methods

    public void RestartServers()
    {
      foreach (DeviceServer server in GlobalData.ServerCollection)
      {
        // Only servers that are currently running are restarted; stopped ones stay stopped.
        if (server.Started)
        {
          StopServer(server.ServerId);
          StartServer(server.ServerId);
        }
      }
    }
    public void LoadServers()
    {
      GlobalData.ServerCollection.Clear();
      Initialize();
      // Starts only servers with AutoStart set, whereas ReloadServers starts all of them.
      StartServers(false);

    }
    public void ReloadServers()
    {
      // Servers are stopped before the list is cleared, because after Clear they can no longer be
      // found by id.
      StopServers();
      GlobalData.ServerCollection.Clear();

      Initialize();
      StartServers(true);
    }

    public void ReloadServer(string serverId)
    {
      StopServer(serverId);
      InitializeServer(serverId);
      // StartServer repeats the stop and reinitialization itself, and it falls back to AddServer
      // if the id is not in the collection.
      StartServer(serverId);
    }
    public DeviceServer AddServer(string serverId)
    {
      Type type;
      DeviceServer newServer = null;

      // Returns null for an empty id, a missing section, an empty serverType or a type not in
      // ServerDictionary. Otherwise the new server is appended and returned.
      if (String.IsNullOrEmpty(serverId)) return null;
      ServerSectionConfig sectionConfig = (ServerSectionConfig)GlobalData.Config.GetSection(serverId);
      if (sectionConfig == null) return null;
      if (sectionConfig.ElementInformation.Properties["serverType"].Value.ToString() != "")
      {
        if (GlobalData.ServerDictionary.TryGetValue(sectionConfig.ElementInformation.Properties["serverType"].Value.ToString(), out type))
        {
          Type[] types = new Type[0];
          ConstructorInfo ci = type.GetConstructor(types);
          DeviceServer ds = (DeviceServer)ci.Invoke(null);
          ServerSectionConfig ssc = sectionConfig;
          RefreshServerData(ssc, ds);
          GlobalData.ServerCollection.Add(ds);
          newServer = ds;
        }
      }
      return newServer;
    }
    public void RemoveServer(string serverId)
    {
      foreach (DeviceServer server in GlobalData.ServerCollection)
      {
        if (server.ServerId == serverId)
        {
          StopServer(serverId);
          GlobalData.ServerCollection.Remove(server);
          // The break is required: removing from the list inside foreach would make the next
          // enumeration step throw InvalidOperationException. Only the first server with this id
          // is removed.
          break;
        }
      }
    }
    #endregion
    #region Refreshing Methods

    public void RefreshServerData(ServerSectionConfig ssc, DeviceServer ds)
    {
      // Copies the section's settings into the server one by one; Initialize is called only at the
      // end, after all fields are set.
      ds.AutoStart = ssc.AutoStart;
      ds.Clients = ssc.Clients;
      ds.DataBits = ssc.DataBits;

      ds.Enabled = ssc.Enabled;
      ds.Interface = ssc.Interface;
      ds.IPAddress = ssc.IPAddress;
      ds.IPPort = ssc.IPPort;
      ds.MACAddress = ssc.MACAddress;

      ds.Parity = ssc.Parity;
      ds.ServerName = ssc.ServerName;
      ds.ServerId = ssc.ServerId;
      ds.ServerType = ssc.ServerType;
      ds.Started = ssc.Started;
      ds.StopBit = ssc.StopBit;

      ds.RequestInterval = ssc.RequestInterval;
      ds.UsePrefixes = ssc.UsePrefixes;
      ds.UseSuffixes = ssc.UseSuffixes;
      ds.UseTerminatorKey = ssc.UseTerminatorKey;
      ds.Prefix = ssc.Prefix;

      ds.Suffix = ssc.Suffix;
      ds.TerminatorKey = ssc.TerminatorKey;
      ds.UseExtraSymbols = ssc.UseExtraSymbols;
      ds.UseEnter = ssc.UseEnter;

      ds.TimeToSendData = ssc.TimeToSendData;
      ds.TimeToGetData = ssc.TimeToGetData;
      ds.StartTypeGetData = ssc.StartTypeGetData;
      ds.StartTypeSendData = ssc.StartTypeSendData;
      ds.SymbolFilterType = ssc.SymbolFilterType;
      ds.GlobalExchangeFolder = ssc.GlobalExchangeFolder;
      ds.GlobalExchangeFolderIn = ssc.GlobalExchangeFolderIn;
      ds.GlobalExchangeFolderOut = ssc.GlobalExchangeFolderOut;

      ds.FTPServerAddress = ssc.FTPServerAddress;
      ds.FTPServerPort = ssc.FTPServerPort;
      ds.UserLogin = ssc.UserLogin;
      ds.UserPassword = ssc.UserPassword;
      ds.GoodsIDField = ssc.GoodsIDField;

      ds.GoodsGroup = ssc.GoodsGroup;
      ds.StartDate = ssc.StartDate;
      ds.EndDate = ssc.EndDate;
      ds.GoodsGroupList = ssc.GoodsGroupList;
      ds.DocumentTypesList = ssc.DocumentTypesList;

      ds.HTTPAddress = ssc.HTTPAddress;
      ds.HTTPPort = ssc.HTTPPort;
      ds.DecimalPlaces = ssc.DecimalPlaces;
      ds.PartnersGroupsList = ssc.PartnersGroupsList;
      ds.PartnerIDField = ssc.PartnerIDField;

      ds.MeasureUnit = ssc.MeasureUnit;
      ds.KIDField = ssc.KIDField;
      ds.UsePredictorKey = ssc.UsePredictorKey;
      ds.PredictorKey = ssc.PredictorKey;
      ds.PredictorKeyCount = ssc.PredictorKeyCount;

      ds.TerminatorKeyCount = ssc.TerminatorKeyCount;
      ds.UseInternalID = ssc.UseInternalID;
      ds.ServerObject = ssc.ServerObject;
      ds.ServerObject1 = ssc.ServerObject1;
      ds.ImageFolder = ssc.ImageFolder;
      ds.TextFolder = ssc.TextFolder;
      ds.UsePricesWithVAT = ssc.UsePricesWithVAT;
      ds.MIPrice = ssc.MIPrice;
      ds.AlternativeUnload = ssc.AlternativeUnload;
      // Mago Specific.
      ds.DriverID = ssc.DriverID;
      ds.InstallationPath = ssc.InstallationPath;
      ds.Company = ssc.Company;
      ds.ProducerKey = ssc.ProducerKey;
      ds.MagoApplication = ssc.MagoApplication;
      // Mifare Specific.
      ds.Usability = ssc.Usability;
      ds.DocumentType = ssc.DocumentType;
      ds.FileType = ssc.FileType;
      ds.ReplacementString = ssc.ReplacementString;
      ds.ReplacingString = ssc.ReplacingString;
      ds.ServerPartner = ssc.ServerPartner;
      // Common Fields.
      ds.Option1 = ssc.Option1;
      ds.Option2 = ssc.Option2;
      ds.Option3 = ssc.Option3;

      ds.StringOption0 = ssc.StringOption0;
      ds.StringOption1 = ssc.StringOption1;
      ds.StringOption2 = ssc.StringOption2;
      ds.StringOption3 = ssc.StringOption3;
      ds.StringOption4 = ssc.StringOption4;
      ds.StringOption5 = ssc.StringOption5;
      ds.StringOption6 = ssc.StringOption6;
      ds.StringOption7 = ssc.StringOption7;
      ds.StringOption8 = ssc.StringOption8;
      ds.StringOption9 = ssc.StringOption9;

      ds.MailTo = ssc.MailTo;
      ds.MailFrom = ssc.MailFrom;
      ds.IDString = ssc.IDString;

      ds.OptionList = ssc.OptionList;
      ds.OptionList1 = ssc.OptionList1;
      ds.OptionList2 = ssc.OptionList2;

      ds.BoolOption0 = ssc.BoolOption0;
      ds.BoolOption1 = ssc.BoolOption1;
      ds.BoolOption2 = ssc.BoolOption2;
      ds.BoolOption3 = ssc.BoolOption3;
      ds.BoolOption4 = ssc.BoolOption4;
      ds.BoolOption5 = ssc.BoolOption5;
      ds.BoolOption6 = ssc.BoolOption6;
      ds.BoolOption7 = ssc.BoolOption7;
      ds.BoolOption8 = ssc.BoolOption8;
      ds.BoolOption9 = ssc.BoolOption9;
      ds.MifareAuthorizationKey = ssc.MifareAuthorizationKey;
      ds.MifareBlockNumber = ssc.MifareBlockNumber;
      // Particular Fields.
      if (String.IsNullOrEmpty(ssc.ServerEncoding))
      {
        // When no encoding is configured, code page 1251 is described as "EncodingName
        // (HeaderName, CodePage)" and written back into the section itself, so a later save of the
        // configuration stores it too.
        System.Text.Encoding encoding1251 = System.Text.Encoding.GetEncoding(1251);
        ssc.ServerEncoding = encoding1251.EncodingName + " (" +
                             encoding1251.HeaderName + ", " +
                             encoding1251.CodePage.ToString() + ")";
      }
      ds.ServerEncoding = ssc.ServerEncoding;
      // Each numeric setting is converted inside its own try. Any conversion error gives a fixed
      // fallback instead of stopping the copy: start index 1, length 0, port 1, and 30 for both
      // intervals.
      try { ds.StringStartIndex = Convert.ToInt32(ssc.StringStartIndex); }
      catch { ds.StringStartIndex = 1; }

      try { ds.StringLengthOut = Convert.ToInt32(ssc.StringLengthOut); }
      catch { ds.StringLengthOut = 0; }
      // The first three characters of the baud rate's text are dropped before parsing; for
      // example, the text "abc19200" yields 19200. Shorter or non-numeric text falls back to 9600.
      try { ds.BaudRate = Convert.ToInt32(ssc.BaudRate.ToString().Substring(3)); }
      catch { ds.BaudRate = 9600; }
      try { ds.PortNumber = Convert.ToInt32(ssc.PortNumber); }
      catch { ds.PortNumber = 1; }
      try { ds.SendDataInterval = Convert.ToInt32(ssc.SendDataInterval); }
      catch { ds.SendDataInterval = 30; }
      try { ds.GetDataInterval = Convert.ToInt32(ssc.GetDataInterval); }
      catch { ds.GetDataInterval = 30; }
      // Runs after every assignment above, so the server initializes against the complete set of
      // settings.
      ds.Initialize();
    }
    public void UpdateConfig(string serverId)
    {
      ServerSectionConfig ssc = (ServerSectionConfig)GlobalData.Config.GetSection(serverId);
      // The server whose values are copied is the one named by GlobalData.CurrentSection, not one
      // looked up by serverId. Nothing is saved here; the change stays in the in-memory section.
      DeviceServer ds = GetCurrentServer();
      RefreshConfigData(ssc, ds);
    }
    public void RefreshConfigData(ServerSectionConfig ssc, DeviceServer ds)
    {
      // Only DriverID and Interface flow back from the server into configuration.
      ssc.DriverID = ds.DriverID;
      ssc.Interface = ds.Interface;
    }
    #endregion
    #region Server Starting Methods

    public void StartServers(bool allServers)
    {
      // With allServers false, only AutoStart servers start; with true, each server in the
      // collection starts.
      foreach (DeviceServer ds in GlobalData.ServerCollection)
        if (ds.AutoStart || allServers)
        {
          StartServer(ds.ServerId);
        }
    }
    public void StartServer(string serverId)
    {
      bool serverWasStarted = false;
      bool _checkLicense = true;

      // Every server with this id is handled, not just the first. A running server is stopped
      // first, and a license check runs only when the server requires one. A refused check leaves
      // the server stopped but still counts it as found, so no new server is added.
      foreach (DeviceServer newServer in GlobalData.ServerCollection)
      {
        DeviceServer curServer = newServer;
        if (curServer.ServerId == serverId)
        {
          if (curServer.Started)
          {
            StopServer(serverId);
          }
          if (curServer.LicenseRequired)
          {
            _checkLicense = CheckLicense(curServer.ExtendedLicenseRequired);
          }
          // Settings are recopied from configuration on every start, so edits saved since the last
          // start take effect.
          InitializeServer(serverId);
          serverWasStarted = true;
          if (_checkLicense)
          {
            curServer.StartWorking();
          }
        }
      }
      if (serverWasStarted) return;
      // When no server with this id exists yet, AddServer creates it from configuration and
      // appends it, so the last element of the collection is that new server. A null return means
      // there is no usable section, and nothing starts.
      if (AddServer(serverId) == null) return;
      InitializeServer(serverId);
      if (GlobalData.ServerCollection.Count > 0)
      {
        DeviceServer curServer = GlobalData.ServerCollection[GlobalData.ServerCollection.Count - 1];
        if (_checkLicense)
        {
          curServer.StartWorking();
        }
      }
    }

    ///-------------------------------------------------------------------------
    /// <summary>
    ///  Метод для вывода окна регистрации программы. 
    /// </summary>
    /// <param name="extended">Параметр отображения расширенной версии лицензии.</param>
    /// <returns>
    ///   <b>true</b> - Регистрация прошла нормально;
    ///   <b>false</b> - Регистрация прошла неверно.
    /// </returns>
    ///-------------------------------------------------------------------------
    private bool CheckLicense(bool extended)
    {
      // Returns false only when status -1 or -2 opens the license form and the user cancels it.
      // Statuses 0 and 1 only offer the form and leave the result true, and any other status
      // returns true without showing anything.
      bool result = true;
      switch (LicenseForm.GetLicenseStatus())
      {
        case -1:
          {
            LicenseForm licenseForm = new LicenseForm();
            if (licenseForm.ShowDialog() == DialogResult.Cancel) result = false;
            break;
          }
        case -2:
          {
            LicenseForm licenseForm = new LicenseForm(true);
            if (licenseForm.ShowDialog() == DialogResult.Cancel) result = false;
            break;
          }
        case 0:
          {
            if (extended)
            {
              if (MessageBox.Show(GlobalData.TranslateManager.Localize("MB_TRIALVERSIONExtended"),
                GlobalData.TranslateManager.Localize("MBC_INFORMATION"), MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk,
                MessageBoxDefaultButton.Button1) == DialogResult.Yes)
              {
                LicenseForm licenseForm = new LicenseForm();
                licenseForm.ShowDialog();
              }
            }
            else
            {
              if (MessageBox.Show(GlobalData.TranslateManager.Localize("MB_TRIALVERSION"),
                GlobalData.TranslateManager.Localize("MBC_INFORMATION"), MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk,
                MessageBoxDefaultButton.Button1) == DialogResult.Yes)
              {
                LicenseForm licenseForm = new LicenseForm();
                licenseForm.ShowDialog();
              }
            }
            break;
          }
        case 1:
          {
            // Status 1 shows the offer only for the extended license, while status 0 shows it in
            // both cases with a different message text.
            if (extended)
            {
              if (MessageBox.Show(GlobalData.TranslateManager.Localize("MB_TRIALVERSIONExtended"),
                GlobalData.TranslateManager.Localize("MBC_INFORMATION"), MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk,
                MessageBoxDefaultButton.Button1) == DialogResult.Yes)
              {
                LicenseForm licenseForm = new LicenseForm();
                licenseForm.ShowDialog();
              }
            }
            break;
          }
      }

      return result;
    }
    #endregion
    #region Server Stopping Methods

    public void StopServers()
    {
      // Stops each server, whether or not it is running.
      foreach (DeviceServer ds in GlobalData.ServerCollection)
        ds.StopWorking();
    }
    public void StopServer(string serverId)
    {
      foreach (DeviceServer ds in GlobalData.ServerCollection)
        if (ds.ServerId == serverId) ds.StopWorking();
    }
    #endregion
    #region Getting DeviceServer Objects' Methods

    public bool IsServerStarted(string serverId)
    {
      // Reports the state of the first server with this id; an unknown id gives false without
      // creating anything.
      foreach (DeviceServer ds in GlobalData.ServerCollection)
        if (ds.ServerId == serverId) return ds.Started;
      return false;
    }
    public DeviceServer GetServer(string serverId)
    {
      foreach (DeviceServer currentServer in GlobalData.ServerCollection)
        if (currentServer.ServerId == serverId) return currentServer;
      // Falls back to building the server from configuration, so this call can add to
      // ServerCollection; it returns null when no usable section exists.
      return AddServer(serverId);
    }
    public DeviceServer GetCurrentServer()
    {
      DeviceServer server = GetServer(GlobalData.CurrentSection);
      // Initialize runs again on each call, even for a server that RefreshServerData has already
      // initialized.
      if (server != null) server.Initialize();
      return server;
    }
    #endregion
    #region Initializing DeviceServer Method

    private void ConfigureDeviceServer(BackgroundWorker deviceServer)
    {
      deviceServer.ProgressChanged += DeviceServerProgressChanged;
      deviceServer.RunWorkerCompleted += DeviceServerRunWorkerCompleted;
    }
    private void DeviceServerProgressChanged(object sender, ProgressChangedEventArgs e) { }
    private void DeviceServerRunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e) { }
    #endregion
  }
}
