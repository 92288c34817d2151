/*
 * Client holds one device record's settings: serial number, liter, partner, object, server id,
 * record id and two exchange folders. It is shown in a property grid, and ClientConf keeps the
 * same values as a configuration section, stored under the attribute names. For each Client
 * property that carries the provider attribute, the grid's type converter calls
 * DynamicPropertyAttributesProvider, which localizes the labels and then locks or hides fields
 * according to the current DeviceServer. Client fetches that server on the first such call and
 * keeps it for the life of the instance.
 */
using System;
using System.ComponentModel;
using JalreTia.PropertyGridExt;
using System.Drawing.Design;
namespace JalreTia
{
    [TypeConverter(typeof(PropertiesDeluxeTypeConverter))]
    public sealed class Client
    {
        /// <summary>
        /// Null until DynamicPropertyAttributesProvider first runs. It is fetched again on each
        /// call for as long as GlobalData.ServerManager returns null.
        /// </summary>
        private DeviceServer _currentDeviceServer;
        private string _ecrSerialNumber = "";
        private string _liter = "";
        private string _partner = "";
        private string _object = "";
        private string _serverId = "";
        private string _recordId = "";
        private string _exchangeFolderInbox = "";
        private string _exchangeFolderOutbox = "";

        public Client(string ecrSerialNumber, string liter, string serverId,
                    string recordId, string exchangeFolderInbox, string exchangeFolderOutBox)
        {
            _ecrSerialNumber = ecrSerialNumber;
            _liter = liter;
            _serverId = serverId;
            // Only an exact empty string gets a generated id: "x" followed by a new Guid in its
            // default hyphenated form, for example "x" plus 36 characters. A null recordId is not
            // equal to "", so it is stored as null.
            if (recordId == "")
            {
                this._recordId = "x" + System.Guid.NewGuid();
            }
            else
            {
                _recordId = recordId;
            }
            // Only the two folder paths are turned from null into "". The serial number, liter and
            // server id keep a null as given.
            _exchangeFolderInbox = exchangeFolderInbox ?? "";
            _exchangeFolderOutbox = exchangeFolderOutBox ?? "";
        }

        /// <summary>
        /// Passing "" as the record id makes every parameterless Client get a fresh generated
        /// RecordId.
        /// </summary>
        public Client()
            : this("", "", "", "", "", "")
        {
        }

        /// <summary>
        /// Localization of Category and DisplayName runs before the server check, so labels are
        /// translated even when no server is current. Read-only and visibility rules apply only
        /// once a server is known.
        /// </summary>
        public void DynamicPropertyAttributesProvider(PropertyAttributes attributes)
        {
            if (_currentDeviceServer == null) _currentDeviceServer = GlobalData.ServerManager.GetCurrentServer();
            
            attributes.Category = GlobalData.TranslateManager.Localize(attributes.Category);
            attributes.DisplayName = GlobalData.TranslateManager.Localize(attributes.DisplayName);
            if (_currentDeviceServer == null) return;
            // With the Driver interface, the two exchange folders and the serial number stay
            // visible but cannot be edited.
            if ( _currentDeviceServer.Interface == Interfaces.Driver  &&
                (attributes.Name == "ExchangeFolderOutbox" || 
                attributes.Name == "ExchangeFolderInbox" || 
                attributes.Name == "ECRSerialNumber" ) )
            {
                attributes.IsReadOnly = true;
            }

            // Visibility is read by reflection from a bool property on the server, named "_" plus
            // the grid property name. For example, Liter looks up "_Liter". The result is ANDed
            // with the existing flag, so this can hide a property but never shows one that is
            // already hidden. Every property with this provider needs such a bool property on the
            // server class; otherwise GetProperty returns null and the GetValue call throws.
            attributes.IsBrowsable = attributes.IsBrowsable && 
                (bool)_currentDeviceServer.GetType().GetProperty("_" + attributes.Name).GetValue(_currentDeviceServer,null);

        }

        [System.Configuration.ConfigurationPropertyAttribute("ecrSerialNumber")]
        [Category("DeviceInfo")]
        [DisplayName("DeviceSerialNumber")]
        [PropertyOrder(10)]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        public string ECRSerialNumber
        {
            get { return _ecrSerialNumber; }
            set { _ecrSerialNumber = value; }
        }

