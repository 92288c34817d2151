/*
 * Keeps the shared configuration in step with the application's servers and devices by adding,
 * removing and saving named sections. Client sections (ClientConf) are named by the device's
 * record id, and server sections (ServerSectionConfig) are named by the server id. Every create
 * checks first whether the name is present, so an existing section is never replaced.
 * RefreshConfig brings the client sections of the server named by GlobalData.CurrentSection into
 * line with GlobalData.CurrentClientCollection, then saves the whole file.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Windows.Forms;

namespace JalreTia
{
  public class SectionManager
  {
    // Links to outer objects storage.
    private readonly Configuration _config = GlobalData.Config;
    // Methods.
    public void CreateSection(string sectionId, string _ecrSN, string _liter, string _serverId, string _recordId, string _partner, string _object, string inbox, string outbox)
    {
      // Only ConfigurationErrorsException is caught and shown in a message box; other exceptions
      // reach the caller. A sectionId that already exists skips the add and leaves the stored
      // values untouched.
      try
      {
        if (_config.Sections[sectionId] == null)
        {
          ClientConf cs = new ClientConf { Liter = _liter, ECRSerialNumber = _ecrSN, Partner = _partner, Object = _object, ServerId = _serverId, RecordId = _recordId, ExchangeFolderInbox = inbox, ExchangeFolderOutBox = outbox };
          // ForceSave makes the section be written on the next save even if none of its values
          // were changed.
          cs.SectionInformation.ForceSave = true;
          _config.Sections.Add(sectionId, cs);
          UpdateInfo(sectionId);
        }
      }
      catch (ConfigurationErrorsException e)
      {
        MessageBox.Show(e.Message);
      }
    }
    public void CreateSection(Client client)
    {
      try
      {
        if (_config.Sections[client.RecordId] == null)
        {
          ClientConf cs = new ClientConf { Liter = client.Liter, ECRSerialNumber = client.ECRSerialNumber, Partner = client.Partner, Object = client.Object, ServerId = client.ServerId, RecordId = client.RecordId, ExchangeFolderInbox = client.ExchangeFolderInbox, ExchangeFolderOutBox = client.ExchangeFolderOutbox };
          cs.SectionInformation.ForceSave = true;
          _config.Sections.Add(client.RecordId, cs);
          UpdateInfo(client.RecordId);
        }
      }
      catch (ConfigurationErrorsException e)
      {
        MessageBox.Show(e.Message);
      }
    }
    public void CreateSection(string sectionId, string sectionName)
    {
      try
      {
        if (_config.Sections[sectionId] == null)
        {
          ServerSectionConfig ss = new ServerSectionConfig { ServerName = sectionName, ServerId = sectionId };
          ss.SectionInformation.ForceSave = true;
          _config.Sections.Add(sectionId, ss);
          UpdateInfo(sectionId);
        }
      }
      catch (ConfigurationErrorsException e)
      {
        MessageBox.Show(e.Message);
      }
    }
    public void DeleteSection(string sectionId)
    {
      _config.Sections.Remove(sectionId);
      _config.Save(ConfigurationSaveMode.Full);
      ConfigurationManager.RefreshSection(sectionId);
    }
    public ConfigurationSection SectionHandle(string sectionId)
    {
      return _config.GetSection(sectionId);
    }
    public void UpdateInfo(string sectionId)
    {
      // Minimal mode writes only changed properties. RefreshSection drops the cached copy, so the
      // next read through ConfigurationManager sees the saved data.
      _config.Save(ConfigurationSaveMode.Minimal);
      ConfigurationManager.RefreshSection(sectionId);
    }
    public ConfigurationSectionCollection Sections()
    {
      return _config.Sections;
    }
    public void RefreshConfig()
    {
      List<string> toRemove = new List<string>();
      foreach (ConfigurationSection cs in Sections())
      {
        // A section whose type defines an ecrSerialNumber property is treated as a client section;
        // for other section types the lookup returns null and they are skipped.
        if (cs.ElementInformation.Properties["ecrSerialNumber"] != null)
        {
          
            if (cs.ElementInformation.Properties["serverId"].Value.ToString() == GlobalData.CurrentSection )
            {
              try
              {
                // the section's name is its device's record id (Mono names no section added since the file was read)
                toRemove.Add(cs.ElementInformation.Properties["recordId"].Value.ToString());
              }
              catch (Exception e)
              {
                MessageBox.Show(e.Message);
              }
            }
        }
      }
      // Example: the current server S1 has sections for devices A and B, and the collection holds
      // B and C. A is removed here, B is kept and updated below, and C is created below.
      foreach (var s in toRemove)
      {
        // Mono goes on returning a removed section and adds none under its name: a device still listed keeps its section
        if (GlobalData.CurrentClientCollection.Exists(c => c.RecordId == s)) continue;
        _config.Sections.Remove(s);
      }
      foreach (Client client in GlobalData.CurrentClientCollection)
      {
        // This adds and saves a section only for a device that has none. For an existing section
        // the call does nothing, and the assignments that follow overwrite its fields. ServerId
        // and RecordId are not reassigned, so an existing section keeps the values it was created
        // with.
        CreateSection(client.RecordId, client.ECRSerialNumber, client.Liter, client.ServerId, client.RecordId, client.Partner, client.Object, client.ExchangeFolderInbox, client.ExchangeFolderOutbox);  
        ClientConf cs = (ClientConf)_config.Sections[client.RecordId];
        cs.ECRSerialNumber = client.ECRSerialNumber;
        cs.Liter = client.Liter;
        cs.Partner = client.Partner;
        cs.Object = client.Object;
        cs.ExchangeFolderInbox = client.ExchangeFolderInbox;
        cs.ExchangeFolderOutBox = client.ExchangeFolderOutbox;
      }
      // a full save, as in DeleteSection, leaves the removed sections out under Mono
      _config.Save(ConfigurationSaveMode.Full);
      
    }
    public void ClearAll()
    {
      // Removes every section, client and server alike, then saves.
      _config.Sections.Clear();
      _config.Save(ConfigurationSaveMode.Minimal);
    }
    
    
  }
}
