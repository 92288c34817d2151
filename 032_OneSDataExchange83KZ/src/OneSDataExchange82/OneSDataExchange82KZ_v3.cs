/*
 * Converts one Document into XML objects of an exchange format and appends them to a shared
 * writer. WriteDocument checks the type against DocumentTypesList and folds some types into
 * others. It then writes the main object into a private buffer: a link block, a header chosen by
 * document type, modifier values, and one table part of item records. Point-of-sale documents, and
 * documents whose comment contains INV, get an extra cash-receipt object after it. The method
 * depends on state outside it: the LinkNumber counter, lookup maps from IDs to reference
 * fragments, and DictOperations, which it fills so later invoices can point back at their base
 * documents.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using JalreTia;
using JalreTia.Managers;

namespace OneSDataExchange82
{
  public partial class OneSDataExchange82KZ : DeviceServer
  {


    /// <summary>
    /// Writes one document, if its type passes the filter, as one or more objects. IDs such as
    /// firm, warehouse, partner, currency, item and VAT code are turned into ready-made reference
    /// fragments by member maps and passed through WritePropertyRaw. Literal values go through
    /// WriteProperty with a type name. The method leaves three results behind: the text copied to
    /// __xmlWriter, the advanced LinkNumber, and a new DictOperations entry. The last two are not
    /// undone when a later step fails.
    /// </summary>
    public void WriteDocument(Document document)
    {
      // A null or empty DocumentTypesList turns the filter off, and every type goes on. Otherwise
      // each listed type must have its localized name, from LocaleString, inside the list. If it
      // does not, the method returns with nothing written and LinkNumber untouched. Types with no
      // case in this switch, such as Transfer2, always pass.
      if (!string.IsNullOrEmpty(DocumentTypesList))
      {
        switch (document.DocType)
        {
          // DocumentTypesList is a string, so Contains is a case-sensitive substring test. The
          // list can be any text that includes the names. A name also matches when it appears
          // inside a longer name in the list.
          case MIOperation.RefundToSupplier:
            if (!DocumentTypesList.Contains(LocaleString("RefundToSupplier")))
              return;
            break;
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
          // All four cash and bank movement types, MoneyIn, MoneyOut, MoneyOutBank and
          // MoneyInBank, are switched on or off together by the single CashRegister name.
          case MIOperation.MoneyIn:
            if (!DocumentTypesList.Contains(LocaleString("CashRegister")))
              return;
            break;
          case MIOperation.MoneyOut:
            if (!DocumentTypesList.Contains(LocaleString("CashRegister")))
              return;
            break;
          case MIOperation.MoneyOutBank:
            if (!DocumentTypesList.Contains(LocaleString("CashRegister")))
              return;
            break;
          case MIOperation.MoneyInBank:
            if (!DocumentTypesList.Contains(LocaleString("CashRegister")))
              return;
            break;
          case MIOperation.Production2:
            if (!DocumentTypesList.Contains(LocaleString("Production")))
              return;
            break;
          // ComplexProduction2 is accepted under the same Production name as Production2 and is
          // turned into Production2 here. It therefore takes the Production2 header and the
          // component table below.
          case MIOperation.ComplexProduction2:
            if (!DocumentTypesList.Contains(LocaleString("Production")))
              return;
            document.DocType = MIOperation.Production2;
            break;
          case MIOperation.ComplexInvoiceSale:
            // Issued and received invoices are checked under separate names, unlike the cash
            // types, so one can be exported without the other.
            if (!DocumentTypesList.Contains(LocaleString("IssuedInvoices")))
              return;
            break;
          case MIOperation.ComplexInvoicePurchase:
            if (!DocumentTypesList.Contains(LocaleString("ReceivedInvoices")))
              return;
            break;
        }
      }
      // This repeats the conversion done inside the filter. It is needed because the filter switch
      // is skipped when no list is set, and the conversion must happen either way.
      if (document.DocType == MIOperation.ComplexProduction2)
        document.DocType = MIOperation.Production2;
      // The filter has already judged this type by its own RefundToSupplier name. From here on it
      // follows the Waste header and Waste item layout, and OperationLink is looked up for Waste.
      if (document.DocType == MIOperation.RefundToSupplier)
        document.DocType = MIOperation.Waste; // Возврат товаров поставщику  = Списание
      // The document is written apart and copied to the file only once whole, so a document
      // that fails part-way leaves no open element behind it.
      var documentText = new StringBuilder();
      // Fragment conformance lets the buffer hold more than one top-level object. The
      // point-of-sale and INV branches need this when they add a cash-receipt object after the
      // main one. Tab indentation only affects the layout of the text.
      XmlWriter documentWriter = XmlWriter.Create(documentText, new XmlWriterSettings { ConformanceLevel = ConformanceLevel.Fragment, Indent = true, IndentChars = "\t" });
      // XMLObject wraps the buffer writer and emits the exchange elements. One writer carries the
      // object, its table parts and its records in nesting order, so every start call below needs
      // its matching end call in the right place.
      XMLObject myXml = new XMLObject(documentWriter);
      // strOut is scratch space for hand-built reference fragments in several branches. It is only
      // read right after it is set.
      string strOut = "";
      try
      {
        // LinkNumber is held outside the method, so each object gets the next number in a sequence
        // that runs on across documents; the same number labels the link block. OperationLink maps
        // the document type to the object name, and ExchangeRules maps that name to its rule. If
        // either lookup throws, the catch logs it and the document is skipped. LinkNumber has
        // already moved on by then, because the increment is evaluated first.
        myXml.WriteObjectStartElement((++LinkNumber).ToString(), OperationLink[document.DocType],
          ExchangeRules[OperationLink[document.DocType]]);
        // The link block carries the two properties that identify the object, Дата and Номер, and
        // is written before any header property.
        myXml.WriteLinkStartElement(LinkNumber.ToString());
        myXml.WriteProperty("Дата", "Дата", document.Date);
        myXml.WriteProperty("Номер", "Строка", document.Number);
        myXml.WriteLinkEndElement();

        // Each case writes the header of one document type. A type that reaches here with no
        // matching case gets no header properties, only the link block, modifiers and items.
        // Lookups such as DictFirm[document.Firm] expect the ID to be known; if one throws,
        // everything written so far is dropped by the catch.
        switch (document.DocType)
        {
          case MIOperation.Purchase: // Поступление товара
            // Выгружаем шапку и вводные данные.
            myXml.WriteProperty("Комментарий", "Строка", document.Comments);
            // Guides gives the reference type name for a role ("Firm", "Object", "Partner" and so
            // on). The Dict maps give the stored reference fragment for an ID. The pair is written
            // raw, exactly as stored.
            myXml.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
            myXml.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийПоступлениеТоваровУслуг", "ПокупкаКомисия");
            myXml.WriteProperty("ДатаВходящегоДокумента", "Дата", document.Date);
            myXml.WriteProperty("НомерВходящегоДокумента", "Строка", document.Number);
            myXml.WriteProperty("СуммаВключаетНДС", "Булево", isVATIncluded.ToString());
            myXml.WriteProperty("УчитыватьНДС", "Булево", useVAT.ToString());
            myXml.WriteProperty("КратностьВзаиморасчетов", "Число", "1");
            myXml.WriteProperty("КурсВзаиморасчетов", "Число", "1");
            myXml.WriteProperty("УчитыватьКПН", "Булево", "true");
            // Purchase-side documents take their totals from SumIn. Sale-side ones (Sale, Refund,
            // PointOfSale, ComplexInvoiceSale) use SumOut, and the four cash types use Sum.
            myXml.WriteProperty("СуммаДокумента", "Число", document.SumIn);
            myXml.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Типовой", "3310");
            myXml.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
            myXml.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
            // document.Contract is passed to WritePropertyRaw directly, with no map lookup, unlike
            // the partner and firm IDs.
            myXml.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
            myXml.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
            myXml.WritePropertyRaw("ТипЦен", Guides["PriceType"], DictPriceType[document.PriceType]);
            myXml.WriteProperty("ВидУчетаНУ", "СправочникСсылка.ВидыУчетаНУ", "000000001");
            break;

          case MIOperation.Sale: // Реализация тоовров
            myXml.WriteProperty("Комментарий", "Строка", document.Comments);
            myXml.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
            myXml.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийРеализацияТоваров", "ПродажаКомиссия");
            myXml.WriteProperty("УчитыватьНДС", "Булево", useVAT.ToString());
            myXml.WriteProperty("СуммаВключаетНДС", "Булево", isVATIncluded.ToString());
            myXml.WriteProperty("СуммаДокумента", "Число", document.SumOut);
            // Sale writes nearly the same header as Purchase, but with SumOut and its own account
            // and operation kind. No incoming document date or number is written.
            myXml.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Типовой", "1210");
            myXml.WritePropertyRaw("ТипЦен", Guides["PriceType"], DictPriceType[document.PriceType]);
            myXml.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
            myXml.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
            myXml.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
            myXml.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
            myXml.WriteProperty("УчитыватьКПН", "Булево", "true");
            myXml.WriteProperty("ВидУчетаНУ", "СправочникСсылка.ВидыУчетаНУ", "000000001");
            break;

          case MIOperation.StockTaking: // Инвентаризация
            // StockTaking writes only the comment, firm and warehouse in its header. The real work
            // is reshaping its items, which is done here before the table part is opened.
            myXml.WriteProperty("Комментарий", "Строка", document.Comments);
            myXml.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);

            myXml.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);

            // Stock-taking items come in two kinds, marked by K as "1" or "2". Each K "1" item is
            // paired with the first K "2" item that has the same Code. Only the K "2" partners,
            // with ContAccount filled in, are exported. K "1" items with no partner, and K "2"
            // items that no K "1" item points to, are left out. A K "2" item named by two K "1"
            // items is added twice.
            List<DocumentItem> DocItemsReverse = document.Items.FindAll(item => item.K == "1");
            List<DocumentItem> DocItemsFixed = new List<DocumentItem>();
            for (int i = 0; i < DocItemsReverse.Count; i++)
            {
              DocumentItem tempDocItem = DocItemsReverse[i];
              DocumentItem itemInOrder = document.Items.Find(item => item.K == "2" && item.Code == tempDocItem.Code);
              // Only a found item whose Code is not null is taken. It gets its ContAccount and
              // joins the new list.
              if (itemInOrder.Code != null)
              {
                // ContAccount is the K "1" Qtty unless that parses to zero. In that case it is the
                // K "2" Qtty negated and formatted to four decimals. With K "1" Qtty "0" and K "2"
                // Qtty "5" it becomes "-5.0000"; with K "1" Qtty "3" it stays "3". Parsing and
                // formatting use the current culture, so the decimal separator follows it.
                itemInOrder.ContAccount = Convert.ToDouble(tempDocItem.Qtty) == 0 ? (Convert.ToDouble(itemInOrder.Qtty) * (-1)).ToString("0.0000") : tempDocItem.Qtty;
                DocItemsFixed.Add(itemInOrder);
              }
            }

            // From here on document.Items is the paired list. The table-part check and the item
            // loop see only the exported items, and an empty result means no table part is
            // written.
            document.Items = DocItemsFixed;

            break;

          case MIOperation.Transfer: // Перемещение товара
          case MIOperation.Transfer2:
            myXml.WriteProperty("Комментарий", "Строка", document.Comments); // Основание 
            myXml.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
            // The receiving warehouse is document.PartnerID looked up in DictObjects, the same map
            // as the sending warehouse. For transfers, PartnerID therefore holds a warehouse ID.
            myXml.WritePropertyRaw("СкладОтправитель", Guides["Object"], DictObjects[document.ObjectID]);
            myXml.WritePropertyRaw("СкладПолучатель", Guides["Object"], DictObjects[document.PartnerID]);
            myXml.WriteProperty("УчитыватьКПН", "Булево", "true");
            break;

          case MIOperation.Refund: // Возврат товара покупателя
            myXml.WriteProperty("Комментарий", "Строка", document.Comments);
            myXml.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
            myXml.WriteProperty("УчитыватьНДС", "Булево", useVAT.ToString());
            myXml.WriteProperty("КратностьВзаиморасчетов", "Число", "1");
            myXml.WriteProperty("КурсВзаиморасчетов", "Число", "1");
            myXml.WriteProperty("СуммаВключаетНДС", "Булево", isVATIncluded.ToString());
            myXml.WriteProperty("СуммаДокумента", "Число", document.SumOut);
            myXml.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Типовой", "1210");
            // Refund writes two settlement accounts, one for the customer and one for returns.
            // Alongside them it writes the same currency, contract, partner and price-type
            // references as Sale.
            myXml.WriteProperty("СчетУчетаРасчетовПоВозвратам", "ПланСчетовСсылка.Типовой", "3391");
            myXml.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
            myXml.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
            myXml.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
            myXml.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
            myXml.WritePropertyRaw("ТипЦен", Guides["PriceType"], DictPriceType[document.PriceType]);
            myXml.WriteProperty("ВидУчетаНУ", "СправочникСсылка.ВидыУчетаНУ", "000000001");
            myXml.WriteProperty("УчитыватьКПН", "Булево", "true");
            break;

          case MIOperation.Waste: // Возврат товара поставщику
            myXml.WriteProperty("Комментарий", "Строка", document.Comments);
            myXml.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
            // This header also serves documents that arrived as RefundToSupplier. Проведен is
            // written with an empty value, and the settlement and returns accounts differ from
            // Refund's.
            myXml.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийВозвратТоваровПоставщику", "Покупка");
            myXml.WriteProperty("УчитыватьНДС", "Булево", useVAT.ToString());
            myXml.WriteProperty("КратностьВзаиморасчетов", "Число", "1");
            myXml.WriteProperty("КурсВзаиморасчетов", "Число", "1");
            myXml.WriteProperty("СуммаВключаетНДС", "Булево", isVATIncluded.ToString());
            myXml.WriteProperty("Проведен", "Булево", "");
            myXml.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
            myXml.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
            myXml.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
            myXml.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
            myXml.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Типовой", "3310");
            myXml.WriteProperty("СчетУчетаРасчетовПоВозвратам", "ПланСчетовСсылка.Типовой", "1281");
            myXml.WriteProperty("СчетОтнесенияСебестоимостиБУ", "ПланСчетовСсылка.Типовой", "1330");
            myXml.WritePropertyRaw("ТипЦен", Guides["PriceType"], DictPriceType[document.PriceType]);
            myXml.WriteProperty("УчитыватьКПН", "Булево", "true");
            break;

          case MIOperation.PointOfSale: // Розничная продажа
            myXml.WriteProperty("Комментарий", "Строка", document.Comments);
            myXml.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
            myXml.WriteProperty("УчитыватьНДС", "Булево", useVAT.ToString());
            myXml.WriteProperty("СуммаВключаетНДС", "Булево", isVATIncluded.ToString());
            myXml.WriteProperty("СуммаДокумента", "Число", document.SumOut);
            // PointOfSale has no partner or contract in its header. It carries the warehouse and,
            // below, a Касса reference keyed by the same ObjectID. A paired cash-receipt object is
            // written after the main object ends.
            myXml.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
            myXml.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
            myXml.WriteProperty("КратностьДокумента", "Число", "1");
            myXml.WriteProperty("КурсДокумента", "Число", "1");
            myXml.WriteProperty("СчетКасса", "ПланСчетовСсылка.Типовой", "1010");

            // The Касса reference is built inline rather than taken from a lookup map. It has Нпп
            // 0 and a Код property equal to document.ObjectID as text, so it points at the cash
            // desk whose code equals the warehouse ID.
            strOut = "<Ссылка Нпп=\"0\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + document.ObjectID + "</Значение></Свойство></Ссылка>";
            myXml.WritePropertyRaw("Касса", "СправочникСсылка.Кассы", strOut);
            break; 

          case MIOperation.WriteOff: // Оприходование
            myXml.WriteProperty("Комментарий", "Строка", document.Comments);
            // WriteOff writes document.Comments into both Комментарий and Основание. No sum,
            // partner or currency is written for it.
            myXml.WriteProperty("Основание", "Строка", document.Comments);
            myXml.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
            myXml.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
            myXml.WriteProperty("УчитыватьКПН", "Булево", "true");
            myXml.WriteProperty("ВидУчетаНУ", "СправочникСсылка.ВидыУчетаНУ", "000000001");
            break;

          case MIOperation.MoneyInBank: // Безналичная оплата
            // MoneyInBank uses no items. Its only table part, РасшифровкаПлатежа, holds one record
            // built from header fields, and every amount in it is document.Sum.
            myXml.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
            myXml.WriteProperty("Комментарий", "Строка", document.Comments);
            myXml.WriteProperty("ДатаВыписки", "Дата", document.Date);
            myXml.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
            myXml.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
            // Building this bank account reference uses up a LinkNumber, so the sequence skips a
            // number for the next object. The DictOperations entry made further down takes this
            // number as its Нпп. The account is found by a fixed Наименование, not by any field of
            // the document.
            strOut = "<Ссылка Нпп=\"" + (++LinkNumber)
            + "\"><Свойство Имя=\"Наименование\" Тип=\"Строка\"><Значение>Расчетный счет</Значение></Свойство></Ссылка>";
            myXml.WritePropertyRaw("СчетОрганизации", "СправочникСсылка.БанковскиеСчета", strOut);
            myXml.WriteProperty("СчетБанк", "ПланСчетовСсылка.Типовой", "1030");
            myXml.WriteProperty("СуммаДокумента", "Число", document.Sum);
            myXml.WriteProperty("Оплачено", "Булево", "true");
            myXml.WriteProperty("УчитыватьКПН", "Булево", "true");
            myXml.WriteProperty("ВидУчетаНУ", "СправочникСсылка.ВидыУчетаНУ", "000000001");
            // The table part is opened and closed inside this header case. The item switch has no
            // case for cash types. So if Items is not empty, an empty default table part is also
            // written after the modifiers.
            myXml.WriteTablePartStartElement("РасшифровкаПлатежа");
            myXml.WriteRecordStartElement();
            myXml.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
            myXml.WriteProperty("СчетУчетаРасчетовСКонтрагентомБУ", "ПланСчетовСсылка.Типовой", "1210");
            myXml.WriteProperty("СтавкаНДС", "СправочникСсылка.СтавкиНДС", "1");
            myXml.WriteProperty("СтатьяДвиженияДенежныхСредств", "СправочникСсылка.СтатьиДвиженияДенежныхСредств", "000000029");
            myXml.WriteProperty("СуммаПлатежа", "Число", document.Sum);
            myXml.WriteProperty("КурсВзаиморасчетов", "Число", "1");
            myXml.WriteProperty("СуммаВзаиморасчетов", "Число", document.Sum);
            myXml.WriteRecordEndElement();
            myXml.WriteTablePartEndElement();
            break;

          case MIOperation.Production2: // Комплектация
            myXml.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийКомплектацияНоменклатуры", "Комплектация");
            myXml.WriteProperty("Комментарий", "Строка", document.Comments);
            // Production2 names the finished item and its quantity in the header, from GoodID and
            // GoodQtty. The document's items become records of the Комплектующие table part below.
            myXml.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[document.GoodID]);
            myXml.WriteProperty("Количество", "Число", document.GoodQtty);
            myXml.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
            myXml.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
            // СчетУчетаБУ is a member value. It is shared by every document type that writes a
            // goods accounting account, both here and in the item records.
            myXml.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Типовой", СчетУчетаБУ);
            break;

          case MIOperation.MoneyIn: // Приходный кассовый ордер
            myXml.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
            myXml.WriteProperty("Комментарий", "Строка", document.Comments);
            // MoneyIn fills Комментарий, Основание and ПринятоОт all from document.Comments, and
            // writes Приложение empty.
            myXml.WriteProperty("Основание", "Строка", document.Comments);
            myXml.WriteProperty("Приложение", "Строка", "");
            myXml.WriteProperty("ПринятоОт", "Строка", document.Comments);
            myXml.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
            myXml.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийПКО", "ОплатаПокупателя");
            myXml.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
            myXml.WriteProperty("СуммаДокумента", "Число", document.Sum);
            myXml.WriteProperty("УчитыватьКПН", "Булево", "true");
            myXml.WriteProperty("ВидУчетаНУ", "СправочникСсылка.ВидыУчетаНУ", "000000001");
            myXml.WriteProperty("СчетКасса", "ПланСчетовСсылка.Типовой", "1010");
            strOut = "<Ссылка Нпп=\"0\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + document.ObjectID + "</Значение></Свойство></Ссылка>";
            myXml.WritePropertyRaw("Касса", "СправочникСсылка.Кассы", strOut);
            myXml.WriteTablePartStartElement("РасшифровкаПлатежа");
            myXml.WriteRecordStartElement();
            // The cash-flow item inside the record is a fixed reference fragment with Нпп 0, not a
            // map lookup.
            myXml.WritePropertyRaw("СтатьяДвиженияДенежныхСредств", "СправочникСсылка.СтатьиДвиженияДенежныхСредств", "<Ссылка Нпп=\"0\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>000000030</Значение></Свойство></Ссылка>");
            myXml.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
            // The VAT rate here is always the DictVAT entry for "0", whatever the items carry. If
            // that key is missing and the lookup throws, the document is dropped.
            myXml.WritePropertyRaw("СтавкаНДС", Guides["VAT"], DictVAT["0"]);
            myXml.WriteProperty("СчетУчетаРасчетовСКонтрагентомБУ", "ПланСчетовСсылка.Типовой", "1210");
            myXml.WriteProperty("СуммаПлатежа", "Число", document.Sum);
            myXml.WriteProperty("КурсВзаиморасчетов", "Число", "1");
            myXml.WriteProperty("СуммаВзаиморасчетов", "Число", document.Sum);
            myXml.WriteRecordEndElement();
            myXml.WriteTablePartEndElement();
            break;

          case MIOperation.MoneyOut: // Расходный кассовый ордер без комплектующих
            myXml.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
            myXml.WriteProperty("Комментарий", "Строка", document.Comments);
            myXml.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
            myXml.WriteProperty("Основание", "Строка", document.Comments);
            // MoneyOut mirrors MoneyIn with a different operation kind and settlement account. It
            // writes no Приложение or ПринятоОт.
            myXml.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийРКО", "ОплатаПоставщику");
            myXml.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
            myXml.WriteProperty("УчитыватьКПН", "Булево", "true");
            myXml.WriteProperty("ВидУчетаНУ", "СправочникСсылка.ВидыУчетаНУ", "000000001");
            strOut = "<Ссылка Нпп=\"0\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + document.ObjectID + "</Значение></Свойство></Ссылка>";
            myXml.WritePropertyRaw("Касса", "СправочникСсылка.Кассы", strOut);
            myXml.WriteProperty("СуммаДокумента", "Число", document.Sum);
            myXml.WriteProperty("СчетКасса", "ПланСчетовСсылка.Типовой", "1010");
            myXml.WriteTablePartStartElement("РасшифровкаПлатежа");
            myXml.WriteRecordStartElement();
            myXml.WritePropertyRaw("СтатьяДвиженияДенежныхСредств", "СправочникСсылка.СтатьиДвиженияДенежныхСредств", "<Ссылка Нпп=\"0\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>000000029</Значение></Свойство></Ссылка>");
            myXml.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
            myXml.WriteProperty("СчетУчетаРасчетовСКонтрагентомБУ", "ПланСчетовСсылка.Типовой", "3310");
            myXml.WriteProperty("СуммаПлатежа", "Число", document.Sum);
            myXml.WriteProperty("КурсВзаиморасчетов", "Число", "1");
            myXml.WriteProperty("СуммаВзаиморасчетов", "Число", document.Sum);
            myXml.WriteRecordEndElement();
            myXml.WriteTablePartEndElement();
            break;

          case MIOperation.MoneyOutBank: // Списание с расчетного счета
            myXml.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
            myXml.WriteProperty("Комментарий", "Строка", document.Comments);
            myXml.WriteProperty("ДатаВыписки", "Дата", document.Date);
            // MoneyOutBank puts document.Comments into НазначениеПлатежа as well as Комментарий.
            // Like MoneyInBank, it uses up a LinkNumber for its bank account reference.
            myXml.WriteProperty("НазначениеПлатежа", "Строка", document.Comments);
            myXml.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
            myXml.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
            strOut = "<Ссылка Нпп=\"" + (++LinkNumber)
            + "\"><Свойство Имя=\"Наименование\" Тип=\"Строка\"><Значение>Расчетный счет</Значение></Свойство></Ссылка>";
            myXml.WritePropertyRaw("СчетОрганизации", "СправочникСсылка.БанковскиеСчета", strOut);
            myXml.WriteProperty("СчетБанк", "ПланСчетовСсылка.Типовой", "1030");
            myXml.WriteProperty("СуммаДокумента", "Число", document.Sum);
            myXml.WriteProperty("УчитыватьКПН", "Булево", "true");
            myXml.WriteProperty("ВидУчетаНУ", "СправочникСсылка.ВидыУчетаНУ", "000000001");
            myXml.WriteProperty("Оплачено", "Булево", "true");
            myXml.WriteTablePartStartElement("РасшифровкаПлатежа");
            myXml.WriteRecordStartElement();
            myXml.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
            myXml.WriteProperty("СчетУчетаРасчетовСКонтрагентомБУ", "ПланСчетовСсылка.Типовой", "3310");
            // СуммаНДС is written with an empty value, as it is in the point-of-sale and INV cash
            // receipts.
            myXml.WriteProperty("СуммаНДС", "Число", "");
            myXml.WriteProperty("СуммаПлатежа", "Число", document.Sum);
            myXml.WriteProperty("КурсВзаиморасчетов", "Число", "1");
            myXml.WriteProperty("СуммаВзаиморасчетов", "Число", document.Sum);
            myXml.WriteProperty("СтавкаНДС", "СправочникСсылка.СтавкиНДС", "1");
            myXml.WriteProperty("СтатьяДвиженияДенежныхСредств", "СправочникСсылка.СтатьиДвиженияДенежныхСредств", "000000030");
            myXml.WriteRecordEndElement();
            myXml.WriteTablePartEndElement();
            break;

          case MIOperation.ComplexInvoiceSale: // Счет - Фактура Выданный
            // The base sale is looked up in DictOperations by document.BaseDocument. This method
            // adds an entry there, keyed by document number, for each document it reaches. The
            // sale must therefore have been written earlier, or otherwise put in DictOperations,
            // or the lookup can fail and the invoice is dropped.
            myXml.WritePropertyRaw("ДокументОснование", "ДокументСсылка.РеализацияТоваровУслуг", DictOperations[document.BaseDocument]);
            myXml.WriteProperty("ВидСчетаФактуры", "ПеречислениеСсылка.ВидыСчетовФактур", "Обычный");
            myXml.WriteProperty("Комментарий", "Строка", document.Comments);
            myXml.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
            myXml.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
            // The same partner reference fills both Контрагент and Покупатель. Below, the firm
            // reference fills both Организация and Поставщик.
            myXml.WritePropertyRaw("Покупатель", Guides["Partner"], DictPartners[document.PartnerID]);
            myXml.WriteProperty("Ответственный", "СправочникСсылка.Пользователи", "");
            myXml.WriteProperty("СуммаДокумента", "Число", document.SumOut);
            myXml.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
            myXml.WritePropertyRaw("Поставщик", Guides["Firm"], DictFirm[document.Firm]);
            myXml.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
            myXml.WriteProperty("Проведен", "Булево", "false");
            myXml.WriteProperty("ДатаСовершенияОборотаПоРеализации", "Дата", document.Date);
            myXml.WriteProperty("СуммаВключаетНДС", "Булево", isVATIncluded.ToString());
            myXml.WriteProperty("УчитыватьНДС", "Булево", useVAT.ToString());
            myXml.WritePropertyRaw("ТипЦен", Guides["PriceType"], DictPriceType[document.PriceType]);
            break;

          case MIOperation.ComplexInvoicePurchase: // Счет - фактура ПОлученный
            myXml.WritePropertyRaw("ДокументОснование", "ДокументСсылка.ПоступлениеТоваровУслуг", DictOperations[document.BaseDocument]);
            myXml.WriteProperty("ВидСчетаФактуры", "ПеречислениеСсылка.ВидыСчетовФактур", "Обычный");
            // The incoming invoice date and number come from their own fields, not from the
            // document's date and number. The roles are reversed from the issued invoice: the
            // partner is Поставщик and the firm is Покупатель.
            myXml.WriteProperty("ДатаВходящегоДокумента", "Дата", document.IncomingInvoivceDate);
            myXml.WriteProperty("НомерВходящегоДокумента", "Строка", document.IncomingInvoiceNumber);
            myXml.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
            myXml.WritePropertyRaw("Поставщик", Guides["Partner"], DictPartners[document.PartnerID]);
            myXml.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
            myXml.WriteProperty("Комментарий", "Строка", document.Comments);
            myXml.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
            myXml.WritePropertyRaw("Покупатель", Guides["Firm"], DictFirm[document.Firm]);
            myXml.WriteProperty("Ответственный", "СправочникСсылка.Пользователи", "");
            myXml.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
            myXml.WriteProperty("СуммаДокумента", "Число", document.SumIn);
            myXml.WriteProperty("ДатаСовершенияОборотаПоРеализации", "Дата", document.Date);
            myXml.WriteProperty("СуммаВключаетНДС", "Булево", isVATIncluded.ToString());
            myXml.WriteProperty("УчитыватьНДС", "Булево", useVAT.ToString());
            myXml.WritePropertyRaw("ТипЦен", Guides["PriceType"], DictPriceType[document.PriceType]);
            break;
        }

        // Extra header values come from _modifiersValues entries whose ID equals the document
        // number. Only entries whose modifier belongs to this document's object name and is not a
        // table-part modifier are written here. They follow the type's own header and use the
        // modifier's Name and Type with the entry's Value.
        List<DocumentObjectValue> tblstr = _modifiersValues.FindAll(item => item.ID == document.Number);
        for (int i = 0; i < tblstr.Count; i++)
        {
          DocumentObjectValue dov = tblstr[i];
          DocumentObject doc = dov.Modifier;
          if (doc.DocumentName == OperationLink[document.DocType])
          {
            if (!doc.TablePart)
            {
              if (doc.Type.ToLower().Contains("ссылка"))
                myXml.WriteProperty(doc.Name, doc.Type, dov.Value);
              else
                myXml.WriteProperty(doc.Name, doc.Type, dov.Value);
            }
          }
        }


        // A table part is opened only when there are items. Invoices open ДокументыОснования
        // first, Production2 opens Комплектующие, and every other type opens the default table
        // part. Whichever one is open is closed after the item loop.
        if (document.Items.Count > 0)
        {
          switch (document.DocType)
          {
            case MIOperation.ComplexInvoicePurchase:
              myXml.WriteTablePartStartElement("ДокументыОснования");
              break;
            case MIOperation.Production2:
              myXml.WriteTablePartStartElement("Комплектующие");
              break;
            case MIOperation.ComplexInvoiceSale:
              myXml.WriteTablePartStartElement("ДокументыОснования");
              break;
            default:
              myXml.WriteTablePartStartElement();
              break;
          }
        }


        String objDoc = "";
        // Each document number is registered once in DictOperations as a reference fragment, so
        // later invoices and invoice rows can point at it. The fragment holds the current
        // LinkNumber as Нпп, plus Номер and Дата. If the number is already there, the older entry
        // is kept. For example, a Sale written as object 7 with number "15" gets a reference with
        // Нпп 7, Номер 15 and its date. The entry is not removed if a later step throws.
        if (DictOperations.TryGetValue(document.Number, out objDoc) == false)
          DictOperations.Add(document.Number, "<Ссылка Нпп=\"" + LinkNumber + "\"><Свойство Имя=\"Номер\" Тип=\"Строка\"><Значение>" + document.Number + "</Значение></Свойство><Свойство Имя=\"Дата\" Тип=\"Дата\"><Значение>" + document.Date + "</Значение></Свойство></Ссылка>");

        // cusAttributes records whether an invoice has already moved from ДокументыОснования to
        // the goods table part. This makes the switch happen once, at the first goods row.
        bool cusAttributes = false;
        foreach (DocumentItem docItem in document.Items)
        {
          // A break inside an if below leaves only this switch, not the foreach, so the modifier
          // lookup after the switch still runs for every item. Types with no case here, such as
          // the cash types, write no item record.
          switch (document.DocType)
          {
            case MIOperation.ComplexInvoicePurchase: // Счет фактура полученный
              if (docItem.BaseDocument == docItem.Code) // Поступление товара не выгружаем заново.
              {
                // A row whose BaseDocument equals its Code stands for a base document, not a good.
                // Its Code is looked up in DictOperations as a document number, and the row
                // becomes a ДокументОснование record. Such rows land in ДокументыОснования only
                // while that table is still open, that is, before the first goods row; after that
                // they go into the goods table.
                myXml.WriteRecordStartElement();
                myXml.WritePropertyRaw("ДокументОснование", "ДокументСсылка.ПоступлениеТоваровУслуг", DictOperations[docItem.Code]);
                myXml.WriteRecordEndElement();
                break;
              }

              // At the first goods row, the base-document table is closed and the default table
              // part opened; later goods rows go straight into it. For example, items [base A,
              // good X, good Y] give ДокументыОснования holding A, then a table holding X and Y.
              // An invoice with no base-document rows writes ДокументыОснования empty.
              if (cusAttributes == false)
              {
                myXml.WriteTablePartEndElement();
                myXml.WriteTablePartStartElement();
                cusAttributes = true;
              }

              myXml.WriteRecordStartElement();
              // Invoice goods rows use the incoming VAT, sum and price fields. Unlike Purchase
              // rows, they carry no accounts.
              myXml.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
              myXml.WriteProperty("СуммаНДС", "Число", docItem.VATIn);
              myXml.WriteProperty("Количество", "Число", docItem.Qtty);
              myXml.WritePropertyRaw("СтавкаНДС", Guides["VAT"], DictVAT[docItem.VAT]);
              myXml.WriteProperty("Сумма", "Число", docItem.SumIn);
              myXml.WriteProperty("Цена", "Число", docItem.PriceIn);
              myXml.WriteRecordEndElement();
              break;

            case MIOperation.Production2: // Комплектация
              // Production2 components write only the item, the quantity and the shared
              // СчетУчетаБУ account.
              myXml.WriteRecordStartElement();
              myXml.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
              myXml.WriteProperty("Количество", "Число", docItem.Qtty);
              myXml.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Типовой", СчетУчетаБУ);
              myXml.WriteRecordEndElement();
              break;

            case MIOperation.Purchase: // Поступление товара
              myXml.WriteRecordStartElement();
              // Purchase rows use the incoming fields VATIn, SumIn and PriceIn. The item and VAT
              // rate go through DictItems and DictVAT.
              myXml.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
              myXml.WriteProperty("СуммаНДС", "Число", docItem.VATIn);
              myXml.WriteProperty("Количество", "Число", docItem.Qtty);
              myXml.WritePropertyRaw("СтавкаНДС", Guides["VAT"], DictVAT[docItem.VAT]);
              myXml.WriteProperty("Сумма", "Число", docItem.SumIn);
              myXml.WriteProperty("Цена", "Число", docItem.PriceIn);
              myXml.WriteProperty("СчетУчетаНДС", "ПланСчетовСсылка.Типовой", "1420");
              // The VAT receipt kind depends on the string VAT code. Any code other than exactly
              // "0", including an empty one, takes DictOtherInOut["НДСВидПоступления"]; "0" takes
              // the entry for goods without VAT.
              myXml.WriteProperty("НДСВидОборота", "ПеречислениеСсылка.ВидыОборотовПоРеализации", "Общий");
              // Здесь немного не понятно, если товар без НДС это ведь не значит, что не облагается НДС, а показывать как облагаемый в КАССЕ, не будем. 
              if (docItem.VAT != "0")
                myXml.WritePropertyRaw("НДСВидПоступления", "СправочникСсылка.ВидыПоступления", DictOtherInOut["НДСВидПоступления"]);
              else
                myXml.WritePropertyRaw("НДСВидПоступления", "СправочникСсылка.ВидыПоступления", DictOtherInOut["НДСВидПоступленияБезНДС"]);
              myXml.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Типовой", СчетУчетаБУ);
              myXml.WriteProperty("СчетУчетаНУ", "ПланСчетовСсылка.Налоговый", "1330Н");
              myXml.WriteRecordEndElement();
              break;

            case MIOperation.ComplexInvoiceSale: // Счет фактура выданный
              if (docItem.BaseDocument == docItem.Code) // Реализацию товара не выгружаем заново.
              {
                myXml.WriteRecordStartElement();
                myXml.WritePropertyRaw("ДокументОснование", "ДокументСсылка.РеализацияТоваровУслуг", DictOperations[docItem.Code]);
                myXml.WriteRecordEndElement();
                break;
              }

              if (cusAttributes == false)
              {
                myXml.WriteTablePartEndElement();
                myXml.WriteTablePartStartElement();
                cusAttributes = true;
              }

              myXml.WriteRecordStartElement();
              myXml.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
              myXml.WriteProperty("СуммаНДС", "Число", docItem.VATOut);
              myXml.WriteProperty("Количество", "Число", docItem.Qtty);
              myXml.WritePropertyRaw("СтавкаНДС", Guides["VAT"], DictVAT[docItem.VAT]);
              myXml.WriteProperty("Сумма", "Число", docItem.SumOut);
              myXml.WriteProperty("Цена", "Число", docItem.PriceOut);
              // ОборотПоРеализации is the sum less its VAT, parsed and formatted with the current
              // culture to two decimals. For example, SumOut "112" and VATOut "12" give "100.00".
              myXml.WriteProperty("ОборотПоРеализации", "Число", (Convert.ToDouble(docItem.SumOut) - Convert.ToDouble(docItem.VATOut)).ToString("0.00"));
              myXml.WriteRecordEndElement();
              break;

            case MIOperation.Sale: // Реализация товаров
              myXml.WriteRecordStartElement();
              myXml.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
              // Sale rows use the outgoing fields VATOut, SumOut and PriceOut. The income and cost
              // accounts and their sub-accounts are fixed references with Нпп 0, the same for
              // every row.
              myXml.WriteProperty("СуммаНДС", "Число", docItem.VATOut);
              myXml.WriteProperty("Количество", "Число", docItem.Qtty);
              myXml.WritePropertyRaw("СтавкаНДС", Guides["VAT"], DictVAT[docItem.VAT]);
              myXml.WriteProperty("Сумма", "Число", docItem.SumOut);
              myXml.WriteProperty("Цена", "Число", docItem.PriceOut);
              myXml.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Типовой", СчетУчетаБУ);
              myXml.WriteProperty("СчетСписанияСебестоимостиБУ", "ПланСчетовСсылка.Типовой", "7010");
              myXml.WriteProperty("НДСВидОперацииРеализации", "СправочникСсылка.ВидыРеализации", "000001");
              myXml.WriteProperty("СчетДоходовБУ", "ПланСчетовСсылка.Типовой", "6010");
              myXml.WriteProperty("СчетУчетаНДСПоРеализации", "ПланСчетовСсылка.Типовой", "3130");
              myXml.WritePropertyRaw("СубконтоДоходовБУ1", "СправочникСсылка.Доходы", "<Ссылка Нпп=\"0\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>000000005</Значение></Свойство></Ссылка>");
              myXml.WritePropertyRaw("СубконтоДоходовБУ2", "СправочникСсылка.НоменклатурныеГруппы", "<Ссылка Нпп=\"0\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>001</Значение></Свойство></Ссылка>");
              myXml.WritePropertyRaw("СубконтоДоходовБУ3", "СправочникСсылка.ПодразделенияОрганизаций", "<Ссылка Нпп=\"0\"><Свойство Имя=\"Наименование\" Тип=\"Строка\"><Значение>Основное подразделение</Значение></Свойство></Ссылка>");
              myXml.WritePropertyRaw("СубконтоСписанияСебестоимостиБУ1", "СправочникСсылка.СтатьиЗатрат", "<Ссылка Нпп=\"0\"><Свойство Имя=\"Наименование\" Тип=\"Строка\"><Значение>Материальные затраты</Значение></Свойство></Ссылка>");
              myXml.WritePropertyRaw("СубконтоСписанияСебестоимостиБУ2", "СправочникСсылка.НоменклатурныеГруппы", "<Ссылка Нпп=\"0\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>001</Значение></Свойство></Ссылка>");
              myXml.WritePropertyRaw("СубконтоСписанияСебестоимостиБУ3", "СправочникСсылка.ПодразделенияОрганизаций", "<Ссылка Нпп=\"0\"><Свойство Имя=\"Наименование\" Тип=\"Строка\"><Значение>Основное подразделение</Значение></Свойство></Ссылка>");
              myXml.WriteProperty("СчетУчетаНУ", "ПланСчетовСсылка.Налоговый", "1330Н");
              myXml.WriteProperty("СчетДоходовНУ", "ПланСчетовСсылка.Налоговый", "6010Н");
              myXml.WritePropertyRaw("СубконтоДоходовНУ1", "СправочникСсылка.Доходы", "<Ссылка Нпп=\"0\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>000000005</Значение></Свойство></Ссылка>");
              myXml.WritePropertyRaw("СубконтоДоходовНУ2", "СправочникСсылка.НоменклатурныеГруппы", "<Ссылка Нпп=\"0\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>001</Значение></Свойство></Ссылка>");
              myXml.WriteProperty("СчетСписанияСебестоимостиНУ", "ПланСчетовСсылка.Налоговый", "7000Н");
              myXml.WritePropertyRaw("СубконтоСписанияСебестоимостиНУ1", "СправочникСсылка.СтатьиЗатрат", "<Ссылка Нпп=\"0\"><Свойство Имя=\"Наименование\" Тип=\"Строка\"><Значение>Материальные затраты</Значение></Свойство></Ссылка>");
              myXml.WritePropertyRaw("СубконтоСписанияСебестоимостиНУ2", "СправочникСсылка.НоменклатурныеГруппы", "<Ссылка Нпп=\"0\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>001</Значение></Свойство></Ссылка>");
              myXml.WriteRecordEndElement();
              break;

            case MIOperation.StockTaking: // Инвентаризация
              myXml.WriteRecordStartElement();
              myXml.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
              // КоличествоУчет is ContAccount negated, to four decimals. A K "1" quantity of zero
              // paired with a K "2" quantity of "5" gives "5.0000". A K "1" quantity of "3" gives
              // "-3.0000".
              myXml.WriteProperty("КоличествоУчет", "Число", (Convert.ToDouble(docItem.ContAccount) * (-1)).ToString("0.0000"));
              myXml.WriteProperty("Количество", "Число", docItem.Qtty);
              // Сумма is computed here from quantity times incoming price, not taken from the
              // item. For example, Qtty "4" and PriceIn "2.5" give "10.0000".
              myXml.WriteProperty("Сумма", "Число", (Convert.ToDouble(docItem.Qtty) * Convert.ToDouble(docItem.PriceIn)).ToString("0.0000"));
              myXml.WriteProperty("Цена", "Число", docItem.PriceIn);
              myXml.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Типовой", СчетУчетаБУ);
              myXml.WriteRecordEndElement();
              break;

            case MIOperation.Transfer: // Перемещение товара
            case MIOperation.Transfer2:
              myXml.WriteRecordStartElement();
              // Transfer rows write the same values for the current and the new accounts,
              // СчетУчетаБУ and "1330Н" in each pair.
              myXml.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
              myXml.WriteProperty("Количество", "Число", docItem.Qtty);
              myXml.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Типовой", СчетУчетаБУ);
              myXml.WriteProperty("СчетУчетаНУ", "ПланСчетовСсылка.Налоговый", "1330Н");
              myXml.WriteProperty("НовыйСчетУчетаБУ", "ПланСчетовСсылка.Типовой", СчетУчетаБУ);
              myXml.WriteProperty("НовыйСчетУчетаНУ", "ПланСчетовСсылка.Налоговый", "1330Н");
              myXml.WriteRecordEndElement();
              break;

            case MIOperation.Waste: // Возврат поставщику
              myXml.WriteRecordStartElement();
              myXml.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
              myXml.WriteProperty("СуммаНДС", "Число", docItem.VATIn);
              myXml.WriteProperty("Количество", "Число", docItem.Qtty);
              myXml.WritePropertyRaw("СтавкаНДС", Guides["VAT"], DictVAT[docItem.VAT]);
              myXml.WriteProperty("Сумма", "Число", docItem.SumIn);
              myXml.WriteProperty("Цена", "Число", docItem.PriceIn);
              myXml.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Типовой", СчетУчетаБУ);
              myXml.WriteProperty("СчетУчетаНДС", "ПланСчетовСсылка.Типовой", "1420");
              myXml.WriteProperty("НДСВидОборота", "ПеречислениеСсылка.ВидыОборотовПоРеализации", "Общий");
              // Return rows always take the НДСВidПоступленияВозврат entry, whatever the item's
              // VAT code, unlike Purchase rows.
              myXml.WritePropertyRaw("НДСВидПоступления", "СправочникСсылка.ВидыПоступления", DictOtherInOut["НДСВидПоступленияВозврат"]);
              myXml.WriteRecordEndElement();
              break;

            case MIOperation.Refund: // Возврат товара покупателя
              myXml.WriteRecordStartElement();
              myXml.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
              myXml.WriteProperty("СуммаНДС", "Число", docItem.VATOut);
              // Себестоимость comes from priceIn_vatIn as it stands. The quantity, sum, price and
              // VAT amount are the outgoing values.
              myXml.WriteProperty("Себестоимость", "Число", docItem.priceIn_vatIn);

              myXml.WriteProperty("Количество", "Число", docItem.Qtty);
              myXml.WritePropertyRaw("СтавкаНДС", Guides["VAT"], DictVAT[docItem.VAT]);
              myXml.WriteProperty("Сумма", "Число", docItem.SumOut);
              myXml.WriteProperty("Цена", "Число", docItem.PriceOut);
              myXml.WritePropertyRaw("СубконтоДоходовБУ1", "СправочникСсылка.Доходы", "<Ссылка Нпп=\"0\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>000000005</Значение></Свойство></Ссылка>");
              myXml.WritePropertyRaw("СубконтоДоходовБУ2", "СправочникСсылка.НоменклатурныеГруппы", "<Ссылка Нпп=\"0\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>001</Значение></Свойство></Ссылка>");
              myXml.WritePropertyRaw("СубконтоСписанияСебестоимостиБУ1", "СправочникСсылка.СтатьиЗатрат", "<Ссылка Нпп=\"0\"><Свойство Имя=\"Наименование\" Тип=\"Строка\"><Значение>Материальные затраты</Значение></Свойство></Ссылка>");
              myXml.WritePropertyRaw("СубконтоСписанияСебестоимостиБУ2", "СправочникСсылка.НоменклатурныеГруппы", "<Ссылка Нпп=\"0\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>001</Значение></Свойство></Ссылка>");
              myXml.WriteProperty("СчетДоходовБУ", "ПланСчетовСсылка.Типовой", "6020");
              myXml.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Типовой", СчетУчетаБУ);
              myXml.WriteProperty("СчетУчетаНДСПоРеализации", "ПланСчетовСсылка.Типовой", "3130");
              myXml.WriteProperty("СчетСписанияСебестоимостиБУ", "ПланСчетовСсылка.Типовой", "7010");
              myXml.WriteProperty("НДСВидОперацииРеализации", "СправочникСсылка.ВидыРеализации", "000002");
              myXml.WritePropertyRaw("СубконтоДоходовНУ1", "СправочникСсылка.Доходы", "<Ссылка Нпп=\"0\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>000000005</Значение></Свойство></Ссылка>");
              myXml.WritePropertyRaw("СубконтоСписанияСебестоимостиНУ1", "СправочникСсылка.СтатьиЗатрат", "<Ссылка Нпп=\"0\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>000000075</Значение></Свойство></Ссылка>");
              myXml.WritePropertyRaw("СубконтоСписанияСебестоимостиНУ2", "СправочникСсылка.НоменклатурныеГруппы", "<Ссылка Нпп=\"0\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>001</Значение></Свойство></Ссылка>");
              myXml.WriteRecordEndElement();
              break;

            case MIOperation.WriteOff: // Оприходование
              myXml.WriteRecordStartElement();
              myXml.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
              myXml.WriteProperty("Количество", "Число", docItem.Qtty);
              myXml.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Типовой", СчетУчетаБУ);
              // WriteOff rows carry only the item and quantity, plus fixed accounts and cost
              // sub-accounts. No price or sum is written.
              myXml.WriteProperty("СчетЗатратБУ", "ПланСчетовСсылка.Типовой", "7010");
              myXml.WriteProperty("СчетУчетаНУ", "ПланСчетовСсылка.Налоговый", "1339Н");
              myXml.WriteProperty("СчетЗатратНУ", "ПланСчетовСсылка.Налоговый", "7000Н");
              myXml.WritePropertyRaw("СубконтоЗатратНУ1", "СправочникСсылка.СтатьиЗатрат", "<Ссылка Нпп=\"0\"><Свойство Имя=\"Наименование\" Тип=\"Строка\"><Значение>Материальные затраты</Значение></Свойство></Ссылка>");
              myXml.WritePropertyRaw("СубконтоЗатратНУ2", "СправочникСсылка.НоменклатурныеГруппы", "<Ссылка Нпп=\"0\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>001</Значение></Свойство></Ссылка>");
              myXml.WritePropertyRaw("СубконтоЗатратБУ1", "СправочникСсылка.СтатьиЗатрат", "<Ссылка Нпп=\"0\"><Свойство Имя=\"Наименование\" Тип=\"Строка\"><Значение>Материальные затраты</Значение></Свойство></Ссылка>");
              myXml.WritePropertyRaw("СубконтоЗатратБУ2", "СправочникСсылка.НоменклатурныеГруппы", "<Ссылка Нпп=\"0\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>001</Значение></Свойство></Ссылка>");
              myXml.WriteRecordEndElement();
              break;

            case MIOperation.PointOfSale: // Розничная продажа
              myXml.WriteRecordStartElement();
              myXml.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
              // Point-of-sale rows use the outgoing amounts. The document's SumOut appears again
              // in the cash receipt written after the main object.
              myXml.WriteProperty("СуммаНДС", "Число", docItem.VATOut);
              myXml.WriteProperty("Количество", "Число", docItem.Qtty);
              myXml.WritePropertyRaw("СтавкаНДС", Guides["VAT"], DictVAT[docItem.VAT]);
              myXml.WriteProperty("Сумма", "Число", docItem.SumOut);
              myXml.WriteProperty("Цена", "Число", docItem.PriceOut);
              myXml.WriteProperty("СчетДоходовБУ", "ПланСчетовСсылка.Типовой", "6010");
              myXml.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Типовой", СчетУчетаБУ);
              myXml.WriteProperty("СчетУчетаНДСПоРеализации", "ПланСчетовСсылка.Типовой", "3130");
              myXml.WriteRecordEndElement();
              break;
          }

          // Item-level extras are _modifiersValues entries whose ID is the document number
          // followed directly by the item code. For example, number "15" and code "7" give "157".
          // Only modifiers of this document's object name that are marked as table-part ones are
          // written, each as a plain property.
          List<DocumentObjectValue> itemValues = _modifiersValues.FindAll(item => item.ID == document.Number + docItem.Code);
          for (int i = 0; i < itemValues.Count; i++)
          {
            DocumentObjectValue dov = itemValues[i];
            DocumentObject doc = dov.Modifier;
            if (doc.DocumentName == OperationLink[document.DocType])
            {
              if (doc.TablePart)
              {
                if (doc.Type.ToLower().Contains("ссылка"))
                  myXml.WriteProperty(doc.Name, doc.Type, dov.Value);
                else
                  myXml.WriteProperty(doc.Name, doc.Type, dov.Value);
              }
            }
          }
        }
        // Closes whichever table part is open: the default one, Комплектующие, or for invoices
        // either ДокументыОснования or the goods table. The test matches the one that opened it,
        // so with no items nothing is opened or closed.
        if (document.Items.Count > 0)
          myXml.WriteTablePartEndElement();

        // The main object ends here. Anything written after this is a separate top-level object in
        // the same buffer.
        myXml.WriteObjectEndElement();

        // A point-of-sale document is followed by a MoneyIn-kind cash-receipt object for SumOut.
        // It has its own LinkNumber and the document number prefixed with "C", so number "15"
        // becomes "C15". This needs MoneyIn entries in OperationLink and ExchangeRules even when
        // cash types are filtered out.
        if (document.DocType == MIOperation.PointOfSale)
        {
          myXml.WriteObjectStartElement((++LinkNumber).ToString(), OperationLink[MIOperation.MoneyIn],
          ExchangeRules[OperationLink[MIOperation.MoneyIn]]);
          myXml.WriteLinkStartElement(LinkNumber.ToString());
          myXml.WriteProperty("Дата", "Дата", document.Date);
          myXml.WriteProperty("Номер", "Строка", "C" + document.Number);
          myXml.WriteLinkEndElement();

          myXml.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
          myXml.WriteProperty("Комментарий", "Строка", document.Comments);
          myXml.WriteProperty("Основание", "Строка", document.Comments);
          myXml.WriteProperty("Приложение", "Строка", "");
          myXml.WriteProperty("ПринятоОт", "Строка", document.Comments);
          // Here Контрагент is the warehouse reference from DictObjects keyed by ObjectID. The INV
          // receipt below uses the partner from DictPartners instead.
          myXml.WritePropertyRaw("Контрагент", Guides["Object"], DictObjects[document.ObjectID]);
          myXml.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийПКО", "ОплатаПокупателя");
          myXml.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
          myXml.WriteProperty("СуммаДокумента", "Число", document.SumOut);
          myXml.WriteProperty("СчетКасса", "ПланСчетовСсылка.Типовой", "1010");
          strOut = "<Ссылка Нпп=\"0\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + document.ObjectID + "</Значение></Свойство></Ссылка>";
          myXml.WritePropertyRaw("Касса", "СправочникСсылка.Кассы", strOut);
          myXml.WriteTablePartStartElement("РасшифровкаПлатежа");
          myXml.WriteRecordStartElement();
          myXml.WritePropertyRaw("СтатьяДвиженияДенежныхСредств", "СправочникСсылка.СтатьиДвиженияДенежныхСредств", "<Ссылка Нпп=\"0\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>000000030</Значение></Свойство></Ссылка>");
          myXml.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
          myXml.WritePropertyRaw("СтавкаНДС", Guides["VAT"], DictVAT["0"]);
          myXml.WriteProperty("СчетУчетаРасчетовСКонтрагентомБУ", "ПланСчетовСсылка.Типовой", "1210");
          myXml.WriteProperty("СуммаНДС", "Число", "");
          myXml.WriteProperty("СуммаПлатежа", "Число", document.SumOut);
          myXml.WriteProperty("КурсВзаиморасчетов", "Число", "1");
          myXml.WriteProperty("СуммаВзаиморасчетов", "Число", document.SumOut);
          myXml.WriteRecordEndElement();
          myXml.WriteTablePartEndElement();
          myXml.WriteObjectEndElement();
        }

        // Any document whose Comments contain the text INV, case-sensitive, gets a further
        // cash-receipt object. It uses the same "C" number form, SumOut as its amount, and the
        // partner from DictPartners. A point-of-sale document with INV in its comment gets two
        // receipts with the same number and different link numbers. If Comments is null, Contains
        // throws and the catch drops the whole document.
        if (document.Comments.Contains("INV"))
        {
          // Создать приход денег в 1С.
          myXml.WriteObjectStartElement((++LinkNumber).ToString(), OperationLink[MIOperation.MoneyIn],
          ExchangeRules[OperationLink[MIOperation.MoneyIn]]);
          myXml.WriteLinkStartElement(LinkNumber.ToString());
          myXml.WriteProperty("Дата", "Дата", document.Date);
          myXml.WriteProperty("Номер", "Строка", "C" + document.Number);
          myXml.WriteLinkEndElement();

          myXml.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
          myXml.WriteProperty("Комментарий", "Строка", document.Comments);
          myXml.WriteProperty("УчитыватьКПН", "Булево", "true");
          myXml.WriteProperty("ВидУчетаНУ", "СправочникСсылка.ВидыУчетаНУ", "000000001");
          myXml.WriteProperty("Основание", "Строка", document.Comments);
          myXml.WriteProperty("Приложение", "Строка", "");
          myXml.WriteProperty("ПринятоОт", "Строка", document.Comments);
          myXml.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
          myXml.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийПКО", "ОплатаПокупателя");
          myXml.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
          myXml.WriteProperty("СуммаДокумента", "Число", document.SumOut);
          myXml.WriteProperty("СчетКасса", "ПланСчетовСсылка.Типовой", "1010");
          strOut = "<Ссылка Нпп=\"0\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + document.ObjectID + "</Значение></Свойство></Ссылка>";
          myXml.WritePropertyRaw("Касса", "СправочникСсылка.Кассы", strOut);
          myXml.WriteTablePartStartElement("РасшифровкаПлатежа");
          myXml.WriteRecordStartElement();
          myXml.WritePropertyRaw("СтатьяДвиженияДенежныхСредств", "СправочникСсылка.СтатьиДвиженияДенежныхСредств", "<Ссылка Нпп=\"0\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>000000030</Значение></Свойство></Ссылка>");
          myXml.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
          myXml.WritePropertyRaw("СтавкаНДС", Guides["VAT"], DictVAT["0"]);
          myXml.WriteProperty("СчетУчетаРасчетовСКонтрагентомБУ", "ПланСчетовСсылка.Типовой", "1210");
          myXml.WriteProperty("СуммаНДС", "Число", "");
          myXml.WriteProperty("СуммаПлатежа", "Число", document.SumOut);
          myXml.WriteProperty("КурсВзаиморасчетов", "Число", "1");
          myXml.WriteProperty("СуммаВзаиморасчетов", "Число", document.SumOut);
          myXml.WriteRecordEndElement();
          myXml.WriteTablePartEndElement();
          myXml.WriteObjectEndElement();
        }
        // The buffer is flushed and copied only after every object is complete. The flush pushes
        // out anything the writer still holds. The text then goes unchanged into __xmlWriter
        // through WriteRaw.
        documentWriter.Flush();
        __xmlWriter.WriteRaw(documentText.ToString());
      }
      catch (Exception ex)
      {
        // A failure anywhere logs only the exception message and returns. The buffer is dropped,
        // so nothing of this document reaches __xmlWriter. The advanced LinkNumber, any new
        // DictOperations entry and a reshaped stock-taking item list stay as they are.
        Logger.RegisterMessage(this, ex.Message);
      }
    }
  }
}
