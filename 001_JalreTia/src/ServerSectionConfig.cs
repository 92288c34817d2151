/*
 * Stores one server's settings as named attributes of a configuration section, and also serves as
 * the object a property grid edits. Almost every property reads and writes the section indexer
 * under a string key. For each property the grid asks DynamicPropertyAttributesProvider for the
 * category, display name, visibility and read-only state. These come from the selected interface,
 * the current device server from GlobalData.ServerManager, and that server's boolean feature flags
 * read by reflection. Setting ServerType replaces the current device server and resets interface,
 * serial, port and document-type defaults from it. Clients is rebuilt on every read from the other
 * sections in the shared SectionManager whose serverId matches this one.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Windows.Forms;
using System.IO.Ports;
using JalreTia.PropertyGridExt;
using System.Linq;
using System.Net;
using System.ComponentModel;
using System.Drawing.Design;
using System.IO;

namespace JalreTia
{
    /// <summary>
    /// Settings are declared in one of two ways. Either a property carries [ConfigurationProperty]
    /// and uses the same key in its indexer, or a private or non-browsable property only declares
    /// the key while a public property with the designer attributes reads and writes it. For
    /// example, BaudRateData declares baudRateData and BaudRate uses it. Indexer keys must match a
    /// declared key exactly, including case; UserLogin is the one key here that starts with a
    /// capital letter.
    /// </summary>
    [TypeConverter(typeof(PropertiesDeluxeTypeConverter))]
    public class ServerSectionConfig : ConfigurationSection
    {
        #region Variables

        //configuration file
        private SectionManager csm = GlobalData.SectionManager;
        //server
        private DeviceServer _currentDeviceServer;
        /// <summary>
        /// One list object that the Clients getter clears and refills in place. Lists it returned
        /// earlier, including the one put in GlobalData.CurrentClientCollection, change with it.
        /// The setter swaps in a different instance, which the next read clears and refills in the
        /// same way.
        /// </summary>
        private List<Client> _clients = new List<Client>();

        #endregion

        #region Constructors

        /// <summary>
        /// Both values go through the indexer, so they live in the section's stored attributes
        /// rather than in fields and are saved with the section.
        /// </summary>
        public ServerSectionConfig(string newServerName, string newServerId)
        {
            this.ServerName = newServerName;
            this.ServerId = newServerId;
        }
        /// <summary>
        /// Produces a section with empty id and name. The configuration system creates section
        /// instances through a parameterless constructor, so this overload is needed when sections
        /// are loaded from a file.
        /// </summary>
        public ServerSectionConfig()
            : this("", "")
        {
        }

        #endregion

        #region Designer

        /// <summary>
        /// Receives the attribute set of one property and edits it in place. Categories get a
        /// numeric prefix before the localized name so that alphabetical category sorting shows
        /// General (1.0.), then interface and exchange-rule groups (2.0., 2.1., 3.0.), extra
        /// symbols (3.1.), Security (4.0.) and the 5.0. group. Visibility is decided in three
        /// steps: the category switch below, an SMTP override, then an AND with the device server's
        /// own flag for this property.
        /// </summary>
        public void DynamicPropertyAttributesProvider(PropertyAttributes attributes)
        {
            // The lookup runs only while no server is cached. The result can still be null when
            // ServerManager has no current server, and most branches below then hide the property.
            if (_currentDeviceServer == null)
                _currentDeviceServer = GlobalData.ServerManager.GetCurrentServer();

            // A running server makes every property read-only. The OR keeps properties already
            // marked read-only, such as ServerName, read-only while stopped.
            attributes.IsReadOnly = Started || attributes.IsReadOnly;
            switch (attributes.Category)
            {
                case "General":
                    attributes.Category = "1.0." + GlobalData.TranslateManager.Localize(attributes.Category);
                    // ServerId, ServerName and ServerType skip the visibility rules and keep their
                    // declared browsability, so a server type can be chosen before any device
                    // server exists.
                    if ((attributes.Name != "ServerId") && (attributes.Name != "ServerName") && (attributes.Name != "ServerType"))
                    {
                        if (attributes.Name == "Clients")
                        {
                            if (_currentDeviceServer != null)
                            {
                                // The device list appears only for multi-device servers and only
                                // while editable. IsReadOnly already includes Started here, so the
                                // list is hidden whenever the server runs.
                                attributes.IsBrowsable = _currentDeviceServer.MultiDevice && !attributes.IsReadOnly;
                            }
                            else
                            {
                                attributes.IsBrowsable = false;
                            }
                        }
                        else
                        {
                            // Any other General property, for example AutoStart, LastUpdateTime or
                            // DriverID, needs a known device server.
                            attributes.IsBrowsable = !(_currentDeviceServer == null);
                        }
                    }
                    break;
                case "ExtraSymbols":
                    // Starts from the UseExtraSymbols switch, and is hidden without a server. For
                    // the six names below, the inner switch replaces that value with their own
                    // switch alone. For example, Suffix with UseSuffixes true stays visible even
                    // when UseExtraSymbols is false.
                    attributes.IsBrowsable = (_currentDeviceServer == null) ? false : UseExtraSymbols;
                    attributes.Category = "3.1." + GlobalData.TranslateManager.Localize(attributes.Category);
                    switch (attributes.Name)
                    {
                        case "Suffix":
                            attributes.IsBrowsable = UseSuffixes;
                            break;
                        case "Prefix":
                            attributes.IsBrowsable = UsePrefixes;
                            break;
                        // TerminatorKey and TerminatorKeyCount share one switch, so turning on
                        // UseTerminatorKey reveals both. PredictorKey and its count work the same
                        // way with UsePredictorKey.
                        case "TerminatorKey":
                            attributes.IsBrowsable = UseTerminatorKey;
                            break;
                        case "TerminatorKeyCount":
                            attributes.IsBrowsable = UseTerminatorKey;
                            break;
                        case "PredictorKey":
                            attributes.IsBrowsable = UsePredictorKey;
                            break;
                        case "PredictorKeyCount":
                            attributes.IsBrowsable = UsePredictorKey;
                            break;
                    }
                    break;
                case "InfoExchangeRules":
                    attributes.IsBrowsable = _currentDeviceServer != null;
                    // Driver and File interfaces get prefix 2.0., which sorts this group ahead of
                    // the 2.1. interface group. Every other interface gets 3.0. and places the
                    // exchange rules after the interface settings.
                    if (Interface != Interfaces.Driver && Interface != Interfaces.File)
                    {
                        attributes.Category = "3.0." + GlobalData.TranslateManager.Localize(attributes.Category);
                    }
                    else
                    {
                        attributes.Category = "2.0." + GlobalData.TranslateManager.Localize(attributes.Category);
                    }
                    // Time fields follow their start type. ExactDateTime shows the full date-time,
                    // EveryDayAtExactTime shows only the time of day, and Cycle shows the
                    // interval. For example, StartTypeSendData = Cycle shows SendDataInterval and
                    // hides TimeToSendData and OnlyTimeToSendData; WithServerStart hides all
                    // three.
                    switch (attributes.Name)
                    {
                        case "TimeToSendData":
                            attributes.IsBrowsable = StartTypeSendData == StartTypes.ExactDateTime;
                            break;
                        case "OnlyTimeToSendData":
                            attributes.IsBrowsable = StartTypeSendData == StartTypes.EveryDayAtExactTime;
                            break;
                        case "TimeToGetData":
                            attributes.IsBrowsable = StartTypeGetData == StartTypes.ExactDateTime;
                            break;
                        case "OnlyTimeToGetData":
                            attributes.IsBrowsable = StartTypeGetData == StartTypes.EveryDayAtExactTime;
                            break;
                        case "SendDataInterval":
                            attributes.IsBrowsable = StartTypeSendData == StartTypes.Cycle;
                            break;
                        case "GetDataInterval":
                            attributes.IsBrowsable = StartTypeGetData == StartTypes.Cycle;
                            break;
                        case "GlobalExchangeFolder":
                            // Requires a server and a chosen ServerType, then follows the server's
                            // _Interface flag. The final reflection step also checks
                            // _GlobalExchangeFolder.
                            attributes.IsBrowsable = (_currentDeviceServer == null) ? false : (ServerType == "") ? false : _currentDeviceServer._Interface;
                            break;
                        case "GlobalExchangeFolderIn":
                            // The separate in and out folders appear only for the File interface.
                            attributes.IsBrowsable = Interface == Interfaces.File;
                            break;
                        case "GlobalExchangeFolderOut":
                            attributes.IsBrowsable = Interface == Interfaces.File;
                            break;
                        case "KIDField":
                            // KIDField appears only while MeasureUnit is Consumer. Changing
                            // MeasureUnit therefore changes which fields the grid offers the next
                            // time it queries attributes.
                            attributes.IsBrowsable = MeasureUnit == GoodsUnits.Consumer;
                            break;
                    }
                    break;
                case "Security":
                    // Login and password are hidden for the File interface and for servers without
                    // a ServerType.
                    attributes.IsBrowsable = (_currentDeviceServer == null) ? false : (ServerType == "") ? false : Interface != Interfaces.File;
                    attributes.Category = "4.0." + GlobalData.TranslateManager.Localize(attributes.Category);
                    break;
                case "Mago.Net":
                    attributes.Category = "5.0." + GlobalData.TranslateManager.Localize(attributes.Category);
                    // This group needs both a device server and a non-empty ServerType.
                    attributes.IsBrowsable = (_currentDeviceServer == null) ? false : (ServerType != "");
                    break;
                // Other categories are treated as interface groups. A property is shown when its
                // category name contains the selected interface's name and a ServerType is set.
                // For example, with Interface = Serial, PortNumber, BaudRate and UseExtraSymbols
                // (category Serial) are shown, while Network and HTTP fields are not.
                default:
                    if ((attributes.Category.Length > 4) && (Interface.ToString().Length > 4))
                        attributes.IsBrowsable = (attributes.Category.Substring(0, 5) == Interface.ToString().Substring(0, 5)) && (ServerType != "");
                    else
                        attributes.IsBrowsable = (attributes.Category == Interface.ToString()) && (ServerType != "");
                    attributes.IsBrowsable = (attributes.Category.Contains(Interface.ToString())) && (ServerType != "");
                    if (attributes.IsBrowsable)
                    {
                        // Visible interface properties are regrouped under one heading made of the
                        // localized word Interface and the localized interface name, with prefix
                        // 2.1. Hidden ones keep their raw category.
                        attributes.Category = "2.1." + GlobalData.TranslateManager.Localize("Interface") + " " + GlobalData.TranslateManager.Localize(Interface.ToString());
                    }
                    break;
            }
            // Without a server the display name is translated by the general translator. Otherwise
            // it uses the translator registered in GlobalTranslateManager under the server's
            // ToString text, so the same property can carry server-specific wording.
            attributes.DisplayName = (_currentDeviceServer == null) ? GlobalData.TranslateManager.Localize(attributes.DisplayName) : GlobalData.GlobalTranslateManager[_currentDeviceServer.ToString()].Localize(attributes.DisplayName);
            // With no device server there is no feature flag to consult, so the visibility chosen
            // above stands as is.
            if (_currentDeviceServer == null) return;

            //it's not there because:
            //- it supports SMTP (the same as http/https)
            if ((Interface == Interfaces.SMTP) &&
                ((attributes.Name == "HTTPPort") ||
                (attributes.Name == "HTTPAddress") ||
                (attributes.Name == "MailTo") ||
                (attributes.Name == "MailFrom"))) attributes.IsBrowsable = true;
            // Final gate. The device server's type must expose a public bool property named after
            // this property with a leading underscore. For example, BaudRate stays visible only if
            // _BaudRate on the current server is true. This step can only hide, never reveal. A
            // name with no such member makes GetProperty return null and the call throws, and a
            // non-bool member fails the cast.
            Type type = _currentDeviceServer.GetType();
            attributes.IsBrowsable = attributes.IsBrowsable && (bool)type.GetProperty(String.Format("_{0}", attributes.Name)).GetValue(_currentDeviceServer, null);
        }

        #endregion

        #region inherited NON HIDDEN properties
        /// <summary>
        /// The base ConfigurationElement and section members are redeclared with new only to attach
        /// Browsable(false), so the grid does not list them; each simply forwards to the base.
        /// </summary>
        [Browsable(false)]
        public new ElementInformation ElementInformation
        {
            get
            {
                return base.ElementInformation;
            }
        }

        [Browsable(false)]
        public new ConfigurationLockCollection LockAllAttributesExcept
        {
            get
            {
                return base.LockAllAttributesExcept;
            }
        }

        [Browsable(false)]
        public new SectionInformation SectionInformation
        {
            get
            {
                return base.SectionInformation;
            }
        }

        [Browsable(false)]
        public new ConfigurationLockCollection LockAttributes
        {
            get
            {
                return base.LockAttributes;
            }
        }

        [Browsable(false)]
        public new ConfigurationLockCollection LockElements
        {
            get
            {
                return base.LockElements;
            }
        }

        /// <summary>
        /// Unlike the others, this one forwards the setter as well, so code holding this type can
        /// still change the lock through it.
        /// </summary>
        [Browsable(false)]
        public new bool LockItem
        {
            get
            {
                return base.LockItem;
            }
            set
            {
                base.LockItem = value;
            }
        }

        [Browsable(false)]
        public new ConfigurationLockCollection LockAllElementsExcept
        {
            get
            {
                return base.LockAllElementsExcept;
            }
        }

        #endregion

        #region Server Properties

        /// <summary>
        /// Category General, so the grid shows it only when a device server is known and that
        /// server's _LastUpdateTime flag is true.
        /// </summary>
        [Category("General")]
        [DisplayName("LastUpdateTime")]
        [ConfigurationProperty("lastUpdateTime")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [PropertyOrder(110)]
        public DateTime LastUpdateTime
        {
            get { return (DateTime)this["lastUpdateTime"]; }
            set { this["lastUpdateTime"] = value; }
        }

        /// <summary>
        /// Not routed through the provider, so Browsable(false) keeps it hidden. Started and the
        /// Clients filter both key on this value, so it must match the serverId stored in client
        /// sections.
        /// </summary>
        [ConfigurationProperty("serverId", DefaultValue = "")]
        [Category("General")]
        [DisplayName("ServerId")]
        [ReadOnly(true)]
        [PropertyOrder(5)]
        [Browsable(false)]
        public string ServerId
        {
            get { return (String)this["serverId"]; }
            set { this["serverId"] = value; }
        }

        /// <summary>
        /// ReadOnly(true) makes the OR in the provider keep it read-only even when the server is
        /// stopped.
        /// </summary>
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("ServerName")]
        [Category("General")]
        [ReadOnly(true)]
        [PropertyOrder(10)]
        [ConfigurationProperty("serverName", DefaultValue = "")]
        public string ServerName
        {
            get { return (String)this["serverName"]; }
            set { this["serverName"] = value; }
        }

        /// <summary>
        /// The converter supplies the choices. The setter below has side effects on many other
        /// settings, so assigning this property is not a plain store.
        /// </summary>
        [TypeConverter(typeof(ServerTypeConverter))]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("ServerType")]
        [Category("General")]
        [ConfigurationProperty("serverType")]
        [PropertyOrder(20)]
        public string ServerType
        {
            get { return (String)this["serverType"]; }
            set
            {
                // The value is stored first. Then the current device server is removed from
                // ServerManager by its id and fetched again, and every default below comes from
                // the server GetCurrentServer returns after that removal.
                this["serverType"] = value;

                _currentDeviceServer = GlobalData.ServerManager.GetCurrentServer();
                GlobalData.ServerManager.RemoveServer(_currentDeviceServer.ServerId);
                _currentDeviceServer = GlobalData.ServerManager.GetCurrentServer();

                // Resets to the first supported interface, which also changes which interface
                // group the grid shows. A server whose SupportedInterfaces list is empty makes
                // this index throw.
                Interface = _currentDeviceServer.SupportedInterfaces[0];
                BaudRate = _currentDeviceServer.DefaultBaudRate;
                RequestInterval = _currentDeviceServer.DefaultRequestInterval;
                // IPPort and FTPServerPort both take DefaultPort, so the network and SFTP ports
                // start equal after a type change.
                IPPort = _currentDeviceServer.DefaultPort;
                FTPServerPort = _currentDeviceServer.DefaultPort;
                // Cleared before the early return, so a server without document types ends with an
                // empty list instead of keeping the previous server's entries.
                DocumentTypesList = "";
                if (_currentDeviceServer.DocumentTypes == null) return;
                for (int i = 0; i < _currentDeviceServer.DocumentTypes.Count; i++)
                {
                    MIOperation typeI = _currentDeviceServer.DocumentTypes[i];
                    // Each document type is translated with the server's own translator. Empty
                    // translations are skipped, and every kept entry ends with ';'. For example,
                    // two types translated as A and B give A;B;.
                    if (!String.IsNullOrEmpty(GlobalData.GlobalTranslateManager[_currentDeviceServer.ToString()].Localize(typeI.ToString())))
                        DocumentTypesList = DocumentTypesList + GlobalData.GlobalTranslateManager[_currentDeviceServer.ToString()].Localize(typeI.ToString()) + ";";
                }
                
            }
        }

        /// <summary>
        /// Only declares the interfaceData key to the configuration system and stays hidden.
        /// Interface reads and writes that key through the indexer, not this auto-property's
        /// storage.
        /// </summary>
        [PropertyOrder(30)]
        [ConfigurationProperty("interfaceData")]
        [Browsable(false)]
        public Interfaces InterfaceData { get; set; }

        /// <summary>
        /// Drives most visibility choices in DynamicPropertyAttributesProvider: category prefixes,
        /// which interface group is shown, and the File and SMTP special cases. The ServerType
        /// setter overwrites it.
        /// </summary>
        [TypeConverter(typeof(InterfaceTypeConverter))]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("Interface")]
        [PropertyOrder(30)]
        [Category("General")]
        [DefaultValue(Interfaces.Serial)]
        public Interfaces Interface
        {
            get { return (Interfaces)this["interfaceData"]; }
            set { this["interfaceData"] = value; }
        }

        /// <summary>
        /// Hidden and not routed through the provider, so only code can change it; nothing in this
        /// class reads it.
        /// </summary>
        [Category("General")]
        [ConfigurationProperty("enabled", DefaultValue = false)]
        [DisplayName("Enabled")]
        [Browsable(false)]
        public bool Enabled
        {
            get { return (bool)this["enabled"]; }
            set { this["enabled"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [TypeConverter(typeof(BooleanTypeConverter))]
        [Category("General")]
        [DisplayName("Started")]
        [DefaultValue(false)]
        [ReadOnly(true)]
        [PropertyOrder(90)]
        [ConfigurationProperty("started", DefaultValue = false)]
        public bool Started
        {
            // When a ServerManager exists, the live state is asked for by ServerId. The stored
            // started attribute is used only when GlobalData.ServerManager is null. With no
            // setter, the grid cannot change it, and the provider locks all other properties while
            // it is true.
            get
            {
                if (GlobalData.ServerManager != null)
                {
                    return GlobalData.ServerManager.IsServerStarted(ServerId);
                }

                return (bool)this["started"];
            }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [TypeConverter(typeof(BooleanTypeConverter))]
        [Category("General")]
        [DisplayName("AutoStart")]
        [DefaultValue(false)]
        [ConfigurationProperty("autoStart", DefaultValue = false)]
        [PropertyOrder(50)]
        public bool AutoStart
        {
            get { return (bool)this["autoStart"]; }
            set { this["autoStart"] = value; }
        }

        [Editor(typeof(ExtendedPropertiesCollectionEditor), typeof(UITypeEditor))]
        [TypeConverter(typeof(CollectionTypeConverter))]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [PropertyOrder(80)]
        [DisplayName("Devices")]
        [Category("General")]
        public List<Client> Clients
        {
            // Scans every section in csm. Sections with an ecrSerialNumber property count as
            // client records and are kept when their serverId text equals this ServerId. For
            // example, two client sections carrying this server's id and one carrying another give
            // a list of two. Each kept section must also hold liter, recordId, partner, object,
            // exchangeFolderInbox and exchangeFolderOutBox (capital B in the key), all non-null,
            // because each value is read with ToString.
            get
            {
                _clients.Clear();
                foreach (ConfigurationSection cs in csm.Sections())
                {
                    if (cs.ElementInformation.Properties["ecrSerialNumber"] != null)
                    {
                        if (cs.ElementInformation.Properties["serverId"].Value.ToString() == this.ServerId)
                        {
                            Client client = new Client()
                            {
                                ECRSerialNumber = cs.ElementInformation.Properties["ecrSerialNumber"].Value.ToString(),
                                Liter = cs.ElementInformation.Properties["liter"].Value.ToString(),
                                ServerId = cs.ElementInformation.Properties["serverId"].Value.ToString(),
                                RecordId = cs.ElementInformation.Properties["recordId"].Value.ToString(),
                                Partner = cs.ElementInformation.Properties["partner"].Value.ToString(),
                                Object = cs.ElementInformation.Properties["object"].Value.ToString(),
                                ExchangeFolderInbox = cs.ElementInformation.Properties["exchangeFolderInbox"].Value.ToString(),
                                ExchangeFolderOutbox = cs.ElementInformation.Properties["exchangeFolderOutBox"].Value.ToString(),
                            };

                            _clients.Add(client);
                        }
                    }
                }
                // Every read republishes the rebuilt list globally, so other code sees the clients
                // of whichever server was read last.
                GlobalData.CurrentClientCollection = _clients;
                return _clients;
            }
            set { _clients = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [TypeConverter(typeof(DMDriverTypeConverter))]
        [Category("General")]
        [DisplayName("Driver")]
        [DefaultValue(0)]
        [PropertyOrder(90)]
        public int DriverID
        {
            // Uses the driverHidden key declared by DriverHidden below. The value is a plain int
            // whose choices come from the converter.
            get { return (int)this["driverHidden"]; }
            set { this["driverHidden"] = value; }
        }
        [ConfigurationProperty("driverHidden", DefaultValue = 0)]
        [DefaultValue(0)]
        private int DriverHidden { get; set; }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [TypeConverter(typeof(BooleanTypeConverter))]
        [Category("Serial")]
        [DisplayName("UseExtraSymbols")]
        [DefaultValue(true)]
        [ConfigurationProperty("useExtraSymbols", DefaultValue = true)]
        [PropertyOrder(70)]
        public bool UseExtraSymbols
        {
            // Although it gates the extra-symbol group, its category is Serial, so the grid offers
            // it only while the selected interface name is contained in Serial. Other ExtraSymbols
            // properties depend on it, apart from the six that have their own switches.
            get { return (bool)this["useExtraSymbols"]; }
            set { this["useExtraSymbols"] = value; }
        }

        /// <summary>
        /// Kept as text with default 1, and the converter supplies the choices. Together with the
        /// following serial settings it is shown only for a serial-type interface.
        /// </summary>
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [TypeConverter(typeof(PortNumberConverter))]
        [Category("Serial")]
        [DisplayName("PortNumber")]
        [DefaultValue("1")]
        [PropertyOrder(10)]
        [ConfigurationProperty("portNumber", DefaultValue = "1")]
        public string PortNumber
        {
            get { return (String)this["portNumber"]; }
            set { this["portNumber"] = value; }
        }

        /// <summary>
        /// Declares the baudRateData key. BaudRate reads it and the ServerType setter resets it to
        /// the server's DefaultBaudRate.
        /// </summary>
        [ConfigurationProperty("baudRateData")]
        private BaudRates BaudRateData { get; set; }

        [TypeConverter(typeof(EnumTypeConverter))]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("BaudRate")]
        [PropertyOrder(20)]
        [Category("Serial")]
        [DefaultValue(BaudRates.bps9600)]
        public BaudRates BaudRate
        {
            get { return (BaudRates)this["baudRateData"]; }
            set { this["baudRateData"] = value; }
        }

        /// <summary>
        /// DataBits, Parity and StopBit use the System.IO.Ports enums and defaults (8 data bits, no
        /// parity, one stop bit), all in the Serial group.
        /// </summary>
        [ConfigurationProperty("dataBits", DefaultValue = 8)]
        [DisplayName("DataBits")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [PropertyOrder(30)]
        [DefaultValue(8)]
        [Category("Serial")]
        public int DataBits
        {
            get { return (int)this["dataBits"]; }
            set { this["dataBits"] = value; }
        }

        [ConfigurationProperty("parity", DefaultValue = Parity.None)]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("Parity")]
        [PropertyOrder(40)]
        [DefaultValue(Parity.None)]
        [Category("Serial")]
        public Parity Parity
        {
            get { return (Parity)this["parity"]; }
            set { this["parity"] = value; }
        }

        [ConfigurationProperty("stopBit", DefaultValue = StopBits.One)]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("StopBit")]
        [PropertyOrder(50)]
        [DefaultValue(StopBits.One)]
        [Category("Serial")]
        public StopBits StopBit
        {
            get { return (StopBits)this["stopBit"]; }
            set { this["stopBit"] = value; }
        }

        /// <summary>
        /// Category Network, so it is visible only when Network contains the selected interface's
        /// name and the server's _IPAddress flag is true. IPPort is text and is reset by the
        /// ServerType setter.
        /// </summary>
        [TypeConverter(typeof(IPValidator))]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("IPAddress")]
        [PropertyOrder(10)]
        [Category("Network")]
        [DefaultValue("localhost")]
        [ConfigurationProperty("ipAddress", DefaultValue = "localhost")]
        public string IPAddress
        {
            get { return (string)this["ipAddress"]; }
            set { this["ipAddress"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("IPPort")]
        [Category("Network")]
        [ConfigurationProperty("ipPort", DefaultValue = "")]
        [PropertyOrder(20)]
        public string IPPort
        {
            get { return (string)this["ipPort"]; }
            set { this["ipPort"] = value; }
        }

        [DisplayName("MACAddress")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("Network")]
        [ConfigurationProperty("macAddress", DefaultValue = "")]
        [PropertyOrder(30)]
        public string MACAddress
        {
            get { return (string)this["macAddress"]; }
            set { this["macAddress"] = value; }
        }

        /// <summary>
        /// The HTTP group is shown when HTTP contains the interface name. SMTP also reveals
        /// HTTPAddress, HTTPPort, MailTo and MailFrom, still subject to each server flag.
        /// </summary>
        [DisplayName("HTTPAddress")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("HTTP")]
        [ConfigurationProperty("httpAddress")]
        [PropertyOrder(133)]
        public string HTTPAddress
        {
            get { return (string)this["httpAddress"]; }
            set { this["httpAddress"] = value; }
        }

        [DisplayName("HTTPPort")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("HTTP")]
        [DefaultValue("0")]
        [ConfigurationProperty("httpPort", DefaultValue = "0")]
        [PropertyOrder(134)]
        public int HTTPPort
        {
            // Stored as an int, unlike the text ports IPPort and FTPServerPort.
            get { return (int)this["httpPort"]; }
            set { this["httpPort"] = value; }
        }

        [DisplayName("MailTo")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("HTTP")]
        [DefaultValue("mailto@none.none")]
        [ConfigurationProperty("mailTo", DefaultValue = "mailto@none.none")]
        [PropertyOrder(135)]
        public string MailTo
        {
            get { return (string)this["mailTo"]; }
            set { this["mailTo"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("MailFrom")]
        [Category("HTTP")]
        [DefaultValue("mailfrom@none.none")]
        [ConfigurationProperty("mailFrom", DefaultValue = "mailfrom@none.none")]
        [PropertyOrder(135)]
        public string MailFrom
        {
            get { return (string)this["mailFrom"]; }
            set { this["mailFrom"] = value; }
        }

        /// <summary>
        /// Declares the symbolFilterTypeHidden key used by SymbolFilterType, which sits in the
        /// extra-symbol group and is therefore gated by UseExtraSymbols.
        /// </summary>
        [ConfigurationProperty("symbolFilterTypeHidden")]
        private SymbolFilterTypes SymbolFilterTypeHidden { get; set; }

        [TypeConverter(typeof(SymbolFilterTypesConverter))]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("SymbolFilterType")]
        [PropertyOrder(101)]
        [DefaultValue(SymbolFilterTypes.Numeric)]
        [Category("ExtraSymbols")]
        public SymbolFilterTypes SymbolFilterType
        {
            get { return (SymbolFilterTypes)this["symbolFilterTypeHidden"]; }
            set { this["symbolFilterTypeHidden"] = value; }
        }
        #endregion

        #region Extra Symbols
        /// <summary>
        /// Shows or hides Prefix in the grid through the provider. The prefix text itself is kept
        /// even while this is false.
        /// </summary>
        [TypeConverter(typeof(BooleanTypeConverter))]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("UsePrefixes")]
        [PropertyOrder(110)]
        [DefaultValue(false)]
        [Category("ExtraSymbols")]
        [ConfigurationProperty("usePrefixes", DefaultValue = false)]
        public bool UsePrefixes
        {
            get { return (bool)this["usePrefixes"]; }
            set { this["usePrefixes"] = value; }
        }

        /// <summary>
        /// The Description text appears in the grid's help area as a hint to the accepted prefix
        /// tokens. The default is the literal text &lt;Default&gt;.
        /// </summary>
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Description("@,<CHR1>,...,<CHR255>,<KeyEnter>,<KeyTab>,<KeyA>...,<User>,<Client>,<SleepK>(K*10ms)")]
        [TypeConverter(typeof(DefaultStringConverter))]
        [DisplayName("Prefix")]
        [PropertyOrder(120)]
        [DefaultValue("<Default>")]
        [Category("ExtraSymbols")]
        [ConfigurationProperty("prefix", DefaultValue = "<Default>")]
        public string Prefix
        {
            get { return (string)this["prefix"]; }
            set { this["prefix"] = value; }
        }

        /// <summary>
        /// ReplacementString and ReplacingString form a pair with the same &lt;Default&gt; default,
        /// the same description and the same order value. Neither has its own switch, so both
        /// follow UseExtraSymbols.
        /// </summary>
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Description("@")]
        [TypeConverter(typeof(DefaultStringConverter))]
        [DisplayName("ReplacementString")]
        [PropertyOrder(300)]
        [DefaultValue("<Default>")]
        [Category("ExtraSymbols")]
        [ConfigurationProperty("replacementString", DefaultValue = "<Default>")]
        public string ReplacementString
        {
            get { return (string)this["replacementString"]; }
            set { this["replacementString"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Description("@")]
        [TypeConverter(typeof(DefaultStringConverter))]
        [DisplayName("ReplacingString")]
        [PropertyOrder(300)]
        [DefaultValue("<Default>")]
        [Category("ExtraSymbols")]
        [ConfigurationProperty("replacingString", DefaultValue = "<Default>")]
        public string ReplacingString
        {
            get { return (string)this["replacingString"]; }
            set { this["replacingString"] = value; }
        }

        [TypeConverter(typeof(BooleanTypeConverter))]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("UseSuffixes")]
        [PropertyOrder(130)]
        [DefaultValue(false)]
        [Category("ExtraSymbols")]
        [ConfigurationProperty("useSuffixes", DefaultValue = false)]
        public bool UseSuffixes
        {
            get { return (bool)this["useSuffixes"]; }
            set { this["useSuffixes"] = value; }
        }

        /// <summary>
        /// Same token hint as Prefix but without the user and client tokens. It appears only while
        /// UseSuffixes is true.
        /// </summary>
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Description("@,<CHR1>,...,<CHR255>,<KeyEnter>,<KeyTab>,<KeyA>...,<SleepK>(K*10ms)")]
        [TypeConverter(typeof(DefaultStringConverter))]
        [DisplayName("Suffix")]
        [PropertyOrder(140)]
        [DefaultValue("<Default>")]
        [Category("ExtraSymbols")]
        [ConfigurationProperty("suffix", DefaultValue = "<Default>")]
        public string Suffix
        {
            get { return (string)this["suffix"]; }
            set { this["suffix"] = value; }
        }

        [TypeConverter(typeof(BooleanTypeConverter))]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("UseTerminatorKey")]
        [PropertyOrder(150)]
        [DefaultValue(false)]
        [Category("ExtraSymbols")]
        [ConfigurationProperty("useTerminatorKey", DefaultValue = false)]
        public bool UseTerminatorKey
        {
            get { return (bool)this["useTerminatorKey"]; }
            set { this["useTerminatorKey"] = value; }
        }

        [TypeConverter(typeof(BooleanTypeConverter))]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("UsePredictorKey")]
        [PropertyOrder(105)]
        [DefaultValue(false)]
        [Category("ExtraSymbols")]
        [ConfigurationProperty("usePredictorKey", DefaultValue = false)]
        public bool UsePredictorKey
        {
            get { return (bool)this["usePredictorKey"]; }
            set { this["usePredictorKey"] = value; }
        }

        /// <summary>
        /// Uses the Windows Forms Keys enum, defaulting to Keys.None. TerminatorKeyCount defaults
        /// to 1 and is shown together with it.
        /// </summary>
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("TerminatorKey")]
        [PropertyOrder(160)]
        [DefaultValue(Keys.None)]
        [Category("ExtraSymbols")]
        [ConfigurationProperty("terminatorKey", DefaultValue = Keys.None)]
        public Keys TerminatorKey
        {
            get { return (Keys)this["terminatorKey"]; }
            set { this["terminatorKey"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("TerminatorKeyCount")]
        [PropertyOrder(161)]
        [DefaultValue(1)]
        [Category("ExtraSymbols")]
        [ConfigurationProperty("terminatorKeyCount", DefaultValue = 1)]
        public int TerminatorKeyCount
        {
            get { return (int)this["terminatorKeyCount"]; }
            set { this["terminatorKeyCount"] = value; }
        }

        /// <summary>
        /// Order values 105 to 107 place the predictor settings ahead of the prefix (120) inside
        /// the extra-symbol group.
        /// </summary>
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("PredictorKey")]
        [PropertyOrder(106)]
        [DefaultValue(Keys.None)]
        [Category("ExtraSymbols")]
        [ConfigurationProperty("predictorKey", DefaultValue = Keys.None)]
        public Keys PredictorKey
        {
            get { return (Keys)this["predictorKey"]; }
            set { this["predictorKey"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("PredictorKeyCount")]
        [PropertyOrder(107)]
        [DefaultValue(1)]
        [Category("ExtraSymbols")]
        [ConfigurationProperty("predictorKeyCount", DefaultValue = 1)]
        public int PredictorKeyCount
        {
            get { return (int)this["predictorKeyCount"]; }
            set { this["predictorKeyCount"] = value; }
        }

        /// <summary>
        /// Defaults to true, unlike the other extra-symbol switches, and follows UseExtraSymbols
        /// for visibility.
        /// </summary>
        [DisplayName("UseEnter")]
        [TypeConverter(typeof(BooleanTypeConverter))]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [PropertyOrder(170)]
        [DefaultValue(true)]
        [Category("ExtraSymbols")]
        [ConfigurationProperty("useEnter", DefaultValue = true)]
        public bool UseEnter
        {
            get { return (bool)this["useEnter"]; }
            set { this["useEnter"] = value; }
        }

        /// <summary>
        /// StringStartIndex and StringLengthOut are stored as text with defaults 1 and 0. No
        /// conversion or range check happens in this class.
        /// </summary>
        [DisplayName("StringStartIndex")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [PropertyOrder(171)]
        [Category("ExtraSymbols")]
        [DefaultValue("1")]
        [ConfigurationProperty("stringStartIndex", DefaultValue = "1")]
        public string StringStartIndex
        {
            get { return (string)this["stringStartIndex"]; }
            set { this["stringStartIndex"] = value; }
        }

        [DisplayName("StringLengthOut")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [PropertyOrder(172)]
        [Category("ExtraSymbols")]
        [DefaultValue("0")]
        [ConfigurationProperty("stringLengthOut", DefaultValue = "0")]
        public string StringLengthOut
        {
            get { return (string)this["stringLengthOut"]; }
            set { this["stringLengthOut"] = value; }
        }
        #endregion

        #region Devices Properties
        /// <summary>
        /// OptionList, OptionList1 and OptionList2 are single strings edited through
        /// StringListEditor. They share order 59 and are shown whenever a server exists and its
        /// matching underscore flag is true.
        /// </summary>
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("OptionList")]
        [PropertyOrder(59)]
        [DefaultValue("")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("optionList", DefaultValue = "")]
        [Editor(typeof(StringListEditor), typeof(UITypeEditor))]
        public string OptionList
        {
            get { return (string)this["optionList"]; }
            set { this["optionList"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [DisplayName("OptionList1")]
        [Editor(typeof(StringListEditor), typeof(UITypeEditor))]
        [PropertyOrder(59)]
        [DefaultValue("")]
        [ConfigurationProperty("optionList1", DefaultValue = "")]
        public string OptionList1
        {
            get { return (string)this["optionList1"]; }
            set { this["optionList1"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [PropertyOrder(59)]
        [DefaultValue("")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("optionList2", DefaultValue = "")]
        [DisplayName("OptionList2")]
        [Editor(typeof(StringListEditor), typeof(UITypeEditor))]
        public string OptionList2
        {
            get { return (string)this["optionList2"]; }
            set { this["optionList2"] = value; }
        }
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("IDString")]
        [PropertyOrder(60)]
        [DefaultValue("")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("idString", DefaultValue = "")]
        public string IDString
        {
            get { return (string)this["idString"]; }
            set { this["idString"] = value; }
        }

        /// <summary>
        /// Defaults to 30, and the ServerType setter overwrites it with the server's
        /// DefaultRequestInterval.
        /// </summary>
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("RequestInterval")]
        [PropertyOrder(60)]
        [DefaultValue(30)]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("requestInterval", DefaultValue = 30)]
        public int RequestInterval
        {
            get { return (int)this["requestInterval"]; }
            set { this["requestInterval"] = value; }
        }

        /// <summary>
        /// Option1 to Option3 have no default and no case of their own in the provider. Their high
        /// order values (1210 to 1230) put them at the end of the exchange-rule group.
        /// </summary>
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("Option3")]
        [PropertyOrder(1230)]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("option3")]
        public string Option3
        {
            get { return (string)this["option3"]; }
            set { this["option3"] = value; }
        }

        [Category("InfoExchangeRules")]
        [ConfigurationProperty("option2")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("Option2")]
        [PropertyOrder(1220)]
        public string Option2
        {
            get { return (string)this["option2"]; }
            set { this["option2"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("Option1")]
        [PropertyOrder(1210)]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("option1")]
        public string Option1
        {
            get { return (string)this["option1"]; }
            set { this["option1"] = value; }
        }

        /// <summary>
        /// Declares the fileType key with XML as default and stays hidden. FileType below reads and
        /// writes it through the indexer.
        /// </summary>
        [DefaultValue(FileTypes.XML)]
        [Browsable(false)]
        [ConfigurationProperty("fileType", DefaultValue = FileTypes.XML)]
        private FileTypes fileType { get; set; }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("FileType")]
        [TypeConverter(typeof(FileTypesConverter))]
        [DefaultValue(FileTypes.XML)]
        [PropertyOrder(200)]
        [Category("InfoExchangeRules")]
        public FileTypes FileType
        {
            get { return (FileTypes)this["fileType"]; }
            set { this["fileType"] = value; }
        }

        /// <summary>
        /// Declares the documentType key defaulting to Sale. DocumentType holds one chosen
        /// operation, separate from the text built into DocumentTypesList.
        /// </summary>
        [Browsable(false)]
        [ConfigurationProperty("documentType", DefaultValue = MIOperation.Sale)]
        [DefaultValue(MIOperation.Sale)]
        private MIOperation documentType { get; set; }

        [Category("InfoExchangeRules")]
        [TypeConverter(typeof(DocumentTypeConverter))]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("DocumentTypes")]
        [PropertyOrder(906)]
        [DefaultValue(MIOperation.Sale)]
        public MIOperation DocumentType
        {
            get { return (MIOperation)this["documentType"]; }
            set { this["documentType"] = value; }
        }

        /// <summary>
        /// Declares the startTypeSendDataHidden key. StartTypeSendData decides whether the exact
        /// date-time, daily time or interval field is shown.
        /// </summary>
        [ConfigurationProperty("startTypeSendDataHidden")]
        private StartTypes StartTypeSendDataHidden { get; set; }

        [TypeConverter(typeof(StartTypesConverter))]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("StartTypeSendData")]
        [PropertyOrder(100)]
        [DefaultValue(StartTypes.WithServerStart)]
        [Category("InfoExchangeRules")]
        public StartTypes StartTypeSendData
        {
            get { return (StartTypes)this["startTypeSendDataHidden"]; }
            set { this["startTypeSendDataHidden"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [ConfigurationProperty("timeToSendData")]
        [DisplayName("TimeToSendData")]
        [PropertyOrder(110)]
        [Category("InfoExchangeRules")]
        public DateTime TimeToSendData
        {
            // Any stored value earlier than 2000-01-01 midnight, such as DateTime.MinValue, is
            // replaced by the current moment on each read. The stored attribute itself stays
            // unchanged until something is written.
            get
            {
                if ((DateTime)this["timeToSendData"] < DateTime.Parse("2000-01-01 00:00:00")) return DateTime.Now; else
                    return (DateTime)this["timeToSendData"];
            }
            set { this["timeToSendData"] = value; }
        }

        [Description("HH:MM:SS")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("OnlyTimeToSendData")]
        [PropertyOrder(110)]
        [DefaultValue("12:00:00")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("onlyTimeToSendData", DefaultValue = "12:00:00")]
        public TimeSpan OnlyTimeToSendData
        {
            get
            {
                // Round-trips through text without seconds to drop them; for example, a stored
                // 14:35:50 reads as 14:35:00. When TimeToSendData falls back to now, the current
                // time without seconds comes back.
                DateTime temp = TimeToSendData;
                temp = DateTime.Parse(temp.ToString("yyyy-MM-dd HH:mm")); // device does not uses seconds - we must zero those second when UI is created
                return temp.TimeOfDay;
            }
            // The TimeSpan text is appended to the format string, so its digits pass through as
            // literals and ':' becomes the culture's time separator, giving today's date at that
            // time. The result goes to timeToSendData, and the onlyTimeToSendData key declared
            // above is never written here.
            set { TimeToSendData = DateTime.Parse(DateTime.Today.ToString("yyyy-MM-dd " + value)); }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("SendDataInterval")]
        [PropertyOrder(111)]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("sendDataInterval", DefaultValue = "30")]
        public string SendDataInterval
        {
            // Interval kept as text with default 30. It is shown only when StartTypeSendData is
            // Cycle.
            get { return (string)this["sendDataInterval"]; }
            set { this["sendDataInterval"] = value; }
        }

        /// <summary>
        /// Declares the startTypeGetData key used by StartTypeGetData, which controls the
        /// receive-side time fields the same way as the send side.
        /// </summary>
        [ConfigurationProperty("startTypeGetData")]
        private StartTypes startTypeGetData { get; set; }

        [TypeConverter(typeof(StartTypesConverter))]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("StartTypeGetData")]
        [PropertyOrder(120)]
        [DefaultValue(StartTypes.WithServerStart)]
        [Category("InfoExchangeRules")]
        public StartTypes StartTypeGetData
        {
            get { return (StartTypes)this["startTypeGetData"]; }
            set { this["startTypeGetData"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [ConfigurationProperty("timeToGetData")]
        [Category("InfoExchangeRules")]
        [DisplayName("TimeToGetData")]
        [PropertyOrder(130)]
        public DateTime TimeToGetData
        {
            get
            {
                // Same fallback as TimeToSendData: the threshold parses to the same midnight, so
                // values before it read as now.
                if ((DateTime)this["timeToGetData"] < DateTime.Parse("2000-01-01")) return DateTime.Now; else
                    return (DateTime)this["timeToGetData"];
            }
            set { this["timeToGetData"] = value; }
        }

        [Description("HH:MM:SS")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("OnlyTimeToGetData")]
        [PropertyOrder(130)]
        [DefaultValue("12:00:00")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("onlyTimeToGetData", DefaultValue = "12:00:00")]
        public TimeSpan OnlyTimeToGetData
        {
            get
            {
                DateTime temp = TimeToGetData;
                temp = DateTime.Parse(temp.ToString("yyyy-MM-dd HH:mm")); // devices do not use seconds - we must zero those second when UI is created
                return temp.TimeOfDay;
            }
            // Writes today's date with the given time into timeToGetData. The onlyTimeToGetData
            // key is left unused, as on the send side.
            set { TimeToGetData = DateTime.Parse(DateTime.Today.ToString("yyyy-MM-dd " + value)); }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("GetDataInterval")]
        [PropertyOrder(131)]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("getDataInterval", DefaultValue = "30")]
        public string GetDataInterval
        {
            // Text with default 30. It is shown only when StartTypeGetData is Cycle.
            get { return (string)this["getDataInterval"]; }
            set { this["getDataInterval"] = value; }
        }

        /// <summary>
        /// DirectoryNameEditor opens a folder browser in the grid. Visibility needs a ServerType
        /// and the server's _Interface flag as well as _GlobalExchangeFolder.
        /// </summary>
        [DisplayName("GlobalExchangeFolder")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [Editor(typeof(DirectoryNameEditor), typeof(UITypeEditor))]
        [ConfigurationProperty("globalExchangeFolder")]
        [PropertyOrder(132)]
        public string GlobalExchangeFolder
        {
            get { return (string)this["globalExchangeFolder"]; }
            set { this["globalExchangeFolder"] = value; }
        }

        /// <summary>
        /// Shown only for the File interface, as is GlobalExchangeFolderOut. In that case the
        /// exchange-rule group sorts before the interface group (prefix 2.0.).
        /// </summary>
        [ConfigurationProperty("globalExchangeFolderIn")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [Editor(typeof(DirectoryNameEditor), typeof(UITypeEditor))]
        [PropertyOrder(132)]
        [DisplayName("GlobalExchangeFolderIn")]
        public string GlobalExchangeFolderIn
        {
            get { return (string)this["globalExchangeFolderIn"]; }
            set { this["globalExchangeFolderIn"] = value; }
        }

        [DisplayName("GlobalExchangeFolderOut")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [Editor(typeof(DirectoryNameEditor), typeof(UITypeEditor))]
        [ConfigurationProperty("globalExchangeFolderOut")]
        [PropertyOrder(132)]
        public string GlobalExchangeFolderOut
        {
            get { return (string)this["globalExchangeFolderOut"]; }
            set { this["globalExchangeFolderOut"] = value; }
        }

        /// <summary>
        /// GoodsIDField, PartnerIDField and KIDField choose identifier fields from enums with no
        /// declared default. Only KIDField has an extra visibility rule, tied to MeasureUnit.
        /// </summary>
        [ConfigurationProperty("goodsIDField")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [DisplayName("GoodsIDField")]
        [PropertyOrder(133)]
        public GoodIDFields GoodsIDField
        {
            get { return (GoodIDFields)this["goodsIDField"]; }
            set { this["goodsIDField"] = value; }
        }

        [DisplayName("PartnerIDField")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("partnerIDField")]
        [PropertyOrder(133)]
        public PartnerIDFields PartnerIDField
        {
            get { return (PartnerIDFields)this["partnerIDField"]; }
            set { this["partnerIDField"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("kIDField")]
        [PropertyOrder(134)]
        [DisplayName("KIDField")]
        public KIDFields KIDField
        {
            get { return (KIDFields)this["kIDField"]; }
            set { this["kIDField"] = value; }
        }

        /// <summary>
        /// Setting this to Consumer is what makes KIDField appear. Other values hide it.
        /// </summary>
        [ConfigurationProperty("measureUnit")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [DisplayName("MeasureUnit")]
        [PropertyOrder(133)]
        public GoodsUnits MeasureUnit
        {
            get { return (GoodsUnits)this["measureUnit"]; }
            set { this["measureUnit"] = value; }
        }

        [TypeConverter(typeof(GroupTypeConverter))]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("GoodsGroup")]
        [PropertyOrder(135)]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("goodsGroup")]
        public string GoodsGroup
        {
            get { return (string)this["goodsGroup"]; }
            set { this["goodsGroup"] = value; }
        }

        /// <summary>
        /// StartDate and EndDate declare 2000-01-01 as text defaults. Unlike the time fields, their
        /// getters return the stored value unchanged.
        /// </summary>
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("startDate", DefaultValue = "2000-01-01")]
        [DefaultValue("2000-01-01")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("StartDate")]
        [PropertyOrder(136)]
        public DateTime StartDate
        {
            get { return (DateTime)this["startDate"]; }
            set { this["startDate"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("EndDate")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("endDate", DefaultValue = "2000-01-01")]
        [DefaultValue("2000-01-01")]
        [PropertyOrder(137)]
        public DateTime EndDate
        {
            get { return (DateTime)this["endDate"]; }
            set { this["endDate"] = value; }
        }

        /// <summary>
        /// GoodsGroupList and PartnersGroupsList hold selections as single strings produced by
        /// their editors. No parsing of the string happens in this class.
        /// </summary>
        [Category("InfoExchangeRules")]
        [Editor(typeof(GroupsEditor), typeof(UITypeEditor))]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [ConfigurationProperty("goodsGroupList", DefaultValue = "")]
        [DefaultValue("")]
        [DisplayName("GoodsGroupList")]
        [PropertyOrder(138)]
        public string GoodsGroupList
        {
            get { return (string)this["goodsGroupList"]; }
            set { this["goodsGroupList"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DefaultValue("")]
        [Editor(typeof(PartnersGroupsEditor), typeof(UITypeEditor))]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("partnersGroupsList", DefaultValue = "")]
        [DisplayName("PartnersGroupsList")]
        [PropertyOrder(138)]
        public string PartnersGroupsList
        {
            get { return (string)this["partnersGroupsList"]; }
            set { this["partnersGroupsList"] = value; }
        }

        /// <summary>
        /// The ServerType setter rebuilds this from the server's document types as ';'-terminated
        /// entries. DocumentTypesEditor lets the user change it afterwards.
        /// </summary>
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [Editor(typeof(DocumentTypesEditor), typeof(UITypeEditor))]
        [ConfigurationProperty("documentTypesList")]
        [DisplayName("DocumentTypesList")]
        [PropertyOrder(139)]
        public string DocumentTypesList
        {
            get { return (string)this["documentTypesList"]; }
            set { this["documentTypesList"] = value; }
        }

        /// <summary>
        /// Default of 2 decimal places. No range is enforced here.
        /// </summary>
        [ConfigurationProperty("decimalPlaces", DefaultValue = 2)]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [DefaultValue(2)]
        [DisplayName("DecimalPlaces")]
        [PropertyOrder(140)]
        public int DecimalPlaces
        {
            get { return (int)this["decimalPlaces"]; }
            set { this["decimalPlaces"] = value; }
        }

        /// <summary>
        /// Kept as text. EncodingTypeConverter supplies the choices, and nothing in this class
        /// turns it into an Encoding object.
        /// </summary>
        [ConfigurationProperty("serverEncoding")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("ServerEncoding")]
        [TypeConverter(typeof(EncodingTypeConverter))]
        [PropertyOrder(145)]
        [Category("InfoExchangeRules")]
        public string ServerEncoding
        {
            get { return (string)this["serverEncoding"]; }
            set { this["serverEncoding"] = value; }
        }

        [TypeConverter(typeof(BooleanTypeConverter))]
        [ConfigurationProperty("useInternalID", DefaultValue = false)]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [DefaultValue(false)]
        [DisplayName("UseInternalID")]
        [PropertyOrder(110)]
        public bool UseInternalID
        {
            get { return (bool)this["useInternalID"]; }
            set { this["useInternalID"] = value; }
        }

        /// <summary>
        /// ServerObject and ServerObject1 share a converter and appear as Object and Object1, but
        /// their storage keys are serverObject and serverObject1. The server flags checked are
        /// _ServerObject and _ServerObject1, which follow the property names.
        /// </summary>
        [TypeConverter(typeof(ObjectTypeConverter))]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("serverObject")]
        [PropertyOrder(900)]
        [DisplayName("Object")]
        public string ServerObject
        {
            get { return (string)this["serverObject"]; }
            set { this["serverObject"] = value; }
        }

        [TypeConverter(typeof(ObjectTypeConverter))]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("serverObject1")]
        [PropertyOrder(900)]
        [DisplayName("Object1")]
        public string ServerObject1
        {
            get { return (string)this["serverObject1"]; }
            set { this["serverObject1"] = value; }
        }

        [ConfigurationProperty("serverPartner")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [TypeConverter(typeof(PartnerTypeConverter))]
        [DisplayName("ServerPartner")]
        [PropertyOrder(901)]
        public string ServerPartner
        {
            get { return (string)this["serverPartner"]; }
            set { this["serverPartner"] = value; }
        }

        /// <summary>
        /// ImageFolder and TextFolder use the folder browser editor and store plain paths as text.
        /// </summary>
        [ConfigurationProperty("imageFolder")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [Editor(typeof(DirectoryNameEditor), typeof(UITypeEditor))]
        [DisplayName("ImageFolder")]
        [PropertyOrder(901)]
        public string ImageFolder
        {
            get { return (string)this["imageFolder"]; }
            set { this["imageFolder"] = value; }
        }

        [ConfigurationProperty("textFolder")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [Editor(typeof(DirectoryNameEditor), typeof(UITypeEditor))]
        [DisplayName("TextFolder")]
        [PropertyOrder(902)]
        public string TextFolder
        {
            get { return (string)this["textFolder"]; }
            set { this["textFolder"] = value; }
        }

        /// <summary>
        /// Declares the miPriceHidden key with PriceOut2 as default. MIPrice reads and writes it
        /// through the indexer.
        /// </summary>
        [ConfigurationProperty("miPriceHidden", DefaultValue = MIPrices.PriceOut2)]
        [DefaultValue(MIPrices.PriceOut2)]
        private MIPrices MIPriceHidden { get; set; }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [DefaultValue(MIPrices.PriceOut2)]
        [DisplayName("MIPrice")]
        [TypeConverter(typeof(PriceTypeConverter))]
        [PropertyOrder(903)]
        public MIPrices MIPrice
        {
            get { return (MIPrices)this["miPriceHidden"]; }
            set { this["miPriceHidden"] = value; }
        }

        /// <summary>
        /// UsePricesWithVAT defaults to true, while AlternativeUnload defaults to false. Both are
        /// switches gated only by the server and its flags.
        /// </summary>
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("usePricesWithVAT", DefaultValue = true)]
        [DefaultValue(true)]
        [TypeConverter(typeof(BooleanTypeConverter))]
        [PropertyOrder(904)]
        [DisplayName("UsePricesWithVAT")]
        public bool UsePricesWithVAT
        {
            get { return (bool)this["usePricesWithVAT"]; }
            set { this["usePricesWithVAT"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("alternativeUnload", DefaultValue = false)]
        [DefaultValue(false)]
        [TypeConverter(typeof(BooleanTypeConverter))]
        [DisplayName("AlternativeUnload")]
        [PropertyOrder(905)]
        public bool AlternativeUnload
        {
            get { return (bool)this["alternativeUnload"]; }
            set { this["alternativeUnload"] = value; }
        }

        /// <summary>
        /// Declares the usabilityHidden key with AllProducts as default, used by Usability below.
        /// </summary>
        [ConfigurationProperty("usabilityHidden", DefaultValue = Usability.AllProducts)]
        [DefaultValue(Usability.AllProducts)]
        private Usability UsabilityHidden { get; set; }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("Usability")]
        [Category("InfoExchangeRules")]
        [DefaultValue(Usability.AllProducts)]
        [TypeConverter(typeof(PriceTypeConverter))]
        [PropertyOrder(906)]
        public Usability Usability
        {
            get { return (Usability)this["usabilityHidden"]; }
            set { this["usabilityHidden"] = value; }
        }

        /// <summary>
        /// Category SFTP, so these are visible only when SFTP contains the selected interface name.
        /// FTPServerPort is text and is reset to DefaultPort by the ServerType setter.
        /// </summary>
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("FTPServerAddress")]
        [Category("SFTP")]
        [ConfigurationProperty("ftpServerAddress")]
        [PropertyOrder(133)]
        public string FTPServerAddress
        {
            get { return (string)this["ftpServerAddress"]; }
            set { this["ftpServerAddress"] = value; }
        }

        [DisplayName("FTPServerPort")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DefaultValue("0")]
        [Category("SFTP")]
        [ConfigurationProperty("ftpServerPort", DefaultValue = "0")]
        [PropertyOrder(134)]
        public string FTPServerPort
        {
            get { return (string)this["ftpServerPort"]; }
            set { this["ftpServerPort"] = value; }
        }

        /// <summary>
        /// The storage key starts with a capital U, unlike the other keys, and the indexer must use
        /// exactly this spelling.
        /// </summary>
        [DisplayName("UserLogin")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("Security")]
        [ConfigurationProperty("UserLogin")]
        [PropertyOrder(135)]
        public string UserLogin
        {
            get { return (string)this["UserLogin"]; }
            set { this["UserLogin"] = value; }
        }

        /// <summary>
        /// PasswordPropertyText only masks the value in the grid. This class reads and writes it
        /// through the indexer like any other string.
        /// </summary>
        [DisplayName("UserPassword")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("Security")]
        [ConfigurationProperty("UserPassword")]
        [PropertyOrder(136)]
        [PasswordPropertyText(true)]
        public string UserPassword
        {
            get { return (string)this["UserPassword"]; }
            set { this["UserPassword"] = value; }
        }

        /// <summary>
        /// The four settings in this group, with prefix 5.0., are shown when a device server
        /// exists, ServerType is set and each matching underscore flag is true.
        /// </summary>
        [DisplayName("Installation Path")]
        [ConfigurationProperty("installationPath")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("Mago.Net")]
        [PropertyOrder(135)]
        public string InstallationPath
        {
            get { return (string)this["installationPath"]; }
            set { this["installationPath"] = value; }
        }

        [DisplayName("Company")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("Mago.Net")]
        [ConfigurationProperty("company")]
        [PropertyOrder(135)]
        public string Company
        {
            get { return (string)this["company"]; }
            set { this["company"] = value; }
        }

        [DisplayName("Producer Key")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("Mago.Net")]
        [ConfigurationProperty("producerKey")]
        [PropertyOrder(135)]
        public string ProducerKey
        {
            get { return (string)this["producerKey"]; }
            set { this["producerKey"] = value; }
        }

        [DisplayName("Application")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("Mago.Net")]
        [ConfigurationProperty("magoApplication")]
        [PropertyOrder(135)]
        public string MagoApplication
        {
            get { return (string)this["magoApplication"]; }
            set { this["magoApplication"] = value; }
        }

        /// <summary>
        /// StringOption0 to StringOption9 are generic text slots whose meaning depends on the
        /// device server. Each is visible only if the server exposes a true _StringOptionN flag.
        /// Order values 1000 to 1009 list StringOption0 first even though it is declared last.
        /// </summary>
        [DisplayName("StringOption1")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("stringOption1", DefaultValue = "")]
        [PropertyOrder(1001)]
        public string StringOption1
        {
            get { return (string)this["stringOption1"]; }
            set { this["stringOption1"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("StringOption2")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("stringOption2", DefaultValue = "")]
        [PropertyOrder(1002)]
        public string StringOption2
        {
            get { return (string)this["stringOption2"]; }
            set { this["stringOption2"] = value; }
        }

        [DisplayName("StringOption3")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("stringOption3", DefaultValue = "")]
        [PropertyOrder(1003)]
        public string StringOption3
        {
            get { return (string)this["stringOption3"]; }
            set { this["stringOption3"] = value; }
        }

        [DisplayName("StringOption4")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("stringOption4", DefaultValue = "")]
        [PropertyOrder(1004)]
        public string StringOption4
        {
            get { return (string)this["stringOption4"]; }
            set { this["stringOption4"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("StringOption5")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("stringOption5", DefaultValue = "")]
        [PropertyOrder(1005)]
        public string StringOption5
        {
            get { return (string)this["stringOption5"]; }
            set { this["stringOption5"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("StringOption6")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("stringOption6", DefaultValue = "")]
        [PropertyOrder(1006)]
        public string StringOption6
        {
            get { return (string)this["stringOption6"]; }
            set { this["stringOption6"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("StringOption7")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("stringOption7", DefaultValue = "")]
        [PropertyOrder(1007)]
        public string StringOption7
        {
            get { return (string)this["stringOption7"]; }
            set { this["stringOption7"] = value; }
        }

        [DisplayName("StringOption8")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("stringOption8", DefaultValue = "")]
        [PropertyOrder(1008)]
        public string StringOption8
        {
            get { return (string)this["stringOption8"]; }
            set { this["stringOption8"] = value; }
        }

        [DisplayName("StringOption9")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("stringOption9", DefaultValue = "")]
        [PropertyOrder(1009)]
        public string StringOption9
        {
            get { return (string)this["stringOption9"]; }
            set { this["stringOption9"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [DisplayName("StringOption0")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("stringOption0", DefaultValue = "")]
        [PropertyOrder(1000)]
        public string StringOption0
        {
            get { return (string)this["stringOption0"]; }
            set { this["stringOption0"] = value; }
        }

        /// <summary>
        /// BoolOption0 to BoolOption9 are generic switches with default false, all at order 905.
        /// Each is revealed by its own _BoolOptionN flag on the device server.
        /// </summary>
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("boolOption0", DefaultValue = false)]
        [DefaultValue(false)]
        [TypeConverter(typeof(BooleanTypeConverter))]
        [DisplayName("BoolOption0")]
        [PropertyOrder(905)]
        public bool BoolOption0
        {
            get { return (bool)this["boolOption0"]; }
            set { this["boolOption0"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("boolOption1", DefaultValue = false)]
        [DefaultValue(false)]
        [TypeConverter(typeof(BooleanTypeConverter))]
        [DisplayName("BoolOption1")]
        [PropertyOrder(905)]
        public bool BoolOption1
        {
            get { return (bool)this["boolOption1"]; }
            set { this["boolOption1"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("boolOption2", DefaultValue = false)]
        [DefaultValue(false)]
        [TypeConverter(typeof(BooleanTypeConverter))]
        [DisplayName("BoolOption2")]
        [PropertyOrder(905)]
        public bool BoolOption2
        {
            get { return (bool)this["boolOption2"]; }
            set { this["boolOption2"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("boolOption3", DefaultValue = false)]
        [DefaultValue(false)]
        [TypeConverter(typeof(BooleanTypeConverter))]
        [DisplayName("BoolOption3")]
        [PropertyOrder(905)]
        public bool BoolOption3
        {
            get { return (bool)this["boolOption3"]; }
            set { this["boolOption3"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("boolOption4", DefaultValue = false)]
        [DefaultValue(false)]
        [TypeConverter(typeof(BooleanTypeConverter))]
        [DisplayName("BoolOption4")]
        [PropertyOrder(905)]
        public bool BoolOption4
        {
            get { return (bool)this["boolOption4"]; }
            set { this["boolOption4"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("boolOption5", DefaultValue = false)]
        [DefaultValue(false)]
        [TypeConverter(typeof(BooleanTypeConverter))]
        [DisplayName("BoolOption5")]
        [PropertyOrder(905)]
        public bool BoolOption5
        {
            get { return (bool)this["boolOption5"]; }
            set { this["boolOption5"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("boolOption6", DefaultValue = false)]
        [DefaultValue(false)]
        [TypeConverter(typeof(BooleanTypeConverter))]
        [DisplayName("BoolOption6")]
        [PropertyOrder(905)]
        public bool BoolOption6
        {
            get { return (bool)this["boolOption6"]; }
            set { this["boolOption6"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("boolOption7", DefaultValue = false)]
        [DefaultValue(false)]
        [TypeConverter(typeof(BooleanTypeConverter))]
        [DisplayName("BoolOption7")]
        [PropertyOrder(905)]
        public bool BoolOption7
        {
            get { return (bool)this["boolOption7"]; }
            set { this["boolOption7"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("boolOption8", DefaultValue = false)]
        [DefaultValue(false)]
        [TypeConverter(typeof(BooleanTypeConverter))]
        [DisplayName("BoolOption8")]
        [PropertyOrder(905)]
        public bool BoolOption8
        {
            get { return (bool)this["boolOption8"]; }
            set { this["boolOption8"] = value; }
        }

        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("InfoExchangeRules")]
        [ConfigurationProperty("boolOption9", DefaultValue = false)]
        [DefaultValue(false)]
        [TypeConverter(typeof(BooleanTypeConverter))]
        [DisplayName("BoolOption9")]
        [PropertyOrder(905)]
        public bool BoolOption9
        {
            get { return (bool)this["boolOption9"]; }
            set { this["boolOption9"] = value; }
        }

        /// <summary>
        /// Its category takes part in the interface-name match like Serial or Network. The key is
        /// kept as text with the declared default, and no format check happens in this class.
        /// </summary>
        [DisplayName("MifareAuthorizationKey")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("Mifare")]
        [ConfigurationProperty("mifareAuthorizationKey", DefaultValue = "FFFFFFFFFFFF")]
        [PropertyOrder(135)]
        [DefaultValue("FFFFFFFFFFFF")]
        public string MifareAuthorizationKey
        {
            get { return (string)this["mifareAuthorizationKey"]; }
            set { this["mifareAuthorizationKey"] = value; }
        }

        /// <summary>
        /// The block number is text with default 0 and is shown under the same interface rule as
        /// the key above.
        /// </summary>
        [DisplayName("MifareBlockNumber")]
        [PropertyAttributesProvider("DynamicPropertyAttributesProvider")]
        [Category("Mifare")]
        [ConfigurationProperty("mifareBlockNumber", DefaultValue = "0")]
        [DefaultValue("0")]
        [PropertyOrder(135)]
        public string MifareBlockNumber
        {
            get { return (string)this["mifareBlockNumber"]; }
            set { this["mifareBlockNumber"] = value; }
        }

        #endregion
    }
}
