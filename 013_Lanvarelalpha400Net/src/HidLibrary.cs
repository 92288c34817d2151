using System;
using System.Collections.Generic;
using System.IO;
using Microsoft.Win32;

namespace Lanvarel.HidLibrary
{
	/// <summary>
	/// Класс HID-устройств.
	/// </summary>
	public static class Win32Usb
	{
		/// <summary> GUID класса устройств HID </summary>
		public static readonly Guid HIDGuid = new Guid("4d1e55b2-f16f-11cf-88cb-001111000030");

		/// <summary> Раздел реестра, в котором система перечисляет устройства HID (по экземплярам) </summary>
		public const string EnumKey = @"SYSTEM\CurrentControlSet\Enum\HID";
	}

	/// <summary>
	/// Отчет HID: идентификатор и буфер фиксированной длины.
	/// </summary>
	public abstract class Report
	{
		private byte[] buffer;

		protected Report(int reportId, int length)
		{
			ReportId = (byte)reportId;
			buffer = new byte[length];
		}

		public byte ReportId { get; private set; }

		public byte[] Buffer
		{
			get { return buffer; }
		}

		/// <summary> Длина отчета вместе с байтом идентификатора </summary>
		public int Length
		{
			get { return buffer.Length + 1; }
		}
	}

	public class PhysicalDevice
	{
		private string devicePath;
		private List<string> hardwareIds = new List<string>();

		public PhysicalDevice(string devicePath)
		{
			this.devicePath = devicePath;
		}

		public string DevicePath
		{
			get { return devicePath; }
		}

		public IEnumerable<string> HardwareIds
		{
			get { return hardwareIds; }
		}

		internal List<string> HardwareIdList
		{
			get { return hardwareIds; }
		}
	}

	public class PhysicalDeviceChangedEventArgs : EventArgs
	{
		public PhysicalDeviceChangedEventArgs(PhysicalDevice device)
		{
			Device = device;
		}

		public PhysicalDevice Device { get; private set; }
	}

	/// <summary>
	/// Список установленных устройств класса. Устройства перечисляются по разделу реестра Enum\HID:
	/// у каждого экземпляра значения HardwareID (список идентификаторов) и DevicePath (путь для открытия).
	/// </summary>
	public class PhysicalDeviceInfo
	{
		private Guid classGuid;
		private List<PhysicalDevice> devices = new List<PhysicalDevice>();

		public event EventHandler<PhysicalDeviceChangedEventArgs> OnDeviceAddedHandler;
		public event EventHandler<PhysicalDeviceChangedEventArgs> OnDeviceRemovedHandler;

		public void BuildDeviceList(Guid classGuid)
		{
			this.classGuid = classGuid;
			List<PhysicalDevice> found = new List<PhysicalDevice>();
			if (classGuid == Win32Usb.HIDGuid)
			{
				using (RegistryKey hid = Registry.LocalMachine.OpenSubKey(Win32Usb.EnumKey))
				{
					if (hid != null)
					{
						foreach (string id in hid.GetSubKeyNames())
							using (RegistryKey dev = hid.OpenSubKey(id))
								foreach (string instance in dev.GetSubKeyNames())
									using (RegistryKey key = dev.OpenSubKey(instance))
									{
										string path = key.GetValue("DevicePath") as string;
										string[] ids = key.GetValue("HardwareID") as string[];
										if (string.IsNullOrEmpty(path) || ids == null || !File.Exists(path)) continue;
										PhysicalDevice ph = new PhysicalDevice(path);
										ph.HardwareIdList.AddRange(ids);
										found.Add(ph);
									}
					}
				}
			}

			List<PhysicalDevice> old = devices;
			devices = found;
			foreach (PhysicalDevice ph in found)
				if (!old.Exists(d => d.DevicePath == ph.DevicePath) && OnDeviceAddedHandler != null)
					OnDeviceAddedHandler(this, new PhysicalDeviceChangedEventArgs(ph));
			foreach (PhysicalDevice ph in old)
				if (!found.Exists(d => d.DevicePath == ph.DevicePath) && OnDeviceRemovedHandler != null)
					OnDeviceRemovedHandler(this, new PhysicalDeviceChangedEventArgs(ph));
		}

		/// <summary>
		/// Устройства, у которых хотя бы один идентификатор оборудования лежит в диапазоне from..to.
		/// </summary>
		public IEnumerable<PhysicalDevice> GetInstalledDevices(string from, string to)
		{
			BuildDeviceList(classGuid);
			List<PhysicalDevice> list = new List<PhysicalDevice>();
			foreach (PhysicalDevice ph in devices)
				foreach (string id in ph.HardwareIds)
					if (IsIdInRange(id, from, to))
					{
						list.Add(ph);
						break;
					}
			return list;
		}

		public static bool IsIdInRange(string id, string from, string to)
		{
			if (string.IsNullOrEmpty(to)) to = from;
			return string.Compare(id, from, StringComparison.OrdinalIgnoreCase) >= 0
				&& string.Compare(id, to, StringComparison.OrdinalIgnoreCase) <= 0;
		}
	}

	/// <summary>
	/// Открытое устройство HID: отчеты фиксированной длины пишутся и читаются через файл устройства.
	/// </summary>
	public class HidDevice : IDisposable
	{
		private FileStream stream;

		public HidDevice(string devicePath)
		{
			stream = new FileStream(devicePath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1);
		}

		public void Write(Report report)
		{
			byte[] data = new byte[report.Length];
			data[0] = report.ReportId;
			Array.Copy(report.Buffer, 0, data, 1, report.Buffer.Length);
			stream.Write(data, 0, data.Length);
			stream.Flush();
		}

		/// <summary> Сколько ждать отчета от устройства, мс </summary>
		public int ReadTimeout = 5000;

		public void Read(Report report)
		{
			byte[] data = new byte[report.Length];
			int done = 0;
			while (done < data.Length)
			{
				IAsyncResult ar = stream.BeginRead(data, done, data.Length - done, null, null);
				if (!ar.AsyncWaitHandle.WaitOne(ReadTimeout)) throw new TimeoutException("HID device does not answer");
				int n = stream.EndRead(ar);
				if (n <= 0) throw new IOException("HID device closed");
				done += n;
			}
			Array.Copy(data, 1, report.Buffer, 0, report.Buffer.Length);
		}

		public void Dispose()
		{
			if (stream != null) stream.Dispose();
			stream = null;
		}
	}
}
