using System;
using System.Collections.Generic;
using System.Data;
using JalreTia;
using JalreTia.Managers;
using Telbebex.Nomenclatures;

namespace ScalesModule
{
	// The other half of the plug-in: the Device Test Tool's devices offered as drivers, and the goods sent to the scales.
	public partial class ScalesModule
	{
		/// <summary>
		/// Fills DriversList (the "Driver" choice of the settings) with the devices of the Device Manager and takes the
		/// one chosen by DriverID.
		/// </summary>
		private void InitDriverInterface()
		{
			this._fpMain = new DeviceManager.FPMain();
			this.DriversList = new Dictionary<int, string>();
			this.selectedDevice = null;
			foreach (DeviceManager.FPDeviceItem device in this._fpMain.Devices)
			{
				this.DriversList[device.ID] = device.Name;
				if (device.ID == this.DriverID)
				{
					this.selectedDevice = device;
				}
			}
		}

		/// <summary>
		/// Sends each good of the chosen groups, priced for the object, to the scales: one item at a time in items.csv,
		/// programmed by ScaleUploader.exe.
		/// </summary>
		private void SendDataToERP()
		{
			if (GlobalData.WHPro.objects.Find(this.ServerObject ?? "") != INomenclature.SearchResultsType.Found)
			{
				GlobalData.WHPro.objects.Find(1);
			}
			Telbebex.Common.CommonModule.TObject obj = GlobalData.WHPro.objects.Object;
			GlobalData.WHPro.goods.Load((long)obj.ID);
			GlobalData.WHPro.SetDisplayPriceOut(ref obj);
			string groups = this.GoodsGroupsIDList;
			int sent = 0;
			foreach (DataRow row in GlobalData.WHPro.goods.NomenclatureDataSet.Tables["goods"].Rows)
			{
				if (!groups.Contains("," + row["GroupID"] + ",")) continue;
				if (GlobalData.WHPro.goods.Find(Convert.ToInt32(row["ID"])) != INomenclature.SearchResultsType.Found) continue;
				Telbebex.Common.CommonModule.TGood good = GlobalData.WHPro.goods.Good;
				this.FileItemPrograming(good.Code, good.Name, (int)good.Qtty, good.PriceOut, good.BarCode1, good.Description);
				this.ScaleItemPrograming();
				sent++;
			}
			Logger.RegisterMessage(this, string.Format("{0} goods sent to {1}", sent, this.selectedDevice == null ? this.ServerName : this.selectedDevice.Name));
		}
	}
}
