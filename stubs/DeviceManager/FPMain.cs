// Stand-in for the maker's device library DeviceManager.dll (the library of its Device Test Tool), with only
// what part 033 uses: the list of devices set up in the Device Test Tool. It is not the library: the devices are
// the lines "id;name" of devices.txt in the tool's folder (<common application data>/Telbebex/Device Test Tool),
// which the run writes; without that file there are no devices.
using System;
using System.Collections.Generic;
using System.IO;

namespace DeviceManager
{
	/// <summary>
	/// A device of the Device Test Tool.
	/// </summary>
	public class FPDeviceItem
	{
		public int ID { get; set; }
		public string Name { get; set; }

		public override string ToString()
		{
			return Name;
		}
	}

	/// <summary>
	/// The Device Test Tool's devices, read when made.
	/// </summary>
	public class FPMain
	{
		public FPMain()
		{
			Devices = new List<FPDeviceItem>();
			string file = Path.Combine(ToolFolder, "devices.txt");
			if (!File.Exists(file)) return;
			foreach (string line in File.ReadAllLines(file))
			{
				string[] f = line.Split(';');
				int id;
				if (f.Length > 1 && int.TryParse(f[0].Trim(), out id))
					Devices.Add(new FPDeviceItem { ID = id, Name = f[1].Trim() });
			}
		}

		public static string ToolFolder
		{
			get
			{
				return Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Telbebex"), "Device Test Tool");
			}
		}

		public List<FPDeviceItem> Devices { get; private set; }
	}
}
