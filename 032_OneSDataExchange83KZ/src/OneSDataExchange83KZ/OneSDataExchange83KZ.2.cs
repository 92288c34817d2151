/*
 * Archives exchange folders, moves files to and from an SFTP server, and writes a 1C exchange XML
 * file from the warehouse database. SendDataToERP opens one XmlWriter, kept in __xmlWriter, and
 * calls the Select methods in a fixed order. Each Select reads rows or builds fixed values, and
 * its Write counterpart emits XML objects and records a ready-made reference fragment in a
 * dictionary for that kind of data. Object and reference numbers (Нпп) come from the shared
 * LinkNumber counter, which only grows, so numbers follow the order things are emitted. The SFTP
 * steps share one sshClient through CheckSFTP: PreProcessFTP downloads from the remote out folder,
 * and PostProcessFTP uploads local status files back.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using JalreTia;
using SharpSsh;
using Ionic.Zip;

namespace OneSDataExchange83KZ
{
    public partial class OneSDataExchange83KZ : DeviceServer
    {
        /// <summary>
        /// Архивирует файлы в папке
        /// </summary>
        private void MakeArchive(string folderToArchive)
        {
            // Holds only the last file name seen; each entry is named by file name alone, so the
            // archive is flat.
            string name = "";
            using (ZipFile zip = new ZipFile())
            {
                zip.SaveProgress += new EventHandler<SaveProgressEventArgs>(zip_SaveProgress);
                // Directory.GetFiles without a search option lists only the top level, so
                // subfolders of the exchange folder are not archived.
                foreach (string fp in Directory.GetFiles(GlobalExchangeFolder + "\\" + folderToArchive))
                {
                    name = Path.GetFileName(fp);
                    zip.AddFile(GlobalExchangeFolder + "\\" + folderToArchive + "\\" + name).FileName = name;
                }

                // The target is GlobalExchangeFolder\ArchiveDirectory\folderToArchive, created on
                // demand so Save has a folder to write into.
                if (!Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive))
                {
                    Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive);
                }
                // With no files nothing is saved, so the SaveProgress handler never runs and its
                // completion step, which deletes files, does not happen.
                if (zip.Count > 0)
                {
                    // The archive is named after sequenceNumber, for example 12.zip in the
                    // per-folder archive directory.
                    zip.Save(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive + "\\" + sequenceNumber + ".zip");
                }
            }
            // WaitForZip runs only after the using block has disposed the ZipFile.
            WaitForZip();
        }

        void zip_SaveProgress(object sender, SaveProgressEventArgs e)
        {
            // Set on every progress event and cleared only by the completion event, so
            // zipIsWorking stays true while a save is in progress.
            zipIsWorking = true;
            // Pumps the Windows message queue so the form keeps responding during a long save.
            Application.DoEvents();
            switch (e.EventType)
            {
                case ZipProgressEventType.Saving_Completed:
                    zipIsWorking = false;
                    // On completion, every name in filesList is deleted from folderToWatch except
                    // names containing "status", which are left for PostProcessFTP to upload.
                    foreach (string fileName in filesList)
                    {
                        if (!fileName.Contains("status"))
                        {
                            File.Delete(folderToWatch + "\\" + fileName);
                        }
                    }
                    break;
            }
        }

        /// <summary>
        /// Returns true once sshClient reports a connection, creating and connecting the client
        /// only if that has not already happened.
        /// </summary>
        private bool CheckSFTP()
        {
            if (sshClient == null)
            {
                // The client is created once with the configured address and credentials and
                // reused by later calls.
                sshClient = new Sftp(FTPServerAddress, UserLogin, UserPassword);
            }

            if (!sshClient.Connected)
            {
                // Convert.ToInt32 parses the port; a non-numeric value throws here before any
                // polling starts.
                sshClient.Connect(Convert.ToInt32(FTPServerPort));
            }
            int counter = 0;
            // Polls up to 1000 times with a 10 ms sleep, about ten seconds plus message-pump time,
            // and returns at the first pass where the client is connected.
            for (; counter < 1000; counter++)
            {
                ServerActiveState = ServerActiveState.FTPConnecting;
                Application.DoEvents();
                if (sshClient.Connected)
                {
                    return true;
                }
                System.Threading.Thread.Sleep(10);
            }

            return (false);
        }

        /// <summary>
        /// Downloads the remote out folder into folderToWatch; returns false without touching files
        /// if no connection is made.
        /// </summary>
        private bool PreProcessFTP()
        {
            if (!CheckSFTP())
            {
                return false;
            }

            ArrayList ftpFileList = sshClient.GetFileList("out");
            List<string> filesToDownload = new List<string>();
            foreach (object item in ftpFileList)
            {
                // Names of three characters or fewer, such as "." and "..", are skipped, as are
                // status files: "a.xml" becomes "out/a.xml", while "x.status" is left on the
                // server.
                if (item.ToString().Length > 3 && !item.ToString().Contains("status"))
                {
                    filesToDownload.Add("out/" + item.ToString());
                }
            }

            // get files from FTP server
            sshClient.Get(filesToDownload.ToArray(), folderToWatch);

            return true;
        }

        /// <summary>
        /// Uploads the local status files; returns false if CheckSFTP cannot connect.
        /// </summary>
        private bool PostProcessFTP()
        {
            if (!CheckSFTP())
            {
                return false;
            }

            ArrayList ftpFileList = sshClient.GetFileList(".");

            // ArrayList.Contains matches by equality, so only an entry named exactly "archive" at
            // the remote root stops Mkdir.
            if (!ftpFileList.Contains("archive"))
            {
                sshClient.Mkdir("archive");
            }

            ftpFileList = sshClient.GetFileList("out");
            // Each *.status file in folderToWatch is put into remote out and deleted locally only
            // after Put returns, so a failed upload leaves the local file in place.
            foreach (string n in Directory.GetFiles(folderToWatch, "*.status"))
            {
                sshClient.Put(n, "out");
                File.Delete(n);
            }
            return true;
        }
        /// <summary>
        /// Writes the whole export: opens the XML file, writes the header attributes and the raw
        /// rules block, runs every Select in order, then closes the root element and the file.
        /// </summary>
        private void SendDataToERP()
        {
            // Drops the first and last character of PartnersGroupsIDList, so "[5,7]" becomes "5,7"
            // for the IN list; the value needs at least two characters or Substring throws.
            partnerGroupList = PartnersGroupsIDList.Substring(1, PartnersGroupsIDList.Length - 2);
            partnerFilter = " PartnerID IN (SELECT ID FROM partners WHERE GroupID IN(" + partnerGroupList + ")) ";

            // The accounting account is replaced only when StringOption1 is non-empty; otherwise
            // the existing value stays.
            if (!string.IsNullOrEmpty(StringOption1))
            {
                СчетУчетаБУ = StringOption1;
            }

            // WHProInit runs before the VAT flags are read from GlobalData.WHPro.config.
            GlobalData.WHProInit(true);

            useVAT = GlobalData.WHPro.config.VATRegistration;
            isVATIncluded = GlobalData.WHPro.config.VATPrice;
            ServerActiveState = ServerActiveState.DataExchange;
            this.DictContracts = new DictionaryW<string, string>();

            XmlWriterSettings __xmlWriterSettings = new XmlWriterSettings();
            __xmlWriterSettings.Encoding = defaultEncoding;
            __xmlWriterSettings.ConformanceLevel = ConformanceLevel.Auto;
            __xmlWriterSettings.Indent = true;
            __xmlWriterSettings.IndentChars = "\t";

            // The file name carries a timestamp down to the second, so each run writes a new file
            // in GlobalExchangeFolder.
            this.__xmlWriter = XmlWriter.Create(GlobalExchangeFolder + "\\TelbebexUCTo1C8_3_KZ_" + DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + ".xml", __xmlWriterSettings);
            this.__xmlWriter.WriteStartElement("ФайлОбмена");

            this.__xmlWriter.WriteAttributeString("ВерсияФормата", "2.0");
            this.__xmlWriter.WriteAttributeString("ДатаВыгрузки", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss"));
            // The period covers whole days: StartDate from midnight and EndDate up to 23:59:00.
            this.__xmlWriter.WriteAttributeString("НачалоПериодаВыгрузки", StartDate.ToString("yyyy-MM-ddT00:00:00"));
            this.__xmlWriter.WriteAttributeString("ОкончаниеПериодаВыгрузки", EndDate.ToString("yyyy-MM-ddT23:59:00"));
            this.__xmlWriter.WriteAttributeString("ИмяКонфигурацииИсточника", @"&quot;Торговля 24h&quot;, версия 3.2");
            this.__xmlWriter.WriteAttributeString("ИмяКонфигурацииПриемника", @"Бухгалтерия для Казахстана, редакция 3.0");
            this.__xmlWriter.WriteAttributeString("ИдПравилКонвертации", @"7e141fea-4399-48a2-9e3e-f1994f3acd0e");
            this.__xmlWriter.WriteAttributeString("Комментарий", "Telbebex UC -> 1C 8.3 KZ, ред. 3.0: " + AssemblyVersion);

            this.__xmlWriter.Flush();

            string strRules =
                @"<ПравилаОбмена ВерсияФормата=""2.01"" Ид=""120c25d9-b1d4-41ce-8053-61ebb7c9ab87    "" Наименование=""Т24 R336 --&gt; Бухгалтерия v8"" Источник=""&quot;Торговля 24h&quot;, версия 3.2"" Приемник=""БухгалтерияПредприятия""><ПравилаКонвертацииОбъектов></ПравилаКонвертацииОбъектов></ПравилаОбмена>";

            // WriteRaw writes the text as it stands, without escaping, so strRules must already be
            // well-formed XML.
            this.__xmlWriter.WriteRaw(strRules);

            this.__xmlWriter.Flush();
            // Reference data is emitted first and operations last, so the objects a later writer
            // points to already have numbers; WritePartner, for instance, reads DictPartnerGroups,
            // which has to be filled before SelectPartners runs.
            this.SelectInOutTypes();
            this.SelectMoneyFlowStates();
            this.SelectCountry();
            this.SelectPriceType();
            this.SelectVATs();
            this.SelectMeasures();
            this.SelectCurrencies();

            this.SelectGroups();
            this.SelectPartners();
            this.SelectFirm();
            this.SelectObjects();

            this.SelectItems();

            this.SelectOperations();

            this.__xmlWriter.WriteEndElement();

            this.__xmlWriter.Flush();
            this.__xmlWriter.Close();

            // Set to Stopped only after the writer has been closed.
            ServerActiveState = ServerActiveState.Stopped;
        }

        /// <summary>
        /// Each Select first seeds its dictionary with an empty key mapped to empty text, so a
        /// blank code has an entry whose reference is empty.
        /// </summary>
        private void SelectMoneyFlowStates()
        {
            this.DictMoneyFlowStates = new DictionaryW<string, string>();
            this.DictMoneyFlowStates.Add("", "");

            this.WritemoneyFlow();
        }

        /// <summary>
        /// Writes no XML element; it only records two enum references, for incoming and outgoing
        /// money flow, each taking its own Нпп.
        /// </summary>
        private void WritemoneyFlow()
        {
            XMLObject xmlObject = new XMLObject(__xmlWriter);

            this.LinkNumber++;
            this.DictMoneyFlowStates.Add("Поступление", @"<Ссылка Нпп=""" + LinkNumber.ToString() + @"""><Свойство Имя=""ВидДвиженияДенежныхСредств"" Тип=""ПеречислениеСсылка.ВидыДвиженийДенежныхСредств""><Значение>Поступление</Значение></Свойство></Ссылка>");
            this.LinkNumber++;
            this.DictMoneyFlowStates.Add("Выбытие", @"<Ссылка Нпп=""" + LinkNumber.ToString() + @"""><Свойство Имя=""ВидДвиженияДенежныхСредств"" Тип=""ПеречислениеСсылка.ВидыДвиженийДенежныхСредств""><Значение>Выбытие</Значение></Свойство></Ссылка>");
        }

        private void SelectInOutTypes()
        {
            this.DictOtherInOut = new DictionaryW<string, string>();
            this.DictOtherInOut.Add("", "");
            this.WriteInOutType();
        }


        /// <summary>
        /// Writes three ВидыПоступления catalogue objects: goods bought with VAT, goods bought
        /// without VAT, and returns. Each one's Нпп is stored in DictOtherInOut under a fixed key
        /// so later writers can refer to it.
        /// </summary>
        private void WriteInOutType()
        {
            XMLObject xmlObject = new XMLObject(__xmlWriter);

            // The pre-incremented LinkNumber numbers both the object and its link, and the
            // dictionary entry below reuses the same number.
            xmlObject.WriteObjectStartElement((++LinkNumber).ToString(), "СправочникСсылка.ВидыПоступления", "");
            xmlObject.WriteLinkStartElement(LinkNumber.ToString());
            xmlObject.WriteProperty("Код", "Строка", "000000001");
            xmlObject.WriteLinkEndElement();
            xmlObject.WriteProperty("Наименование", "Строка", "Товары, приобретенные с НДС");
            xmlObject.WriteObjectEndElement();

            DictOtherInOut.Add("НДСВидПоступления", @"<Ссылка Нпп=""" + LinkNumber.ToString() + @"""><Свойство Имя=""Код"" Тип=""Строка""><Значение>000000001</Значение></Свойство></Ссылка>");

            xmlObject.WriteObjectStartElement((++LinkNumber).ToString(), "СправочникСсылка.ВидыПоступления", "");
            xmlObject.WriteLinkStartElement(LinkNumber.ToString());
            xmlObject.WriteProperty("Код", "Строка", "000000006");
            xmlObject.WriteLinkEndElement();
            xmlObject.WriteProperty("Наименование", "Строка", "Товары приобретенные без НДС");
            xmlObject.WriteObjectEndElement();

            DictOtherInOut.Add("НДСВидПоступленияБезНДС", @"<Ссылка Нпп=""" + LinkNumber.ToString() + @"""><Свойство Имя=""Код"" Тип=""Строка""><Значение>000000006</Значение></Свойство></Ссылка>");

            xmlObject.WriteObjectStartElement((++LinkNumber).ToString(), "СправочникСсылка.ВидыПоступления", "");
            xmlObject.WriteLinkStartElement(LinkNumber.ToString());
            xmlObject.WriteProperty("Код", "Строка", "000000002");
            xmlObject.WriteLinkEndElement();
            xmlObject.WriteProperty("Наименование", "Строка", "Возврат ТМЗ");
            xmlObject.WriteObjectEndElement();

            DictOtherInOut.Add("НДСВидПоступленияВозврат", @"<Ссылка Нпп=""" + LinkNumber.ToString() + @"""><Свойство Имя=""Код"" Тип=""Строка""><Значение>000000002</Значение></Свойство></Ссылка>");
        }

        /// <summary>
        /// Reads every row of registration, maps it onto a Firm, and hands it to WriteFirm; the
        /// codes are _prefix plus GetMyID of ID and Code.
        /// </summary>
        private void SelectFirm()
        {
            this.DictFirm = new DictionaryW<string, string>();
            this.DictFirm.Add("", "");

            DataTable dt = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset(@"SELECT ID,Code,Company,MOL,City,Address,Phone,Fax,eMail,TaxNo,Bulstat,BankName,BankCode,BankAcct,BankVATAcct,UserID,UserRealTime,IsDefault,Deleted,Note1,Note2 FROM registration", "registration").Tables[0];

            Firm firm;
            foreach (DataRow drFirm in dt.Rows)
            {
                firm = new Firm();
                firm.Code = _prefix + GetMyID(drFirm["ID"], drFirm["Code"]);
                firm.FullName = drFirm["Company"].ToString();
                // TaxNo goes into KPP and Bulstat into INN, the same columns SelectPartners uses
                // for partners.
                firm.KPP = drFirm["TaxNo"].ToString();
                firm.INN = drFirm["Bulstat"].ToString();
                firm.Name = drFirm["Company"].ToString();
                firm.PartnerKind = @"ЮрЛицо";
                firm.OKPO = drFirm["Note2"].ToString();
                firm.MainBankAccount = drFirm["BankAcct"].ToString();
                WriteFirm(firm);
            }
        }

        /// <summary>
        /// Emits no object; it only records a reference by escaped company name, keyed by firm
        /// code, and uses up two link numbers per firm.
        /// </summary>
        private void WriteFirm(Firm firm)
        {
            XMLObject xmlObject = new XMLObject(__xmlWriter);

            this.LinkNumber++;
            // SecurityElement.Escape replaces XML special characters in the name, because this
            // fragment is later written as raw XML.
            this.DictFirm.Add(firm.Code, @"<Ссылка Нпп=""" + LinkNumber.ToString() + @"""><Свойство Имя=""Наименование"" Тип=""Строка""><Значение>" + System.Security.SecurityElement.Escape(firm.Name) + "</Значение>" + "</Свойство></Ссылка>");
            this.LinkNumber++;
        }

        #region " SelectCountry "

        private void SelectCountry()
        {
            this.DictCountry = new DictionaryW<string, string>();
            Country country;
            this.DictCountry.Add("", "");
            country = new Country();
            // Only one country is produced, coded _prefix plus "398" and named Kazakhstan.
            country.Code = this._prefix + "398";
            country.Name = "Казахстан";
            country.Deleted = "";
            this.WriteCountry(country);
        }

        private void WriteCountry(Country c)
        {
            XMLObject xmlObject = new XMLObject(__xmlWriter);
            // Guides supplies the 1C type name for the kind of data, and that type name also keys
            // ExchangeRules.
            xmlObject.WriteObjectStartElement((++LinkNumber).ToString(), Guides["Country"], ExchangeRules[Guides["Country"]]);
            xmlObject.WriteLinkStartElement(LinkNumber.ToString());
            xmlObject.WriteProperty("Код", "Строка", c.Code);
            xmlObject.WriteLinkEndElement();
            xmlObject.WriteObjectEndElement();
            // The stored reference identifies the country by both name and code, while the emitted
            // link carries only the code.
            this.DictCountry.Add(c.Code, @"<Ссылка Нпп=""" + LinkNumber.ToString() + @"""><Свойство Имя=""Наименование"" Тип=""Строка""><Значение>" + c.Name + "</Значение></Свойство><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + c.Code + "</Значение></Свойство></Ссылка>");
        }

        #endregion " SelectCountry "

        #region " SelectPriceType "

        private void SelectPriceType()
        {
            this.DictPriceType = new DictionaryW<string, string>();
            this.DictPriceType.Add("", "");
            PriceType p;
            p = new PriceType();
            p.Code = "1";
            p.Name = "Розничная цена";
            p.Comment = ".";
            this.WritePriceType(p);
        }

        /// <summary>
        /// Passes LinkNumber as an extra argument to the Код property instead of opening a separate
        /// link element as WriteCountry does.
        /// </summary>
        private void WritePriceType(PriceType pt)
        {
            XMLObject xmlObject = new XMLObject(__xmlWriter);
            xmlObject.WriteObjectStartElement((++LinkNumber).ToString(), Guides["PriceType"], ExchangeRules[Guides["PriceType"]]);
            xmlObject.WriteProperty("Код", "Строка", pt.Code, LinkNumber.ToString());
            xmlObject.WriteProperty("Наименование", "Строка", pt.Name);
            xmlObject.WriteProperty("Комментарий", "Строка", pt.Comment);
            xmlObject.WriteObjectEndElement();
            this.DictPriceType.Add(pt.Code, @"<Ссылка Нпп=""" + LinkNumber.ToString() + @"""><Свойство Имя=""Код"" Тип=""Строка""><Значение>" + pt.Code + "</Значение></Свойство></Ссылка>");
        }

        #endregion " SelectPriceType "

        #region " SelectPartners "

        private void SelectPartners()
        {
            this.DictPartners = new DictionaryW<string, string>();
            this.DictPartners.Add("", "");
            // GroupID comes back as ABS(GroupID) + 100000, so -3 and 3 both become 100003;
            // prefixed with _prefix, this is the key WritePartner looks up in DictPartnerGroups.
            DataTable dt = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID,Code,Company,Company2,MOL,MOL2,City,City2,Address,Address2,Phone,Phone2,Fax,eMail,TaxNo,Bulstat,BankName,BankCode,BankAcct,BankVATName,BankVATCode,BankVATAcct,PriceGroup,Discount,Type,IsVeryUsed,UserID,ABS(GroupID) + 100000 as GroupID,UserRealTime,Deleted,CardNumber,Note1,Note2,PaymentDays FROM partners").Tables[0];
            Partner partner;

            foreach (DataRow drPartners in dt.Rows)
            {
                partner = new Partner();
                partner.Code = _prefix + GetMyID(drPartners["ID"], drPartners["Code"]);
                partner.FullName = drPartners["Company2"].ToString().Trim();
                partner.KPP = drPartners["TaxNo"].ToString().Trim();
                partner.IDDoc = drPartners["BankVATName"].ToString().Trim();
                partner.INN = drPartners["Bulstat"].ToString().Trim();
                partner.MainContact = drPartners["MOL"].ToString().Trim();
                partner.Name = drPartners["Company"].ToString().Trim();
                partner.Parent = _prefix + drPartners["GroupID"].ToString();
                partner.PartnerKind = "ЮрЛицо";
                partner.OKPO = drPartners["Note2"].ToString().Trim();
                partner.ContragentType = drPartners["Type"].ToString().Trim();
                partner.ContactPerson = drPartners["MOL"].ToString().Trim();
                partner.City = drPartners["City"].ToString().Trim();
                partner.Address = drPartners["Address"].ToString().Trim();
                partner.Phone = drPartners["Phone"].ToString().Trim();
                partner.AccountNumber = drPartners["BankAcct"].ToString().Trim();
                partner.BankName = drPartners["BankName"].ToString().Trim();
                partner.BIK = drPartners["BankCode"].ToString().Trim();
                // Note2 feeds both OKPO and KBE; a KBE of exactly "19" switches the partner kind
                // from legal entity to individual.
                partner.KBE = drPartners["Note2"].ToString().Trim();
                if (partner.KBE.Equals("19"))
                {
                    partner.PartnerKind = "ФизЛицо";
                }

                WritePartner(partner);
            }
        }

        /// <summary>
        /// Emits one Контрагенты object and, when full bank details exist, a separate
        /// БанковскиеСчета object after it, then records the partner reference in DictPartners.
        /// </summary>
        private void WritePartner(Partner partner)
        {
            XMLObject xmlObject = new XMLObject(__xmlWriter);
            xmlObject.WriteObjectStartElement((++LinkNumber).ToString(), Guides["Partner"], ExchangeRules[Guides["Partner"]]);
            xmlObject.WriteLinkStartElement(LinkNumber.ToString());
            xmlObject.WriteProperty("Код", "Строка", partner.Code);
            // Throws if DictPartnerGroups has no entry for the partner's parent key.
            xmlObject.WritePropertyRaw("Родитель", Guides["Partner"], DictPartnerGroups[partner.Parent]);
            xmlObject.WriteProperty("ЭтоГруппа", "Булево", partner.IsGroup);
            xmlObject.WriteLinkEndElement();

            // Optional identifiers are written only when non-empty, and IDDoc appears under two
            // property names.
            if (!string.IsNullOrEmpty(partner.INN))
            {
                xmlObject.WriteProperty("РНН", "Строка", partner.INN);
            }

            if (!string.IsNullOrEmpty(partner.IDDoc))
            {
                xmlObject.WriteProperty("ИдентификационныйКодЛичности", "Строка", partner.IDDoc);
            }

            if (!string.IsNullOrEmpty(partner.OKPO))
            {
                xmlObject.WriteProperty("КодПоОКПО", "Строка", partner.OKPO);
            }

            if (!string.IsNullOrEmpty(partner.IDDoc))
            {
                xmlObject.WriteProperty("ДокументУдостоверяющийЛичность", "Строка", partner.IDDoc);
            }
            if (!string.IsNullOrEmpty(partner.KBE))
            {
                xmlObject.WriteProperty("КБЕ", "Строка", partner.KBE);
            }

            xmlObject.WriteProperty("ЮрФизЛицо", Guides["PartnerType"], partner.PartnerKind);
            xmlObject.WriteProperty("Наименование", "Строка", partner.Name);
            int referenceConstructionNum = 0;
            // Takes the partner object's own Нпп, assigned at the start of this method, for the
            // DictPartners entry and the bank account's owner link.
            int bankLinkNumber = LinkNumber;
            bool isBankAccount = false;
            // A bank account needs all three of account number, bank name and BIK; if any is
            // empty, no account reference or account object is written.
            if (!string.IsNullOrEmpty(partner.AccountNumber) && !string.IsNullOrEmpty(partner.BankName) && !string.IsNullOrEmpty(partner.BIK))
            {
                try
                {
                    string propertyValueContragent = @"<Свойство Имя=""Код"" Тип=""Строка""><Значение>" + partner.Code + @"</Значение></Свойство>";

                    // Reserves the next number for the bank account object, so the reference
                    // written inside the partner matches the object written after it.
                    LinkNumber++;
                    referenceConstructionNum = LinkNumber;
                    xmlObject.WritePropertyRaw("ОсновнойБанковскийСчет", "СправочникСсылка.БанковскиеСчета",
                        "<Ссылка Нпп=\"" + referenceConstructionNum.ToString() + "\">" + propertyValueContragent + "</Ссылка>");
                    isBankAccount = true;
                }
                catch (Exception ex)
                {
                }
            }

            try
            {
                // Splitting on single spaces maps words to surname, first name and patronymic; "A
                // B" gives ["A","","B"], so the empty middle is skipped and B becomes the
                // patronymic, and words after the third are ignored.
                string[] contactPersonNames = partner.MainContact.Split(' ');
                string contactPersonProperties = "";
                if (contactPersonNames.Length >= 1 && !string.IsNullOrEmpty(contactPersonNames[0]))
                {
                    contactPersonProperties = contactPersonProperties + @"<Свойство Имя=""Фамилия"" Тип=""Строка""><Значение>" + contactPersonNames[0] + @"</Значение></Свойство>";
                }
                if (contactPersonNames.Length >= 2 && !string.IsNullOrEmpty(contactPersonNames[1]))
                {
                    contactPersonProperties = contactPersonProperties + @"<Свойство Имя=""Имя"" Тип=""Строка""><Значение>" + contactPersonNames[1] + @"</Значение></Свойство>";
                }
                if (contactPersonNames.Length >= 3 && !string.IsNullOrEmpty(contactPersonNames[2]))
                {
                    contactPersonProperties = contactPersonProperties + @"<Свойство Имя=""Отчество"" Тип=""Строка""><Значение>" + contactPersonNames[2] + @"</Значение></Свойство>";
                }
                if (!string.IsNullOrEmpty(contactPersonProperties))
                {
                    // The contact person reference uses Нпп 0 and identifies the person only by
                    // name parts.
                    xmlObject.WritePropertyRaw("ОсновноеКонтактноеЛицо", "СправочникСсылка.КонтактныеЛица",
                        "<Ссылка Нпп=\"0\">" + contactPersonProperties + "</Ссылка>");
                }
            }
            catch (Exception exp)
            {
            }

            // The partner element closes before the bank account is written, so the account stands
            // as its own object and points back through bankLinkNumber.
            xmlObject.WriteObjectEndElement();
            this.DictPartners.Add(partner.Code, @"<Ссылка Нпп=""" + bankLinkNumber.ToString() + @"""><Свойство Имя=""Код"" Тип=""Строка""><Значение>" + partner.Code + "</Значение></Свойство></Ссылка>");

            if (isBankAccount)
            {
                XMLObject xmlBankAccount = new XMLObject(__xmlWriter);
                xmlBankAccount.WriteObjectStartElement(referenceConstructionNum.ToString(), @"СправочникСсылка.БанковскиеСчета", "");
                // LinkNumber has not changed since referenceConstructionNum was taken, so object
                // and link share the reserved number.
                xmlBankAccount.WriteLinkStartElement(LinkNumber.ToString());
                xmlBankAccount.WriteProperty("Код", @"Строка", partner.Code);
                xmlBankAccount.WriteLinkEndElement();
                xmlBankAccount.WriteProperty("Код", @"Строка", partner.Code);
                xmlBankAccount.WriteProperty("Наименование", @"Строка", partner.AccountNumber + " в " + partner.BankName);
                xmlBankAccount.WritePropertyRaw("Владелец", @"СправочникСсылка.Контрагенты",
                       @"<Ссылка Нпп=""" + bankLinkNumber.ToString() + @"""><Свойство Имя=""Код"" Тип=""Строка""><Значение>" + partner.Code + @"</Значение></Свойство></Ссылка>");
                // The bank is referenced by BIK alone with Нпп 0.
                xmlBankAccount.WritePropertyRaw("Банк", @"СправочникСсылка.Банки",
                        @"<Ссылка Нпп=""0""><Свойство Имя=""БИК"" Тип=""Строка""><Значение>" + partner.BIK + @"</Значение></Свойство></Ссылка>");
                xmlBankAccount.WriteProperty("НомерСчета", @"Строка", partner.AccountNumber);
                xmlBankAccount.WriteProperty("ВидСчета", @"Строка", "Расчетный");
                xmlBankAccount.WriteObjectEndElement();
            }
        }

        #endregion " SelectPartners "

        #region " SelectVATs "

        private void SelectVATs()
        {
            this.DictVAT = new DictionaryW<string, string>();
            this.DictVAT.Add("", "");
            DataTable dt = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Code, Name, VATValue FROM vatgroups", "vatgroups").Tables[0];
            VAT vat;

            foreach (DataRow dr in dt.Rows)
            {
                vat = new VAT();
                // The database ID, not the Code column, becomes the VAT code and dictionary key.
                vat.Code = dr["ID"].ToString();
                vat.Name = dr["Name"].ToString();
                vat.VATValue = dr["VATValue"].ToString();

                this.WriteVAT(vat);
            }
        }

        private void WriteVAT(VAT vat)
        {
            XMLObject xmlObject = new XMLObject(__xmlWriter);
            xmlObject.WriteObjectStartElement((++LinkNumber).ToString(), this.Guides["VAT"], this.ExchangeRules[this.Guides["VAT"]]);
            // The rate is written as a number together with the object's link number.
            xmlObject.WriteProperty("Ставка", "Число", vat.VATValue, LinkNumber.ToString());
            xmlObject.WriteProperty("Код", "Число", vat.Code);
            xmlObject.WriteProperty("Наименование", "Строка", vat.Name);
            xmlObject.WriteObjectEndElement();
            string str;
            this.DictVAT.Add(vat.Code, @"<Ссылка Нпп=""" + LinkNumber.ToString() + @"""><Свойство Имя=""Код"" Тип=""Строка""><Значение>" + vat.Code + @"</Значение></Свойство></Ссылка>");

            if (!this.DictVAT.TryGetValue(vat.Code, out str))
            {
                this.DictVAT.Add(vat.Code, @"<Ссылка Нпп=""" + LinkNumber.ToString() + @"""><Свойство Имя=""Код"" Тип=""Число""><Значение>" + vat.Code + @"</Значение></Свойство></Ссылка>");
            }
            // A second entry is keyed by the rate itself, so a lookup by rate works as well as by
            // code; when two groups share a rate, the first one keeps the key.
            if (!this.DictVAT.TryGetValue(vat.VATValue, out str))
            {
                this.DictVAT.Add(vat.VATValue, @"<Ссылка Нпп=""" + LinkNumber.ToString() + @"""><Свойство Имя=""Код"" Тип=""Число""><Значение>" + vat.Code + @"</Значение></Свойство></Ссылка>");
            }
        }

        #endregion " SelectVATs "

        #region " SelectItems "

        /// <summary>
        /// Loads goods into Item objects and hands each to WriteItem, after resetting both the
        /// items list and DictItems.
        /// </summary>
        private void SelectItems()
        {
            items = new List<Item>();
            this.DictItems = new DictionaryW<string, string>();
            this.DictItems.Add("", "");

            // Only goods with at least one operation dated between StartDate at midnight and
            // EndDate at 23:59:00 are included, with the dates inserted into the SQL text.
            string query =
                "SELECT ID,Code, Name, Name2, ABS(GroupID) + 100000 as GroupID, TaxGroup, Measure1, IsRecipe FROM goods WHERE ID IN (SELECT DISTINCT GoodID FROM Operations WHERE operations." +
                "Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "')";
            // BoolOption1 swaps in one pseudo-item per distinct TaxGroup over all goods, with no
            // date filter; TaxGroup 2 gives ID and Code 2, name "TAX 2", group ABS(-1)+100000 =
            // 100001, and measure "шт".
            if (BoolOption1)
            {
                query =
                        "SELECT " +
                        "Distinct TaxGroup AS [ID], " +
                        "TaxGroup AS [Code], " +
                        "'TAX ' +  CAST(TaxGroup as varchar) AS [Name], " +
                        "'TAX ' +  CAST(TaxGroup as varchar)  AS [Name2], " +
                        "ABS(-1) + 100000 as GroupID, TaxGroup, " +
                        "'шт' as Measure1, " +
                        "0 as IsRecipe " +
                        "FROM goods ";
            }
            DataTable dt = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset(query, "goods").Tables[0];
            Item item;
            foreach (DataRow itemRow in dt.Rows)
            {
                item = new Item();
                item.Code = _prefix + GetMyID(itemRow["ID"], itemRow["Code"]);
                item.FullName = itemRow["Name2"].ToString();
                item.IsGroup = "";
                // Item type and nomenclature group are fixed inline references with Нпп 0, the
                // same for every item.
                item.ItemType = @"<Ссылка Нпп=""0""><Свойство Имя=""Код"" Тип=""Строка""><Значение>000000001</Значение></Свойство><Свойство Имя=""Наименование"" Тип=""Строка""><Значение>Товары приобретенные</Значение></Свойство></Ссылка>";
                // The measure code is upper-cased before it is stored.
                item.MeasureCode = itemRow["Measure1"].ToString().ToUpper();
                item.Name = itemRow["Name"].ToString();
                item.NomenclatureGroup = @"<Ссылка Нпп=""0""><Свойство Имя=""Код"" Тип=""Строка""><Значение>000000001</Значение></Свойство><Свойство Имя=""Наименование"" Тип=""Строка""><Значение>Основная номенклатурная группа</Значение></Свойство></Ссылка>";
                // Parent uses the same _prefix + (ABS(GroupID)+100000) form as partner groups.
                item.Parent = _prefix + itemRow["GroupID"].ToString();
                item.VATValue = itemRow["TaxGroup"].ToString();
                item.Country = _prefix + "1";
                item.CustomDeclarationNumber = "";
                item.IsService = "";

                this.WriteItem(item);
            }
        }

        #endregion " SelectItems "
    }
}
