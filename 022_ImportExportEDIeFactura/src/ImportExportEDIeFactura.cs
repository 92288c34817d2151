/*
 * Runs a device server that exchanges EDI XML documents between the WHPro database and an exchange
 * folder with OUT and IN subfolders. On start it creates its folders, then runs three Windows
 * Forms timers on the UI thread. The send timer turns sale operations not yet marked as invoiced
 * into invoice XML files in OUT, corrects lines from a stored order XML, marks each operation and
 * zips the results. The get timer loads each XML file in IN, creates an operation from it,
 * archives IN and deletes the files it listed. The shared deviceBusy flag keeps the two runs
 * apart, and a one-second watch timer stops the server once both data timers report being finished
 * through their Tag.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows.Forms;
using System.ComponentModel;

using System.Data;
using System.IO;
using JalreTia.Managers;
using JalreTia;

using System.Xml.Schema;
using Ionic.Zip;
using SharpSsh;
using JalreTia.Operations;

namespace ImportExportEDIeFactura
{
    public class ImportExportEDIeFactura : DeviceServer
    {
        public const string SERVER_TYPE_NAME = "Import/Export EDI eFactura";

        /// <summary>
        /// Set in StartWorking to AppWorkingFolder + "XMLDatabaseeFactura". SelectInvoices reads
        /// ORDER&lt;n&gt;.xml from it and copies INVOICE&lt;n&gt;.xml into it, and every
        /// EDIDocument created here is given this path.
        /// </summary>
        public string XmlDatabaseFolder;

        /// <summary>
        /// folderToWrite becomes GlobalExchangeFolder\OUT and folderToWatch becomes
        /// GlobalExchangeFolder\IN, and both stay null until StartWorking sets them.
        /// </summary>
        private string folderToWrite;
        private string folderToWatch;

        private System.Windows.Forms.Timer SendDataTimer;
        private System.Windows.Forms.Timer GetDataTimer;
        private System.Windows.Forms.Timer ThreadTimer;
        /// <summary>
        /// Shared by both data ticks so that SendDataToERP and GetDataFromERP never overlap. This
        /// matters because Application.DoEvents inside a run can dispatch another timer tick.
        /// </summary>
        private bool deviceBusy;

        /// <summary>
        /// Folder name under GlobalExchangeFolder where MakeArchive keeps one subfolder per
        /// archived folder, such as ARCHIVE\OUT.
        /// </summary>
        private string ArchiveDirectory;

        private Sftp sshCp;
        /// <summary>
        /// Set by zip_SaveProgress while a zip is being saved and polled by WaitForZip.
        /// </summary>
        bool zipIsWorking = false;
        /// <summary>
        /// These counters add up over all runs since the last StartWorking. invoicesCount and
        /// ordersCount go into ServerMessage, and receivingCount counts every loaded document that
        /// is not an order.
        /// </summary>
        int ordersCount = 0;   
        int invoicesCount = 0;
        int despatchCount = 0;
        int receivingCount = 0;

        //------------------------------------------------------
        public ImportExportEDIeFactura()
            : base()
        {
            ArchiveDirectory = "ARCHIVE";

            //------------------------
            _AutoStart = true;
            _Clients = true;
            _Enabled = true;
            _Interface = true;
            _MultiDevice = true;
            _ServerId = true;
            _ServerName = true;
            _ServerType = true;
            _Started = true;
            _StartTypeSendData = true;
            _StartTypeGetData = true;
            _TimeToGetData = true;
            _TimeToSendData = true;
            _SendDataInterval = true;
            _GetDataInterval = true;
            _GlobalExchangeFolder = true;
            _FTPServerAddress = true;
            _FTPServerPort = true;
            _OnlyTimeToGetData = true;
            _OnlyTimeToSendData = true;
            _AlternativeUnload = true;
            
            LicenseRequired = true;
            MultiDevice = false;
            
            // Only the File interface is offered as supported.
            SupportedInterfaces = new List<Interfaces>() { Interfaces.File };
            AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString();
        }

        /// <summary>
        /// Counters are reset on every call, but the setup below runs only when the server is not
        /// already Started. Any exception is logged and triggers StopWorking.
        /// </summary>
        public override void StartWorking()
        {
            ordersCount = 0;
            invoicesCount = 0;
            despatchCount = 0;
            receivingCount = 0;
            base.StartWorking();
            try
            {
                if (!Started)
                {
                    if (Interface == Interfaces.FolderExchange)
                    {
                        // With the FolderExchange interface, the exchange folder is replaced by a
                        // fixed folder under the application's working folder before OUT and IN
                        // are derived from it.
                        GlobalExchangeFolder = GlobalData.AppWorkingFolder + "ExchangeeFactura";
                        
                        if (!Directory.Exists(GlobalExchangeFolder)) Directory.CreateDirectory(GlobalExchangeFolder);
                    }

                    folderToWrite = GlobalExchangeFolder + "\\OUT";
                    folderToWatch = GlobalExchangeFolder + "\\IN";

                    XmlDatabaseFolder = GlobalData.AppWorkingFolder + "XMLDatabaseeFactura";

                    if (!Directory.Exists(XmlDatabaseFolder)) Directory.CreateDirectory(XmlDatabaseFolder);
                    if (!Directory.Exists(folderToWrite)) Directory.CreateDirectory(folderToWrite);
                    if (!Directory.Exists(folderToWatch)) Directory.CreateDirectory(folderToWatch);

                    GlobalData.WHProInit(true);
                    // Returning here leaves Started false and creates no timers, so the server
                    // stays idle and a later StopWorking does nothing.
                    if (GlobalData.WHPro == null) return;
  
                    Started = true;
                    
                    // The watch timer checks once per second whether both data timers have
                    // finished.
                    ThreadTimer = new System.Windows.Forms.Timer() { Interval = 1000 };
                    ThreadTimer.Tick += ThreadTimerTick;
                    ThreadTimer.Start();
                    
                    InitializeConnection();
                    InitializeGetTimer();

                    // The get timer is started 100 ms before the send timer, so with equal
                    // intervals the get tick comes first.
                    Thread.Sleep(100);

                    InitializeSendTimer();
                   
                    
                    Logger.RegisterMessage(this, "Started");
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
            GC.Collect();
        }

        /// <summary>
        /// Acts only when Started. It clears deviceBusy, closes the SFTP session if it is
        /// connected, then stops and discards all three timers. Exceptions are only logged.
        /// </summary>
        public override void StopWorking()
        {
            try
            {
                if (Started)
               {
                    Started = false;
                    
                    deviceBusy = false;
                    
                    base.StopWorking();
                    
                    if (sshCp != null && sshCp.Connected) sshCp.Close();

                    ThreadTimer.Stop();
                    SendDataTimer.Stop();
                    GetDataTimer.Stop();
                    
                    // Dropping the timers means the next StartWorking creates fresh ones with the
                    // current settings.
                    ThreadTimer = null;
                    SendDataTimer = null;
                    GetDataTimer = null;
                    
                    Started = false;
                    Logger.RegisterMessage(this, "Stopped");
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }

            GC.Collect();
        }

        public override void Init()
        {
            base.Init();
        }
        //------------------------------------------------------

        private void InitializeConnection()
        {
            // Repeats the WHPro initialisation already done in StartWorking.
            GlobalData.WHProInit(true);
        }

        /// <summary>
        /// For Cycle the interval is SendDataInterval minutes, so 15 gives 900000 ms. For
        /// WithServerStart it is 1 s, and the exact-time modes poll every 60 s. Tag false means the
        /// timer still has work to do. DoNotStart never starts the timer and sets Tag true at once,
        /// so the watch timer counts it as finished.
        /// </summary>
        private void InitializeSendTimer()
        {
            SendDataTimer = new System.Windows.Forms.Timer()
            {
                Interval = StartTypeSendData == StartTypes.Cycle ? SendDataInterval * 60000 : 60000,
                Tag = false
            };
            if (StartTypeSendData == StartTypes.WithServerStart) SendDataTimer.Interval = 1000;
            SendDataTimer.Tick += SendDataTimerTick;
            if (StartTypeSendData != StartTypes.DoNotStart) SendDataTimer.Start();
            else SendDataTimer.Tag = true;
        }

        /// <summary>
        /// Built the same way as the send timer, using the get settings: GetDataInterval minutes
        /// for Cycle, 1 s for WithServerStart, and 60 s polling otherwise.
        /// </summary>
        private void InitializeGetTimer()
        {
            GetDataTimer = new System.Windows.Forms.Timer()
            {
                Interval = StartTypeGetData == StartTypes.Cycle ? GetDataInterval * 60000 : 60000,
                Tag = false
            };
            if (StartTypeGetData == StartTypes.WithServerStart) GetDataTimer.Interval = 1000;
            GetDataTimer.Tick += GetDataTimerTick;
            if (StartTypeGetData != StartTypes.DoNotStart) GetDataTimer.Start();
            else GetDataTimer.Tag = true;
        }
        //----------------------------------------------------------------
        //----------------------------------------------------------------
        private void SendDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                // A busy tick returns without stopping the timer, so it simply tries again on the
                // next interval.
                if (deviceBusy) return;
                deviceBusy = true;

                // The timer is stopped during the run so that a slow export cannot queue further
                // ticks, and each case decides whether to restart it.
                SendDataTimer.Stop();
                
                // WithServerStart runs once and marks the timer finished. Cycle runs and restarts.
                // EveryDayAtExactTime runs only when the clock minute matches, for example 14:30
                // against TimeToSendData 14:30, and keeps polling. ExactDateTime runs once when
                // date and minute match and then finishes.
                switch (StartTypeSendData)
                {
                    case StartTypes.WithServerStart:
                        SendDataToERP();
                        SendDataTimer.Tag = true;
                        break;
                    case StartTypes.Cycle:
                        SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    case StartTypes.EveryDayAtExactTime :
                        if (DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm")) SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    case StartTypes.ExactDateTime:
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            SendDataToERP();
                            SendDataTimer.Tag = true;
                        }
                        else
                            SendDataTimer.Start();
                        break;
                }

                deviceBusy = false;
            }
            catch (Exception ex)
            {
                // Any failure stops the whole server. deviceBusy stays set here, but StopWorking
                // clears it.
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
        }

        private void GetDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                // Same guard as the send tick: while the other run is active, the timer keeps
                // firing and retries.
                if (deviceBusy) return;
                deviceBusy = true;

                GetDataTimer.Stop();

                // The cases mirror the send tick, using TimeToGetData and GetDataTimer.
                switch(StartTypeGetData)
                {
                    case StartTypes.WithServerStart :                       
                        GetDataFromERP();
                        GetDataTimer.Tag = true;
                        break;
                    case StartTypes.Cycle:
                        GetDataFromERP();
                        GetDataTimer.Start();
                        break;
                    case StartTypes.EveryDayAtExactTime :
                        if (DateTime.Now.ToString("HH:mm") == TimeToGetData.ToString("HH:mm")) GetDataFromERP();
                        GetDataTimer.Start();
                        break;
                    case StartTypes.ExactDateTime:
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToGetData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            GetDataFromERP();
                            GetDataTimer.Tag = true;
                        }
                        else
                            GetDataTimer.Start();
                        break;
                }

                deviceBusy = false;
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
        }

        /// <summary>
        /// Stops the server only when both Tags are true. With Cycle or EveryDayAtExactTime a Tag
        /// never becomes true, so the server keeps running until stopped from outside.
        /// </summary>
        private void ThreadTimerTick(object sender, EventArgs e)
        {
            ThreadTimer.Stop();
            if ((bool)SendDataTimer.Tag && (bool)GetDataTimer.Tag)
            {
                StopWorking();
            }
            else
            {
                ThreadTimer.Start();
            }


        }

        /// <summary>
        /// Polls up to 1000 times with 10 ms sleeps, about 10 s, while pumping messages. On timeout
        /// it only logs, and the caller carries on.
        /// </summary>
        private void WaitForZip()
        {
            for (int i = 0; i < 1000; i++)
            {
                Application.DoEvents();
                Thread.Sleep(10);
                if (!zipIsWorking) return;
            }
            Logger.RegisterMessage(this, new TimeoutException("Creating ZIP timeout!"));
        }

        /// <summary>
        /// Zips every file in the folder whose path ends in "xml" into a timestamped zip in the
        /// same folder, then deletes those XML files. The match is case-sensitive, and other files,
        /// including earlier zips, are left in place.
        /// </summary>
        private void ArchiveForExchange(string folderToArchive)
        {
            string outFileName = "";
            using (ZipFile zip = new ZipFile())
            {
                zip.SaveProgress += new EventHandler<SaveProgressEventArgs>(zip_SaveProgress);
                foreach (string fileName in Directory.GetFiles(folderToArchive))
                {
                    outFileName = Path.GetFileName(fileName);
                    
                    if (!fileName.EndsWith("xml")) continue;

                    zip.AddFile(folderToArchive + "\\" + outFileName).FileName = outFileName;
                }
               
                if (zip.Count > 0)
                {
                    // The name has second resolution, for example 2024_05_01_143000.zip.
                    zip.Save(folderToArchive + "\\" + DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + ".zip");
                }
            }
            WaitForZip();
            foreach (string fileName in Directory.GetFiles(folderToArchive))
            {
                if (fileName.EndsWith("xml")) File.Delete(fileName);                
            }
        }

        /// <summary>
        /// folderToArchive is a name relative to GlobalExchangeFolder, such as "OUT" or "IN". Every
        /// file in that folder is zipped into ARCHIVE\&lt;name&gt;\&lt;timestamp&gt;.zip, with the
        /// target folder created if needed. The originals are deleted only when
        /// deleteAfterOperation is true.
        /// </summary>
        private void MakeArchive(string folderToArchive, bool deleteAfterOperation)
        {
            string outFileName = "";
            using (ZipFile zip = new ZipFile())
            {
                zip.SaveProgress += new EventHandler<SaveProgressEventArgs>(zip_SaveProgress);
                foreach (string fileName in Directory.GetFiles(GlobalExchangeFolder + "\\" + folderToArchive))
                {
                    outFileName = Path.GetFileName(fileName);
                    zip.AddFile(GlobalExchangeFolder + "\\" + folderToArchive + "\\" + outFileName).FileName = outFileName;
                }
                if (!Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive))
                {
                    Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive);
                }
                // An empty folder produces no zip, although the archive subfolder has already been
                // created.
                if (zip.Count > 0)
                {
                    zip.Save(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive + "\\" + DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + ".zip");

                }
            }

            WaitForZip();

            if (!deleteAfterOperation) return;
            foreach (string fileName in Directory.GetFiles(GlobalExchangeFolder + "\\" + folderToArchive))
            {
                File.Delete(fileName);
            }

        }

        /// <summary>
        /// Raised repeatedly during zip.Save. Each event marks the zip as busy, and only the
        /// Saving_Completed event clears the flag.
        /// </summary>
        private void zip_SaveProgress(object sender, SaveProgressEventArgs e)
        {
            zipIsWorking = true;
            Application.DoEvents();
            if (e.EventType != ZipProgressEventType.Saving_Completed) return;
            zipIsWorking = false;
        }
        //-------------------------------------------------------
        private void SendDataToERP()
        {
            SelectOperations();

            // By this point ArchiveForExchange has deleted the XML files in OUT, so this archive
            // collects the exchange zips left there, and they stay in OUT.
            MakeArchive("OUT", false);
            ServerActiveState = ServerActiveState.Idle;
            // Appends a line to ServerMessage with the running invoice count.
            ServerMessage += String.Format("\r\nФактури {0}", invoicesCount, despatchCount);
        }

        private void SelectOperations()
        {
            //Selecting Invoices
            SelectInvoices();
        }

        private void SelectDespatchAdvices()
        {
        }

        private void SelectInvoices()
        {
            // Picks each document linked to an operation of OperType 2 whose Note does not start
            // with INVOICE. Because the Note is rewritten below, an operation is exported only
            // once.
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT documents.ID, documents.Acct, documents.OperType, documents.Description FROM documents, operations WHERE operations.Note NOT LIKE 'INVOICE%' AND operations.OperType = 2 AND operations.Acct = documents.Acct AND operations.OperType = documents.OperType", "operations");
            // With no rows, nothing is written and ArchiveForExchange is skipped.
            if (ds.Tables[0].Rows.Count < 1) return;

            foreach (DataRow dr in ds.Tables[0].Rows)
            {
                invoicesCount++;
                EDIDocument invoice = new EDIDocument("Invoice");
                invoice.mainOperationNumber = Convert.ToInt32(dr["Acct"]);
                invoice.mainOperationType = MIOperation.Sale;
                invoice.mainDocumentID = Convert.ToInt32(dr["ID"]);
                invoice.XmlDatabaseFolder = XmlDatabaseFolder;
                invoice.FolderToWrite = folderToWrite;
                invoice.FillOperation();
                // Reads the operation's Note, whose text before the first ';' carries the order
                // reference.
                DataRow drb = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT a.Note, a.PartnerID FROM operations a WHERE a.OperType = 2 AND a.Acct = " + Convert.ToInt32(dr["Acct"]).ToString(), "operations").Tables[0].Rows[0];

                // For example, Note "ORDER123;abc" gives orderNumber "123". A Note without ';' is
                // used whole after removing "ORDER".
                string orderNumber = drb["Note"].ToString().Split(';')[0].Replace("ORDER", "");

                EDIDocument order = new EDIDocument();
                if (File.Exists(XmlDatabaseFolder + "\\ORDER" + orderNumber + ".xml"))
                {
                    order.LoadXML(XmlDatabaseFolder + "\\ORDER" + orderNumber + ".xml");
                    // Invoice lines are matched to the stored order lines by BarCode. A matching
                    // line takes the order's catalogue number and MQuantity.
                    foreach (EDIDocument._ListLineItem ilOri in invoice.Invoice.Details.ItemList)
                    {
                        foreach (EDIDocument._ListLineItem ilOrd in order.Invoice.Details.ItemList)
                        {
                            if (ilOrd.BarCode == ilOri.BarCode)
                            {
                                ilOri.CatalogueArticleNumber = ilOrd.CatalogueArticleNumber;
                                ilOri.MQuantity = ilOrd.MQuantity;
                                if (!String.IsNullOrEmpty(ilOrd.MQuantity) && Convert.ToDouble(ilOri.MQuantity) != 0)
                                {
                                    // Quantity and price are converted to MQuantity units. With
                                    // Quantity 24, UnitPrice 1.50 and MQuantity 6, the line
                                    // becomes 4.000 at 9.00.
                                    ilOri.Quantity = (Convert.ToDouble(ilOri.Quantity) / Convert.ToDouble(ilOri.MQuantity)).ToString("0.000");
                                    ilOri.UnitPrice = (Convert.ToDouble(ilOri.UnitPrice) * Convert.ToDouble(ilOri.MQuantity)).ToString("0.00");
                                }
                            }
                        }
                    }
                }

                invoice.WriteDocumentToXml(folderToWrite);
                // The Note becomes "INVOICE123;ORDER123;abc", with single quotes doubled for the
                // SQL literal, which takes the operation out of the selection query.
                GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET operations.Note = 'INVOICE" + orderNumber.Replace("'", "''") + ";" + drb["Note"].ToString().Replace("'", "''") + "' WHERE operations.OperType = 2 AND operations.Acct = " + dr["Acct"].ToString());
                // The stored copy overwrites any earlier invoice for the same order number.
                File.Copy(invoice.XmlFileName, XmlDatabaseFolder + "\\INVOICE" + orderNumber + ".xml", true);
            }

            // Every invoice XML written to OUT in this run is bundled into one zip and removed.
            ArchiveForExchange(folderToWrite);
        }

        private void GetDataFromERP()
        {
            //Select and procces files from folder IN
            string[] inboxFiles = new string[0];
            if (Directory.Exists(folderToWatch))
            {
                // The full file list is taken before processing, so files that arrive during the
                // run are not deleted and are handled next time.
                inboxFiles = Directory.GetFiles(folderToWatch);
                string[] subFolders = Directory.GetFiles(folderToWatch, "*.xml");

                foreach (string filename in subFolders)
                {
                    EDIDocument edi = new EDIDocument("");
                    edi.XmlDatabaseFolder = XmlDatabaseFolder;
                    edi.LoadXML(filename);

                    // Every document that is not an Order counts as a receiving.
                    if (edi.mainOperationType == MIOperation.Order) ordersCount++;
                    else receivingCount++;

                    edi.CreateOperation();
                    // Keeps the UI responsive between documents. Re-entry of the data ticks is
                    // blocked by deviceBusy.
                    Application.DoEvents();
                }
            }

            // IN is archived without deletion, and the files listed at the start are deleted on
            // the next line, including non-XML files that were not processed.
            MakeArchive("IN", false);
            foreach (string inboxFile in inboxFiles) File.Delete(inboxFile);
            ServerActiveState = ServerActiveState.Idle;
            // Appends a line to ServerMessage with the running order count.
            ServerMessage += String.Format("\r\nПоръчки {0}", ordersCount);
        }
        //-------------------------------------------------------------
        public override string ToString()
        {
            // Returns the fixed server type name rather than a per-instance name.
            return SERVER_TYPE_NAME;
        }
    }
}
