using System;

namespace Lanvarel.alpha400Net
{
	/// <summary>
	/// Аргументы события, инициируемого устройствами при изменении
	/// состояния устройства
	/// </summary>
	public class DeviceChangedEventArgs: EventArgs
	{
		private DeviceInfo _device;

		public DeviceChangedEventArgs(DeviceInfo device)
		{
			this._device = device;
		}

		public DeviceInfo Device
		{
			get	{ return _device; }
		}
	}
}
