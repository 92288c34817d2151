using System;
using System.ComponentModel;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;
using Lanvarel.HidLibrary;

namespace Lanvarel.alpha400Net
{
	/// <summary>
	/// Отчет HID кассы: 64 байта данных.
	/// Обмен: сообщение хоста [команда][длина тела, 2 байта][тело], ответ кассы [состояние][длина, 2 байта][данные];
	/// сообщение разбивается на отчеты по 64 байта, остаток последнего заполняется нулями.
	/// </summary>
	public class EcrReport : Report
	{
		public const int REPORT_SIZE = 64;

		public EcrReport(int reportId) : base(reportId, REPORT_SIZE)
		{
		}
	}

	/// <summary>
	/// Базовый класс служебных объектов кассы: обмен с устройством, фоновые операции и их результаты.
	/// </summary>
	public abstract class EcrDevice : IDisposable
	{
		#region Commands
		public abstract class EcrCMD
		{
			protected EcrCMD(byte code)
			{
				Code = code;
			}

			public byte Code { get; private set; }

			/// <summary> Параметры команды </summary>
			public abstract byte[] GetParams();

			protected static byte[] Join(params ushort[] values)
			{
				byte[] res = new byte[values.Length * 2];
				for (int i = 0; i < values.Length; i++)
				{
					res[i * 2] = (byte)values[i];
					res[i * 2 + 1] = (byte)(values[i] >> 8);
				}
				return res;
			}
		}

		/// <summary> Чтение памяти: банк, адрес, длина </summary>
		public class EcrCMD_READ : EcrCMD
		{
			private byte bank;
			private ushort address;
			private ushort length;

			public EcrCMD_READ(ushort address, ushort length) : this(0, address, length)
			{
			}

			public EcrCMD_READ(byte bank, ushort address, ushort length) : base(0x01)
			{
				this.bank = bank;
				this.address = address;
				this.length = length;
			}

			public override byte[] GetParams()
			{
				byte[] p = Join(address, length);
				byte[] res = new byte[p.Length + 1];
				res[0] = bank;
				p.CopyTo(res, 1);
				return res;
			}
		}

		/// <summary> Чтение защищенной памяти (заводской номер) </summary>
		public class EcrCMD_PROTECT_MEM_READ : EcrCMD
		{
			private ushort address;
			private ushort length;

			public EcrCMD_PROTECT_MEM_READ(ushort address, ushort length) : base(0x02)
			{
				this.address = address;
				this.length = length;
			}

			public override byte[] GetParams()
			{
				return Join(address, length);
			}
		}

		/// <summary> Запись блока настроек </summary>
		public class EcrCMD_OPTIONS_WRITE : EcrCMD
		{
			private ushort length;

			public EcrCMD_OPTIONS_WRITE(ushort length) : base(0x03)
			{
				this.length = length;
			}

			public override byte[] GetParams()
			{
				return Join(length);
			}
		}

		/// <summary> Чтение страницы flash: страница, смещение в странице, длина </summary>
		public class EcrCMD_PAGE_READ : EcrCMD
		{
			private ushort page, offset, length;

			public EcrCMD_PAGE_READ(ushort page, ushort offset, ushort length) : base(0x04)
			{
				this.page = page;
				this.offset = offset;
				this.length = length;
			}

			public override byte[] GetParams()
			{
				return Join(page, offset, length);
			}
		}

		/// <summary> Запись страницы flash: страница, смещение в странице, длина </summary>
		public class EcrCMD_PAGE_WRITE : EcrCMD
		{
			private ushort page, offset, length;

			public EcrCMD_PAGE_WRITE(ushort page, ushort offset, ushort length) : base(0x05)
			{
				this.page = page;
				this.offset = offset;
				this.length = length;
			}

			public override byte[] GetParams()
			{
				return Join(page, offset, length);
			}
		}

		/// <summary> Вход по паролю </summary>
		public class EcrCMD_PASSWORD : EcrCMD
		{
			private string password;

			public EcrCMD_PASSWORD(string password) : base(0x06)
			{
				this.password = password;
			}

			public override byte[] GetParams()
			{
				byte[] res = new byte[7];
				Encoding.ASCII.GetBytes(password ?? "", 0, Math.Min((password ?? "").Length, 6), res, 0);
				return res;
			}
		}

