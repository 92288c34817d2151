/*
 * Builds an XML exchange file for an accounting system from the warehouse database, and moves
 * files between a local folder and an SFTP server. SendDataToERP opens one XmlWriter, writes the
 * root element and a fixed rules block, then calls the Select methods in a fixed order. Each
 * Select method reads rows or builds fixed records, and its Write partner emits an object element
 * numbered from the shared LinkNumber counter. It also stores a ready-made reference snippet in a
 * lookup dictionary keyed by code, and later writers read those dictionaries, so the call order
 * matters. CheckSFTP lazily creates and connects the shared sftpClient, which PreProcessFTP and
 * PostProcessFTP use to download data files and upload status files.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Text;
using System.Windows.Forms;
using System.Data;
using System.Data.OleDb;
using System.IO;
using JalreTia;
using SharpSsh;
using System.Net.Mail;
using Ionic.Zip;
using System.Xml;
using System.Globalization;
namespace OneSDataExchange82
{
    public partial class OneSDataExchange82KZ : DeviceServer
    {
        /// <summary>
        /// Handles Ionic.Zip save progress. It sets zipIsWorking on every event and pumps the UI
        /// message loop so the form stays responsive. When the save completes, it clears the flag
        /// and deletes each file named in filesList from folderToWatch, except names containing
        /// "status", so status files survive the archive step.
        /// </summary>
        private void zip_SaveProgress(object sender, SaveProgressEventArgs e)
        {
            zipIsWorking = true;
            Application.DoEvents();
            ZipProgressEventArgs args = e;
            if (args.EventType == ZipProgressEventType.Saving_Completed)
            {
                zipIsWorking = false;

                // Names in filesList are joined to folderToWatch with a backslash, so they must be
                // bare file names relative to that folder, not full paths.
                foreach (string fileName in filesList)
                {
                    if (!fileName.Contains("status"))
                    {
                        File.Delete(folderToWatch + "\\" + fileName);
                    }
                }                
            }
        }

        /// <summary>
        /// Returns whether sftpClient is connected, creating and connecting it on first use. After
        /// Connect it polls up to 1000 times with a 10 ms sleep between checks, which is roughly
        /// ten seconds plus DoEvents time, and reports the FTPConnecting state on each pass.
        /// </summary>
        private bool CheckSFTP()
        {
            // SFTP block
            if (sftpClient == null)
            {
                // The client is cached in a field and reused by later calls, so server address,
                // login and password are read only when it is first created; later changes to
                // those properties do not reach an existing client.
                sftpClient = new Sftp(this.FTPServerAddress, this.UserLogin, this.UserPassword);

            }

            if (sftpClient.Connected == false)
            {
                // Convert.ToInt32 throws FormatException here if FTPServerPort is not numeric
                // text.
                sftpClient.Connect(Convert.ToInt32(this.FTPServerPort));   
            }

            // The loop returns true as soon as Connected turns true; after 1000 failed checks the
            // method gives up and returns false, and both callers then return false too.
            int k = 0;
            while (k < 1000)
            {
                this.ServerActiveState = ServerActiveState.FTPConnecting;
                Application.DoEvents();
                if (sftpClient.Connected == true)
                {
                    return true;
                }

                System.Threading.Thread.Sleep(10);
                k++;
            }
            return false;
        }

        /// <summary>
        /// Downloads into folderToWatch every entry in the server's "out" folder whose name is
        /// longer than three characters and does not contain "status". It returns false only when
        /// the connection cannot be made.
        /// </summary>
        private bool PreProcessFTP()
        {
            if (!CheckSFTP())
            {
                return false;
            }

            ArrayList serverFilesList = sftpClient.GetFileList("out");

            List<string> realFilesList = new List<string>();

            foreach (var item in serverFilesList)
            {
                // The length test drops short entries such as "." and ".." (one and two
                // characters), and it also drops any real file with a name of three characters or
                // fewer, for example "a.x".
                if (item.ToString().Length > 3 && !item.ToString().Contains("status"))
                {
                    // GetFileList returns names relative to the listed folder, so each name gets
                    // the "out/" prefix to form a path the Get call can resolve.
                    realFilesList.Add("out/" + item);
                }
            }

            sftpClient.Get(realFilesList.ToArray(), this.folderToWatch);


            return true;
        }

        /// <summary>
        /// Makes sure an "archive" directory exists at the server root. It then uploads every local
        /// *.status file from folderToWatch into "out", deleting each local copy right after its
        /// upload. It returns false only when the connection fails.
        /// </summary>
        private bool PostProcessFTP()
        {
            if (!CheckSFTP())
            {
                return false;
            }

            ArrayList allFiles = sftpClient.GetFileList(".");
            // The root listing is checked by exact name, so the directory is created only when no
            // entry called exactly "archive" exists.
            if (!allFiles.Contains("archive"))
            {
                sftpClient.Mkdir("archive");
            }

            ArrayList serverFilesList = sftpClient.GetFileList("out");

            string[] filePaths = Directory.GetFiles(this.folderToWatch, "*.status");
            foreach (string file in filePaths)
            {
                sftpClient.Put(file, "out");
                // Deletion follows Put, so if an upload throws, that file and any files not yet
                // processed stay in the local folder.
                File.Delete(file);                
            }   
            
            return true;
        }

        /// <summary>
        /// Produces the whole export file. It prepares the partner group filter, optionally
        /// overrides СчетУчетаБУ from StringOption1, and initialises the warehouse data layer. It
        /// then opens a timestamped file in GlobalExchangeFolder, writes the header attributes and
        /// raw rules, and runs the Select steps in dependency order before closing the writer and
        /// returning to the Idle state.
        /// </summary>
        private void SendDataToERP()
        {
            // Strips the first and last characters and keeps only numeric IDs. For example, "(1,
            // 2,x)" becomes "1, 2,x" and then "1,2". A string shorter than two characters makes
            // Substring throw ArgumentOutOfRangeException.
            this.partnerGroupList = SanitizeIdList(this.PartnersGroupsIDList.Substring(1, this.PartnersGroupsIDList.Length - 2));

            // Because the list was sanitized, only digits, minus signs and commas reach this SQL
            // fragment.
            this.partnerFilter = " PartnerID IN (SELECT ID FROM partners WHERE GroupID IN(" + this.partnerGroupList + ")) ";

            if (!String.IsNullOrEmpty( this.StringOption1))
            {
                this.СчетУчетаБУ = this.StringOption1;
            }
            // Инициализация
            GlobalData.WHProInit(true);

            // These flags come from the configuration loaded by WHProInit, so they must be read
            // after that call.
            this.useVAT = GlobalData.WHPro.config.VATRegistration;
            this.isVATIncluded = GlobalData.WHPro.config.VATPrice;

            // Выборка данных
            this.ServerActiveState = ServerActiveState.DataExchange;

            // объявляем список договоров
            this.DictContracts = new DictionaryW<string, string>();

             
            // ConformanceLevel.Auto lets the writer accept the raw fragment written below next to
            // normal elements, and tabs give one indent level per nesting depth.
            XmlWriterSettings xmlSettings = new XmlWriterSettings();
            xmlSettings.Encoding = defaultEncoding;
            xmlSettings.ConformanceLevel = ConformanceLevel.Auto;
            xmlSettings.Indent = true;
            xmlSettings.IndentChars = "\t";

            // The file name carries the time down to the second; for example, a run at 14:05:09
            // produces a name ending in "_140509.xml". Two runs in the same second target the same
            // file.
            this.__xmlWriter = XmlWriter.Create(this.GlobalExchangeFolder + "\\TelbebexUCTo1C8_2_KZ_" + DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + ".xml", xmlSettings);


            // start writing data set
            __xmlWriter.WriteStartElement("ФайлОбмена");

            // versions and other information

            // data exchange format version
            __xmlWriter.WriteAttributeString("ВерсияФормата", "2.0");

            // date of upload data
            __xmlWriter.WriteAttributeString("ДатаВыгрузки", System.DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss"));

            // beginning of the period data
            __xmlWriter.WriteAttributeString("НачалоПериодаВыгрузки", this.StartDate.ToString("yyyy-MM-ddT00:00:00"));

            // end of the period data
            __xmlWriter.WriteAttributeString("ОкончаниеПериодаВыгрузки", this.EndDate.ToString("yyyy-MM-ddT23:59:00"));

            // the configuration of the source code
            __xmlWriter.WriteAttributeString("ИмяКонфигурацииИсточника", "&quot;Торговля 24h&quot;, версия 3.2");

            // the configuration of the target code
            __xmlWriter.WriteAttributeString("ИмяКонфигурацииПриемника", "Бухгалтерия для Казахстана, редакция 2.0");

            // Conversion rule ID
            __xmlWriter.WriteAttributeString("ИдПравилКонвертации", "7e141fea-4399-48a2-9e3e-f1994f3acd0e");

            // Comment for programmer
            __xmlWriter.WriteAttributeString("Комментарий", "Telbebex UC -> 1C 8.2 KZ, ред. 2.0: " + this.AssemblyVersion);

            // force data writing
            __xmlWriter.Flush();

            // WriteRaw copies this text without escaping, so it must already be well-formed XML.
            // That is why quotes and the arrow are written as the entities &quot; and &gt; inside
            // the literal.
            string RulesData = "<ПравилаОбмена ВерсияФормата=\"2.01\" Ид=\"120c25d9-b1d4-41ce-8053-61ebb7c9ab87    \" Наименование=\"Т24 R336 --&gt; Бухгалтерия v8\" ДатаВремяСоздания=\"2007-10-03T18:31:25\" Источник=\"&quot;Торговля 24h&quot;, версия 3.2\" Приемник=\"БухгалтерияПредприятия\"><ПравилаКонвертацииОбъектов></ПравилаКонвертацииОбъектов></ПравилаОбмена>";
            __xmlWriter.WriteRaw(RulesData);

            // force data writing
            __xmlWriter.Flush();

            // Write data

            // виды поступлений
            this.SelectInOutTypes();

            // статья денежных средст 
            this.SelectMoneyFlowStates();

            // write countries
            this.SelectCountry();

            // Price types are written before the objects and items that follow; each Select step
            // resets its own dictionary before filling it.
            this.SelectPriceType();

            // write taxes
            this.SelectVATs();


            // VAT and measures must be filled before SelectItems runs, because WriteItem looks up
            // DictVAT and DictMeasures by key.
            this.SelectMeasures();
           
            this.SelectCurrencies();

            // Groups must be filled before partners and items, because WritePartner reads
            // DictPartnerGroups and WriteItem reads DictItemGroups.
            this.SelectGroups();

            this.SelectPartners();

            this.SelectFirm();
            
            this.SelectObjects();

            // Runs after groups, measures and VAT, whose dictionaries it reads; operations are
            // written last, after every catalog above.
            this.SelectItems(); 
            this.SelectOperations();

            // close document

            __xmlWriter.WriteEndElement();
            // force data writing
            __xmlWriter.Flush();
            // write all data to file and release resources
            __xmlWriter.Close();

            // Reached only when every step above returns normally.
            this.ServerActiveState = ServerActiveState.Idle;
        }

        /// <summary>
        /// Splits on commas, trims each part and keeps only the parts that parse as a long in the
        /// invariant culture, then rejoins them with commas. For example, " 5, x, -3" gives "5,-3".
        /// Input with no valid number returns an empty string.
        /// </summary>
        private static string SanitizeIdList(string idList)
        {
            List<string> ids = new List<string>();
            foreach (string part in idList.Split(','))
            {
                long id;
                if (long.TryParse(part.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out id))
                {
                    ids.Add(id.ToString(CultureInfo.InvariantCulture));
                }
            }
            return String.Join(",", ids.ToArray());
        }


        #region Справочники номенклатуры.

        /// <summary>
        /// Resets DictMoneyFlowStates with an empty key mapped to an empty value, so a blank code
        /// resolves to an empty reference, and then adds the two movement kinds.
        /// </summary>
        private void SelectMoneyFlowStates()
        {
            this.DictMoneyFlowStates = new DictionaryW<string, string>();
            this.DictMoneyFlowStates.Add("", "");

            WritemoneyFlow();
        }
        /// <summary>
        /// Статья денежных средств 
        /// </summary>
        private void WritemoneyFlow()
        {
            // Writes no object element. It only takes two consecutive link numbers and stores
            // reference snippets for the enumeration values "Поступление" and "Выбытие"; each
            // snippet carries its value directly instead of pointing to a written object.
            XMLObject xml = new XMLObject(this.__xmlWriter);  
            this.LinkNumber++;
           
            DictMoneyFlowStates.Add("Поступление", "<Ссылка Нпп=" + '"' + this.LinkNumber.ToString() + '"' + "><Свойство Имя=" + '"' + "ВидДвиженияДенежныхСредств" + '"' + " Тип=" + '"' + "ПеречислениеСсылка.ВидыДвиженийДенежныхСредств" + '"' + "><Значение>" + "" + "Поступление" +"</Значение></Свойство></Ссылка>");
            this.LinkNumber++;

            DictMoneyFlowStates.Add("Выбытие", "<Ссылка Нпп=" + '"' + this.LinkNumber.ToString() + '"' + "><Свойство Имя=" + '"' + "ВидДвиженияДенежныхСредств" + '"' + " Тип=" + '"' + "ПеречислениеСсылка.ВидыДвиженийДенежныхСредств" + '"' + "><Значение>" + "" + "Выбытие" + "</Значение></Свойство></Ссылка>");

        }
        /// <summary>
        /// Resets DictOtherInOut with the empty-key entry, then writes the three fixed receipt
        /// kinds.
        /// </summary>
        private void SelectInOutTypes()
        {
            this.DictOtherInOut = new DictionaryW<string, string>();
            this.DictOtherInOut.Add("", "");

            WriteInOutType();
        }
        /// <summary>
        /// Справочник Видов поступлений
        /// </summary>
        private void WriteInOutType()
        {
            // Writes three fixed catalog objects with codes 000000001, 000000006 and 000000002,
            // each taking the next LinkNumber. Each one is stored under a fixed key so later
            // writers can reference it by name, not by its code.
            XMLObject xml=new XMLObject(this.__xmlWriter);
            // начало записи данных
            xml.WriteObjectStartElement((++this.LinkNumber).ToString(), "СправочникСсылка.ВидыПоступления");
            // The pre-increment inside the start-element call and its reuse here give the object
            // and its link section the same number.
            xml.WriteLinkStartElement(this.LinkNumber.ToString());
            xml.WriteProperty("Код", "Строка", "000000001");
            xml.WriteLinkEndElement();
            xml.WriteProperty("Наименование", "Строка","Товары, приобретенные с НДС");
            xml.WriteObjectEndElement();
            // The reference identifies the object by its code, matching the Код property written
            // inside the link section above.
            DictOtherInOut.Add("НДСВидПоступления", "<Ссылка Нпп=" + '"' + this.LinkNumber.ToString() + '"' + "><Свойство Имя="+'"'+"Код"+'"'+" Тип=" + '"' + "Строка" + '"' + "><Значение>" + "000000001" + "</Значение></Свойство></Ссылка>");


            xml.WriteObjectStartElement((++this.LinkNumber).ToString(), "СправочникСсылка.ВидыПоступления");
            xml.WriteLinkStartElement(this.LinkNumber.ToString());
            xml.WriteProperty("Код", "Строка", "000000006");
            xml.WriteLinkEndElement();
            xml.WriteProperty("Наименование", "Строка", "Товары приобретенные без НДС"); 
            xml.WriteObjectEndElement();
            DictOtherInOut.Add("НДСВидПоступленияБезНДС", "<Ссылка Нпп=" + '"' + this.LinkNumber.ToString() + '"' + "><Свойство Имя=" + '"' + "Код" + '"' + " Тип=" + '"' + "Строка" + '"' + "><Значение>" + "000000006" + "</Значение></Свойство></Ссылка>");

         
            xml.WriteObjectStartElement((++this.LinkNumber).ToString(), "СправочникСсылка.ВидыПоступления");
            xml.WriteLinkStartElement(this.LinkNumber.ToString());
            xml.WriteProperty("Код", "Строка", "000000002");
            xml.WriteLinkEndElement();
            xml.WriteProperty("Наименование", "Строка", "Возврат ТМЗ");
            xml.WriteObjectEndElement();
            DictOtherInOut.Add("НДСВидПоступленияВозврат", "<Ссылка Нпп=" + '"' + this.LinkNumber.ToString() + '"' + "><Свойство Имя=" + '"' + "Код" + '"' + " Тип=" + '"' + "Строка" + '"' + "><Значение>" + "000000002" + "</Значение></Свойство></Ссылка>");

         }
        
        /// <summary>
        /// Reads every row of the registration table and turns each one into a Firm. The code is
        /// _prefix plus the value GetMyID returns for the row's ID and Code; TaxNo, Bulstat, Note2
        /// and BankAcct fill the tax, ID, classifier and bank fields.
        /// </summary>
        private void SelectFirm()
        { DictFirm = new DictionaryW<string, string>();
            DictFirm.Add("", "");
            string firmSQL = 
                "SELECT ID,"+
                "Code,"+
                "Company,"+
                "MOL,"+
                "City,"+
                "Address,"+
                "Phone,"+
                "Fax,"+
                "eMail,"+
                "TaxNo,"+
                "Bulstat,"+
                "BankName,"+
                "BankCode,"+
                "BankAcct,"+
                "BankVATAcct,"+
                "UserID,"+
                "UserRealTime,"+
                "IsDefault,"+
                "Deleted,"+
                "Note1,"+
                "Note2 FROM registration";
            DataSet firms = GlobalData.WHPro.dbApp.ExecuteDataset(firmSQL, "registration");

          

            foreach (DataRow firmRow in firms.Tables[0].Rows)
            {
                Firm firm = new Firm();
                firm.Code =_prefix + GetMyID(firmRow["ID"], firmRow["Code"]);
                firm.FullName = firmRow["Company"].ToString();

                firm.KPP = firmRow["TaxNo"].ToString();

                firm.INN = firmRow["Bulstat"].ToString();

                firm.Name = firmRow["Company"].ToString();

                firm.PartnerKind = "ЮрЛицо";

                firm.OKPO = firmRow["Note2"].ToString();

                firm.MainBankAccount = firmRow["BankAcct"].ToString();

                this.WriteFirm(firm);
            }

        }
       
        /// <summary>
        /// Writes no object element. It reserves two link numbers, the first of which is used in
        /// the stored reference, and keys the reference by firm code. The company name is escaped
        /// with SecurityElement.Escape so characters such as &amp; or &lt; cannot break the XML;
        /// for example, "A &amp; B" becomes "A &amp;amp; B".
        /// </summary>
        private void WriteFirm(Firm firm)
        {
            XMLObject xml = new XMLObject(this.__xmlWriter);

            // начало записи данных
            this.LinkNumber++;
            DictFirm.Add(firm.Code, "<Ссылка Нпп="+'"'+this.LinkNumber.ToString()+'"'+"><Свойство Имя="+'"'+"Наименование"+'"'+" Тип="+'"'+"Строка" + '"' +"><Значение>" + System.Security.SecurityElement.Escape(firm.Name) + "</Значение></Свойство></Ссылка>");

            this.LinkNumber++;

        }

        /// <summary>
        /// Exports one fixed country whose code is _prefix followed by "398", after resetting
        /// DictCountry with its empty-key entry.
        /// </summary>
        private void SelectCountry()
        {
            this.DictCountry = new DictionaryW<string,string>();
            this.DictCountry.Add("", "");

            Country c = new Country();
            c.Code = this._prefix + "398";
            c.Name = "Казахстан";
            c.Deleted = "";

            this.WriteCountry(c);
        }

        /// <summary>
        /// Запись страны 
        /// </summary>
        private void WriteCountry(Country c)
        {
            // The element type and its conversion rule are looked up through Guides["Country"] and
            // ExchangeRules under that value, so both maps must contain these keys. The same
            // pattern is used by the price type, partner, VAT, item, object and measure writers.
            XMLObject xml = new XMLObject(this.__xmlWriter);
            // начало записи данных
            xml.WriteObjectStartElement((++this.LinkNumber).ToString(), this.Guides["Country"],this.ExchangeRules[this.Guides["Country"]]);

            xml.WriteLinkStartElement(this.LinkNumber.ToString());
            xml.WriteProperty("Код", "Строка", c.Code);
            xml.WriteLinkEndElement();

            xml.WriteObjectEndElement();

            // The stored reference carries both name and code, while the link section written
            // above contains only the code.
            this.DictCountry.Add(c.Code, "<Ссылка Нпп=" + '"' + this.LinkNumber.ToString() + '"' + "><Свойство Имя=" + '"' + "Наименование" + '"' + " Тип=" + '"' + "Строка" + '"' + "><Значение>" + c.Name + "</Значение></Свойство><Свойство Имя=" + '"' + "Код" + '"' + " Тип=" + '"' + "Строка" + '"' + "><Значение>" + c.Code + "</Значение></Свойство></Ссылка>");

        }

        /// <summary>
        /// Exports one fixed retail price type with code "1", the same code that SelectObjects
        /// assigns to each object's PriceType.
        /// </summary>
        private void SelectPriceType()
        {
            this.DictPriceType = new DictionaryW<string, string>();
            this.DictPriceType.Add("", "");

            PriceType pt = new PriceType();
            pt.Code = "1";
            pt.Name = "Розничная цена";
            pt.Comment = ".";
            this.WritePriceType(pt);
        }

        /// <summary>
        /// Запись вида цен 
        /// </summary>
        private void WritePriceType(PriceType pt)
        {
            XMLObject xml = new XMLObject(this.__xmlWriter);


            xml.WriteObjectStartElement((++this.LinkNumber).ToString(),this.Guides["PriceType"],this.ExchangeRules[this.Guides["PriceType"]]);
            xml.WriteProperty("Код", "Строка", pt.Code, this.LinkNumber.ToString());
            xml.WriteProperty("Наименование", "Строка", pt.Name);
            xml.WriteProperty("Комментарий", "Строка", pt.Comment);

            xml.WriteObjectEndElement();

            this.DictPriceType.Add(pt.Code, "<Ссылка Нпп=" + '"' + this.LinkNumber.ToString() + '"' + "><Свойство Имя=" + '"' + "Код" + '"' + " Тип=" + '"' + "Строка" + '"' + "><Значение>" + pt.Code + "</Значение></Свойство></Ссылка>");

        }

        /// <summary>
        /// Партнеры
        /// </summary>
        private void SelectPartners()
        {
            // Reads only partners whose GroupID is in the sanitized group list. GroupID is
            // returned as ABS(GroupID)+100000, for example -7 becomes 100007, and that value,
            // prefixed, is the key WritePartner uses in DictPartnerGroups.
            this.DictPartners = new DictionaryW<string,string>();
            this.DictPartners.Add("", "");

            string partnersSQL = "SELECT ID,Code,Company,Company2,MOL,MOL2,City,City2,"+
                "Address,Address2,Phone,Phone2,Fax,eMail,TaxNo,Bulstat,BankName,BankCode,"+
                "BankAcct,BankVATName,BankVATCode,BankVATAcct,PriceGroup,Discount,Type,IsVeryUsed,"+
                "UserID,ABS(GroupID) + 100000 as GroupID,UserRealTime,Deleted,CardNumber,Note1,Note2,PaymentDays FROM partners " +
                                        "WHERE GroupID IN(" + partnerGroupList + ")";

            DataSet partners = GlobalData.WHPro.dbApp.ExecuteDataset(partnersSQL, "partners");

            foreach (DataRow row in partners.Tables[0].Rows)
            {
                Partner partner = new Partner();
                // The partner code follows the same _prefix plus GetMyID pattern as firms and
                // items, and DictPartners is keyed by it.
                partner.Code = this._prefix + GetMyID(row["ID"], row["Code"]);
                partner.FullName = row["Company2"].ToString();

                partner.KPP = row["TaxNo"].ToString();

                partner.IDDoc = row["BankVATName"].ToString();

                partner.INN = row["Bulstat"].ToString();

                partner.MainContact = row["MOL"].ToString();

                partner.Name =  row["Company"].ToString();
                // Must match a key already stored in DictPartnerGroups, because WritePartner
                // indexes that dictionary directly with this value.
                partner.Parent = this._prefix + row["GroupID"].ToString();

                partner.PartnerKind = "ЮрЛицо";

                partner.OKPO = row["Note2"].ToString();

                partner.ContragentType = row["Type"].ToString();

                partner.ContactPerson = row["MOL"].ToString();

                partner.City = row["City"].ToString();

                partner.Address = row["Address"].ToString();
                
                partner.Phone = row["Phone"].ToString();

                partner.AccountNumber = row["BankAcct"].ToString();

                partner.BankName = row["BankName"].ToString();

                partner.BIK = row["BankCode"].ToString() ;

                this.WritePartner(partner);
            }
        }

        /// <summary>
        /// Writes one partner object. The link section holds the code, the parent group reference
        /// from DictPartnerGroups and the group flag, and the body holds the tax identifiers, the
        /// kind and the name. MainContact is split on single spaces into surname, first name and
        /// patronymic. For example, "A B C" gives all three, extra words are ignored, and "A  B"
        /// splits into "A", "" and "B", so only the surname is written because empty parts are
        /// skipped.
        /// </summary>
        private void WritePartner(Partner partner)
        {
            XMLObject xml = new XMLObject(this.__xmlWriter);

            // начало записи данных
            xml.WriteObjectStartElement((++this.LinkNumber).ToString(), this.Guides["Partner"], this.ExchangeRules[this.Guides["Partner"]]);

            xml.WriteLinkStartElement(LinkNumber.ToString());

            xml.WriteProperty("Код", "Строка", partner.Code);

            xml.WritePropertyRaw("Родитель", this.Guides["Partner"], this.DictPartnerGroups[partner.Parent]);

            xml.WriteProperty("ЭтоГруппа", "Булево", partner.IsGroup);

            xml.WriteLinkEndElement();

            xml.WriteProperty("РНН", "Строка", partner.INN);

            xml.WriteProperty("ИдентификационныйКодЛичности", "Строка", partner.IDDoc);

            xml.WriteProperty("КодПоОКПО", "Строка", partner.OKPO);

            xml.WriteProperty("ДокументУдостоверяющийЛичность","Строка", partner.IDDoc);

            xml.WriteProperty("КБЕ", "Строка", partner.KPP);

            xml.WriteProperty("ЮрФизЛицо",this.Guides["PartnerType"], partner.PartnerKind);

            xml.WriteProperty("Наименование","Строка", partner.Name);
 
            string lastName;
            string firstName;
            string middleName;
            // Any exception in this block is swallowed, so only the contact-person property is
            // lost and the partner is still written and registered.
            try
            {
                string[] parts = partner.MainContact.Split(' ');
                lastName = "";
                firstName = "";
                middleName = "";

                string content = "";
                if (parts.Length >= 1 && !String.IsNullOrEmpty(parts[0]))
                {
                    lastName = parts[0];
                    content = content + "<Свойство Имя="+'"'+"Фамилия"+'"'+" Тип="+'"'+"Строка"+'"'+"><Значение>"+lastName+"</Значение></Свойство>";
                }

                if (parts.Length >= 2 && !String.IsNullOrEmpty(parts[1]))
                {
                    firstName = parts[1];
                    content = content + "<Свойство Имя=" + '"' + "Имя" + '"' + " Тип=" + '"' + "Строка" + '"' + "><Значение>" + firstName + "</Значение></Свойство>";
                }
                
                if (parts.Length >= 3 && !String.IsNullOrEmpty(parts[2]))
                {
                    middleName = parts[2];
                    content = content + "<Свойство Имя=" + '"' + "Отчество" + '"' + " Тип=" + '"' + "Строка" + '"' + "><Значение>" + middleName + "</Значение></Свойство>";
                }

                if (!String.IsNullOrEmpty(content))
                {
                    // The contact person is referenced inline with number "0", not through a
                    // numbered object in this file, and the property is written only when at least
                    // one name part was found.
                    xml.WritePropertyRaw("ОсновноеКонтактноеЛицо", "СправочникСсылка.КонтактныеЛица", "<Ссылка Нпп=" + '"' + "0" + '"' + ">" + content + "</Ссылка>");  
                }
            }
            catch (Exception)
            {
            }

            string partnerDetails = "|" +
                string.Format("КонтактноеЛицо:{0}|", partner.ContactPerson) +
                string.Format("Телефон:{0}|", partner.Phone) +
                string.Format("Адрес:{0}|", partner.Address) +
                string.Format("Город:{0}|", partner.City) +
                string.Format("НомерСчета:{0}|", partner.AccountNumber) +
                string.Format("Банк:{0}|", partner.BankName) +
                string.Format("БИК:{0}|", partner.BIK) +
                string.Format("ТипКонтрагента:{0}|", partner.ContragentType);

            // конец записи данных
            xml.WriteObjectEndElement();
            // Registered after the element is closed; a later partner with the same code depends
            // on how DictionaryW.Add treats duplicate keys.
            this.DictPartners.Add(partner.Code, "<Ссылка Нпп=" + '"' + this.LinkNumber.ToString() + '"' + "><Свойство Имя=" + '"' + "Код" + '"' + " Тип=" + '"' + "Строка" + '"' + "><Значение>" + partner.Code + "</Значение></Свойство></Ссылка>");

        }

        /// <summary>
        /// Вид НДС
        /// </summary>
        private void SelectVATs()
        {
            // Each row of vatgroups becomes a VatRecord whose code is the row ID without prefix
            // and whose value is the rate converted to text.
            this.DictVAT = new DictionaryW<string, string>();
            this.DictVAT.Add("", "");

            string vatsSQL = "SELECT ID, Code, Name, VATValue FROM vatgroups";

            DataSet vats = GlobalData.WHPro.dbApp.ExecuteDataset(vatsSQL, "vatgroups");

            foreach (DataRow row in vats.Tables[0].Rows)
            {
                VatRecord vat = new VatRecord();
                vat.Code = row["ID"].ToString();
                vat.Name = row["Name"].ToString();
                vat.VATValue = row["VATValue"].ToString();

                this.WriteVAT(vat);
            }
        }

        /// <summary>
        /// Writes one VAT object and registers its reference under the group ID. It also registers
        /// the same reference under the rate text when that key is free, so WriteItem can resolve
        /// TaxGroup either way. For example, group 2 with rate "12" is stored under "2" and "12",
        /// and a later group with rate "12" leaves the "12" entry pointing to the first group.
        /// </summary>
        private void WriteVAT(VatRecord vat)
        {
            XMLObject xml = new XMLObject(this.__xmlWriter);

            // начало записи данных
            xml.WriteObjectStartElement((++this.LinkNumber).ToString(), this.Guides["VAT"], this.ExchangeRules[this.Guides["VAT"]]);

            xml.WriteProperty("Ставка", "Число", vat.VATValue, this.LinkNumber.ToString());
           
            xml.WriteProperty("Код", "Число", vat.Code);

            xml.WriteProperty("Наименование", "Строка", vat.Name);

            xml.WriteObjectEndElement();


            this.DictVAT.Add(vat.Code, "<Ссылка Нпп=" + '"' + this.LinkNumber.ToString() + '"' + "><Свойство Имя=" + '"' + "Ставка" + '"' + " Тип=" + '"' + "Число" + '"' + "><Значение>" + vat.VATValue + "</Значение></Свойство></Ссылка>");

            string test;

            if (!this.DictVAT.TryGetValue(vat.Code,out test))
            {
                this.DictVAT.Add(vat.Code, "<Ссылка Нпп=" + '"' + this.LinkNumber.ToString() + '"' + "><Свойство Имя=" + '"' + "Ставка" + '"' + " Тип=" + '"' + "Число" + '"' + "><Значение>" + vat.VATValue + "</Значение></Свойство></Ссылка>");
            }

            if (!this.DictVAT.TryGetValue(vat.VATValue, out test))
            {
                this.DictVAT.Add(vat.VATValue, "<Ссылка Нпп=" + '"' + this.LinkNumber.ToString() + '"' + "><Свойство Имя=" + '"' + "Ставка" + '"' + " Тип=" + '"' + "Число" + '"' + "><Значение>" + vat.VATValue + "</Значение></Свойство></Ссылка>");
            }


        }

        /// <summary>
        /// Выборка номенклатуры
        /// </summary>
        private void SelectItems()
        {
            // By default selects only goods that appear in operations between StartDate 00:00:00
            // and EndDate 23:59:00, and turns their group IDs into ABS(GroupID)+100000 to match
            // the item group keys.
            this.DictItems = new DictionaryW<string, string>();
            this.DictItems.Add("", "");

            string itemsSQL = "SELECT ID,Code, Name, Name2, ABS(GroupID) + 100000 as GroupID, TaxGroup, Measure1, IsRecipe FROM goods " +
                                "WHERE ID IN (SELECT DISTINCT GoodID FROM Operations WHERE operations.Date BETWEEN "
                                + "'" + this.StartDate.ToString("yyyy-MM-dd 00:00:00") + "'" + " AND " + "'" + this.EndDate.ToString("yyyy-MM-dd 23:59:00") + "'" + ")";

            if (this.BoolOption1)
            {
                 // With BoolOption1 set, exports one pseudo-item per distinct TaxGroup instead,
                 // named "TAX " plus the group number. Each has measure "шт" and parent
                 // ABS(-1)+100000 = 100001, so DictItemGroups must contain _prefix plus "100001",
                 // which comes from a goodsgroups row with ID 1.
                 itemsSQL = "SELECT Distinct TaxGroup AS [ID], TaxGroup AS [Code], "+
                    "'TAX ' +  CAST(TaxGroup as varchar) AS [Name], "+
                    "'TAX ' +  CAST(TaxGroup as varchar)  AS [Name2], "+
                    "ABS(-1) + 100000 as GroupID, TaxGroup, 'шт' as Measure1, 0 as IsRecipe FROM goods ";
            }

            DataSet items = GlobalData.WHPro.dbApp.ExecuteDataset(itemsSQL, "goods");

            foreach (DataRow row in items.Tables[0].Rows)
            {
                Item item = new Item();
                item.Code = this._prefix + GetMyID(row["ID"], row["Code"]);
                item.FullName = row["Name2"].ToString();

                item.IsGroup = "";

                item.ItemType = String.Format("<Ссылка Нпп=" + '"' + "0" + '"' + "><Свойство Имя=" + '"' + "Код" + '"' +
                    " Тип=" + '"' + "Строка" + '"' + "><Значение>" + "000000001" + "</Значение></Свойство><Свойство Имя=" + '"' + "Наименование" + '"' + " Тип=" + '"' + "Строка" + '"' + "><Значение>" + "Товары приобретенные" + "</Значение></Свойство></Ссылка>");

                // Uppercased so the text matches the DictMeasures keys, which WriteMeasure stores
                // as the uppercased unit name; for example, "кг" becomes "КГ".
                item.MeasureCode = row["Measure1"].ToString().ToUpper();

                item.Name = row["Name"].ToString();

                item.NomenclatureGroup = String.Format("<Ссылка Нпп=" + '"' + "0" + '"' + "><Свойство Имя=" + '"' + "Код" + '"' +
                    " Тип=" + '"' + "Строка" + '"' + "><Значение>" + "001" + "</Значение></Свойство><Свойство Имя=" + '"' + "Наименование" + '"' + " Тип=" + '"' + "Строка" + '"' + "><Значение>" + "Основная номенклатурная группа" + "</Значение></Свойство></Ссылка>");

                item.Parent = this._prefix + row["GroupID"].ToString();

                // TaxGroup is looked up in DictVAT, which WriteVAT fills under both the vatgroups
                // ID and the rate text.
                item.VATValue = row["TaxGroup"].ToString();

                item.Country = this._prefix + "1";

                item.CustomDeclarationNumber= "";

                item.IsService = "";

                WriteItem(item);
            }
        }


        /// <summary>
        /// Writes one item object and registers its reference by code. The parent, base unit and
        /// VAT rate are read directly from DictItemGroups, DictMeasures and DictVAT, so
        /// SelectGroups, SelectMeasures and SelectVATs must already have run. The Name2 value goes
        /// into both the short and the full name properties.
        /// </summary>
        private void WriteItem(Item item)
        {
            XMLObject xml=new XMLObject(this.__xmlWriter);

            // начало записи данных
            xml.WriteObjectStartElement((++this.LinkNumber).ToString(),this.Guides["Nomenclature"],this.ExchangeRules[this.Guides["Nomenclature"]]);

            xml.WriteLinkStartElement(this.LinkNumber.ToString());
            
            xml.WriteProperty("ЭтоГруппа","Булево", item.IsGroup);

            xml.WritePropertyRaw("Родитель",this.Guides["Nomenclature"], this.DictItemGroups[item.Parent]);

            xml.WriteProperty("Код", "Строка",item.Code);

            xml.WriteLinkEndElement();

            xml.WritePropertyRaw("БазоваяЕдиницаИзмерения", this.Guides["Measure"],this.DictMeasures[item.MeasureCode]);

            xml.WriteProperty("Услуга", "Булево", item.IsService);
           
            xml.WritePropertyRaw("НоменклатурнаяГруппа",this.Guides["NomenclatureGroups"], item.NomenclatureGroup);

            xml.WritePropertyRaw("ВидНоменклатуры", "СправочникСсылка.ВидыНоменклатуры", item.ItemType);
      
            xml.WriteProperty("Комментарий","Строка", item.Comment);

            xml.WritePropertyRaw("СтавкаНДС", this.Guides["VAT"], this.DictVAT[item.VATValue]);

            xml.WriteProperty("Наименование","Строка", item.FullName);
            
            xml.WriteProperty("НаименованиеПолное", "Строка", item.FullName);

            xml.WriteObjectEndElement();

            DictItems.Add(item.Code, "<Ссылка Нпп=" + '"' + this.LinkNumber.ToString() + '"' + "><Свойство Имя=" + '"' + "Код" + '"' + " Тип=" + '"' + "Строка" + '"' + "><Значение>" + item.Code + "</Значение></Свойство></Ссылка>");
        }

        /// <summary>
        /// Выборка объектов
        /// </summary>
        private void SelectObjects()
        {

            // Every row of the objects table becomes an Object with the fixed type "Розничный" and
            // price type "1".
            DictObjects = new DictionaryW<string, string>();
            DictObjects.Add("", "");

            string objectsSQL = "SELECT ID, Code, Name, GroupID, Pricegroup FROM objects";

            DataSet objects = GlobalData.WHPro.dbApp.ExecuteDataset(objectsSQL, "objects");

            foreach (DataRow row in objects.Tables[0].Rows)
            {
                // Object resolves to a type with Code, Name and Type members, not System.Object,
                // because a type in the enclosing namespace takes precedence over one imported
                // with a using directive.
                Object subObject = new Object();
                subObject.Code = this._prefix + GetMyID(row["ID"], row["Code"]);
                subObject.Name = row["Name"].ToString();

                subObject.Type = "Розничный";
                subObject.PriceType = "1";

                this.WriteObject(subObject);
            }

        }

        /// <summary>
        /// Запись подразделений Склады
        /// </summary>
        private void WriteObject(Object objecT)
        {

            // Writes one warehouse object whose link section holds the group flag and the code.
            // The stored reference repeats the code and writes the group flag as empty.
            XMLObject xml = new XMLObject(this.__xmlWriter);

            // Начало записи данных
            xml.WriteObjectStartElement((++this.LinkNumber).ToString(), this.Guides["Object"], this.ExchangeRules[this.Guides["Object"]]);

            xml.WriteLinkStartElement(this.LinkNumber.ToString());

            xml.WriteProperty("ЭтоГруппа", "Булево", objecT.IsGroup);

            xml.WriteProperty("Код", "Строка", objecT.Code);

            xml.WriteLinkEndElement();

            xml.WriteProperty("Комментарий", "Строка", objecT.Comment);

            xml.WriteProperty("Наименование", "Строка", objecT.Name);

            xml.WriteObjectEndElement();

            DictObjects.Add(objecT.Code, "<Ссылка Нпп=" + '"' + this.LinkNumber.ToString() + '"' + "><Свойство Имя=" + '"' + "ЭтоГруппа" + '"' + " Тип=" + '"' + "Булево" + '"' + "><Пусто/></Свойство><Свойство Имя=" + '"' + "Код" + '"' + " Тип=" + '"' + "Строка" + '"' + "><Значение>" +objecT.Code + "</Значение></Свойство></Ссылка>");
        }

        /// <summary>
        /// Выборка единиц измерения
        /// </summary>
        private void SelectMeasures()
        {
            // Reads every distinct unit name from goods. The UNION adds "шт" when goods has a row
            // with ID 1, so the unit that the BoolOption1 pseudo-items use exists. UNION also
            // removes duplicate names.
            this.DictMeasures = new DictionaryW<string, string>();
            this.DictMeasures.Add("", "");

            string measureSQL = "SELECT DISTINCT Measure1 FROM goods union " +
                                        "SELECT 'шт' AS Measure1 FROM goods WHERE ID = 1";

            DataSet measures = GlobalData.WHPro.dbApp.ExecuteDataset(measureSQL, "goods");

            foreach (DataRow row in measures.Tables[0].Rows)
            {
                Measure measure = new Measure();
                measure.Code = row["Measure1"].ToString().ToUpper();

                measure.Name = row["Measure1"].ToString().ToUpper();
                measure.FullName = measure.Code;

                // Maps common abbreviations, with or without a trailing dot, to numeric codes; for
                // example, "КГ." lowercases to "кг." and gets "166". Any other unit keeps its
                // uppercased text as its code. Name and FullName keep the uppercased text in every
                // case.
                switch (measure.Code.ToLower())
                {

                    case "кг.":
                        measure.Code = "166";
                        break;
                    case "кг":
                        measure.Code = "166";
                        break;

                    case "шт.":
                        measure.Code = "796";
                        break;
                    case "шт":
                        measure.Code = "796";
                        break;

                    case "бут.":
                        measure.Code = "868";
                        break;

                    case "бут":
                        measure.Code = "868";
                        break;

                    case "л.":
                        measure.Code = "112";
                        break;

                    case "л":
                        measure.Code = "112";
                        break;

                    case "м":
                        measure.Code = "006";
                        break;
                    case "м.":
                        measure.Code = "006";
                        break;

                    default:
                        break;

                }


                measure.Deleted = "";

                this.WriteMeasure(measure);
            }
        }

        /// <summary>
        /// Запись единиц измерения 
        /// </summary>
        private void WriteMeasure(Measure measure)
        {
            XMLObject xml = new XMLObject(this.__xmlWriter);

           // Начало записи данных
            xml.WriteObjectStartElement((++this.LinkNumber).ToString(), this.Guides["Measure"], this.ExchangeRules[this.Guides["Measure"]]);

            xml.WriteProperty("Код", "Строка", measure.Code, this.LinkNumber.ToString());

            xml.WriteProperty("Наименование", "Строка", measure.Name);

            xml.WriteObjectEndElement();

            // Keyed by FullName, the uppercased original text, not by the mapped code. That is the
            // form SelectItems uses for MeasureCode, so "КГ" and "КГ." are separate keys even
            // though both carry code 166.
            DictMeasures.Add(measure.FullName, "<Ссылка Нпп=" + '"' + this.LinkNumber.ToString() + '"' + "><Свойство Имя=" + '"' + "Код" + '"' + " Тип=" + '"' + "Строка" + '"' + "><Значение>" + measure.Code + "</Значение></Свойство></Ссылка>");

        }

        /// <summary>
        /// Выборка групп
        /// </summary>
        private void SelectGroups()
        {
            // Item groups are read before partner groups; the two lookups are filled separately
            // and serve items and partners respectively.
            this.SelectItemGroups();
            this.SelectPartnerGroups();
        }

        /// <summary>
        /// Выборка групп номенклатуры
        /// </summary>
        private void SelectItemGroups()
        {
            // Reads goodsgroups ordered by code, shifting each ID by 100000 so the keys match the
            // ABS(GroupID)+100000 values in the goods query; for example, ID 5 becomes _prefix
            // plus "100005".
            this.DictItemGroups = new DictionaryW<string, string>();
            this.DictItemGroups.Add("", "");


            string groupsSQL = "SELECT ID+100000 AS ID,Name,Code FROM goodsgroups ORDER BY CODE ASC";

            DataSet groups = GlobalData.WHPro.dbApp.ExecuteDataset(groupsSQL, "goodsgroups");

            // The first pass maps each group code to its prefixed shifted ID, so every parent can
            // be resolved in the second pass whatever the row order. A repeated Code makes
            // Dictionary.Add throw ArgumentException.
            Dictionary<string, string> TempGroups = new Dictionary<string, string>();
            TempGroups.Add("", "");
            foreach (DataRow itemRow in groups.Tables[0].Rows)
            {

                TempGroups.Add(itemRow["Code"].ToString(), (this._prefix + itemRow["ID"].ToString()));

            }


            foreach (DataRow itemRow in groups.Tables[0].Rows)
            {
                Group group = new Group();
                group.Code = this._prefix + itemRow["ID"].ToString();

                group.Name = itemRow["Name"].ToString();

                group.IsGroup = "true";
                // The key returned by ParentCode must be an existing group code or "", because
                // TempGroups holds only those. Any other key makes the Dictionary indexer throw
                // KeyNotFoundException, and "" maps to an empty parent.
                group.Parent = TempGroups[ParentCode(itemRow["Code"].ToString())];

               
                this.WriteItemGroup(group);
            }


        }

        #endregion
    }
}
