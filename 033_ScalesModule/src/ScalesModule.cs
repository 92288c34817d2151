/*
 * Runs a scales device server on Windows Forms timers. StartWorking initializes GlobalData.WHPro
 * and then creates three timers: a get timer and a send timer, each scheduled by its own
 * StartTypes setting, and a supervisor timer that checks every second. The two data timers share
 * the deviceBusy flag, so only one of them does work at a time. A data timer sets its Tag to true
 * once it will not fire again, and when both Tags are true the supervisor calls StopWorking.
 * FileItemPrograming writes a single item to items.csv in the DMPath folder, and
 * ScaleItemPrograming runs ScaleUploader.exe from that same folder and waits for it to exit.
 */
using System;
using System.IO;
using System.Threading;
using System.Diagnostics;
using JalreTia;
using JalreTia.Managers;
using System.Windows.Forms;
using System.Reflection;
using System.Collections.Generic;
namespace ScalesModule
{
	public partial class ScalesModule : DeviceServer
	{
		public const string SERVER_TYPE_NAME = "Device Manager Scales";
		private System.Windows.Forms.Timer SendDataTimer;
		private System.Windows.Forms.Timer GetDataTimer;
		private System.Windows.Forms.Timer ThreadTimer;
		/// <summary>
		/// Shared by both tick handlers. A tick that finds it set does nothing and leaves its timer
		/// running, so the work is retried on the next interval.
		/// </summary>
		private bool deviceBusy;
		private DeviceManager.FPDeviceItem selectedDevice;
		private DeviceManager.FPMain _fpMain;
		private string dmPath;
		public override string ToString()
		{
			return SERVER_TYPE_NAME;
		}
		public ScalesModule()
		{
			// Sets each of the base class's underscore flags to true and declares network, serial
			// and driver as the supported interfaces.
			this._AutoStart = true;
			this._Enabled = true;
			this._Object = true;
			this._Interface = true;
			this._ServerId = true;
			this._ServerName = true;
			this._ServerType = true;
			this._Started = true;
			this._StartTypeSendData = true;
			this._TimeToSendData = true;
			this._SendDataInterval = true;
			this._GoodsGroupList = true;
			this._OnlyTimeToSendData = true;
			this._DriverID = true;
			this._PortNumber = true;
			this._BaudRate = true;
			this._DataBits = true;
			this._Parity = true;
			this._StopBit = true;
			this._Interface = true;
			this._SupportedInterfaces = true;
			this._IPAddress = true;
			this._IPPort = true;
			this.LicenseRequired = true;
			List<Interfaces> list;
			list = new List<Interfaces>();
			list.Add(Interfaces.Network);
			list.Add(Interfaces.Serial);
			list.Add(Interfaces.Driver);
			this.SupportedInterfaces = list;
			// Stores the assembly's full display name, not just the version number.
			this.AssemblyVersion = Assembly.GetExecutingAssembly().GetName().ToString();
		}
		public override void Initialize()
		{
			this.InitDriverInterface();
		}
		public override void Init()
		{
			base.Init();
		}
		public override void StartWorking()
		{
			try
			{
				// Calling this again while already started does nothing. If WHPro is still null
				// after initialization, the method returns without marking the server as started.
				if (!this.Started)
				{
					GlobalData.WHProInit(true);
					if (GlobalData.WHPro == null)
					{
						return;
					}
					this.Started = true;
					base.ServerActiveState = ServerActiveState.Working;
					Application.DoEvents();
					// The supervisor's first tick comes a second after this, on the UI thread,
					// after this method has created both data timers, so their Tags are never read
					// before they exist.
					this.ThreadTimer = new System.Windows.Forms.Timer
					{
						Interval = 1000
					};
					this.ThreadTimer.Tick += new System.EventHandler(this.ThreadTimerTick);
					this.ThreadTimer.Start();
					this.InitializeConnection();
					this.InitializeGetTimer();
					System.Threading.Thread.Sleep(100);
					this.InitializeSendTimer();
					Logger.RegisterMessage(this, "Started");
				}
			}
			catch (Exception ex)
			{
				Logger.RegisterMessage(this, ex);
			}
			System.GC.Collect();
		}
		public override void StopWorking()
		{
			try
			{
				// Timers are stopped and set to null here, so calling StartWorking again builds
				// new ones.
				if (this.Started)
				{
					this.Started = false;
					base.StopWorking();
					this.ThreadTimer.Stop();
					this.SendDataTimer.Stop();
					this.GetDataTimer.Stop();
					this.ThreadTimer = null;
					this.SendDataTimer = null;
					this.GetDataTimer = null;
					this.Started = false;
					Logger.RegisterMessage(this, "Stopped");
				}
			}
			catch (Exception ex)
			{
				Logger.RegisterMessage(this, ex);
			}
			System.GC.Collect();
		}
		private void InitializeConnection()
		{
			GlobalData.WHProInit(true);
		}
		private void InitializeSendTimer()
		{
			this.SendDataTimer = new System.Windows.Forms.Timer
			{
				Interval = ((base.StartTypeSendData == StartTypes.Cycle) ? (base.SendDataInterval * 60000) : 60000),
				Tag = false
			};
			if (base.StartTypeSendData == StartTypes.WithServerStart)
			{
				this.SendDataTimer.Interval = 1000;
			}
			this.SendDataTimer.Tick += new System.EventHandler(this.SendDataTimerTick);
			if (base.StartTypeSendData != StartTypes.DoNotStart)
			{
				this.SendDataTimer.Start();
			}
			else
			{
				// DoNotStart never fires, so it is marked finished at once. This lets the
				// supervisor stop the server once the other timer is finished too.
				this.SendDataTimer.Tag = true;
			}
		}
		private void InitializeGetTimer()
		{
			this.GetDataTimer = new System.Windows.Forms.Timer
			{
				Interval = ((base.StartTypeGetData == StartTypes.Cycle) ? (base.GetDataInterval * 60000) : 60000),
				Tag = false
			};
			if (base.StartTypeGetData == StartTypes.WithServerStart)
			{
				this.GetDataTimer.Interval = 1000;
			}
			this.GetDataTimer.Tick += new System.EventHandler(this.GetDataTimerTick);
			if (base.StartTypeGetData != StartTypes.DoNotStart)
			{
				this.GetDataTimer.Start();
			}
			else
			{
				this.GetDataTimer.Tag = true;
			}
		}
		private void SendDataTimerTick(object sender, EventArgs e)
		{
			try
			{
				if (!this.deviceBusy)
				{
					this.deviceBusy = true;
					// The timer is stopped while the work runs so that ticks don't queue up. Each
					// case then decides whether to restart it or to mark it finished through Tag.
					this.SendDataTimer.Stop();
					switch (base.StartTypeSendData)
					{
					case StartTypes.WithServerStart:
						this.SendDataToERP();
						this.SendDataTimer.Tag = true;
						break;
					case StartTypes.Cycle:
						this.SendDataToERP();
						this.SendDataTimer.Start();
						break;
					case StartTypes.EveryDayAtExactTime:
					{
						// Compares the current time and the setting as HH:mm strings, so the work
						// runs during the matching minute of each day. The timer is always
						// restarted, so this repeats daily.
						if (DateTime.Now.ToString("HH:mm") == base.TimeToSendData.ToString("HH:mm"))
						{
							this.SendDataToERP();
						}
						this.SendDataTimer.Start();
						break;
					}
					case StartTypes.ExactDateTime:
					{
						// Both sides use the same culture format, so the strings match only in the
						// exact configured minute. After that the timer is left stopped and marked
						// finished.
						if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == base.TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
						{
							this.SendDataToERP();
							this.SendDataTimer.Tag = true;
						}
						else
						{
							this.SendDataTimer.Start();
						}
						break;
					}
					}
					this.deviceBusy = false;
				}
			}
			catch (Exception ex)
			{
				// The flag is cleared before StopWorking, so a failure cannot leave the other
				// timer skipping its ticks.
				this.deviceBusy = false;
				Logger.RegisterMessage(this, ex);
				this.StopWorking();
			}
		}
		private void GetDataTimerTick(object sender, EventArgs e)
		{
			try
			{
				if (!this.deviceBusy)
				{
					this.deviceBusy = true;
					this.GetDataTimer.Stop();
					switch (base.StartTypeGetData)
					{
					case StartTypes.WithServerStart:
						this.GetDataFromERP();
						this.GetDataTimer.Tag = true;
						break;
					case StartTypes.Cycle:
						this.GetDataFromERP();
						this.GetDataTimer.Start();
						break;
					case StartTypes.EveryDayAtExactTime:
					{
						// Same daily HH:mm check as the send timer, but using TimeToGetData.
						if (DateTime.Now.ToString("HH:mm") == base.TimeToGetData.ToString("HH:mm"))
						{
							this.GetDataFromERP();
						}
						this.GetDataTimer.Start();
						break;
					}
					case StartTypes.ExactDateTime:
					{
						if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == base.TimeToGetData.ToString("dd/MM/yyyy HH:mm"))
						{
							this.GetDataFromERP();
							this.GetDataTimer.Tag = true;
						}
						else
						{
							this.GetDataTimer.Start();
						}
						break;
					}
					}
					this.deviceBusy = false;
				}
			}
			catch (Exception ex)
			{
				this.deviceBusy = false;
				Logger.RegisterMessage(this, ex);
				this.StopWorking();
			}
		}
		private void ThreadTimerTick(object sender, EventArgs e)
		{
			this.ThreadTimer.Stop();
			// Stops the server only when both data timers are finished; otherwise it checks again
			// in a second.
			if ((bool)this.SendDataTimer.Tag && (bool)this.GetDataTimer.Tag)
			{
				this.StopWorking();
			}
			else
			{
				this.ThreadTimer.Start();
			}
		}
		private string DMPath()
		{
			// The path is built only once and then cached. The directory is created again whenever
			// it is missing.
			if (string.IsNullOrEmpty(this.dmPath))
			{
				string folderPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
				this.dmPath = Path.Combine(folderPath, "Telbebex\\Device Test Tool");
			}
			if (!Directory.Exists(this.dmPath))
			{
				Directory.CreateDirectory(this.dmPath);
			}
			return this.dmPath;
		}
		private void FileItemPrograming(string code, string name, int qtty, double price, string barcode, string description)
		{
			string filePath = Path.Combine(this.DMPath(), "items.csv");
			// CreateText overwrites the file, so it only ever holds the most recent single item.
			using (TextWriter textWriter = File.CreateText(filePath))
			{
				// Fields are separated by semicolons and the line ends with one. Quantity is an
				// int shown with three decimals, so 2 becomes 2.000, and price has two, so 1.5
				// becomes 1.50. The decimal separator follows the current culture.
				textWriter.WriteLine(string.Format("{0};{1};{2:f3};{3:f2};{4};{5};", new object[]
				{
					code,
					name,
					qtty,
					price,
					barcode,
					description
				}));
				textWriter.Flush();
				textWriter.Close();
			}
		}
		private void ScaleItemPrograming()
		{
			base.ServerActiveState = ServerActiveState.Working;
			string uploaderPath = Path.Combine(this.DMPath(), "ScaleUploader.exe");
			Process process = new Process();
			process.StartInfo.FileName = uploaderPath;
			// The server name is wrapped in quotes so that a name containing spaces reaches the
			// uploader as one argument.
			process.StartInfo.Arguments = "\"" + base.ServerName + "\"";
			process.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
			process.StartInfo.CreateNoWindow = true;
			Process process2 =process;
			process2.Start();
			// Blocks the caller until the uploader exits, while pumping UI messages so the timers
			// and the window keep responding.
			while (!process2.HasExited)
			{
				Application.DoEvents();
			}
		}
		private void GetDataFromERP()
		{
		}
	}
}
