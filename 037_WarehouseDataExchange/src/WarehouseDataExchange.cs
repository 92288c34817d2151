using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using JalreTia;
using JalreTia.Managers;

namespace WarehouseDataExchange
{
    /// <summary>
    /// Plug-in that starts the data exchange: exports the tables to GlobalExchangeFolderOut and imports them from
    /// GlobalExchangeFolderIn, in the server's file type, for the documents and dates set.
    /// </summary>
    public class WarehouseDataExchange : DeviceServer
    {
        public const string SERVER_TYPE_NAME = "Warehouse Data Exchange";

        private static readonly MITables[] exportTables = { MITables.Goods, MITables.Partners, MITables.Objects, MITables.Operations, MITables.Invoices, MITables.Payments, MITables.Productions };
        private static readonly MITables[] importTables = { MITables.Partners, MITables.Objects, MITables.Operations, MITables.Productions };

        public WarehouseDataExchange()
        {
            _Enabled = true;
            _AutoStart = true;
            _ServerId = true;
            _ServerName = true;
            _ServerType = true;
            _Started = true;
            _FileType = true;
            _GlobalExchangeFolderIn = true;
            _GlobalExchangeFolderOut = true;
            _StartDate = true;
            _EndDate = true;
            _DocumentType = true;
            DocumentTypes = new List<MIOperation> { MIOperation.Purchase, MIOperation.Sale, MIOperation.Waste, MIOperation.StockTaking, MIOperation.Transfer, MIOperation.WriteOff };
            SupportedInterfaces = new List<Interfaces> { Interfaces.File };
            AssemblyVersion = Assembly.GetExecutingAssembly().GetName().ToString();
        }

        public override void StartWorking()
        {
            base.StartWorking();
            try
            {
                GlobalData.WHProInit(true);
                if (GlobalData.WHPro == null)
                    return;
                WhObject.whpro = GlobalData.WHPro;
                WhObject.FolderToWrite = GlobalExchangeFolderOut;
                WhObject.FolderToWatch = GlobalExchangeFolderIn;
                List<string> types = new List<string>();
                foreach (MIOperation type in DocumentTypes) types.Add(((int)type).ToString());
                string docList = string.IsNullOrEmpty(DocumentTypesList) ? string.Join(",", types) : DocumentTypesList;

                if (!string.IsNullOrEmpty(WhObject.FolderToWrite) && Directory.Exists(WhObject.FolderToWrite))
                    foreach (MITables table in exportTables)
                    {
                        WhObject whObject = new WhObject { fileType = FileType };
                        whObject.Initialize(table, docList);
                        whObject.CreateDataTable(StartDate, EndDate);
                        whObject.Export();
                    }
                if (!string.IsNullOrEmpty(WhObject.FolderToWatch) && Directory.Exists(WhObject.FolderToWatch))
                    foreach (MITables table in importTables)
                    {
                        WhObject whObject = new WhObject { fileType = FileType };
                        whObject.Initialize(table, docList);
                        whObject.CreateDataTable(StartDate, EndDate);
                        whObject.Import();
                    }
                Logger.RegisterMessage(this, "Data exchange done");
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }
            StopWorking();
        }

        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }
    }
}
