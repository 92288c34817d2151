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
        private static readonly MITables[] importTables = { MITables.Goods, MITables.Partners, MITables.Objects, MITables.Operations, MITables.Productions };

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
            _DocumentTypesList = true;
            DocumentTypes = new List<MIOperation> { MIOperation.Purchase, MIOperation.Sale, MIOperation.Waste, MIOperation.StockTaking, MIOperation.Transfer, MIOperation.WriteOff, MIOperation.Product, MIOperation.Product2 };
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
                // the types ticked in the grid (all when none): productions (products; their materials are added by the query) apart
                List<string> docs = new List<string> { "0" }, productions = new List<string> { "0" };
                foreach (MIOperation type in DocumentTypes)
                    if (string.IsNullOrEmpty(DocumentTypesList) || Array.IndexOf(DocumentTypesList.Split(';'), GlobalData.GlobalTranslateManager[ToString()].Localize(type.ToString())) >= 0)
                        (type == MIOperation.Product || type == MIOperation.Product2 ? productions : docs).Add(((int)type).ToString());

                if (!string.IsNullOrEmpty(WhObject.FolderToWrite) && Directory.Exists(WhObject.FolderToWrite))
                    foreach (MITables table in exportTables)
                    {
                        WhObject whObject = new WhObject { fileType = FileType };
                        whObject.Initialize(table, string.Join(",", table == MITables.Productions ? productions : docs));
                        whObject.CreateDataTable(StartDate, EndDate);
                        whObject.Export();
                    }
                if (!string.IsNullOrEmpty(WhObject.FolderToWatch) && Directory.Exists(WhObject.FolderToWatch))
                    foreach (MITables table in importTables)
                    {
                        // no file of the type set: nothing to import (else the rows just selected from this database would be read back)
                        if (!File.Exists(Path.Combine(WhObject.FolderToWatch, table + "." + FileType.ToString().ToLower()))) continue;
                        WhObject whObject = new WhObject { fileType = FileType };
                        whObject.Initialize(table, string.Join(",", table == MITables.Productions ? productions : docs));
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
