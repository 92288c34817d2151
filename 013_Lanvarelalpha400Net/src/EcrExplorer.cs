using System;
using System.Collections;
using System.IO;
using System.Reflection;
using Lanvarel.HidLibrary;

namespace Lanvarel.alpha400Net
{
	/// <summary>
	/// Поиск подключенных касс и создание для них служебных объектов.
	/// </summary>
	public class EcrExplorer
	{
		[ThreadStatic]
		private static DeviceInfo creatingDeviceInfo;

		public event EventHandler<DeviceChangedEventArgs> DeviceAddedEvent;
		public event EventHandler<DeviceChangedEventArgs> DeviceRemovedEvent;

		public EcrExplorer()
		{
			Explorer.CreateExplorer().SetEventHandlers(this);
		}

		/// <summary> Раздел реестра библиотеки (в HKLM) </summary>
		public static string RegistryKey
		{
			get { return Properties.Resources.IDS_ECR_REGISTRY_KEY; }
		}

		/// <summary> Устройство, для которого создается служебный объект (читается конструктором EcrDevice) </summary>
		public static DeviceInfo CreatingDeviceInfo
		{
			get { return creatingDeviceInfo; }
			set { creatingDeviceInfo = value; }
		}

		public DeviceCollection GetDevices()
		{
			return Explorer.CreateExplorer().GetDevices();
		}

		public EcrDevice CreateInstance(DeviceInfo device)
		{
			CreatingDeviceInfo = device;
			try
			{
				return Explorer.CreateInstance(device);
			}
			finally
			{
				CreatingDeviceInfo = null;
			}
		}

		internal bool FireDeviceAddedEvent(DeviceChangedEventArgs e)
		{
			if (DeviceAddedEvent != null) DeviceAddedEvent(this, e);
			return true;
		}

		internal bool FireDeviceRemovedEvent(DeviceChangedEventArgs e)
		{
			if (DeviceRemovedEvent != null) DeviceRemovedEvent(this, e);
			return true;
		}
	}

	/// <summary> Описание найденного устройства и его служебного объекта </summary>
	public abstract class DeviceInfo
	{
		public abstract string ServiceObjectName { get; }

		public abstract string HardwarePath { get; }

		public bool IsDeviceInfoOf(EcrDevice device)
		{
			return device != null && device.deviceInfo != null
				&& string.Equals(device.deviceInfo.HardwarePath, HardwarePath, StringComparison.OrdinalIgnoreCase)
				&& device.GetType().FullName == ((Device)this).objectInfo.Class;
		}
	}

	internal class Device : DeviceInfo
	{
		internal PhysicalDevice physicalDevice;
		internal ServiceObjectInfo objectInfo;
		private string devicePath;

		public Device(ServiceObjectInfo so, PhysicalDevice ph, string devicePath)
		{
			objectInfo = so;
			physicalDevice = ph;
			this.devicePath = devicePath;
		}

		public Version SOCompVersion
		{
			get { return objectInfo.CompVersion; }
		}

		public override string ServiceObjectName
		{
			get { return objectInfo.Name; }
		}

		public override string HardwarePath
		{
			get { return devicePath; }
		}

		public override string ToString()
		{
			return objectInfo.Name + " " + objectInfo.CompVersion + " (" + devicePath + ")";
		}
	}

	public class DeviceCollection : ReadOnlyCollectionBase
	{
		public int Add(DeviceInfo device)
		{
			return InnerList.Add(device);
		}

		public DeviceInfo this[int index]
		{
			get { return (DeviceInfo)InnerList[index]; }
		}
	}

	[Serializable]
	public class ServiceObjectCollection : ReadOnlyCollectionBase
	{
		internal int Add(ServiceObjectInfo info)
		{
			return InnerList.Add(info);
		}
	}

	[Serializable]
	public class HardwareId
	{
		public HardwareId(string from, string to)
		{
			From = from;
			To = to;
		}

		public string From { get; private set; }

		public string To { get; private set; }
	}

	[Serializable]
	public class AssemblyInfo
	{
		public AssemblyInfo(string path)
		{
			Path = path;
		}