        [Category("DeviceInfo")]
        [DisplayName("ProductorSign")]
        [PropertyOrder(20)]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [System.Configuration.ConfigurationPropertyAttribute("liter")]
        public string Liter
        {
            get { return _liter; }
            set { _liter = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [System.Configuration.ConfigurationPropertyAttribute("partner")]
        [Category("DeviceInfo")]
        [DisplayName("Partner")]
        [TypeConverter(typeof(PartnerTypeConverter))]
        [PropertyOrder(21)]
        public string Partner
        {
            get { return _partner; }
            set { _partner = value; }
        }

        [PropertyOrder(22)]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("DeviceInfo")]
        [DisplayName("Object")]
        [TypeConverter(typeof(ObjectTypeConverter))]
        [System.Configuration.ConfigurationPropertyAttribute("object")]
        public string Object
        {
            get { return _object; }
            set { _object = value; }
        }

        [DisplayName("Сервер")]
        [System.ComponentModel.Browsable(false)]
        [System.Configuration.ConfigurationPropertyAttribute("serverId")]
        [PropertyOrder(30)]
        public string ServerId
        {
            get
            {
                // A null or empty id is replaced by GlobalData.CurrentSection and written back.
                // The first read therefore fixes the value, and later changes of the current
                // section do not affect this instance.
                if(string.IsNullOrEmpty(_serverId))
                {
                  _serverId = GlobalData.CurrentSection;
                }
                return _serverId;
            }
            set { _serverId = value; }
        }

        [DisplayName("Номер записи")]
        [System.ComponentModel.Browsable(false)]
        [PropertyOrder(40)]
        [System.Configuration.ConfigurationPropertyAttribute("recordId")]
        public string RecordId
        {
            get { return _recordId; }
            set { _recordId = value; }
        }
   
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Editor(typeof(DirectoryNameEditor), typeof(UITypeEditor))]
        [System.Configuration.ConfigurationPropertyAttribute("exchangeFolderInbox")]
        [Category("DeviceInfo")]
        [DisplayName("ExchangeFolderInbox")]
        [PropertyOrder(50)]
        public string ExchangeFolderInbox
        {
            get { return _exchangeFolderInbox; }
            set { _exchangeFolderInbox = value; }
        }

        [System.Configuration.ConfigurationPropertyAttribute("exchangeFolderOutbox")]
        [Editor(typeof(DirectoryNameEditor), typeof(UITypeEditor))]
        [Category("DeviceInfo")]
        [DisplayName("ExchangeFolderOutbox")]
        [PropertyOrder(60)]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        public string ExchangeFolderOutbox
        {
            get { return _exchangeFolderOutbox; }
            set { _exchangeFolderOutbox = value; }
        }

        /// <summary>
        /// The serial number is the text shown wherever the Client is displayed as a string.
        /// </summary>
        public override string ToString()
        {
            return _ecrSerialNumber;
        }
    }

    /// <summary>
    /// Each property reads and writes the section's base indexer under the same key as its
    /// ConfigurationProperty attribute. A value that was never set comes back as null, or whatever
    /// default the configuration system supplies.
    /// </summary>
    public class ClientConf : System.Configuration.ConfigurationSection
    {
        public override string ToString()
        {
            // The section is shown by its stored serial number, so a missing value yields null
            // rather than an empty string.
            return (string) base["ecrSerialNumber"];
        }

        #region Properties

        [System.Configuration.ConfigurationPropertyAttribute("ecrSerialNumber")]
        public string ECRSerialNumber
        {
            get { return (string)base["ecrSerialNumber"]; }
            set { base["ecrSerialNumber"] = value; }
        }

        [System.Configuration.ConfigurationPropertyAttribute("liter")]
        public string Liter
        {
            get { return (string) base["liter"]; }
            set { base["liter"] = value; }

        }

        [System.Configuration.ConfigurationPropertyAttribute("partner")]
        public string Partner
        {
            get { return (string)base["partner"]; }
            set { base["partner"] = value; }
        }

        [System.Configuration.ConfigurationPropertyAttribute("object")]
        public string Object
        {
            get { return (string)base["object"]; }
            set { base["object"] = value; }

        }

        [System.Configuration.ConfigurationPropertyAttribute("serverId")]
        public string ServerId
        {
            get { return (string)base["serverId"]; }
            set { base["serverId"] = value; }
        }

        [System.Configuration.ConfigurationPropertyAttribute("recordId")]
        public string RecordId
        {
            get { return (string)base["recordId"]; }
            set { base["recordId"] = value; }
        }

        [System.Configuration.ConfigurationPropertyAttribute("exchangeFolderInbox")]
        public string ExchangeFolderInbox
        {
            get { return (string)base["exchangeFolderInbox"]; }
            set { base["exchangeFolderInbox"] = value; }
        }

        [System.Configuration.ConfigurationPropertyAttribute("exchangeFolderOutBox")]
        public string ExchangeFolderOutBox
        {
            get { return (string) base["exchangeFolderOutBox"]; }
            set { base["exchangeFolderOutBox"] = value; }
        }

        #endregion
    }
}