		/// <summary> Заводской номер (12 символов) </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		public struct A400K_SERIAL_NUMBER
		{
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 12)]
			private byte[] number;

			public string Value
			{
				get { return Encoding.ASCII.GetString(number).TrimEnd('\0', ' '); }
			}
		}

		/// <summary> Версия ПО кассы: старшая, младшая, сборка </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		public struct A400K_FIRMWARE_VERSION
		{
			private byte major;
			private byte minor;
			private ushort build;

			public Version Value
			{
				get { return new Version(major, minor, build); }
			}
		}
		#endregion

		private static readonly string[] errors = {
			null, "IDS_ERROR_PWD", "IDS_ERROR_VALUE", "IDS_ERROR_KKM_BLOCKED", "IDS_ERROR_SHIFT_OPEN", "IDS_ERROR_KKM_UNKNOWN" };

		protected BackgroundWorker m_Worker;
		internal DeviceInfo deviceInfo;
		protected string serialNumber;
		protected Version fwVersion;
		private HidDevice hid;
		private object hidLock = new object();

		public event EventHandler<DeviceChangedEventArgs> DeviceAdded;
		public event EventHandler<DeviceChangedEventArgs> DeviceRemoved;

		protected EcrDevice()
		{
			m_Worker = new BackgroundWorker();
			deviceInfo = EcrExplorer.CreatingDeviceInfo;
		}

		public abstract string DeviceName { get; }

		public string SerialNum
		{
			get { return serialNumber; }
		}

		public Version FwVersion
		{
			get { return fwVersion; }
		}

		/// <summary> Пароль доступа к кассе (пароль сотрудника ЦТО) </summary>
		public string Password { get; set; }

		public bool IsBusy
		{
			get { return m_Worker.IsBusy; }
		}

		public Options EcrOptions { get; set; }

		public PluCollection EcrPLU { get; set; }

		public Journal EcrJournal { get; set; }

		internal void RaiseDeviceAddedEvent(DeviceChangedEventArgs e)
		{
			if (DeviceAdded != null) DeviceAdded(this, e);
		}

		internal void RaiseDeviceRemovedEvent(DeviceChangedEventArgs e)
		{
			if (DeviceRemoved != null) DeviceRemoved(this, e);
		}

		/// <summary>
		/// Открывает устройство; если задан пароль, входит по нему.
		/// </summary>
		public virtual void Open()
		{
			Close();
			if (deviceInfo == null) throw new InvalidOperationException(Properties.Resources.IDS_ERROR_KKM_UNKNOWN);
			Logger.Info("EcrDevice", "Open " + deviceInfo.HardwarePath);
			hid = new HidDevice(deviceInfo.HardwarePath);
			if (!string.IsNullOrEmpty(Password))
				Request(new EcrCMD_PASSWORD(Password), null, String.Empty);
		}

		public virtual void Close()
		{
			lock (hidLock)
			{
				if (hid != null) hid.Dispose();
				hid = null;
			}
		}

		public void Dispose()
		{
			Close();
		}

		public abstract void ReadOptions();
		public abstract void WriteOptions();
		public abstract void ReadPLU();
		public abstract void WritePLU();
		public abstract void LoadPLU(string filename);
		public abstract void SavePLU(string filename);
		public abstract PluRecord AllocatePLURecord();
		public abstract void ZReportPLU(string filename);
		public abstract void ReadJournal();
		public abstract void SaveJournal(string filename);
		public abstract void DumpOptions(string filename);

		public virtual void Test()
		{
			MessageBox.Show(DeviceName);
		}

		/// <summary> Отчет, в который читается ответ кассы </summary>
		protected abstract Report GetFeatureReport();

		/// <summary> Отчет, которым посылается команда </summary>
		protected abstract Report GetOutputReport();

		#region Exchange
		private byte[] Exchange(EcrCMD cmd, byte[] data)
		{
			byte[] p = cmd.GetParams();
			int bodyLength = p.Length + (data == null ? 0 : data.Length);
			byte[] message = new byte[3 + bodyLength];
			message[0] = cmd.Code;
			message[1] = (byte)bodyLength;
			message[2] = (byte)(bodyLength >> 8);
			p.CopyTo(message, 3);
			if (data != null) data.CopyTo(message, 3 + p.Length);

			lock (hidLock)
			{
				if (hid == null) throw new InvalidOperationException(Properties.Resources.IDS_ERROR_KKM_UNKNOWN);
				for (int pos = 0; pos < message.Length; )
				{
					Report output = GetOutputReport();
					int n = Math.Min(output.Buffer.Length, message.Length - pos);
					Array.Copy(message, pos, output.Buffer, 0, n);
					hid.Write(output);
					pos += n;
				}

				Report input = GetFeatureReport();
				try
				{
					hid.Read(input);
				}
				catch (TimeoutException)
				{
					hid.Dispose();
					hid = null;
					throw new Exception(Properties.Resources.IDS_ERROR_KKM_UNKNOWN);
				}
				byte status = input.Buffer[0];
				int length = input.Buffer[1] | (input.Buffer[2] << 8);
				byte[] answer = new byte[length];
				int done = Math.Min(length, input.Buffer.Length - 3);
				Array.Copy(input.Buffer, 3, answer, 0, done);
				while (done < length)
				{
					hid.Read(input);
					int n = Math.Min(input.Buffer.Length, length - done);
					Array.Copy(input.Buffer, 0, answer, done, n);
					done += n;
				}

				if (status != 0)
				{
					string name = status < errors.Length ? errors[status] : "IDS_ERROR_UNKNOWN";
					string text = Properties.Resources.ResourceManager.GetString(name, Properties.Resources.Culture);
					Logger.Warn("EcrDevice", "Command " + cmd.Code + ": " + text);
					throw new Exception(text);
				}
				return answer;
			}
		}

		/// <summary> Посылает команду и разбирает ответ как структуру resultType (null — ответ без данных) </summary>
		protected object Request(EcrCMD cmd, Type resultType, string what)
		{
			byte[] answer = Exchange(cmd, null);
			return resultType == null ? null : RawDeserializeEx(answer, resultType);
		}

		/// <summary> Посылает команду с данными (структура, сериализуемая побайтно) </summary>
		protected object Request(EcrCMD cmd, object data, string what)
		{
			Exchange(cmd, RawSerialize(data));
			return null;
		}

		protected object ReadPage(ushort page, Type type, int inPageOffset, int totalBytes, ref int doneBytes, string what)
		{
			int size = Marshal.SizeOf(type);
			byte[] answer = Exchange(new EcrCMD_PAGE_READ(page, (ushort)inPageOffset, (ushort)size), null);
			doneBytes += size;
			return RawDeserializeEx(answer, type);
		}

		protected void WritePage(ushort page, object data, int inPageOffset, int totalBytes, ref int doneBytes, string what)
		{
			byte[] raw = RawSerialize(data);
			Exchange(new EcrCMD_PAGE_WRITE(page, (ushort)inPageOffset, (ushort)raw.Length), raw);
			doneBytes += raw.Length;
		}

		protected object ReadFlash(int bank, int address, Type type, int totalBytes, ref int doneBytes, string what)
		{
			int size = Marshal.SizeOf(type);
			byte[] answer = Exchange(new EcrCMD_READ((byte)bank, (ushort)address, (ushort)size), null);
			doneBytes += size;
			return RawDeserializeEx(answer, type);
		}

		public static object RawDeserializeEx(byte[] raw, Type type)
		{
			int size = Marshal.SizeOf(type);
			if (raw.Length < size) throw new ArgumentException(Properties.Resources.IDS_ERROR_VALUE);
			IntPtr buffer = Marshal.AllocHGlobal(size);
			try
			{
				Marshal.Copy(raw, 0, buffer, size);
				return Marshal.PtrToStructure(buffer, type);
			}
			finally
			{
				Marshal.FreeHGlobal(buffer);
			}
		}

		public static byte[] RawSerialize(object value)
		{
			int size = Marshal.SizeOf(value);
			IntPtr buffer = Marshal.AllocHGlobal(size);
			try
			{
				Marshal.Copy(new byte[size], 0, buffer, size);
				Marshal.StructureToPtr(value, buffer, false);
				byte[] raw = new byte[size];
				Marshal.Copy(buffer, raw, 0, size);
				return raw;
			}
			finally
			{
				Marshal.FreeHGlobal(buffer);
			}
		}
		#endregion
	}
}
