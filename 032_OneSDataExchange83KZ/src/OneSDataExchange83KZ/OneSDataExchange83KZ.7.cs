/*
 * Turns one Document into an element of the exchange XML and appends it to the shared __xmlWriter
 * output. A document is first filtered against DocumentTypesList, and some types are renamed. Its
 * object element is then built in a private buffer: a link block holding date and number, header
 * properties chosen by document type, header modifiers, then an optional table part with one
 * record per item plus row modifiers. Every catalogue value comes from shared lookups (Guides, the
 * Dict* dictionaries, OperationLink, ExchangeRules), and the LinkNumber counter is shared across
 * calls. Each document is also registered in DictOperations, so later invoice documents can refer
 * to it; base documents must therefore be written before the invoices that refer to them.
 */
using System;
using System.Collections.Generic;
using JalreTia;
using JalreTia.Managers;
using System.Linq;
using System.Text;
using System.Xml;
namespace OneSDataExchange83KZ
{
    public partial class OneSDataExchange83KZ : DeviceServer
    {
#region Write data methods

         /// <summary>
         /// Writes one document to the output, or writes nothing when it is filtered out, is a
         /// NoOperation, or any step throws. It may change the caller's object: DocType is
         /// rewritten for ComplexProduction2 and RefundToSupplier, and for stock taking
         /// document.Items is replaced. Each call advances LinkNumber by at least one, and bank
         /// documents advance it by three. The call may also add an entry to DictOperations.
         /// </summary>
         private void WriteDocument(Document document)
        {
            // A null or empty DocumentTypesList turns the filter off, so every type except
            // NoOperation goes on to be written.
            if (!string.IsNullOrEmpty(DocumentTypesList))
            {
                // DocumentTypesList.Contains is a substring test on the list text, so a type
                // passes whenever its localized name appears anywhere in it. Types without a case
                // here, such as Transfer2, are never filtered out.
                switch (document.DocType)
                {
                    case MIOperation.Purchase:
                        if (!DocumentTypesList.Contains(LocaleString("Purchase")))
                            return;
                        break;
                    case MIOperation.Sale:
                        if (!DocumentTypesList.Contains(LocaleString("Sale")))
                            return;
                        break;
                    case MIOperation.StockTaking:
                        if (!DocumentTypesList.Contains(LocaleString("StockTaking")))
                            return;
                        break;
                    case MIOperation.Transfer:
                        if (!DocumentTypesList.Contains(LocaleString("Transfer")))
                            return;
                        break;
                    case MIOperation.Refund:
                        if (!DocumentTypesList.Contains(LocaleString("Refund")))
                            return;
                        break;
                    case MIOperation.Waste:
                        if (!DocumentTypesList.Contains(LocaleString("Waste")))
                            return;
                        break;
                    case MIOperation.PointOfSale:
                        if (!DocumentTypesList.Contains(LocaleString("POS")))
                            return;
                        break;
                    case MIOperation.WriteOff:
                        if (!DocumentTypesList.Contains(LocaleString("WriteOff")))
                            return;
                        break;
                    // Cash receipts by cash or by card share the one CashRegister switch, so the
                    // two can't be enabled apart.
                    case MIOperation.MoneyIn:
                    case MIOperation.MoneyInCard:
                        if (!DocumentTypesList.Contains(LocaleString("CashRegister")))
                            return;
                        break;
                    // Cash payments, by cash or by card, are gated by the same CashRegister entry
                    // as cash receipts.
                    case MIOperation.MoneyOut:
                    case MIOperation.MoneyOutCard:
                        if (!DocumentTypesList.Contains(LocaleString("CashRegister")))
                            return;
                        break;
                    // Bank receipts and bank payments are both gated by BankRegister.
                    case MIOperation.MoneyInBank:
                        if (!DocumentTypesList.Contains(LocaleString("BankRegister")))
                            return;
                        break;
                    case MIOperation.MoneyOutBank:
                        if (!DocumentTypesList.Contains(LocaleString("BankRegister")))
                            return;
                        break;
                    // Plain and complex production share the Production entry.
                    case MIOperation.Production2:
                        if (!DocumentTypesList.Contains(LocaleString("Production")))
                            return;
                        break;
                    // A complex production that passes the filter is written exactly like
                    // Production2 from here on.
                    case MIOperation.ComplexProduction2:
                        if (!DocumentTypesList.Contains(LocaleString("Production")))
                            return;
                        document.DocType = MIOperation.Production2;
                        break;
                    // Issued and received invoices have separate entries, IssuedInvoices and
                    // ReceivedInvoices.
                    case MIOperation.ComplexInvoiceSale:
                        if (!DocumentTypesList.Contains(LocaleString("IssuedInvoices")))
                            return;
                        break;
                    case MIOperation.ComplexInvoicePurchase:
                        if (!DocumentTypesList.Contains(LocaleString("ReceivedInvoices")))
                            return;
                        break;
                    // RefundToSupplier is checked against its own entry but is written later under
                    // the Waste type.
                    case MIOperation.RefundToSupplier:
                        if (!DocumentTypesList.Contains(LocaleString("RefundToSupplier")))
                            return;
                        break;
                }
            }
            // Runs even when the filter above was skipped because the list was empty, so
            // ComplexProduction2 never reaches the writing code under its own type.
            if (document.DocType == MIOperation.ComplexProduction2)
                document.DocType = MIOperation.Production2;

            // From here on a refund to a supplier counts as Waste for every lookup: OperationLink,
            // ExchangeRules, both type switches and the modifier DocumentName match. It therefore
            // gets the Waste header and rows.
            if (document.DocType == MIOperation.RefundToSupplier)
                document.DocType = MIOperation.Waste;

            // NoOperation documents are dropped silently, with no LinkNumber increment and no
            // DictOperations entry.
            if (document.DocType == MIOperation.NoOperation)
                return;

            // The document is written apart and copied to the file only once whole, so a document
            // that fails part-way leaves no open element behind it.
            var documentText = new StringBuilder();
            // Fragment conformance lets the buffer hold an element without a document-level root,
            // since the result is later spliced into the outer file. Indentation uses tabs.
            XmlWriter documentWriter = XmlWriter.Create(documentText, new XmlWriterSettings { ConformanceLevel = ConformanceLevel.Fragment, Indent = true, IndentChars = "\t" });
            // Every XMLObject call below writes into documentText through documentWriter, not into
            // the shared output.
            var documentObject = new XMLObject(documentWriter);
            // Dictionary indexers below throw KeyNotFoundException for an unknown currency,
            // partner, firm, warehouse, item, VAT or base document. Any such throw ends the whole
            // document at the catch.
            try
            {
                // ++LinkNumber is evaluated before the OperationLink lookups, so the counter
                // advances even when the type has no OperationLink entry and the document is then
                // dropped. For example, LinkNumber 9 becomes 10, and "10" is the object's number;
                // the link block below reuses the same 10.
                documentObject.WriteObjectStartElement((++LinkNumber).ToString(), OperationLink[document.DocType], ExchangeRules[OperationLink[document.DocType]]);
                 //   Запись основных параметров документа
                documentObject.WriteLinkStartElement(LinkNumber.ToString());
                // Date and Number are the document's identifying pair; the same two values go into
                // the DictOperations reference further down.
                documentObject.WriteProperty("Дата", "Дата", document.Date);
                documentObject.WriteProperty("Номер", "Строка", document.Number);
                documentObject.WriteLinkEndElement();
                // Header properties per type. A type with no case here, for example Transfer2
                // apart from Transfer's shared case, gets only the link block and whatever
                // modifiers and rows follow.
                switch (document.DocType)
                {
                    // Card receipts and card payments share one header, which always writes the
                    // receipt operation kind ОплатаПокупателя, whichever of the two types it is.
                    case MIOperation.MoneyInCard:
                    case MIOperation.MoneyOutCard:
                        // WritePropertyRaw takes an already formatted reference fragment from a
                        // dictionary, with the type name taken from Guides. WriteProperty takes a
                        // plain value.
                        documentObject.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        documentObject.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийОплатаОтПокупателяПлатежнойКартой", "ОплатаПокупателя");
                        documentObject.WriteProperty("ВидОплаты", "СправочникСсылка.ВидыОплатЭквайринга", "000000001");
                        documentObject.WriteProperty("ВидУчетаНУ", "СправочникСсылка.ВидыУчетаНУ", "000000001");
                        documentObject.WriteProperty("ДанныеПереданыВБанк", "Булево", "true");
                        // document.Contract is passed through as the reference fragment itself,
                        // with no dictionary lookup.
                        documentObject.WritePropertyRaw("ДоговорВзаиморасчетовЭквайрера", Guides["Contract"], document.Contract);
                        documentObject.WriteProperty("ДоговорЭквайринга", "СправочникСсылка.ДоговорыЭквайринга", "000000001");
                        documentObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        documentObject.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        documentObject.WriteProperty("НомерПлатежнойКарты", "Строка", "");
                        documentObject.WriteProperty("НомерЧекаККМ", "Строка", "");
                        documentObject.WriteProperty("НомерЧекаЭТ", "Строка", "");
                        documentObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        documentObject.WriteProperty("СуммаДокумента", "Число", document.Sum);
                        documentObject.WriteProperty("СчетУчетаРасчетовСЭквайрером", "ПланСчетовСсылка.Типовой", "КраткосрочнаяДебиторскаяЗадолженностьПокупателейИЗаказчиков");
                        documentObject.WriteProperty("УчитыватьКПН", "Булево", "true");
                        // The acquirer reference is the same DictPartners entry as Контрагент,
                        // both keyed by document.PartnerID.
                        documentObject.WritePropertyRaw("Эквайрер", Guides["Partner"], DictPartners[document.PartnerID]);
                        // This payment breakdown table part is opened and closed inside the
                        // header. It holds one record built from the document totals and is
                        // separate from the item table part written later.
                        documentObject.WriteTablePartStartElement("РасшифровкаПлатежа");
                        documentObject.WriteRecordStartElement();
                        documentObject.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        documentObject.WriteProperty("КратностьВзаиморасчетов", "Число", "1");
                        documentObject.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        // Picks the first DictVAT entry whose value text contains "12". If no
                        // entry matches, FirstOrDefault returns the default pair and its Value is
                        // null. Dictionary order decides the winner when several entries match.
                        documentObject.WritePropertyRaw("СтавкаНДС", Guides["VAT"], DictVAT.FirstOrDefault(item => item.Value.Contains("12")).Value);
                        // An inline reference located by name, written with Нпп 0 instead of a
                        // number taken from LinkNumber.
                        documentObject.WritePropertyRaw("СтатьяДвиженияДенежныхСредств", "СправочникСсылка.СтатьиДвиженияДенежныхСредств", @"<Ссылка Нпп=""0""><Свойство Имя=""Наименование"" Тип=""Строка""><Значение>Оплата покупателя</Значение></Свойство></Ссылка>");
                        documentObject.WriteProperty("СчетУчетаРасчетовСКонтрагентомБУ", "ПланСчетовСсылка.Типовой", "КраткосрочнаяДебиторскаяЗадолженностьПокупателейИЗаказчиков");
                        documentObject.WriteProperty("СуммаВзаиморасчетов", "Число", document.Sum);
                        documentObject.WriteProperty("СуммаНДС", "Число", (Convert.ToDouble(document.Sum) * 0.12).ToString("0.00"));
                        documentObject.WriteProperty("СуммаПлатежа", "Число", document.Sum);
                        documentObject.WriteRecordEndElement();
                        documentObject.WriteTablePartEndElement();
                        break;
                    // The base document reference is read from DictOperations by BaseDocument. It
                    // exists only if that document was written earlier, in this run or before it,
                    // and otherwise the throw drops this invoice.
                    case MIOperation.ComplexInvoiceSale:
                        documentObject.WritePropertyRaw("ДокументОснование", "ДокументСсылка.РеализацияТоваровУслуг", DictOperations[document.BaseDocument]);
                        documentObject.WriteProperty("КратностьВзаиморасчетов", "Число", "1");
                        documentObject.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        documentObject.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        documentObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        documentObject.WriteProperty("Ответственный", "СправочникСсылка.Пользователи", "");
                        documentObject.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        // Issued invoices carry the selling total SumOut; received invoices below
                        // carry SumIn.
                        documentObject.WriteProperty("СуммаДокумента", "Число", document.SumOut);
                        documentObject.WriteProperty("Проведен", "Булево", "false");
                        documentObject.WriteProperty("ВидСчетаФактуры", "ПеречислениеСсылка.ВидыСчетовФактур", "Обычный");
                        documentObject.WriteProperty("СпособВыставления", "ПеречислениеСсылка.СпособыОбменаДокументами", "Бумажно");
                        documentObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        break;
                    // A received invoice reuses its own Date and Number as the incoming document's
                    // date and number.
                    case MIOperation.ComplexInvoicePurchase:
                        documentObject.WritePropertyRaw("ДокументОснование", "ДокументСсылка.ПоступлениеТоваровУслуг", DictOperations[document.BaseDocument]);
                        documentObject.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        documentObject.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        documentObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        documentObject.WriteProperty("Ответственный", "СправочникСсылка.Пользователи", "");
                        documentObject.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        documentObject.WriteProperty("СуммаДокумента", "Число", document.SumIn);
                        documentObject.WriteProperty("ДатаВходящегоДокумента", "Дата", document.Date);
                        documentObject.WriteProperty("НомерВходящегоДокумента", "Строка", document.Number);
                        documentObject.WriteProperty("Проведен", "Булево", "false");
                        documentObject.WriteProperty("ВидСчетаФактуры", "ПеречислениеСсылка.ВидыСчетовФактур", "Обычный");
                        documentObject.WriteProperty("СпособВыставления", "ПеречислениеСсылка.СпособыОбменаДокументами", "Бумажно");
                        documentObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        break;
                    // The assembled product comes from GoodID and GoodQtty in the header. The
                    // components are written later as rows of the Комплектующие table part.
                    case MIOperation.Production2:
                        documentObject.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийКомплектацияНоменклатуры", "Комплектация");
                        documentObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        documentObject.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[document.GoodID]);
                        documentObject.WriteProperty("Количество", "Число", document.GoodQtty);
                        documentObject.WriteProperty("Коэффициент", "Число", "1");
                        documentObject.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        documentObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        documentObject.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Типовой", "Товары");
                        documentObject.WriteProperty("СчетУчетаНУ", "ПланСчетовСсылка.Налоговый", "Товары");
                        try
                        {
                            // The unit is found through the last entry in items with a matching
                            // Code. If the item or its measure code can't be resolved, the throw
                            // is swallowed and the header simply has no ЕдиницаИзмерения, without
                            // losing the document.
                            documentObject.WritePropertyRaw("ЕдиницаИзмерения", Guides["Measure"], DictMeasures[items.FindLast(i => i.Code == document.GoodID).MeasureCode]);
                        }
                        catch { }
                        break;
                    // Purchases use the incoming total SumIn, and the document's own Date and
                    // Number double as the incoming document's date and number.
                    case MIOperation.Purchase:
                        documentObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        documentObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        documentObject.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийПоступлениеТоваровУслуг", "ПокупкаКомисия");
                        documentObject.WriteProperty("ДатаВходящегоДокумента", "Дата", document.Date);
                        documentObject.WriteProperty("НомерВходящегоДокумента", "Строка", document.Number);
                        documentObject.WriteProperty("КратностьВзаиморасчетов", "Число", "1");
                        documentObject.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        documentObject.WriteProperty("НДСВключенВСтоимость", "Булево", "true");
                        documentObject.WriteProperty("СуммаДокумента", "Число", document.SumIn);
                        documentObject.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Типовой", "КраткосрочнаяЗадолженностьПоставщикамИПодрядчикам");
                        documentObject.WriteProperty("ПометкаУдаления", "Булево", "");
                        documentObject.WriteProperty("НДСВключенВСтоимость", "Булево", "true");
                        documentObject.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        documentObject.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        documentObject.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        documentObject.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        documentObject.WriteProperty("УчитыватьКПН", "Булево", "true");
                        documentObject.WriteProperty("ВидУчетаНУ", "СправочникСсылка.ВидыУчетаНУ", "000000001");
                        documentObject.WriteProperty("УчитыватьНДС", "Булево", "true");
                        documentObject.WriteProperty("СуммаВключаетНДС", "Булево", "true");
                        break;
                    // Sales use the selling total SumOut, plus a price type resolved from
                    // DictPriceType by document.PriceType.
                    case MIOperation.Sale:
                        documentObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        documentObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        documentObject.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийРеализацияТоваров", "ПродажаКомиссия");
                        documentObject.WriteProperty("СуммаВключаетНДС", "Булево", "true");
                        documentObject.WriteProperty("СуммаДокумента", "Число", document.SumOut);
                        documentObject.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Типовой", "КраткосрочнаяДебиторскаяЗадолженностьПокупателейИЗаказчиков");
                        documentObject.WriteProperty("ПометкаУдаления", "Булево", "");
                        documentObject.WritePropertyRaw("ТипЦен", Guides["PriceType"], DictPriceType[document.PriceType]);
                        documentObject.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        documentObject.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        documentObject.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        documentObject.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        documentObject.WriteProperty("УчитыватьКПН", "Булево", "true");
                        documentObject.WriteProperty("ВидУчетаНУ", "СправочникСсылка.ВидыУчетаНУ", "000000001");
                        documentObject.WriteProperty("УчитыватьНДС", "Булево", "true");
                        documentObject.WriteProperty("КратностьВзаиморасчетов", "Число", "1");
                        documentObject.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        break;
                    // The stock taking header has no totals, partner or currency. The real work
                    // here is rebuilding the item list, which the row writer below relies on.
                    case MIOperation.StockTaking:
                        documentObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        documentObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        documentObject.WriteProperty("ПометкаУдаления", "Булево", "");
                        documentObject.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийИнвентаризация", "ПоСкладу");
                        documentObject.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        // Items marked SourceDocId "1" supply the quantity that ends up in
                        // ContAccount; items marked "2" are the ones that get written.
                        List<DocumentItem> oldItems = document.Items.FindAll(item => item.SourceDocId == "1");
                        List<DocumentItem> newItems = new List<DocumentItem>();
                        for (int i = 0; i < oldItems.Count; i++)
                        {
                            DocumentItem oldItem = oldItems[i];
                            // Pairs each "1" item with the first "2" item of the same Code. A "2"
                            // item with no "1" partner is never visited and so disappears from the
                            // output.
                            DocumentItem newItem = document.Items.Find(item => item.SourceDocId == "2" && item.Code == oldItem.Code);
                            // An item whose Code is null, as the default value from Find would
                            // have, is skipped, so a "1" item without a partner adds nothing.
                            if (newItem.Code != null)
                            {
                                // The "1" item's Qtty is copied into ContAccount of the written
                                // item. The row writer later emits it negated as КоличествоУчет.
                                // Because newItem is added only after this assignment, the list
                                // holds the updated values.
                                newItem.ContAccount = oldItem.Qtty;
                                newItems.Add(newItem);
                            }
                        }
                        // Replaces the caller's item list before the table part check and row
                        // loop. So the Items.Count test below sees only matched pairs, and with no
                        // pairs no table part is written at all.
                        document.Items = newItems;
                        break;
                    // Transfer2 reaches this case unfiltered, since the filter switch has no entry
                    // for it.
                    case MIOperation.Transfer:
                    case MIOperation.Transfer2:
                        documentObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        documentObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        documentObject.WriteProperty("ПометкаУдаления", "Булево", "");
                        documentObject.WritePropertyRaw("СкладОтправитель", Guides["Object"], DictObjects[document.ObjectID]);
                        // The receiving warehouse is looked up in DictObjects by PartnerID, so for
                        // transfers the partner field holds a warehouse key.
                        documentObject.WritePropertyRaw("СкладПолучатель", Guides["Object"], DictObjects[document.PartnerID]);
                        documentObject.WriteProperty("УчитыватьКПН", "Булево", "true");
                        documentObject.WriteProperty("ВидУчетаНУ", "СправочникСсылка.ВидыУчетаНУ", "000000001");
                        break;
                    // Customer returns use SumOut as the total, like sales, together with the
                    // returns settlement account.
                    case MIOperation.Refund:
                        documentObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        documentObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        documentObject.WriteProperty("КратностьВзаиморасчетов", "Число", "1");
                        documentObject.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        documentObject.WriteProperty("СуммаВключаетНДС", "Булево", "true");
                        documentObject.WriteProperty("СуммаДокумента", "Число", document.SumOut);
                        documentObject.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Типовой", "КраткосрочнаяДебиторскаяЗадолженностьПокупателейИЗаказчиков");
                        documentObject.WriteProperty("СчетУчетаРасчетовПоВозвратам", "ПланСчетовСсылка.Типовой", "КраткосрочнаяЗадолженностьПоВозвратамРеализованныхГотовойПродукцииТоваровРаботУслуг");
                        documentObject.WriteProperty("ПометкаУдаления", "Булево", "");
                        documentObject.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        documentObject.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        documentObject.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        documentObject.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        documentObject.WriteProperty("УчитыватьКПН", "Булево", "true");
                        documentObject.WriteProperty("ВидУчетаНУ", "СправочникСсылка.ВидыУчетаНУ", "000000001");
                        documentObject.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийВозвратТоваровОтПокупателя", "ВозвратТоваров");
                        documentObject.WriteProperty("УчитыватьНДС", "Булево", "true");
                        break;
                    // Used both for Waste and for RefundToSupplier renamed above, so both are
                    // written as a return to supplier with Waste's header.
                    case MIOperation.Waste:
                        documentObject.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийВозвратТоваровПоставщику", "Покупка");
                        documentObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        documentObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        documentObject.WriteProperty("КратностьВзаиморасчетов", "Число", "1");
                        documentObject.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        documentObject.WriteProperty("НДСВключенВСтоимость", "Булево", "true");
                        documentObject.WriteProperty("СуммаВключаетНДС", "Булево", "true");
                        documentObject.WriteProperty("ПометкаУдаления", "Булево", "");
                        documentObject.WriteProperty("Проведен", "Булево", "");
                        documentObject.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        documentObject.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        documentObject.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        documentObject.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        documentObject.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Типовой", "КраткосрочнаяЗадолженностьПоставщикамИПодрядчикам");
                        documentObject.WriteProperty("СчетУчетаРасчетовПоВозвратам", "ПланСчетовСсылка.Типовой", "1271");
                        documentObject.WriteProperty("ВидУчетаНУ", "СправочникСсылка.ВидыУчетаНУ", "НУ");
                        documentObject.WriteProperty("УчитыватьКПН", "Булево", "true");
                        documentObject.WriteProperty("ВидУчетаНУ", "СправочникСсылка.ВидыУчетаНУ", "000000001");
                        documentObject.WritePropertyRaw("СубконтоОтнесенияСебестоимостиБУ1", "СправочникСсылка.СтатьиЗатрат", @"<Ссылка Нпп=""0""><Свойство Имя=""Наименование"" Тип=""Строка""><Значение>Материальные затраты</Значение></Свойство></Ссылка>");
                        documentObject.WritePropertyRaw("СубконтоОтнесенияСебестоимостиНУ1", "СправочникСсылка.СтатьиЗатрат", @"<Ссылка Нпп=""0""><Свойство Имя=""Наименование"" Тип=""Строка""><Значение>Материальные затраты</Значение></Свойство></Ссылка>");
                        documentObject.WriteProperty("СчетОтнесенияСебестоимостиБУ", "ПланСчетовСсылка.Типовой", "7010");
                        documentObject.WriteProperty("СчетОтнесенияСебестоимостиНУ", "ПланСчетовСсылка.Налоговый", "7000Н");
                        documentObject.WriteProperty("УчитыватьНДС", "Булево", "true");
                        break;
                    // The point-of-sale header has no partner or contract lookups, only firm,
                    // warehouse and currency, so a missing PartnerID can't drop it.
                    case MIOperation.PointOfSale:
                        documentObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        documentObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        documentObject.WriteProperty("СуммаВключаетНДС", "Булево", "true");
                        documentObject.WriteProperty("СуммаДокумента", "Число", document.SumOut);
                        documentObject.WriteProperty("ПометкаУдаления", "Булево", "");
                        documentObject.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        documentObject.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        documentObject.WriteProperty("КратностьДокумента", "Число", "1");
                        documentObject.WriteProperty("КурсДокумента", "Число", "1");
                        documentObject.WriteProperty("УчитыватьНДС", "Булево", "true");
                        break;
                    // The write-off header has no totals; the quantities and accounts come in the
                    // rows.
                    case MIOperation.WriteOff:
                        documentObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        documentObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        documentObject.WriteProperty("ПометкаУдаления", "Булево", "");
                        documentObject.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        documentObject.WriteProperty("УчитыватьКПН", "Булево", "true");
                        documentObject.WriteProperty("ВидУчетаНУ", "СправочникСсылка.ВидыУчетаНУ", "000000001");
                        documentObject.WriteProperty("УчитыватьНДС", "Булево", "true");
                        break;
                    // Cash receipt: ПринятоОт repeats document.Comments, and the VAT amount is 12%
                    // of Sum, as in the card case.
                    case MIOperation.MoneyIn:
                        documentObject.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        documentObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        documentObject.WriteProperty("Приложение", "Строка", "");
                        documentObject.WriteProperty("ПринятоОт", "Строка", document.Comments);
                        documentObject.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        documentObject.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийПКО", "ОплатаПокупателя");
                        documentObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        documentObject.WriteProperty("СуммаДокумента", "Число", document.Sum);
                        documentObject.WriteProperty("СуммаНДС", "Число", (Convert.ToDouble(document.Sum) * 0.12).ToString("0.00"));
                        documentObject.WritePropertyRaw("СтавкаНДС", Guides["VAT"], DictVAT.FirstOrDefault(item => item.Value.Contains("12")).Value);
                        documentObject.WriteProperty("СчетКасса", "ПланСчетовСсылка.Типовой", "ДенежныеСредстваВКассе");
                        // The cash desk reference is built inline, with document.ObjectID spliced
                        // in as the Код value instead of being looked up in DictObjects.
                        documentObject.WritePropertyRaw("Касса", "СправочникСсылка.Кассы", @"<Ссылка Нпп=""0""><Свойство Имя=""Код"" Тип=""Строка""><Значение>" + document.ObjectID + @"</Значение></Свойство></Ссылка>");
                        documentObject.WriteProperty("ВидУчетаНУ", "СправочникСсылка.ВидыУчетаНУ", "000000001");
                        // A one-record payment breakdown is opened and closed here, before any
                        // item table part, so the two table parts never overlap.
                        documentObject.WriteTablePartStartElement("РасшифровкаПлатежа");
                        documentObject.WriteRecordStartElement();
                        documentObject.WritePropertyRaw("СтатьяДвиженияДенежныхСредств", "СправочникСсылка.СтатьиДвиженияДенежныхСредств", @"<Ссылка Нпп=""0""><Свойство Имя=""Наименование"" Тип=""Строка""><Значение>Прочие поступления от операционной деятельности</Значение></Свойство></Ссылка>");
                        documentObject.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        documentObject.WritePropertyRaw("СтавкаНДС", Guides["VAT"], DictVAT.FirstOrDefault(item => item.Value.Contains("12")).Value);
                        documentObject.WriteProperty("СуммаНДС", "Число", (Convert.ToDouble(document.Sum) * 0.12).ToString("0.00"));
                        documentObject.WriteProperty("СчетУчетаРасчетовСКонтрагентомБУ", "ПланСчетовСсылка.Типовой", "КраткосрочнаяДебиторскаяЗадолженностьПокупателейИЗаказчиков");
                        documentObject.WriteProperty("СуммаПлатежа", "Число", document.Sum);
                        documentObject.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        documentObject.WriteProperty("СуммаВзаиморасчетов", "Число", document.Sum);
                        documentObject.WriteProperty("КратностьВзаиморасчетов", "Число", "1");
                        documentObject.WriteRecordEndElement();
                        documentObject.WriteTablePartEndElement();
                        break;
                    // Bank receipt: НазначениеПлатежа repeats document.Comments, and neither bank
                    // account is taken from the document.
                    case MIOperation.MoneyInBank:
                        documentObject.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        documentObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        documentObject.WriteProperty("НазначениеПлатежа", "Строка", document.Comments);
                        documentObject.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        documentObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        documentObject.WriteProperty("СуммаДокумента", "Число", document.Sum);
                        // Each bank account reference takes a fresh number from LinkNumber. For an
                        // object numbered 10, the two accounts get 11 and 12, and LinkNumber stays
                        // at 12 afterwards.
                        documentObject.WritePropertyRaw("СчетОрганизации", "СправочникСсылка.БанковскиеСчета", @"<Ссылка Нпп=""" + (++LinkNumber) + @"""><Свойство Имя=""Наименование"" Тип=""Строка""><Значение>Расчетный счет</Значение></Свойство></Ссылка>");
                        documentObject.WritePropertyRaw("СчетКонтрагента", "СправочникСсылка.БанковскиеСчета", @"<Ссылка Нпп=""" + (++LinkNumber) + @"""><Свойство Имя=""Наименование"" Тип=""Строка""><Значение>Расчетный счет</Значение></Свойство></Ссылка>");
                        documentObject.WriteProperty("ВидУчетаНУ", "СправочникСсылка.ВидыУчетаНУ", "000000001");
                        break;
                    // Cash payment: the settlement account in the breakdown record is given as the
                    // literal code written below, not as a predefined account name.
                    case MIOperation.MoneyOut:
                        documentObject.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        documentObject.WriteProperty("Выдать", "Строка", "");
                        documentObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        documentObject.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        documentObject.WriteProperty("ПоДокументу", "Строка", "");
                        documentObject.WriteProperty("Приложение", "Строка", "");
                        documentObject.WriteProperty("ПометкаУдаления", "Булево", "");
                        documentObject.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийРКО", "ОплатаПоставщику");
                        documentObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        documentObject.WriteProperty("СуммаДокумента", "Число", document.Sum);
                        documentObject.WriteProperty("СчетКасса", "ПланСчетовСсылка.Типовой", "ДенежныеСредстваВКассе");
                        documentObject.WriteProperty("ВидУчетаНУ", "СправочникСсылка.ВидыУчетаНУ", "000000001");
                        // Same inline cash desk reference by ObjectID as in MoneyIn.
                        documentObject.WritePropertyRaw("Касса", "СправочникСсылка.Кассы", @"<Ссылка Нпп=""0""><Свойство Имя=""Код"" Тип=""Строка""><Значение>" + document.ObjectID + @"</Значение></Свойство></Ссылка>");
                        documentObject.WriteTablePartStartElement("РасшифровкаПлатежа");
                        documentObject.WriteRecordStartElement();
                        documentObject.WritePropertyRaw("СтатьяДвиженияДенежныхСредств", "СправочникСсылка.СтатьиДвиженияДенежныхСредств", @"<Ссылка Нпп=""0""><Свойство Имя=""Наименование"" Тип=""Строка""><Значение>Прочие выплаты по операционной деятельности</Значение></Свойство></Ссылка>");
                        documentObject.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        documentObject.WriteProperty("СчетУчетаРасчетовСКонтрагентомБУ", "ПланСчетовСсылка.Типовой", "3310");
                        documentObject.WriteProperty("СуммаПлатежа", "Число", document.Sum);
                        documentObject.WriteProperty("КратностьВзаиморасчетов", "Число", "1");
                        documentObject.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        documentObject.WriteProperty("СуммаВзаиморасчетов", "Число", document.Sum);
                        documentObject.WriteRecordEndElement();
                        documentObject.WriteTablePartEndElement();
                        break;
                    // Bank payment: two more LinkNumber increments, as in MoneyInBank, and the
                    // same fixed account name for both sides.
                    case MIOperation.MoneyOutBank:
                        documentObject.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        documentObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        documentObject.WriteProperty("НазначениеПлатежа", "Строка", document.Comments);
                        documentObject.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        documentObject.WritePropertyRaw("СчетОрганизации", "СправочникСсылка.БанковскиеСчета", @"<Ссылка Нпп=""" + (++LinkNumber) + @"""><Свойство Имя=""Наименование"" Тип=""Строка""><Значение>Расчетный счет</Значение></Свойство></Ссылка>");
                        documentObject.WritePropertyRaw("СчетКонтрагента", "СправочникСсылка.БанковскиеСчета", @"<Ссылка Нпп=""" + (++LinkNumber) + @"""><Свойство Имя=""Наименование"" Тип=""Строка""><Значение>Расчетный счет</Значение></Свойство></Ссылка>");
                        documentObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        documentObject.WriteProperty("СуммаДокумента", "Число", document.Sum);
                        documentObject.WriteProperty("ВидУчетаНУ", "СправочникСсылка.ВидыУчетаНУ", "000000001");
                        break;
                }
                // Header modifiers are the _modifiersValues entries whose ID equals the document
                // number exactly.
                List<DocumentObjectValue> mods = _modifiersValues.FindAll(item => item.ID == document.Number);
                for (int i = 0; i < mods.Count; i++)
                {
                    DocumentObjectValue ModifierValue = mods[i];
                    DocumentObject modifier = ModifierValue.Modifier;
                    // Only modifiers declared for this document's exchange name, and not for its
                    // table part, are written. After the renames above, RefundToSupplier matches
                    // modifiers declared for Waste's name.
                    if (modifier.DocumentName == OperationLink[document.DocType] && modifier.TablePart == false)
                    {
                        if (modifier.Type.ToLower().Contains("ссылка"))
                        {
                            documentObject.WriteProperty(modifier.Name, modifier.Type, ModifierValue.Value);
                        }
                        else
                        {
                            documentObject.WriteProperty(modifier.Name, modifier.Type, ModifierValue.Value);
                        }
                    }
                }                 
                //   Запись табличной части документа
                if (document.Items.Count > 0)
                {
                    // The item table part is opened only when there are items, and the matching
                    // close further down uses the same test. Invoices and production use named
                    // table parts; every other type uses the parameterless overload.
                    switch (document.DocType)
                    {
                        case MIOperation.ComplexInvoiceSale:
                            documentObject.WriteTablePartStartElement("ДокументыОснования");
                            break;
                        case MIOperation.Production2:
                            documentObject.WriteTablePartStartElement("Комплектующие");
                            break;
                        case MIOperation.ComplexInvoicePurchase:
                            documentObject.WriteTablePartStartElement("ДокументыОснования");
                            break;
                        default:
                            // Also used for types whose row switch has no case, so such a document
                            // gets an open table part with no records, unless row modifiers add
                            // properties.
                            documentObject.WriteTablePartStartElement();
                            break;
                    }
                }
                // refNumber is only the out target of TryGetValue; the stored reference is not
                // read here.
                var refNumber = "";
                // Registers the document by Number only the first time that number is seen, so a
                // later document with the same number keeps the first reference. The entry is
                // added before the rows are written and stays even if a later row throws.
                if (!DictOperations.TryGetValue(document.Number, out refNumber))
                {
                    // The reference uses LinkNumber as it is now. That equals the object's number,
                    // except for bank documents, which have advanced it by two. It locates the
                    // document by Номер and Дата, so later invoices can point to it through
                    // DictOperations.
                    DictOperations.Add(document.Number, @"<Ссылка Нпп=""" + LinkNumber + @"""><Свойство Имя=""Номер"" Тип=""Строка""><Значение>" +
                                                        document.Number + @"</Значение></Свойство><Свойство Имя=""Дата"" Тип=""Дата""><Значение>" + document.Date +
                                                        @"</Значение></Свойство></Ссылка>");
                }
                // Rows are written in document.Items order. For stock taking this is the rebuilt
                // list from the header step.
                foreach (var docItem in document.Items)
                {
                    switch (document.DocType)
                    {
                        // Production rows are the components. Their accounts are given as the
                        // literal codes written below, unlike the named accounts in the header.
                        case MIOperation.Production2:
                            documentObject.WriteRecordStartElement();
                            documentObject.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
                            documentObject.WriteProperty("Количество", "Число", docItem.Qtty);
                            documentObject.WriteProperty("Коэффициент", "Число", "1");
                            documentObject.WriteProperty("СчетУчетаНУ", "ПланСчетовСсылка.Налоговый", "1330Н");
                            documentObject.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Типовой", "1330");
                            try
                            {
                                // Same swallowed unit lookup as in the header, done per component.
                                // A component without a resolvable measure is written without
                                // ЕдиницаИзмерения.
                                documentObject.WritePropertyRaw("ЕдиницаИзмерения", Guides["Measure"], DictMeasures[items.FindLast(i => i.Code == docItem.Code).MeasureCode]);
                            }
                            catch { }
                            documentObject.WriteRecordEndElement();
                            break;
                        // Purchase rows carry incoming price, sum and VAT (PriceIn, SumIn, VATIn).
                        case MIOperation.Purchase:
                            documentObject.WriteRecordStartElement();
                            documentObject.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
                            documentObject.WriteProperty("СуммаНДС", "Число", docItem.VATIn);
                            documentObject.WriteProperty("Количество", "Число", docItem.Qtty);
                            documentObject.WriteProperty("Коэффициент", "Число", "1");
                            // Row VAT rates are looked up by the item's own VAT key, unlike the
                            // header cases that search for a "12" value.
                            documentObject.WritePropertyRaw("СтавкаНДС", Guides["VAT"], DictVAT[docItem.VAT]);
                            documentObject.WriteProperty("Сумма", "Число", docItem.SumIn);
                            documentObject.WriteProperty("Цена", "Число", docItem.PriceIn);
                            // Only a name and a type are passed here, through the two-argument
                            // overload, with no value.
                            documentObject.WriteProperty("НомерГТД", Guides["CustomDocument"]);
                            documentObject.WriteProperty("СчетУчетаНДС", "ПланСчетовСсылка.Типовой", "НалогНаДобавленнуюСтоимостьКВозмещению_");
                            documentObject.WriteProperty("СчетУчетаНУ", "ПланСчетовСсылка.Налоговый", "Товары");
                            documentObject.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Типовой", "Товары");
                            documentObject.WriteProperty("НДСВидОборота", "ПеречислениеСсылка.ВидыОборотовПоРеализации", "Общий");
                            // The VAT receipt kind comes from DictOtherInOut under the fixed key
                            // НДСВидПоступления. Waste rows use a different key for returns.
                            documentObject.WritePropertyRaw("НДСВидПоступления", "СправочникСсылка.ВидыПоступления", DictOtherInOut["НДСВидПоступления"]);
                            documentObject.WriteRecordEndElement();
                            break;
                        // Sale rows carry selling price, sum and VAT (PriceOut, SumOut, VATOut),
                        // plus fixed income and cost accounts.
                        case MIOperation.Sale:
                            documentObject.WriteRecordStartElement();
                            documentObject.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
                            documentObject.WriteProperty("Количество", "Число", docItem.Qtty);
                            documentObject.WriteProperty("Коэффициент", "Число", "1");
                            documentObject.WriteProperty("Цена", "Число", docItem.PriceOut);
                            documentObject.WriteProperty("Сумма", "Число", docItem.SumOut);
                            documentObject.WritePropertyRaw("СтавкаНДС", Guides["VAT"], DictVAT[docItem.VAT]);
                            documentObject.WriteProperty("СуммаНДС", "Число", docItem.VATOut);
                            documentObject.WriteProperty("НДСВидОперацииРеализации", "СправочникСсылка.ВидыРеализации", "РеализацияТМЗ");
                            documentObject.WriteProperty("СчетУчетаНДСПоРеализации", "ПланСчетовСсылка.Типовой", "НалогНаДобавленнуюСтоимость");
                            documentObject.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Типовой", "Товары");
                            documentObject.WriteProperty("СчетУчетаНУ", "ПланСчетовСсылка.Налоговый", "Товары");
                            documentObject.WriteProperty("СчетДоходовБУ", "ПланСчетовСсылка.Типовой", "ДоходОтРеализацииПродукцииИОказанияУслуг");
                            documentObject.WriteProperty("СчетДоходовНУ", "ПланСчетовСсылка.Налоговый", "ДоходыОтПродажи");
                            documentObject.WriteProperty("СчетСписанияСебестоимостиБУ", "ПланСчетовСсылка.Типовой", "СебестоимостьРеализованнойПродукцииИОказанныхУслуг");
                            documentObject.WriteProperty("СчетСписанияСебестоимостиНУ", "ПланСчетовСсылка.Налоговый", "СебестоимостьПроданныхТоваров");
                            documentObject.WritePropertyRaw("СубконтоДоходовБУ1", "СправочникСсылка.Доходы", @"<Ссылка Нпп=""0""><Свойство Имя=""Код"" Тип=""Строка""><Значение>000000005</Значение></Свойство></Ссылка>");
                            documentObject.WritePropertyRaw("СубконтоДоходовНУ1", "СправочникСсылка.Доходы", @"<Ссылка Нпп=""0""><Свойство Имя=""Код"" Тип=""Строка""><Значение>000000005</Значение></Свойство></Ссылка>");
                            documentObject.WritePropertyRaw("СубконтоДоходовБУ2", "СправочникСсылка.НоменклатурныеГруппы", @"<Ссылка Нпп=""0""><Свойство Имя=""Код"" Тип=""Строка""><Значение>000000001</Значение></Свойство></Ссылка>");
                            // The second tax-side income analytic is the item reference itself,
                            // while the accounting-side one is a fixed group reference.
                            documentObject.WritePropertyRaw("СубконтоДоходовНУ2", Guides["Nomenclature"], DictItems[docItem.Code]);
                            documentObject.WritePropertyRaw("СубконтоСписанияСебестоимостиБУ1", "СправочникСсылка.СтатьиЗатрат", @"<Ссылка Нпп=""0""><Свойство Имя=""Наименование"" Тип=""Строка""><Значение>Материальные затраты</Значение></Свойство></Ссылка>");
                            documentObject.WritePropertyRaw("СубконтоСписанияСебестоимостиБУ2", "СправочникСсылка.НоменклатурныеГруппы", @"<Ссылка Нпп=""0""><Свойство Имя=""Код"" Тип=""Строка""><Значение>000000001</Значение></Свойство></Ссылка>");
                            documentObject.WritePropertyRaw("СубконтоСписанияСебестоимостиНУ1", "СправочникСсылка.СтатьиЗатрат", @"<Ссылка Нпп=""0""><Свойство Имя=""Наименование"" Тип=""Строка""><Значение>Материальные затраты</Значение></Свойство></Ссылка>");
                            documentObject.WritePropertyRaw("СубконтоСписанияСебестоимостиНУ2", "СправочникСсылка.НоменклатурныеГруппы", @"<Ссылка Нпп=""0""><Свойство Имя=""Код"" Тип=""Строка""><Значение>000000001</Значение></Свойство></Ссылка>");
                            documentObject.WriteRecordEndElement();
                            break;
                        // Stock taking rows: Количество is the written item's own Qtty, and
                        // КоличествоУчет is the paired "1" quantity kept in ContAccount.
                        case MIOperation.StockTaking:
                            documentObject.WriteRecordStartElement();
                            documentObject.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
                            documentObject.WriteProperty("Коэффициент", "Число", "1");
                            documentObject.WriteProperty("Сумма", "Число", docItem.SumIn);
                            // ContAccount is negated and given four decimals: "5" becomes
                            // "-5.0000" and "2.5" becomes "-2.5000", parsed and formatted in the
                            // current culture.
                            documentObject.WriteProperty("КоличествоУчет", "Число", (Convert.ToDouble(docItem.ContAccount) * -1).ToString("0.0000"));
                            documentObject.WriteProperty("Количество", "Число", docItem.Qtty);
                            documentObject.WriteProperty("Цена", "Число", docItem.PriceIn);
                            documentObject.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Типовой", "Товары");
                            documentObject.WriteRecordEndElement();
                            break;
                        // Transfer rows keep the same account names on the source side and the new
                        // side, so only the warehouse changes.
                        case MIOperation.Transfer:
                        case MIOperation.Transfer2:
                            documentObject.WriteRecordStartElement();
                            documentObject.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
                            documentObject.WriteProperty("Коэффициент", "Число", "1");
                            documentObject.WriteProperty("Количество", "Число", docItem.Qtty);
                            documentObject.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Типовой", "Товары");
                            documentObject.WriteProperty("НовыйСчетУчетаБУ", "ПланСчетовСсылка.Типовой", "Товары");
                            documentObject.WriteProperty("СчетУчетаНУ", "ПланСчетовСсылка.Налоговый", "Товары");
                            documentObject.WriteProperty("НовыйСчетУчетаНУ", "ПланСчетовСсылка.Налоговый", "Товары");
                            documentObject.WriteRecordEndElement();
                            break;
                        // Customer return rows record the cost from SumIn and the selling price
                        // and sum from PriceOut and SumOut.
                        case MIOperation.Refund:
                            documentObject.WriteRecordStartElement();
                            documentObject.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
                            documentObject.WriteProperty("Количество", "Число", docItem.Qtty);
                            documentObject.WriteProperty("Коэффициент", "Число", "1");
                            documentObject.WriteProperty("Себестоимость", "Число", docItem.SumIn);
                            documentObject.WriteProperty("Цена", "Число", docItem.PriceOut);
                            documentObject.WriteProperty("Сумма", "Число", docItem.SumOut);
                            documentObject.WritePropertyRaw("СтавкаНДС", Guides["VAT"], DictVAT[docItem.VAT]);
                            documentObject.WriteProperty("СуммаНДС", "Число", docItem.VATOut);
                            documentObject.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Типовой", "Товары");
                            documentObject.WriteProperty("СчетДоходовБУ", "ПланСчетовСсылка.Типовой", "ДоходОтРеализацииПродукцииИОказанияУслуг");
                            documentObject.WriteProperty("СчетУчетаНДСПоРеализации", "ПланСчетовСсылка.Типовой", "НалогНаДобавленнуюСтоимость");
                            documentObject.WriteProperty("НДСВидОперацииРеализации", "СправочникСсылка.ВидыРеализации", "РеализацияТМЗ");
                            documentObject.WriteProperty("СчетСписанияСебестоимостиБУ", "ПланСчетовСсылка.Типовой", "СебестоимостьРеализованнойПродукцииИОказанныхУслуг");
                            documentObject.WriteProperty("СчетУчетаНУ", "ПланСчетовСсылка.Налоговый", "Товары");
                            documentObject.WriteProperty("СчетДоходовНУ", "ПланСчетовСсылка.Налоговый", "ДоходыОтПродажи");
                            documentObject.WriteProperty("СчетСписанияСебестоимостиНУ", "ПланСчетовСсылка.Налоговый", "СебестоимостьПроданныхТоваров");
                            documentObject.WritePropertyRaw("СубконтоДоходовБУ1", "СправочникСсылка.Доходы", @"<Ссылка Нпп=""0""><Свойство Имя=""Код"" Тип=""Строка""><Значение>000000005</Значение></Свойство></Ссылка>");
                            documentObject.WritePropertyRaw("СубконтоДоходовБУ2", "СправочникСсылка.НоменклатурныеГруппы", @"<Ссылка Нпп=""0""><Свойство Имя=""Код"" Тип=""Строка""><Значение>000000001</Значение></Свойство></Ссылка>");
                            documentObject.WritePropertyRaw("СубконтоДоходовНУ1", "СправочникСсылка.Доходы", @"<Ссылка Нпп=""0""><Свойство Имя=""Код"" Тип=""Строка""><Значение>000000005</Значение></Свойство></Ссылка>");
                            documentObject.WritePropertyRaw("СубконтоДоходовНУ2", Guides["Nomenclature"], DictItems[docItem.Code]);
                            documentObject.WritePropertyRaw("СубконтоСписанияСебестоимостиБУ1", "СправочникСсылка.СтатьиЗатрат", @"<Ссылка Нпп=""0""><Свойство Имя=""Наименование"" Тип=""Строка""><Значение>Материальные затраты</Значение></Свойство></Ссылка>");
                            documentObject.WritePropertyRaw("СубконтоСписанияСебестоимостиБУ2", "СправочникСсылка.НоменклатурныеГруппы", @"<Ссылка Нпп=""0""><Свойство Имя=""Код"" Тип=""Строка""><Значение>000000001</Значение></Свойство></Ссылка>");
                            documentObject.WritePropertyRaw("СубконтоСписанияСебестоимостиНУ1", "СправочникСсылка.СтатьиЗатрат", @"<Ссылка Нпп=""0""><Свойство Имя=""Наименование"" Тип=""Строка""><Значение>Материальные затраты</Значение></Свойство></Ссылка>");
                            documentObject.WritePropertyRaw("СубконтоСписанияСебестоимостиНУ2", "СправочникСсылка.НоменклатурныеГруппы", @"<Ссылка Нпп=""0""><Свойство Имя=""Код"" Тип=""Строка""><Значение>000000001</Значение></Свойство></Ссылка>");
                            documentObject.WriteRecordEndElement();
                            break;
						// Return-to-supplier rows, also used for RefundToSupplier, carry incoming
						// price, sum and VAT.
						case MIOperation.Waste:
                            documentObject.WriteRecordStartElement();
                            documentObject.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
                            documentObject.WriteProperty("Количество", "Число", docItem.Qtty);
                            documentObject.WriteProperty("Коэффициент", "Число", "1");
                            documentObject.WriteProperty("Цена", "Число", docItem.PriceIn);
                            documentObject.WriteProperty("Сумма", "Число", docItem.SumIn);
                            documentObject.WritePropertyRaw("СтавкаНДС", Guides["VAT"], DictVAT[docItem.VAT]);
                            documentObject.WriteProperty("СуммаНДС", "Число", docItem.VATIn);
                            documentObject.WriteProperty("НДСВидОборота", "ПеречислениеСсылка.ВидыОборотовПоРеализации", "Общий");
                            // Uses the return-specific key НДСВидПоступленияВозврат in
                            // DictOtherInOut; a missing key drops the document.
                            documentObject.WritePropertyRaw("НДСВидПоступления", "СправочникСсылка.ВидыПоступления", DictOtherInOut["НДСВидПоступленияВозврат"]);
                            documentObject.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Типовой", "Товары");
                            documentObject.WriteProperty("СчетУчетаНУ", "ПланСчетовСсылка.Налоговый", "Товары");
                            documentObject.WriteProperty("СчетУчетаНДС", "ПланСчетовСсылка.Типовой", "НалогНаДобавленнуюСтоимостьКВозмещению_");
                            documentObject.WriteRecordEndElement();
                            break;
                        // Point-of-sale rows carry selling price, sum and VAT with no account
                        // fields.
                        case MIOperation.PointOfSale:
                            documentObject.WriteRecordStartElement();
                            documentObject.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
                            documentObject.WriteProperty("СуммаНДС", "Число", docItem.VATOut);
                            documentObject.WriteProperty("Количество", "Число", docItem.Qtty);
                            documentObject.WritePropertyRaw("СтавкаНДС", Guides["VAT"], DictVAT[docItem.VAT]);
                            documentObject.WriteProperty("Сумма", "Число", docItem.SumOut);
                            documentObject.WriteProperty("Цена", "Число", docItem.PriceOut);
                            documentObject.WriteRecordEndElement();
        					break;
                        // Write-off rows have quantity and fixed cost accounts but no price or
                        // sum.
                        case MIOperation.WriteOff:
                            documentObject.WriteRecordStartElement();
                            documentObject.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
                            documentObject.WriteProperty("Количество", "Число", docItem.Qtty);
                            documentObject.WriteProperty("Коэффициент", "Число", "1");
                            documentObject.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Типовой", "Товары");
                            documentObject.WriteProperty("СчетЗатратБУ", "ПланСчетовСсылка.Типовой", "СебестоимостьРеализованнойПродукцииИОказанныхУслуг");
                            documentObject.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Типовой", "Товары");
                            documentObject.WriteProperty("СчетЗатратНУ", "ПланСчетовСсылка.Налоговый", "СебестоимостьПроданныхТоваров");
                            documentObject.WritePropertyRaw("СтавкаНДС", Guides["VAT"], DictVAT[docItem.VAT]);
                            documentObject.WriteProperty("СчетУчетаНДС", "ПланСчетовСсылка.Типовой", "НалогНаДобавленнуюСтоимостьКВозмещению_");
                            documentObject.WritePropertyRaw("СубконтоЗатратНУ1", "СправочникСсылка.СтатьиЗатрат", @"<Ссылка Нпп=""0""><Свойство Имя=""Наименование"" Тип=""Строка""><Значение>Материальные затраты</Значение></Свойство></Ссылка>");
                            documentObject.WritePropertyRaw("СубконтоЗатратБУ1", "СправочникСсылка.СтатьиЗатрат", @"<Ссылка Нпп=""0""><Свойство Имя=""Наименование"" Тип=""Строка""><Значение>Материальные затраты</Значение></Свойство></Ссылка>");
                            documentObject.WriteProperty("СчетУчетаНУ", "ПланСчетовСсылка.Налоговый", "1330Н");
                            documentObject.WritePropertyRaw("СубконтоЗатратНУ2", "СправочникСсылка.НоменклатурныеГруппы", @"<Ссылка Нпп=""0""><Свойство Имя=""Код"" Тип=""Строка""><Значение>000000001</Значение></Свойство></Ссылка>");
                            documentObject.WritePropertyRaw("СубконтоЗатратБУ2", "СправочникСсылка.НоменклатурныеГруппы", @"<Ссылка Нпп=""0""><Свойство Имя=""Код"" Тип=""Строка""><Значение>000000001</Значение></Свойство></Ссылка>");
                            documentObject.WriteRecordEndElement();
                            break;
                        // For invoices, each item's Code holds the number of a previously written
                        // document, and its DictOperations reference becomes one base document
                        // row.
                        case MIOperation.ComplexInvoiceSale:
                            // A number missing from DictOperations throws and drops the whole
                            // invoice. A number registered with an empty reference skips only this
                            // row.
                            if (!string.IsNullOrEmpty(DictOperations[docItem.Code]))
                            {
                                documentObject.WriteRecordStartElement();
                                documentObject.WritePropertyRaw("ДокументОснование", "ДокументСсылка.РеализацияТоваровУслуг", DictOperations[docItem.Code]);
                                documentObject.WriteRecordEndElement();
                            }
                            break;
                        case MIOperation.ComplexInvoicePurchase:
                            if (!string.IsNullOrEmpty(DictOperations[docItem.Code]))
                            {
                                documentObject.WriteRecordStartElement();
                                documentObject.WritePropertyRaw("ДокументОснование", "ДокументСсылка.ПоступлениеТоваровУслуг", DictOperations[docItem.Code]);
                                documentObject.WriteRecordEndElement();
				            }
                            break;
                    }
                    // Row modifiers are keyed by the document number followed directly by the item
                    // code: Number "15" and Code "7" give the ID "157".
                    mods = _modifiersValues.FindAll(item => item.ID == (document.Number + docItem.Code));
                    for (int i = 0; i < mods.Count; i++)
                    {
                        DocumentObjectValue ModifierValue = mods[i];
                        DocumentObject modifier = ModifierValue.Modifier;
                        // Only modifiers flagged TablePart for this document's exchange name are
                        // written, inside the current row's output.
                        if (modifier.DocumentName == OperationLink[document.DocType] && modifier.TablePart)
                        {
                            if (modifier.Type.ToLower().Contains("ссылка"))
                            {
                                documentObject.WriteProperty(modifier.Name, modifier.Type, ModifierValue.Value);
                            }
                            else
 							{
                                documentObject.WriteProperty(modifier.Name, modifier.Type, ModifierValue.Value);
                            }
                        }
                    }
                }
                // Closes the item table part under the same Items.Count test that opened it, so
                // the open and close calls stay paired.
                if (document.Items.Count > 0)
                    documentObject.WriteTablePartEndElement();
                // Closes the object element opened with this document's LinkNumber.
                documentObject.WriteObjectEndElement();
                // Flush pushes the writer's buffered output into documentText; without it, the
                // text copied next could be incomplete.
                documentWriter.Flush();
                // Only a document whose every step succeeded reaches the shared output, appended
                // as raw XML after the documents written before it.
                __xmlWriter.WriteRaw(documentText.ToString());
            }
            catch (Exception exp)
            {
                // Only the exception message is logged, through Logger.RegisterMessage. Any
                // LinkNumber increments and any DictOperations entry made before the failure
                // remain.
                JalreTia.Managers.Logger.RegisterMessage(this, exp.Message);
            }
        }
	}
}
#endregion 