		public string Path { get; private set; }
	}

	/// <summary> Помечает служебный объект: имя и версия ПО кассы, которую он обслуживает </summary>
	[AttributeUsage(AttributeTargets.Class, Inherited = false)]
	public sealed class ServiceObjectAttribute : Attribute
	{
		public ServiceObjectAttribute(string name, string version)
		{
			Name = name;
			Version = version;
		}

		public string Name { get; private set; }

		public string Version { get; private set; }
	}

	/// <summary> Идентификатор оборудования (или диапазон), которое обслуживает служебный объект </summary>
	[AttributeUsage(AttributeTargets.Class, Inherited = false, AllowMultiple = true)]
	public sealed class HardwareIdAttribute : Attribute
	{
		public HardwareIdAttribute(string from) : this(from, from)
		{
		}

		public HardwareIdAttribute(string from, string to)
		{
			From = from;
			To = to;
		}

		public string From { get; private set; }

		public string To { get; private set; }
	}

	/// <summary>
	/// Ищет сборки служебных объектов в папке приложения (запускается в отдельном домене).
	/// </summary>
	public class AssemblyLoader : MarshalByRefObject
	{
		public ServiceObjectCollection Scan()
		{
			ServiceObjectCollection sos = new ServiceObjectCollection();
			string library = typeof(EcrDevice).Assembly.GetName().Name;
			ArrayList loaded = new ArrayList();
			foreach (string file in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll"))
			{
				try
				{
					bool uses = false;
					foreach (AssemblyName reference in Assembly.ReflectionOnlyLoadFrom(file).GetReferencedAssemblies())
						uses |= reference.Name == library;
					if (!uses) continue;

					Assembly assembly = Assembly.LoadFrom(file);
					if (loaded.Contains(assembly.FullName))
					{
						Logger.Warn("AssemblyLoader", String.Format(Properties.Resources.IDS_DUPLICATE_SO_ASSEMBLY, file));
						continue;
					}
					loaded.Add(assembly.FullName);

					foreach (Type type in assembly.GetExportedTypes())
					{
						ServiceObjectAttribute so = (ServiceObjectAttribute)Attribute.GetCustomAttribute(type, typeof(ServiceObjectAttribute), false);
						if (so == null || type.IsAbstract || !typeof(EcrDevice).IsAssignableFrom(type)) continue;
						ServiceObjectInfo info = new ServiceObjectInfo(so.Name, type.FullName, new Version(so.Version));
						info.Assembly = new AssemblyInfo(file);
						foreach (HardwareIdAttribute id in type.GetCustomAttributes(typeof(HardwareIdAttribute), false))
							info.HardwareIds.Add(new HardwareId(id.From, id.To));
						sos.Add(info);
						Logger.Info("AssemblyLoader", "Service object " + so.Name + " " + so.Version + ": " + type.FullName);
					}
				}
				catch (Exception e)
				{
					Logger.Info("AssemblyLoader", file + ": " + e.Message);
				}
			}
			return sos;
		}
	}

	/// <summary>
	/// Журнал библиотеки: пишет через InternalLogger; в дочернем домене — через логгер основного домена.
	/// </summary>
	internal static class Logger
	{
		private const string DataName = "Lanvarel.alpha400Net.Logger";
		private static InternalLogger logger;

		private static InternalLogger Instance
		{
			get
			{
				if (logger == null)
					logger = AppDomain.CurrentDomain.GetData(DataName) as InternalLogger ?? new InternalLogger();
				return logger;
			}
		}

		public static void SetLogger(AppDomain domain)
		{
			domain.SetData(DataName, Instance);
		}

		public static void Info(string caller, string message)
		{
			Instance.Log(InternalLogger.severityTable[2], caller, message, false);
		}

		public static void Warn(string caller, string message)
		{
			Warn(caller, message, false);
		}

		public static void Warn(string caller, string message, bool eventLog)
		{
			Instance.Log(InternalLogger.severityTable[1], caller, message, eventLog);
		}

		public static void Error(string caller, string message)
		{
			Instance.Log(InternalLogger.severityTable[0], caller, message, true);
		}
	}
}
