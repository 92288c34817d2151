/*
 * Holds the description of one service object: a name, a class name, a version, an assembly record
 * that can be reassigned, and a list of hardware ids. Name, class and version are set only through
 * the constructors and are read-only afterwards. Clone works through the copy constructor.
 */
using System;
using System.Collections;
using System.Runtime.Serialization.Formatters.Soap;
using Microsoft.Win32;

namespace Lanvarel.alpha400Net
{	
	/// <summary>
	/// Class describes params of one service object
	/// </summary>	
	[Serializable]
	public class ServiceObjectInfo
	{
		private string _class;

		private string name;

		private Version version;

		private AssemblyInfo assembly;
		private ArrayList hardwareIds;

		private ServiceObjectInfo()
		{
			_class = "";
			hardwareIds = new ArrayList();
		}

		/// <summary>
		/// Return copy of item
		/// </summary>
		public ServiceObjectInfo Clone()
		{
			return new ServiceObjectInfo(this);
		}

		public ServiceObjectInfo(ServiceObjectInfo soi)
		{
			this.name = soi.name;
			this.version = soi.version;
			this._class = soi._class;
			this.assembly = soi.assembly;
			hardwareIds = new ArrayList();
			// The list is shallow-cloned, so adding or removing ids on a copy leaves the source
			// list unchanged, while name, version and assembly refer to the same objects as the
			// source.
			this.hardwareIds = (ArrayList)soi.HardwareIds.Clone();
		}

		public ServiceObjectInfo(string name, string className, Version version)
		{
			this.name = name;
			this.version = version;
			_class = "";
			hardwareIds = new ArrayList();
			this._class = className;
		}

		public string Name
		{
			get { return name; }
		}

		public AssemblyInfo Assembly
		{
			get { return assembly; }
			set { assembly = value; }
		}

		public ArrayList HardwareIds
		{
			get { return hardwareIds; }
		}

		public string Class
		{
			get { return  _class; }
		}

		public Version CompVersion
		{
			get { return version; }
		}
	}
}
