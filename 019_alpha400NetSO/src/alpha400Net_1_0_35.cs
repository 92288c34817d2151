/*
 * Reads and writes a register's configuration block, its PLU (goods) table and its shift journal,
 * and presents each as an editable object. Options travel as one 8 KB marshalled struct. PLU
 * records live in flash pages described by records, index and properties pages, which are moved
 * through the ReadPage and WritePage delegates. The journal is rebuilt by walking chained receipts
 * through a ReadFlashHelper that copies flash banks into a growing memory stream. Public
 * operations hand a delegate or MethodHelper to the shared BackgroundWorker, and
 * m_Worker_RunWorkerCompleted routes each result by its type into EcrOptions, EcrPLU, EcrJournal
 * or AsyncResult. PLU tables and journals are exported to spreadsheets, and PLU tables imported
 * from them, by matching column headers to property display names.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing.Design;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using Lanvarel.alpha400Net;
using Lanvarel.alpha400Net.Editors;
using Lanvarel.HidLibrary;
using xlsgen;

namespace alpha400NetSO
{
    /// <summary>
    /// The attributes attach a display name with a version string and a hardware identifier to the
    /// device class; nothing in this class reads them.
    /// </summary>
    [ServiceObject("Alpha-400K Service Object", "1.0.035")]
    [HardwareId(@"HID\Vid_0c70&Pid_0000&Rev_0100")]
    public class alpha400Net_1_0_35 : EcrDevice
    {
        /// <summary>
        /// Journal over flash banks: Header is the ShiftHeader at bank 3, address 32 KB, and the
        /// receipts are chained right after it. Every read goes through the shared ReadFlashHelper
        /// cache.
        /// </summary>
        protected class Journal_1_0_35: Journal
        {
            /// <summary>
            /// Read-only view of one receipt built from its header and info structures. Items are
            /// loaded from flash only when Items is first used.
            /// </summary>
            protected class Receipt_1_0_35: Receipt
            {
                /// <summary>
                /// Items of one receipt, read from flash by following each item's type-dependent
                /// length from start until the receipt's end pointer.
                /// </summary>
                protected class ReceiptItemCollection_1_0_35: ReceiptItemCollection
                {
                    /// <summary>
                    /// GetEnumerator reaches the base enumerator through this delegate and
                    /// GetBaseEnumerator instead of calling base inside its iterator body.
                    /// </summary>
                    private delegate System.Collections.Generic.IEnumerator<ReceiptItem> GetEnumeratorDelegate();

                    private ReadFlashHelper readFlashHelper;
                    
                    /// <summary>
                    /// Flash position of the receipt's first item, taken from Receipt_1_0_35.Start.
                    /// </summary>
                    private NextItem start;

                    /// <summary>
                    /// Position of the next receipt; reaching it in both bank and address ends the
                    /// item walk.
                    /// </summary>
                    private NextItem end;
                    
                    public ReceiptItemCollection_1_0_35(ReadFlashHelper readFlashHelper, NextItem start, NextItem end)
                    {
                        this.readFlashHelper = readFlashHelper;
                        this.start = start;
                        this.end = end;
                    }

                    public System.Collections.Generic.IEnumerator<ReceiptItem> GetBaseEnumerator()
                    {
                        return base.GetEnumerator();
                    }

                    /// <summary>
                    /// Items already held by the collection are yielded first. Only when it held
                    /// none does the code walk flash from start. Each item read is added, yielded,
                    /// and the pointer is advanced by ReceiptItem.GetNextItem using that item's
                    /// type. The walk stops when an item reads as ITEM_TYPE_UNKNOWN, or when the
                    /// pointer equals end. The item read at end is neither added nor yielded.
                    /// </summary>
                    public override System.Collections.Generic.IEnumerator<ReceiptItem> GetEnumerator()
                    {
                        GetEnumeratorDelegate GetBaseEnum = new GetEnumeratorDelegate(GetBaseEnumerator);
                        System.Collections.Generic.IEnumerator<ReceiptItem> EnumFromFile = GetBaseEnum.Invoke();
                        ReceiptItem ptrCurrentEnumerator = null;

                        while (EnumFromFile.MoveNext())
                        {
                            ptrCurrentEnumerator = EnumFromFile.Current;
                            yield return EnumFromFile.Current;
                        }

                        NextItem ptr = start;

                        // Если мы не прочли ни одного объекта, то в закольцованном буфере может эти объекты быть
                        if (ptrCurrentEnumerator == null)
                        {
                            while ((ptrCurrentEnumerator = ReadReceiptItem(ptr)) != null)
                            {
                                // Защита от зацикливания
                                if (ptr.Address == this.end.Address && ptr.Bank == this.end.Bank)
                                    break;

                                // Adding before yielding keeps what was read even if the consumer
                                // stops early. A later enumeration then replays only those items,
                                // because the flash walk runs only when the collection started
                                // empty.
                                Add(ptrCurrentEnumerator);

                                yield return ptrCurrentEnumerator;

                                ptr = ReceiptItem.GetNextItem(ptrCurrentEnumerator.Type, ptr);
                            }
                        }
                    }

                    /// <summary>
                    /// Reads the bytes as a plain ReceiptItem to learn the type, then rereads the
                    /// same address as the concrete subclass that GetReceiptItemType maps it to.
                    /// The reread is served from the ReadFlashHelper stream unless the larger type
                    /// reaches past the bytes fetched so far. Returns null for ITEM_TYPE_UNKNOWN,
                    /// which ends the walk in GetEnumerator.
                    /// </summary>
                    private ReceiptItem ReadReceiptItem(NextItem ptr) {
                        ReceiptItem recItem = (ReceiptItem) readFlashHelper.ReadFlash(ptr.Bank, ptr.Address, typeof(ReceiptItem));
                        if (recItem.Type.Type != ItemTypeEnum.ITEM_TYPE_UNKNOWN) {
                            Type item_type = ReceiptItem.GetReceiptItemType(recItem.Type);
                            if (item_type != typeof(ReceiptItem))
                                recItem = (ReceiptItem) readFlashHelper.ReadFlash(ptr.Bank, ptr.Address, item_type);
                            return recItem;
                        }
                        return null;
                    }
                }

                private ReadFlashHelper readFlashHelper;

                /// <summary>
                /// Header part of the receipt; supplies Type and NextReceipt.
                /// </summary>
                private ReceiptHeader recHeader;
                
                /// <summary>
                /// Info part of the receipt. Its runtime type (ReceiptInfo, ReceiptInfoDoc or
                /// ReceiptInfoRep) decides which of KPK, ReportType and ReportNum carry real
                /// values.
                /// </summary>
                private ReceiptInfo recInfo;
                
                /// <summary>
                /// First item position, computed by ReadReceipt from the receipt's own address.
                /// </summary>
                private NextItem start;
                
                /// <summary>
                /// Created on first access to Items and then reused, so items are read from flash
                /// at most once per receipt.
                /// </summary>
                private ReceiptItemCollection_1_0_35 itemsCollection;

                /// <summary>
                /// Only stores the parts; no flash is read here.
                /// </summary>
                public Receipt_1_0_35(ReceiptHeader recHeader, ReceiptInfo recInfo, ReadFlashHelper readFlashHelper, NextItem start)
                {
                    this.readFlashHelper = readFlashHelper;
                    this.recHeader = recHeader;
                    this.recInfo = recInfo;
                    this.start = start;
                }

                public override ReceiptType Type
                {
                    get
                    {
                        return recHeader.Type;
                    }
                }

                /// <summary>
                /// Where the following receipt starts. ReceiptCollection_1_0_35 uses it to chain
                /// receipts, and Items uses it as the end of this receipt's items.
                /// </summary>
                public override NextItem NextReceipt
                {
                    get
                    {
                        return recHeader.NextReceipt;
                    }
                }

                public override int Number
                {
                    get
                    {
                        return recInfo.Num;
                    }
                }
                
                /// <summary>
                /// Only ReceiptInfoDoc carries a KPK; other info kinds give null.
                /// </summary>
                public override ReceiptKPK KPK
                {
                    get
                    {
                        if (recInfo is ReceiptInfoDoc)
                            return (recInfo as ReceiptInfoDoc).KPK;
                        return null;
                    }
                }

                public override DateTime Date
                {
                    get
                    {
                        return recInfo.DateTime;
                    }
                }

                public override int User
                {
                    get
                    {
                        return recInfo.User;
                    }
                }

                /// <summary>
                /// Non-report receipts report REPORT_TYPE_X, the same value an actual X report has,
                /// so this property alone does not tell them apart.
                /// </summary>
                public override XReportTypeEnum ReportType
                {
                    get
                    {
                        if (recInfo is ReceiptInfoRep)
                            return (recInfo as ReceiptInfoRep).ReportType;
                        return XReportTypeEnum.REPORT_TYPE_X;
                    }
                }

                /// <summary>
                /// Zero for receipts whose info is not a ReceiptInfoRep.
                /// </summary>
                public override int ReportNum
                {
                    get
                    {
                        if (recInfo is ReceiptInfoRep)
                            return (recInfo as ReceiptInfoRep).ReportNum;
                        return 0;
                    }
                }

                public override ReceiptType StornoType
                {
                    get
                    {
                        return recInfo.StornoType;
                    }
                }

                /// <summary>
                /// Lazily builds the item collection bounded by Start and NextReceipt.
                /// </summary>
                public override ReceiptItemCollection Items
                {
                    get
                    {
                        if (itemsCollection == null)
                            itemsCollection = new ReceiptItemCollection_1_0_35(readFlashHelper, this.Start, this.NextReceipt);
                        return itemsCollection;
                    }
                }

                /// <summary>
                /// Browsable(false) keeps Start out of GetDisplayNameHeader, so spreadsheet exports
                /// write no column for it.
                /// </summary>
                [Browsable(false)]
                public NextItem Start
                {
                    get
                    {
                        return start;
                    }
                }

                /// <summary>
                /// Sums the Cost of every ReceiptItemSell and skips other item kinds. Sales flagged
                /// SALE_IS_STORNO are subtracted. For example, sales of 10.00 and 5.00 with the
                /// second flagged give 5.00. Reading this may trigger the flash walk in Items.
                /// </summary>
                public override Decimal Total
                {
                    get
                    {
                        // A zero with scale 2, i.e. 0.00, so the sum keeps at least two decimal
                        // places.
                        Decimal total = new Decimal(0, 0, 0, false, 2);

                        foreach (ReceiptItem item in Items)
                        {
                            ReceiptItemSell items = item as ReceiptItemSell;
                            if (items != null)
                            {
                                // Masks the item's type flags with the storno bit; the cost counts
                                // negative only when that bit is set.
                                if (((ReceiptTypeFlagsEnum)items.Type.Flags & ReceiptTypeFlagsEnum.RECEIPT_TYPE_FLAGS_SALE_IS_STORNO) == ReceiptTypeFlagsEnum.RECEIPT_TYPE_FLAGS_SALE_IS_STORNO)
                                    total -= items.Cost;
                                else
                                    total += items.Cost;
                            }
                        }

                        return total;
                    }
                }
            }

            /// <summary>
            /// Sequential layout with a 32 KB byte array, so marshalling reads exactly one bank
            /// window of BANK_SIZE bytes.
            /// </summary>
            [StructLayout(LayoutKind.Sequential, Pack = 1)]
            private class JournalPage
            {
                [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst = 32 * 1024)]
                private byte[] buffer;

                public byte[] Buffer
                {
                    get { return buffer; }
                }
            }

            /// <summary>
            /// Receipt list that follows NextReceipt pointers through the flash copy, starting
            /// right after the shift header.
            /// </summary>
            protected class ReceiptCollection_1_0_35 : ReceiptCollection
            {
                private delegate System.Collections.Generic.IEnumerator<Receipt> GetEnumeratorDelegate();

                private ReadFlashHelper readFlashHelper;

                public ReceiptCollection_1_0_35(ReadFlashHelper readFlashHelper)
                {
                    this.readFlashHelper = readFlashHelper;
                }

                public System.Collections.Generic.IEnumerator<Receipt> GetBaseEnumerator()
                {
                    return base.GetEnumerator();
                }

                /// <summary>
                /// Receipts already in the collection are yielded first. Reading then resumes at
                /// the NextReceipt of the last one held, or at the first receipt when none were
                /// held. Each new receipt is added before it is yielded, so a later enumeration
                /// replays those from the collection and resumes where this one stopped.
                /// </summary>
                public override System.Collections.Generic.IEnumerator<Receipt> GetEnumerator()
                {
                    GetEnumeratorDelegate GetBaseEnum = new GetEnumeratorDelegate(GetBaseEnumerator);
                    System.Collections.Generic.IEnumerator<Receipt> EnumFromFile = GetBaseEnum.Invoke();
                    Receipt ptrCurrentEnumerator = null;

                    while (EnumFromFile.MoveNext())
                    {
                        ptrCurrentEnumerator = EnumFromFile.Current;
                        yield return EnumFromFile.Current;
                    }

                    NextItem ptr;

                    // The first receipt sits at bank 3, address 32 KB plus the size of
                    // ShiftHeader, directly after the header that Header reads at bank 3, address
                    // 32 KB.
                    if (ptrCurrentEnumerator == null)
                        ptr = new NextItem(3, 32 * 1024 + Marshal.SizeOf(typeof(ShiftHeader)));
                    else
                        ptr = ptrCurrentEnumerator.NextReceipt;

                    ptrCurrentEnumerator = ReadReceipt(ptr);

                    // The walk ends at a receipt of type RECEIPT_TYPE_CYCLE_BEGIN, which is not
                    // added. That receipt is the only stop condition for receipts read here.
                    while (ptrCurrentEnumerator != null)
                    {
                        // Защита от зацикливания
                        if (ptrCurrentEnumerator.Type.Type == ReceiptTypeEnum.RECEIPT_TYPE_CYCLE_BEGIN)
                            break;
                        
                        Add(ptrCurrentEnumerator);

                        yield return ptrCurrentEnumerator;

                        ptrCurrentEnumerator = ReadReceipt(ptrCurrentEnumerator.NextReceipt);
                    }
                }

                /// <summary>
                /// A receipt is its ReceiptHeader followed by its info structure. The item area's
                /// position is derived from ptr through the NextItem(ptr, 22) constructor.
                /// </summary>
                protected Receipt ReadReceipt(NextItem ptr)
                {
                    ReceiptHeader recHeader = ReadReceiptHeader(ptr);
                    ReceiptInfo recInfo = ReadReceiptInfo(recHeader.Type, ptr.Bank, ptr.Address + Marshal.SizeOf(typeof(ReceiptHeader)));
                    return new Receipt_1_0_35(recHeader, recInfo, readFlashHelper, new NextItem(ptr, 22));
                }

                protected ReceiptHeader ReadReceiptHeader(NextItem ptr)
                {
                    return (ReceiptHeader) readFlashHelper.ReadFlash(ptr.Bank, ptr.Address, typeof(ReceiptHeader));
                }

                /// <summary>
                /// Picks the marshalled info type from the receipt type. Document and sale kinds
                /// use ReceiptInfoDoc only when the masked flags equal FROM_FNO or OLD. Z and X
                /// reports use ReceiptInfoRep. Everything else, including sale kinds with other
                /// flag values, is read as a plain ReceiptInfo.
                /// </summary>
                protected ReceiptInfo ReadReceiptInfo(ReceiptType rec_type, int bank, int address)
                {
                    Type rec_info_type = typeof(ReceiptInfo);
                    
                    switch (rec_type.Type)
                    {
                        case ReceiptTypeEnum.RECEIPT_TYPE_DOC_ONLY:
                        case ReceiptTypeEnum.RECEIPT_TYPE_DOC_NALOG:
                        case ReceiptTypeEnum.RECEIPT_TYPE_SELL:
                        case ReceiptTypeEnum.RECEIPT_TYPE_INPUT:
                        case ReceiptTypeEnum.RECEIPT_TYPE_OUTPUT:
                        case ReceiptTypeEnum.RECEIPT_TYPE_SELL_ADD:
                        case ReceiptTypeEnum.RECEIPT_TYPE_SELL_ALT:
                            // Masks the type flags with RECEIPT_TYPE_FLAGS_FROM_CTO and narrows
                            // the result to a byte before comparing it with ReceiptFlagsEnum
                            // values.
                            ReceiptFlagsEnum flags = (ReceiptFlagsEnum)(byte)((ReceiptTypeFlagsEnum)rec_type.Flags & ReceiptTypeFlagsEnum.RECEIPT_TYPE_FLAGS_FROM_CTO);
                            if (flags == ReceiptFlagsEnum.RECEIPT_TYPE_FLAGS_FROM_FNO || flags == ReceiptFlagsEnum.RECEIPT_TYPE_FLAGS_OLD)
                                rec_info_type = typeof(ReceiptInfoDoc);
                            break;
                        case ReceiptTypeEnum.RECEIPT_TYPE_REPORT_Z:
                        case ReceiptTypeEnum.RECEIPT_TYPE_REPORT_X:
                            rec_info_type = typeof(ReceiptInfoRep);
                            break;
                        default:
                            break;
                    }

                    return (ReceiptInfo)readFlashHelper.ReadFlash(bank, address, rec_info_type);
                }
            }

            /// <summary>
            /// Read once on the first Header access and kept afterwards.
            /// </summary>
            private ShiftHeader shiftHeader;

            private ReadFlashHelper readFlashHelper;
            
            /// <summary>
            /// Created on first access to Receipts; ReadFrom clears it so receipts are reread from
            /// the new data.
            /// </summary>
            private ReceiptCollection_1_0_35 receiptCollection;
            
            /// <summary>
            /// The PLU collection goes into the static Journal.pluCollection, so every Journal
            /// instance shares the last one passed in.
            /// </summary>
            public Journal_1_0_35(ReadFlashHelper readFlashHelper, PluCollection pluCollection)
            {
                this.readFlashHelper = readFlashHelper;
                Journal.pluCollection = pluCollection;
            }

            /// <summary>
            /// Enumerating Receipts to the end reads and stores every receipt; the empty loop body
            /// exists only for that side effect.
            /// </summary>
            public override void Read()
            {
                foreach (Receipt rec in Receipts)
                {
                }
            }

            /// <summary>
            /// The shift header is the first structure in the flash copy, at offset 0 of the
            /// ReadFlashHelper stream (bank 3, address 32 KB).
            /// </summary>
            public override ShiftHeader Header
            {
                get
                {
                    if (shiftHeader == null)
                        shiftHeader = (ShiftHeader)readFlashHelper.ReadFlash(3, 32 * 1024, typeof(ShiftHeader));
                    return shiftHeader;
                }
            }

            public override ReceiptCollection Receipts
            {
                get
                {
                    if (receiptCollection == null)
                        receiptCollection = new ReceiptCollection_1_0_35(readFlashHelper);
                    return receiptCollection;
                }
            }

            /// <summary>
            /// Writes only the bytes ReadFlashHelper has fetched so far, not the whole flash.
            /// </summary>
            public override void WriteTo(Stream stream)
            {
                readFlashHelper.WriteTo(stream);
            }

            /// <summary>
            /// Receipts are cleared first so the next enumeration rereads them from the loaded
            /// bytes. Then ReadFlashHelper replaces its stream with the contents of this stream.
            /// </summary>
            public override void ReadFrom(Stream stream)
            {
                Receipts.Clear();
                readFlashHelper.ReadFrom(stream);
                // An empty property name signals that every property may have changed.
                NotifyPropertyChanged(String.Empty);
            }

            /// <summary>
            /// Reads one whole 32 KB window of the given bank through the cache and returns its
            /// bytes; bCount, nOffset and what are passed on to the read delegate.
            /// </summary>
            protected virtual byte[] ReadPage(int bank, int bCount, ref int nOffset, string what)
            {
                JournalPage page = (JournalPage)readFlashHelper.ReadFlash(bank, 32 * 1024, typeof(JournalPage), bCount, ref nOffset, what);
                return page.Buffer;
            }
        }

        /// <summary>
        /// PLU table stored in flash pages. Properties hold the record count, the index pages list
        /// which records pages are needed, and the records pages hold the PLU entries. Loading runs
        /// Records, then Index, then Properties, each built once on first use; writing goes through
        /// SaveGoods and the WritePage delegate.
        /// </summary>
        protected class PluCollection_1_0_35 : PluCollection
        {
            /// <summary>
            /// Reads a page by index and marshals it as page_type. nPageOffset selects a position
            /// inside the page; bCount, nOffset and what are passed along for progress reporting.
            /// </summary>
            public delegate object ReadPageDelegate(ushort page_index, Type page_type, int nPageOffset, int bCount, ref int nOffset, string what);

            public delegate void WritePageDelegate(ushort page_index, object value, int nPageOffset, int bCount, ref int nOffset, string what);

            private ReadPageDelegate ReadPage;

            private WritePageDelegate WritePage;
            
            /// <summary>
            /// Loaded records keyed by barcode, for the string indexer and duplicate checks.
            /// </summary>
            private Dictionary<string, PluRecordInt> hashTable;

            /// <summary>
            /// Records read directly from pages by raw index, created on first use and emptied by
            /// ClearRawCache after each change.
            /// </summary>
            private Dictionary<ushort, PluRecordInt> pluRawCache;

            /// <summary>
            /// Page indexes found to have no free slot; Allocate skips them when scanning flash.
            /// </summary>
            private List<int> fullPagesList;

            public PluCollection_1_0_35(ReadPageDelegate ReadPage, WritePageDelegate WritePage)
            {
                this.WritePage = WritePage;
                this.ReadPage = ReadPage;

                hashTable = new Dictionary<string, PluRecordInt>();
                fullPagesList = new List<int>();
            }

            /// <summary>
            /// Called after every change to the loaded set, so GetRawPluRecord does not return a
            /// record read before the change.
            /// </summary>
            internal void ClearRawCache()
            {
                if (pluRawCache != null)
                    pluRawCache.Clear();
            }

            /// <summary>
            /// Loaded records are searched first by RawIndex with a linear scan. If none matches,
            /// the raw cache is checked, and only then is the records page read from flash and the
            /// record cached.
            /// </summary>
            public override PluRecord GetRawPluRecord(UInt16 index)
            {
                if (pluRawCache == null)
                    pluRawCache = new Dictionary<ushort, PluRecordInt>();
                
                PluRecordInt pr;

                foreach(PluRecordInt v in hashTable.Values)
                    if (v.RawIndex == index)
                        return v;
                
                if (!pluRawCache.TryGetValue(index, out pr))
                {
                    UInt16 sRawIndex = RecordsPage.GetPage(index);
                    int nOffset = 0;
                    RecordsPageDescriptor page = new RecordsPageDescriptor((int)RecordsPage.GetOffset(sRawIndex), (RecordsPage)ReadPage(RecordsPage.GetOffset(sRawIndex), typeof(RecordsPage), 0, 0, ref nOffset, String.Empty));
                    // The record sits in slot index % 8 of its page; raw index 19, for example, is
                    // slot 3.
                    pr = (PluRecordInt)(page[index % 8]);
                    pluRawCache.Add(index, pr);
                }
                
                return pr;
            }

            /// <summary>
            /// Sets the stored record count to the current Count, then writes the goods index from
            /// GetGoodsIndex into the index pages in order. Existing pages are filled first, and
            /// further pages are read and appended only while entries remain. For example, 10
            /// entries with two loaded pages of length 4 fill both and take 2 slots of a third
            /// page.
            /// </summary>
            protected override void SaveGoods()
            {
                Properties.RecordCount = this.Count;

                UInt16[] Goods = GetGoodsIndex();

                int nGood = 0;
                
                // Index
                foreach (IndexPageDescriptor pd in Index)
                {
                    for (int nIndex = 0; nIndex < pd.Length; nIndex++)
                    {
                        if (nGood >= Goods.Length)
                            break;
                        pd[nIndex] = Goods[nGood++];
                    }

                    if (nGood >= Goods.Length)
                        break;
                }

                // Each extra index page is read from the position IndexPage.GetOffset gives for
                // the current page count, so pages are appended consecutively.
                while (nGood < Goods.Length)
                {
                    int nOffset = 0;
                    IndexPageDescriptor pd = new IndexPageDescriptor(IndexPage.GetOffset(indexParser.Count), (IndexPage)ReadPage((UInt16)(IndexPage.GetOffset(indexParser.Count)), typeof(IndexPage), 0, 0, ref nOffset, String.Empty));
                    for (int nIndex = 0; nIndex < pd.Length; nIndex++)
                    {
                        if (nGood >= Goods.Length)
                            break;
                        pd[nIndex] = Goods[nGood++];
                    }
                    indexParser.Add(pd);
                }

                // The raw cache is cleared before base.SaveGoods runs.
                this.ClearRawCache();                

                base.SaveGoods();
            }
            
            /// <summary>
            /// Writes only property pages marked Invalidate, each as its own transfer with no
            /// progress total.
            /// </summary>
            private void WriteProperties()
            {
                // Properties
                foreach (PropertiesPageDescriptor pd in Properties)
                {
                    int nOffset = 0;
                    if (pd.Invalidate)
                        WritePage((UInt16)pd.PageIndex, pd.PageData, pd.PageOffset, 0, ref nOffset, String.Empty);
                }
            }

            /// <summary>
            /// Order matters: SaveGoods first updates the record count and index pages, then the
            /// changed records pages, the index pages and the property pages are written.
            /// </summary>
            public override void Write()
            {
                SaveGoods();
                
                // Records
                int bCount = Records.InvalidPageCount * Marshal.SizeOf(typeof(RecordsPage));
                int nOffset = 0;
                // All records pages share one running nOffset against a total of InvalidPageCount
                // pages, so progress covers just the pages being written. Each page's Invalidate
                // is reset once it is written.
                foreach (RecordsPageDescriptor pd in Records)
                {
                    if (pd.Invalidate)
                    {
                        WritePage((UInt16)pd.PageIndex, pd.PageData, pd.PageOffset, bCount, ref nOffset, Resources.IDS_WRITING_PLU);
                        pd.Invalidate = false;
                    }
                }

                // Index
                bCount = Index.Count * Marshal.SizeOf(typeof(IndexPage));
                // The index progress total counts every index page, while only pages marked
                // Invalidate are written.
                nOffset = 0;
                foreach (IndexPageDescriptor pd in Index)
                {
                    if (pd.Invalidate)
                        WritePage((UInt16)pd.PageIndex, pd.PageData, pd.PageOffset, bCount, ref nOffset, Resources.IDS_WRITING_PLU_INDEX);
                }

                WriteProperties();
            }

            /// <summary>
            /// Reads each listed records page into a descriptor. The running nOffset against a
            /// total of pages.Length pages reports progress across the whole load.
            /// </summary>
            protected override RecordsParser BuildRecords(UInt16[] pages)
            {
                RecordsParser parser = new RecordsParser();
                int bCount = pages.Length * Marshal.SizeOf(typeof(RecordsPage));
                int nOffset = 0;

                foreach (UInt16 v in pages)
                {
                    RecordsPageDescriptor pd = new RecordsPageDescriptor((int)RecordsPage.GetOffset(v), (RecordsPage)ReadPage(RecordsPage.GetOffset(v), typeof(RecordsPage), 0, bCount, ref nOffset, Resources.IDS_READING_PLU));
                    parser.Add(pd);
                }

                return parser;
            }

            /// <summary>
            /// On first access, builds the records pages the index asks for, refills InnerList from
            /// them and registers every record in hashTable. Since Index reads Properties, this one
            /// access loads all three page kinds.
            /// </summary>
            protected override RecordsParser Records
            {
                get
                {
                    if (recordsParser == null)
                    {
                        RecordsParser parser = BuildRecords(Index.RequiredRecordsPageList);

                        InnerList.Clear();
                        InnerList.AddRange(parser.Records);

                        // Dictionary.Add throws if two loaded records share a barcode, and the
                        // parser is then never stored.
                        foreach (PluRecordInt v in InnerList)
                            hashTable.Add(((PluRecord)v).BarCode, (PluRecordInt)v);

                        // Publishes the finished parser to recordsParser with an atomic exchange.
                        Interlocked.Exchange<RecordsParser>(ref this.recordsParser, parser);
                    }
                    
                    return recordsParser;
                }
            }

            /// <summary>
            /// Reads as many index pages as IndexParser.RequiredPageCount gives for RecordCount,
            /// one after another from IndexPage.GetOffset(0). The local bCount is the running
            /// progress position, and RequiredByteCount is the total.
            /// </summary>
            protected override IndexParser BuildIndex(int RecordCount)
            {
                IndexParser indexParser = new IndexParser();
                int bCount = 0;
                int RequiredPageCount = IndexParser.RequiredPageCount(RecordCount);
                int RequiredByteCount = IndexParser.RequiredByteCount(RecordCount);

                for (int nIndexPage = 0; nIndexPage < RequiredPageCount; nIndexPage++)
                {
                    IndexPageDescriptor pd = new IndexPageDescriptor(IndexPage.GetOffset(nIndexPage), (IndexPage)ReadPage((UInt16)(IndexPage.GetOffset(nIndexPage)), typeof(IndexPage), 0, RequiredByteCount, ref bCount, Resources.IDS_READING_PLU_INDEX));
                    indexParser.Add(pd);
                }
                indexParser.RecordCount = RecordCount;

                return indexParser;
            }

            /// <summary>
            /// Built on first access from Properties.RecordCount, so reading Index also loads the
            /// property page.
            /// </summary>
            protected override IndexParser Index
            {
                get
                {
                    if (this.indexParser == null)
                        Interlocked.Exchange<IndexParser>(ref this.indexParser, BuildIndex(Properties.RecordCount));
                    return this.indexParser;
                }
            }

            /// <summary>
            /// The property data is the single page at index 4094, read as a PropertiesPage and
            /// converted to its descriptor.
            /// </summary>
            protected override PropertyParser BuildProperties()
            {
                PropertyParser propertyParser = new PropertyParser();
                int pPageBCount = 0;
                PropertiesPageDescriptor pPageDescriptor = (PropertiesPageDescriptor)(PropertiesPage)ReadPage((UInt16)4094, typeof(PropertiesPage), 0, 0, ref pPageBCount, String.Empty);
                propertyParser.Add(pPageDescriptor);
                return propertyParser;
            }

            protected override PropertyParser Properties
            {
                get
                {
                    if (propertyParser == null)
                        Interlocked.Exchange<PropertyParser>(ref propertyParser, BuildProperties());
                    return propertyParser;
                }
            }

            /// <summary>
            /// Tries every loaded records page first. If none has a free slot, pages from
            /// RecordsPage.GetOffset(0) up to but not including GetOffset(1280) are read one at a
            /// time, skipping those in fullPagesList. The first page that yields a slot is added to
            /// Records. Returns null when no page has room.
            /// </summary>
            public override PluRecord Allocate()
            {
                foreach (RecordsPageDescriptor v in Records)
                {
                    PluRecord pr = v.Allocate();
                    if (pr != null)
                        return pr;

                    if (!fullPagesList.Contains(v.PageIndex))
                        fullPagesList.Add(v.PageIndex);
                }

                int bCount = 0;
                // Progress total: the pages still worth searching. With 3 full pages this is (1280
                // - 3) RecordsPage sizes. Here the local named nOffset holds that total and the
                // local named bCount the running position, the reverse of the delegate's parameter
                // names.
                int nOffset = (1280 - fullPagesList.Count) * Marshal.SizeOf(typeof(RecordsPage));
                
                for (int nPage = RecordsPage.GetOffset(0); nPage < RecordsPage.GetOffset(1280); nPage++)
                {
                    if (!fullPagesList.Contains(nPage))
                    {
                        RecordsPageDescriptor pd = new RecordsPageDescriptor(nPage, (RecordsPage)ReadPage((UInt16)(nPage), typeof(RecordsPage), 0, nOffset, ref bCount, Resources.IDS_SEARCH_PLU_RECORD));
                        PluRecord pr = pd.Allocate();
                        if (pr != null)
                        {
                            // Adding the newly read page to Records makes a later Write save it
                            // once it is marked Invalidate.
                            Records.Add(pd);
                            return pr;
                        }
                        else if (!fullPagesList.Contains(pd.PageIndex))
                            fullPagesList.Add(pd.PageIndex);
                    }
                }

                return null;
            }

            /// <summary>
            /// Accepts only PluRecordInt; any other PluRecord is ignored without error. A barcode
            /// already loaded throws before anything changes. Otherwise the record is made
            /// read-only, stored into its slot in its page, registered by barcode and added to the
            /// list.
            /// </summary>
            public override void Add(PluRecord item)
            {
                if (item is PluRecordInt)
                {
                    foreach (PluRecord r in InnerList)
                        if (r.BarCode == item.BarCode)
                            throw new Exception(String.Format(Resources.IDS_RECORD_ALREADY_EXISTS, item.BarCode));

                    PluRecordInt pr = (PluRecordInt) item;
                    pr.ReadOnly = true;
                    // Writing the record into pr.Page at pr.Index puts it into the page data that
                    // Write later saves.
                    pr.Page[pr.Index] = item;

                    hashTable.Add(pr.BarCode, pr);

                    base.Add(item);
                    ClearRawCache();
                    NotifyPropertyChanged(String.Empty);
                }
            }

            /// <summary>
            /// Acts only on a PluRecordInt whose barcode is in hashTable, and returns false
            /// otherwise. After the base list removes it, the slot status becomes
            /// RECORD_STATUS_UNKNOWN, and the barcode, the page's entry in fullPagesList and the
            /// raw cache are dropped.
            /// </summary>
            public override Boolean Remove(PluRecord item)
            {
                if (item is PluRecordInt && hashTable.ContainsKey(item.BarCode))
                {
                    PluRecordInt pr = hashTable[item.BarCode];
                    if (base.Remove(item))
                    {
                        // The status change is made on the record stored under the barcode, which
                        // may be a different object from the item passed in.
                        pr.SetStatus(SpareStruct.STATUS.RECORD_STATUS_UNKNOWN);

                        hashTable.Remove(item.BarCode);
                        fullPagesList.Remove((int)RecordsPage.GetPage((UInt16)pr.Page.PageIndex));
                        ClearRawCache();
                        NotifyPropertyChanged(String.Empty);
                        return true;
                    }
                }
                return false;
            }

            /// <summary>
            /// Every loaded record's slot status is set to RECORD_STATUS_UNKNOWN before the list is
            /// emptied, so the page data marks them unused too.
            /// </summary>
            public override void Clear()
            {
                foreach (PluRecordInt pr in InnerList)
                {
                    pr.SetStatus(SpareStruct.STATUS.RECORD_STATUS_UNKNOWN);
                }

                base.Clear();

                hashTable.Clear();
                fullPagesList.Clear();
                ClearRawCache();

                NotifyPropertyChanged(String.Empty);
            }

            /// <summary>
            /// Barcodes are left-padded with zeros to 13 characters before lookup, so "123" finds
            /// the record stored as "0000000000123". Returns null when absent; a null barcode
            /// throws in PadLeft.
            /// </summary>
            public override PluRecord this[String barcode]
            {
                get
                {
                    barcode = barcode.PadLeft(13,'0');

                    if (hashTable.ContainsKey(barcode))
                        return hashTable[barcode];
                    return null;
                }
            }
            
            /// <summary>
            /// Reads the SpareStruct at page offset 512 of each of the 1280 pages. Each page with
            /// at least one record flagged IsZReport is read whole as a RecordsPage and listed. One
            /// nOffset runs across all reads against a total of 1280 SpareStruct sizes.
            /// </summary>
            protected virtual List<RecordsPageDescriptor> GetZReportPageList()
            {
                int bCount = 1280 * Marshal.SizeOf(typeof(SpareStruct));
                int nOffset = 0;
                List<RecordsPageDescriptor> list = new List<RecordsPageDescriptor>();
                for (int nPage = 0; nPage < 1280; nPage++)
                {
                    SpareStruct ss = (SpareStruct)ReadPage((UInt16)(nPage), typeof(SpareStruct), 512, bCount, ref nOffset, Resources.IDS_READING_Z_REPORT_PAGE_LIST);

                    foreach (SpareStruct.RecordStatusStruct rss in ss.Status)
                    {
                        if (rss.IsZReport)
                        {
                            // The break stops at the first flagged status, so each page is listed
                            // once.
                            list.Add(new RecordsPageDescriptor(nPage, (RecordsPage)ReadPage((UInt16)(nPage), typeof(RecordsPage), 0, 0, ref nOffset, Resources.IDS_READING_Z_REPORT_PAGE_LIST)));
                            break;
                        }
                    }
                }

                return list;
            }

            /// <summary>
            /// Counts the pages marked Invalidate to set the progress total, then writes just those
            /// pages.
            /// </summary>
            protected virtual void SetZReportPageList(List<RecordsPageDescriptor> pdList)
            {
                int nRecordsPageInvalid = 0;
                foreach (RecordsPageDescriptor pd in pdList)
                    if (pd.Invalidate)
                        nRecordsPageInvalid++;

                int nOffset = 0;
                nRecordsPageInvalid *= Marshal.SizeOf(typeof(RecordsPage));
                foreach (RecordsPageDescriptor pd in pdList)
                {
                    if (pd.Invalidate)
                    {
                        WritePage((UInt16)pd.PageIndex, pd.PageData, pd.PageOffset, nRecordsPageInvalid, ref nOffset, Resources.IDS_WRITING_PLU);
                    }
                }
            }

            /// <summary>
            /// For each slot flagged IsZReport, a PluRecordInt is created from the slot and
            /// returned. Afterwards the flag is cleared, pr_sell_total and pr_sell_count are set to
            /// zero, and the page is marked Invalidate.
            /// </summary>
            protected virtual List<PluRecord> GetZReportData(List<RecordsPageDescriptor> pdList)
            {
                List<PluRecord> list = new List<PluRecord>();

                foreach (RecordsPageDescriptor pd in pdList)
                {
                    for (int nIndex = 0; nIndex < pd.PageData.Records.Length; nIndex++)
                    {
                        if (pd.PageData.Spare.Status[nIndex].IsZReport)
                        {
                            // The record object is created before the counters below are reset.
                            PluRecordInt pr = new PluRecordInt(pd.PageData.Records[nIndex], pd, pd.PageData.Spare.Status[nIndex].Status, nIndex);
                            list.Add(pr);

                            pd.PageData.Spare.Status[nIndex].IsZReport = false;
                            pd.PageData.Records[nIndex].pr_sell_total = new bcd_uint(0);
                            pd.PageData.Records[nIndex].pr_sell_count = new bcd_float(0, 4);
                            pd.Invalidate = true;
                        }
                    }
                }

                return list;
            }

            /// <summary>
            /// Order matters: find flagged pages, extract and reset their counters, write the
            /// changed pages back, then bump ZReportNum and write the property pages. Once this has
            /// run, the flags are cleared in flash and the same records are not reported again.
            /// </summary>
            public override List<PluRecord> ZReport()
            {
                List<RecordsPageDescriptor> pdList = GetZReportPageList();
                List<PluRecord> prList = GetZReportData(pdList);
                SetZReportPageList(pdList);
                Properties.ZReportNum++;

                WriteProperties();

                return prList;
            }
        }

        /// <summary>
        /// Property-grid wrapper over one OptionsStorage. Each property reads or writes a field of
        /// the stored struct and raises a change notice with its own name.
        /// </summary>
        public class OptionsBase_1_0_35 : Options
        {
            /// <summary>
            /// A struct held in a field, so setters change this instance's copy in place.
            /// </summary>
            private OptionsStorage storage;

            public OptionsBase_1_0_35(OptionsStorage storage)
            {
                this.storage = storage;
            }

            /// <summary>
            /// Returns the storage boxed as object; SetOptions sends it as the request payload.
            /// </summary>
            public override object GetStorage()
            {
                return storage;
            }
            
            /// <summary>
            /// DisplayName and PropertyOrder set the label and order in the grid. AccessLevel tags
            /// which access class may read the item.
            /// </summary>
            [AccessLevel(AccessLevel.READ_SYS_ADM)]
            [PropertyOrder(100)]
            [DisplayName("10. Системные опции")]
            [Description("Редактирование системных опций ККМ.")]
            public SYSTEM_OPTIONS SystemOptions
            {
                get
                {
                    return storage.system_options;
                }
                set
                {
                    storage.system_options = (SYSTEM_OPTIONS)value;
                    NotifyPropertyChanged("SystemOptions");
                }
            }

            [TypeConverter(typeof(ObjectToEmptyStringConverter))]
            [Editor(typeof(KeyboardEditor), typeof(UITypeEditor))]
            [AccessLevel(AccessLevel.READ_SRV_ADM)]
            [Description("Программирование функций клавиатуры.")]
            [PropertyOrder(110)]
            [DisplayName("11. Клавиатура")]
            public KEYBOARD Keyboard
            {
                get
                {
                    return storage.keyboard;
                }
                set
                {
                    storage.keyboard = (KEYBOARD)value;
                    NotifyPropertyChanged("Keyboard");
                }
            }

            [PropertyOrder(20)]
            [Editor(typeof(ArrayEditor), typeof(UITypeEditor))]
            [AccessLevel(AccessLevel.READ_SYS_ADM)]
            [Description("Редактирование свойств пользователей ККМ.")]
            [DisplayName("2. Пользователи")]
            [TypeConverter(typeof(ArrayToEmptyStringConverter))]
            public override USER[] Users
            {
                get
                {
                    return storage.users;
                }
                set
                {
                    storage.users = (USER[])value;
                    NotifyPropertyChanged("Users");
                }
            }

            [AccessLevel(AccessLevel.READ_SRV_ADM)]
            [PropertyOrder(140)]
            [DisplayName("14. Сотрудник ЦТО")]
            [Description("Редактирование свойств сотрудника ЦТО.")]
            public override CTO_USER CtoUser
            {
                get
                {
                    return storage.cto_user;
                }
                set
                {
                    storage.cto_user = (CTO_USER)value;
                    NotifyPropertyChanged("CtoUser");
                }
            }

            [Editor(typeof(HeaderLinesEditor), typeof(UITypeEditor))]
            [PropertyOrder(80)]
            [TypeConverter(typeof(ObjectToEmptyStringConverter))]
            [DisplayName("8. Заголовок чека")]
            [Description("Редактирование заголовка.")]
            [AccessLevel(AccessLevel.READ_SYS_ADM)]
            public HEADER_LINES Header
            {
                get
                {
                    return storage.header_lines;
                }
                set
                {
                    storage.header_lines = (HEADER_LINES)value;
                    NotifyPropertyChanged("Header");
                }
            }

            [AccessLevel(AccessLevel.READ_SYS_ADM)]
            [Description("Редактирование рекламного текста.")]
            [Editor(typeof(HeaderLinesEditor), typeof(UITypeEditor))]
            [DisplayName("8. Трейлер чека")]
            [PropertyOrder(81)]
            [TypeConverter(typeof(ObjectToEmptyStringConverter))]
            public HEADER_LINES Trailer
            {
                get
                {
                    return storage.trailer_lines;
                }
                set
                {
                    storage.trailer_lines = (HEADER_LINES)value;
                    NotifyPropertyChanged("Trailer");
                }
            }

            [Editor(typeof(ArrayEditor), typeof(UITypeEditor))]
            [AccessLevel(AccessLevel.READ_SYS_ADM)]
            [TypeConverter(typeof(ArrayToEmptyStringConverter))]
            [Description("Редактирование налоговых ставок.")]
            [PropertyOrder(40)]
            [DisplayName("4. Налоги")]
            public NALOG[] Nalogs
            {
                get
                {
                    return storage.nalogs;
                }
                set
                {
                    storage.nalogs = (NALOG[])value;
                    NotifyPropertyChanged("Nalogs");
                }
            }

            [Description("Редактирование свойств отделов.")]
            [AccessLevel(AccessLevel.READ_SYS_ADM)]
            [DisplayName("5. Отделы")]
            [PropertyOrder(50)]
            [TypeConverter(typeof(ArrayToEmptyStringConverter))]
            [Editor(typeof(ArrayEditor), typeof(UITypeEditor))]
            public DEPARTMENT[] Departments
            {
                get
                {
                    return storage.departments;
                }
                set
                {
                    storage.departments = (DEPARTMENT[])value;
                    NotifyPropertyChanged("Departments");
                }
            }

            [PropertyOrder(30)]
            [TypeConverter(typeof(ArrayToEmptyStringConverter))]
            [AccessLevel(AccessLevel.READ_SYS_ADM)]
            [DisplayName("3. Скидки/Наценки")]
            [Description("Редактирование фиксированных скидок/наценок.")]
            [Editor(typeof(ArrayEditor), typeof(UITypeEditor))]
            public ADJUSTMENT[] Adjustments
            {
                get
                {
                    return storage.adjustments;
                }
                set
                {
                    storage.adjustments = (ADJUSTMENT[])value;
                    NotifyPropertyChanged("Adjustments");
                }
            }

            [DisplayName("12. COM-порты")]
            [AccessLevel(AccessLevel.READ_SRV_ADM)]
            [Description("Редактирование настроек COM портов.")]
            [PropertyOrder(120)]
            [TypeConverter(typeof(ArrayToEmptyStringConverter))]
            [Editor(typeof(ArrayEditor), typeof(UITypeEditor))]
            public UART[] Uarts
            {
                get
                {
                    return storage.uarts;
                }
                set
                {
                    storage.uarts = (UART[])value;
                    NotifyPropertyChanged("Uarts");
                }
            }

            [AccessLevel(AccessLevel.READ_SYS_ADM)]
            [TypeConverter(typeof(ArrayToEmptyStringConverter))]
            [Editor(typeof(ArrayEditor), typeof(UITypeEditor))]
            [DisplayName("9. Виды оплат")]
            [PropertyOrder(90)]
            [Description("Редактирование типов оплат.")]
            public PAY[] PayTypes
            {
                get
                {
                    return storage.pays;
                }
                set
                {
                    storage.pays = (PAY[])value;
                    NotifyPropertyChanged("PayTypes");
                }
            }

            /// <summary>
            /// Serialises the storage to a SOAP file with XmlUtil.ToSoap.
            /// </summary>
            public override void Save(string file_path)
            {
                XmlUtil.ToSoap(storage, file_path);
            }

            /// <summary>
            /// Loads a SOAP file through GenericOptionsBinder. An OptionsStorage is taken as is. An
            /// OptionsStorage_1_0_42 or OptionsStorage_1_0_43 is taken only if the user answers
            /// Yes, and is then converted by the implicit operators, which drop fields this struct
            /// lacks. Any other type, or a declined prompt, leaves the storage unchanged.
            /// </summary>
            public override void Restore(string file_path, String password)
            {
                object ret;
                try
                {
                    // Any failure while reading shows an error box and returns at once, so
                    // base.Restore is not reached.
                    ret = XmlUtil.SoapToFromFile(file_path, new GenericOptionsBinder());
                }
                catch
                {
                    MessageBox.Show("Версия файла не поддерживается.", "Ошибка.", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }

                if (ret.GetType() == typeof(OptionsStorage))
                    storage = (OptionsStorage)ret;
                else if (ret.GetType() == typeof(alpha400Net_1_0_42.OptionsStorage_1_0_42))
                {
                    if (MessageBox.Show("Загружаемый файл более поздней версии.\nНекоторые поля будут проигнорированы.\nПродолжить?", "Предупреждение.", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) == DialogResult.Yes)
                        storage = (OptionsStorage)(alpha400Net_1_0_42.OptionsStorage_1_0_42)ret;
                }
                else if (ret.GetType() == typeof(alpha400Net_1_0_43.OptionsStorage_1_0_43))
                {
                    if (MessageBox.Show("Загружаемый файл более поздней версии.\nНекоторые поля будут проигнорированы.\nПродолжить?", "Предупреждение.", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) == DialogResult.Yes)
                        storage = (OptionsStorage)(alpha400Net_1_0_43.OptionsStorage_1_0_43)ret;
                }
                else
                    MessageBox.Show("Версия файла не поддерживается.", "Ошибка.", MessageBoxButtons.OK, MessageBoxIcon.Error);

                // base.Restore runs for every result that got past deserialisation, including a
                // declined prompt or an unsupported type.
                base.Restore(file_path, password);
                
                NotifyPropertyChanged(String.Empty);
            }
        }

        /// <summary>
        /// Sequential with Pack = 1 and Size = 8 KB, so the marshalled struct is exactly the byte
        /// block read and written as options. Field order is the byte layout, and Serializable lets
        /// it travel through the SOAP files.
        /// </summary>
        [Serializable]
        [StructLayout(LayoutKind.Sequential, Pack = 1, Size = 8 * 1024)]
        public struct OptionsStorage
        {
            /// <summary>
            /// Nine raw bytes at the start of the block; they are carried through the conversions
            /// without interpretation.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 9, ArraySubType = UnmanagedType.U1)]
            public byte[] system_data;
            public KEYBOARD keyboard;
            public SYSTEM_OPTIONS system_options;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
            public USER[] users;
            public CTO_USER cto_user;
            public HEADER_LINES header_lines;
            public HEADER_LINES trailer_lines;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
            public NALOG[] nalogs;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 100)]
            public DEPARTMENT[] departments;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
            public ADJUSTMENT[] adjustments;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
            public UART[] uarts;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 6)]
            public PAY[] pays;
            /// <summary>
            /// The *_default fields keep a second set of keyboard, system options, users and CTO
            /// user after the live values.
            /// </summary>
            public KEYBOARD keyboard_default;         
            public SYSTEM_OPTIONS system_options_default;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
            public USER[] users_default;

            public CTO_USER cto_user_default;

            /// <summary>
            /// Copies all sixteen fields of this struct by name from an OptionsStorage_1_0_42; any
            /// extra source fields are dropped. Array fields are reference types, so the result
            /// shares those arrays with the source.
            /// </summary>
            static public implicit operator OptionsStorage(alpha400Net_1_0_42.OptionsStorage_1_0_42 storage)
            {
                OptionsStorage storage_35 = new OptionsStorage();

                storage_35.adjustments = storage.adjustments;
                storage_35.cto_user = storage.cto_user;
                storage_35.cto_user_default = storage.cto_user_default;
                storage_35.departments = storage.departments;
                storage_35.header_lines = storage.header_lines;
                storage_35.keyboard = storage.keyboard;
                storage_35.keyboard_default = storage.keyboard_default;
                storage_35.nalogs = storage.nalogs;
                storage_35.pays = storage.pays;
                storage_35.system_data = storage.system_data;
                storage_35.system_options = storage.system_options;
                storage_35.system_options_default = storage.system_options_default;
                storage_35.trailer_lines = storage.trailer_lines;
                storage_35.uarts = storage.uarts;
                storage_35.users = storage.users;
                storage_35.users_default = storage.users_default;

                return storage_35;
            }

            /// <summary>
            /// Same field-by-field copy for an OptionsStorage_1_0_43, with the same sharing of
            /// arrays.
            /// </summary>
            static public implicit operator OptionsStorage(alpha400Net_1_0_43.OptionsStorage_1_0_43 storage)
            {
                OptionsStorage storage_35 = new OptionsStorage();

                storage_35.adjustments = storage.adjustments;
                storage_35.cto_user = storage.cto_user;
                storage_35.cto_user_default = storage.cto_user_default;
                storage_35.departments = storage.departments;
                storage_35.header_lines = storage.header_lines;
                storage_35.keyboard = storage.keyboard;
                storage_35.keyboard_default = storage.keyboard_default;
                storage_35.nalogs = storage.nalogs;
                storage_35.pays = storage.pays;
                storage_35.system_data = storage.system_data;
                storage_35.system_options = storage.system_options;
                storage_35.system_options_default = storage.system_options_default;
                storage_35.trailer_lines = storage.trailer_lines;
                storage_35.uarts = storage.uarts;
                storage_35.users = storage.users;
                storage_35.users_default = storage.users_default;

                return storage_35;
            }
        }

        /// <summary>
        /// 8192 raw bytes laid out to match the options block, used by DumpOptions to save it
        /// without interpretation.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1, Size = 8192)]
        public struct OptionsDump
        {
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8192)]
            byte[] buffer;

            public byte[] Buffer
            {
                get { return buffer; }
            }
        }

        /// <summary>
        /// Signature of the parameterless operations the worker runs directly, such as GetOptions,
        /// GetPLU, GetJournal and GetPLURecord.
        /// </summary>
        public delegate object GetDelegate();

        /// <summary>
        /// Signature of operations that take their arguments as one object array, wrapped in
        /// SetMethodHelper.
        /// </summary>
        public delegate object SetDelegate(params object[] arglist);

        public delegate PluCollection LoadPLUDelegate(object[] arglist);
        
        /// <summary>
        /// Keeps a copy of flash in memory. Bank 3 onward is laid end to end, each bank
        /// contributing its 32 KB window that starts at address 32 KB. Chunks of 4 KB are fetched
        /// through the delegate only when a read reaches past the bytes already held. Reads never
        /// go back to the device for bytes already in the stream.
        /// </summary>
        protected class ReadFlashHelper
        {
            public delegate object ReadFlashDelegate(int bank, int address, Type ob_type, int bCount, ref int nOffset, string what);
            
            private ReadFlashDelegate readFlashDelegate;
            
            /// <summary>
            /// Grows only at its end. Its position in bytes is (bank - 3) * 32 KB + (address - 32
            /// KB).
            /// </summary>
            private MemoryStream stream;

            public const int BANK_SIZE = (32 * 1024);
            public const int FST_BANK  = 3;

            public const int BUFFER_SIZE = 4 * 1024;
            /// <summary>
            /// Addresses inside a bank start at BANK_BASE, so address - BANK_BASE is the offset
            /// within the bank.
            /// </summary>
            public const int BANK_BASE   = BANK_SIZE;

            public ReadFlashHelper(ReadFlashDelegate readFlashDelegate)
            {
                this.readFlashDelegate = readFlashDelegate;
                this.stream = new MemoryStream(BANK_SIZE);
            }

            /// <summary>
            /// Works out the stream position and the marshalled size of ob_type, appends 4 KB
            /// chunks until the stream covers both, then deserialises that many bytes from the
            /// position. Returns null when no delegate was supplied.
            /// </summary>
            public object ReadFlash(int bank, int address, Type ob_type, int bCount, ref int nOffset, string what)
            {
                if (readFlashDelegate != null)
                {
                    int Offset = Marshal.SizeOf(ob_type);
                    // For example, bank 3 at address 32 KB + 100 gives position 100, and bank 4 at
                    // address 32 KB gives position 32768.
                    int Pos = (bank - FST_BANK) * BANK_SIZE + (address - BANK_BASE);

                    while (stream.Length < Pos + Offset)
                    {
                        // Turns the current stream length into the next chunk's bank and address.
                        // At length 36864 that is bank 3 + 1 = 4 and address (36864 % 32768) +
                        // 32768 = 36864, the second 4 KB chunk of bank 4.
                        int pptr = (int)(Math.Floor((double)(stream.Length / BUFFER_SIZE) * BUFFER_SIZE) % BANK_SIZE) + BANK_BASE;
                        Bank bank_data = (Bank)readFlashDelegate(FST_BANK + (int)(stream.Length / BANK_SIZE), pptr, typeof(Bank), bCount, ref nOffset, what);

                        // Each fetched chunk is appended at the end, so the stream stays a
                        // contiguous image.
                        stream.Position = stream.Length;
                        stream.Write(bank_data.Buffer, 0, bank_data.Buffer.Length);
                    }

                    stream.Position = Pos;
                    byte[] rawData = new byte[Offset];
                    stream.Read(rawData, 0, Offset);
                    return RawDeserializeEx(rawData, ob_type);
                }
                return null;
            }

            /// <summary>
            /// Convenience overload with no progress total and an empty progress text.
            /// </summary>
            public object ReadFlash(int bank, int address, Type ob_type)
            {
                int nOffset = 0;
                return ReadFlash(bank, address, ob_type, 0, ref nOffset, String.Empty);
            }

            public void WriteTo(Stream stream)
            {
                this.stream.WriteTo(stream);
            }

            /// <summary>
            /// Replaces the cached image with every byte of the given stream; later reads past its
            /// end fetch from the device as usual.
            /// </summary>
            public void ReadFrom(Stream stream)
            {
                this.stream = new MemoryStream();

                for (int i = stream.ReadByte(); i != -1; i = stream.ReadByte())
                {
                    this.stream.WriteByte((byte)i);
                }
            }

            /// <summary>
            /// One 4 KB chunk as marshalled from the device.
            /// </summary>
            [StructLayout(LayoutKind.Sequential, Pack = 1)]
            private class Bank
            {
                [MarshalAs(UnmanagedType.ByValArray, SizeConst = BUFFER_SIZE)]
                private byte[] buffer;

                public byte[] Buffer
                {
                    get { return buffer; }
                }
            }
        }

        /// <summary>
        /// The last result that m_Worker_RunWorkerCompleted did not route into EcrOptions, EcrPLU
        /// or EcrJournal.
        /// </summary>
        private object asyncResult;

        /// <summary>
        /// Error from the last worker run, cleared when a run starts and set when it completes.
        /// </summary>
        private Exception asyncError;

        /// <summary>
        /// Reads and writes asyncResult through Interlocked.Exchange, because the worker's
        /// completion and the waiting callers both touch it.
        /// </summary>
        protected object AsyncResult
        {
            get
            {
                Object result = null;
                Interlocked.Exchange(ref result, this.asyncResult);
                return result;
            }
            set
            {
                Interlocked.Exchange(ref this.asyncResult, value);
            }
        }

        /// <summary>
        /// All background work in this class runs through m_Worker with these two handlers.
        /// </summary>
        public alpha400Net_1_0_35()
        {
            m_Worker.DoWork += new System.ComponentModel.DoWorkEventHandler(this.m_Worker_DoWork);
            m_Worker.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.m_Worker_RunWorkerCompleted);
        }

        /// <summary>
        /// Packs an operation with its arguments, so one worker argument can carry both; subclasses
        /// cast method back to its delegate type.
        /// </summary>
        protected abstract class MethodHelper
        {
            protected object method;

            protected object[] arglist;

            public MethodHelper(object method, object[] arglist)
            {
                this.method = method;
                this.arglist = arglist;
            }

            public abstract object InvokeMethod();
        }

        protected class SetMethodHelper : MethodHelper
        {
            public SetMethodHelper(SetDelegate method, object[] arglist)
                : base(method, arglist)
            {
            }

            public override object InvokeMethod()
            {
                return ((SetDelegate)method).Invoke(arglist);

            }
        }

        protected class LoadPLUMethodHelper : MethodHelper
        {
            public LoadPLUMethodHelper(LoadPLUDelegate method, object[] arglist)
                : base(method, arglist)
            {
            }

            public override object InvokeMethod()
            {
                return ((LoadPLUDelegate)method).Invoke(arglist);

            }
        }

        /// <summary>
        /// Tags placed on PLU records while importing a sheet: Old for records not yet matched by a
        /// row, Updated for matched ones, New for freshly allocated ones.
        /// </summary>
        private enum PluRecStatus
        {
            New,
            Old,
            Updated
        }

        private delegate void SaveToWorkSheetDelegate(xlsgen.IXlsWorksheet ws);

        /// <summary>
        /// Built from the serial number and firmware version that Open reads.
        /// </summary>
        public override String DeviceName
        {
            get
            {
                return String.Format(Resources.IDS_DEVICE_NAME, SerialNum, FwVersion);
            }
        }

        /// <summary>
        /// After the base connection opens, the serial number is read with a protected memory read
        /// and the firmware version from address 0x7FFC. Both fill the values DeviceName reports.
        /// </summary>
        public override void Open()
        {
            base.Open();

            A400K_SERIAL_NUMBER serNumber = (A400K_SERIAL_NUMBER)(object)Request(new EcrCMD_PROTECT_MEM_READ(0, 12), typeof(A400K_SERIAL_NUMBER), String.Empty);
            serialNumber = serNumber.Value;

            A400K_FIRMWARE_VERSION fwVersion = (A400K_FIRMWARE_VERSION)(object)Request(new EcrCMD_READ(0x7FFC, (ushort)Marshal.SizeOf(typeof(A400K_FIRMWARE_VERSION))), typeof(A400K_FIRMWARE_VERSION), String.Empty);
            this.fwVersion = fwVersion.Value;
        }

        /// <summary>
        /// Clears the previous error, then starts the worker. Every caller checks IsBusy first,
        /// because RunWorkerAsync throws while a run is in progress.
        /// </summary>
        protected void DoWork(Object argument)
        {
            asyncError = null;
            m_Worker.RunWorkerAsync(argument);
        }

        /// <summary>
        /// Runs on the worker thread. A GetDelegate is invoked directly and a MethodHelper through
        /// InvokeMethod, and the return value becomes e.Result. Exceptions reach
        /// m_Worker_RunWorkerCompleted as e.Error.
        /// </summary>
        private void m_Worker_DoWork(Object sender, DoWorkEventArgs e)
        {
            try
            {
                if (e.Argument is GetDelegate)
                {
                    GetDelegate setter = (GetDelegate)e.Argument;
                    e.Result = setter.Invoke();
                }

                if (e.Argument is MethodHelper)
                {
                    MethodHelper helper = (MethodHelper)e.Argument;
                    e.Result = helper.InvokeMethod();
                }
            }
            catch
            {
                throw;
            }
        }
        
        /// <summary>
        /// Starts reading options in the background and returns at once; the result arrives in
        /// EcrOptions. Nothing happens if the worker is busy.
        /// </summary>
        public override void ReadOptions()
        {
            if (!m_Worker.IsBusy)
            {
                DoWork(new GetDelegate(GetOptions));
            }
        }

        /// <summary>
        /// Writes the current EcrOptions in the background; ignored while the worker is busy.
        /// </summary>
        public override void WriteOptions()
        {
            if (!m_Worker.IsBusy)
            {
                SetDelegate setter = new SetDelegate(SetOptions);
                DoWork(new SetMethodHelper(setter, new Object[] { this.EcrOptions }));
            }
        }

        /// <summary>
        /// Reads the PLU table in the background; the collection becomes EcrPLU when the run
        /// completes.
        /// </summary>
        public override void ReadPLU()
        {
            if (!m_Worker.IsBusy)
            {
                DoWork(new GetDelegate(GetPLU));
            }
        }

        /// <summary>
        /// Writes EcrPLU back to the device in the background.
        /// </summary>
        public override void WritePLU()
        {
            if (!m_Worker.IsBusy)
            {
                SetDelegate setter = new SetDelegate(SetPLU);
                DoWork(new SetMethodHelper(setter, new Object[] { this.EcrPLU }));
            }
        }

        /// <summary>
        /// Imports a PLU sheet and waits for it. The returned collection becomes EcrPLU through the
        /// completion handler.
        /// </summary>
        public override void LoadPLU(String filename)
        {
            if (!m_Worker.IsBusy)
            {
                SetDelegate setter = new SetDelegate(LoadPLU);
                DoWork(new SetMethodHelper(setter, new Object[] { filename }));

                // Pumps window messages until the worker is idle, then rethrows any error the
                // completion handler stored.
                while (m_Worker.IsBusy)
                    Application.DoEvents();

                if (asyncError != null)
                    throw asyncError;
            }
        }

        /// <summary>
        /// Exports EcrPLU to a new workbook and waits, rethrowing the worker's error.
        /// </summary>
        public override void SavePLU(String filename)
        {
            if (!m_Worker.IsBusy)
            {
                SetDelegate setter = new SetDelegate(SavePLU);
                DoWork(new SetMethodHelper(setter, new Object[] { filename }));

                while (m_Worker.IsBusy)
                    Application.DoEvents();

                if (asyncError != null)
                    throw asyncError;
            }
        }

        /// <summary>
        /// Allocates a free PLU slot on the worker and waits. The record comes back through
        /// AsyncResult because it is neither Options, PluCollection nor Journal. If the worker was
        /// already busy, nothing runs and the last stored AsyncResult is returned.
        /// </summary>
        public override Lanvarel.alpha400Net.PluRecord AllocatePLURecord()
        {
            if (!m_Worker.IsBusy)
            {
                GetDelegate getter = new GetDelegate(GetPLURecord);
                DoWork(getter);

                while (m_Worker.IsBusy)
                    Application.DoEvents();

                if (asyncError != null)
                    throw asyncError;
            }

            return (Lanvarel.alpha400Net.PluRecord)AsyncResult;
        }

        /// <summary>
        /// Runs on the worker thread; assumes EcrPLU has been loaded.
        /// </summary>
        protected PluRecord GetPLURecord()
        {
            return EcrPLU.Allocate();
        }

        /// <summary>
        /// Runs the PLU Z report and saves the reported records to a new workbook. The counters in
        /// flash are reset before the sheet is filled.
        /// </summary>
        public override void ZReportPLU(String filename)
        {
            if (!m_Worker.IsBusy)
            {
                SetDelegate setter = new SetDelegate(GetZReportPLU);
                DoWork(new SetMethodHelper(setter, new Object[] { filename }));

                while (m_Worker.IsBusy)
                    Application.DoEvents();

                if (asyncError != null)
                    throw asyncError;
            }
        }

        /// <summary>
        /// Writes a header row of display names for type, then one row per object in recList.
        /// Columns start at col, and the row reference is advanced past the output. A property
        /// holding a Journal.ReceiptItemCollection also writes its items below the current row,
        /// each item as its own header and value row, limited by filter when one is given.
        /// </summary>
        protected void SaveRecList(System.Collections.IEnumerable recList, Type type, IXlsWorksheet ws, int col, ref int row, List<Type> filter)
        {
            Dictionary<string, PropertyInfo> dispHeader = GetDisplayNameHeader(type);
            Dictionary<int, PropertyInfo> htableProperties = new Dictionary<int, PropertyInfo>();

            int initialCol = col;

            // Each browsable property gets one column. htableProperties remembers which property a
            // column holds, so converters can be looked up by column.
            foreach (String s in dispHeader.Keys)
            {
                htableProperties.Add(col, dispHeader[s]);
                
                ws.set_Label(row, col, s);
                
                col++;
            }

            Dictionary<int, TypeConverter> htableConverters = GetTypeConverters(htableProperties);

            // Values start on the row after the header.
            row++;

            if (ws != null)
            {
                foreach (Object v in recList)
                {
                    col = initialCol;
                    foreach (PropertyInfo pi in dispHeader.Values)
                    {
                        Object value = pi.GetValue(v, null);

                        // A null value leaves its cell empty and moves to the next column.
                        if (value == null)
                        {
                            col++;
                            continue;
                        }
                        
                        // Nested items are written from the next row and at the current column, so
                        // they sit under the column of the collection property.
                        if (value is Journal.ReceiptItemCollection)
                        {
                            row++;
                            foreach (Object rii in value as System.Collections.IEnumerable)
                            {
                                List<Object> list = new List<Object>();
                                list.Add(rii);

                                // With a filter, an item is written only if its type equals or
                                // derives from one of the listed types. Without a filter, every
                                // item is written.
                                bool bLoad = true;
                                if (filter != null)
                                {
                                    bLoad = false;

                                    Type ritype = rii.GetType();
                                    foreach (Type type_filter in filter)
                                    {
                                        if (ritype.IsSubclassOf(type_filter) || ritype == type_filter)
                                        {
                                            bLoad = true;
                                            break;
                                        }
                                    }
                                }

                                // Each item is passed as a one-element list, so each gets its own
                                // header row. A receipt with two sale items adds four rows.
                                if (bLoad)
                                    SaveRecList(list, rii.GetType(), ws, col, ref row, null);
                            }
                        }
                        
                        // A column's TypeConverter wins over the built-in cases. Decimals are
                        // written as text, Int32 as a number, strings as text and anything else
                        // through ToString.
                        if (htableConverters.ContainsKey(col))
                        {
                            TypeConverter tc = htableConverters[col];
                            if (tc.CanConvertTo(null, typeof(String)))
                            {
                                ws.set_Label(row, col, (String) tc.ConvertTo(null, CultureInfo.CurrentUICulture, value, typeof(String)));
                            }
                        }
                        else if (value is Decimal)
                        {
                            ws.set_Label(row, col, ((Decimal)value).ToString());
                        }
                        else if (value is Int32)
                        {
                            ws.set_Number(row, col, (Int32)value);
                        }
                        else if (value is String)
                        {
                            ws.set_Label(row, col, (String) value);
                        }
                        else
                        {
                            ws.set_Label(row, col, value.ToString());
                        }

                        col++;
                    }

                    row++;
                }
            }
        }

        /// <summary>
        /// Starts at row 1, column 1 of the sheet.
        /// </summary>
        protected void SaveRecList<T>(IEnumerable<T> recList, IXlsWorksheet ws, List<Type> filter)
        {
            int row = 1;
            SaveRecList(recList, typeof(T), ws, 1, ref row, filter);
        }

        protected void SaveRecList<T>(IEnumerable<T> recList, IXlsWorksheet ws)
        {
            this.SaveRecList<T>(recList, ws, null);
        }

        /// <summary>
        /// Runs ZReport on EcrPLU, which also resets the device counters, and writes the returned
        /// records to the sheet.
        /// </summary>
        private void GetZReportPLUDelegate(IXlsWorksheet ws)
        {
            List<PluRecord> recList = EcrPLU.ZReport();

            SaveRecList<PluRecord>(recList, ws);
        }

        protected Object GetZReportPLU(Object[] arglist)
        {
            SaveToWorkSheetHelper(new SaveToWorkSheetDelegate(GetZReportPLUDelegate), arglist);

            return null;
        }

        /// <summary>
        /// A PLU collection bound to this device's ReadPage and WritePage.
        /// </summary>
        protected virtual PluCollection CreatePluCollection()
        {
            return new PluCollection_1_0_35(new PluCollection_1_0_35.ReadPageDelegate(this.ReadPage), new PluCollection_1_0_35.WritePageDelegate(this.WritePage));
        }

        /// <summary>
        /// Always throws. The message names the value, the target type and the cell reference from
        /// get_CellToRangeAX.
        /// </summary>
        private Object ThrowConvertException(Type type, Object value, IXlsWorksheet ws, int row, int col)
        {
            throw new Exception(String.Format(Resources.IDS_ERROR_TYPE_CAST, value, type.Name, ws.get_CellToRangeAX(row, col)));
        }

        /// <summary>
        /// Merges the PLU worksheet into a PLU collection. Rows are matched to existing records
        /// through the key column, unmatched rows get freshly allocated records, and records no row
        /// matched are removed. The collection is returned so that the completion handler stores it
        /// as EcrPLU.
        /// </summary>
        private Object LoadPLU(Object[] arglist)
        {
            PluCollection pluCollection = null;

            // Uses EcrPLU when loaded, otherwise reads a fresh collection from the device first.
            if (EcrPLU == null)
            {
                pluCollection = CreatePluCollection();
                pluCollection.Read();
            }
            else
                pluCollection = EcrPLU;

            CoXlsEngineClass wbEngine = new CoXlsEngineClass();
            IXlsWorkbook workbook = null;

            try
            {
                workbook = wbEngine.Open((String)arglist[0], (String)arglist[0]);
                if (workbook != null)
                {
                    IXlsWorksheet worksheet = workbook.get_WorksheetByName(Resources.IDS_XLS_PLU_WORKSHEET_NAME);
                    try
                    {
                        if (worksheet != null)
                        {
                            IXlsWorksheetDimensions dimensions = worksheet.Dimensions;
                            try
                            {
                                // The first sheet row is the header. Its labels are looked up
                                // among PluRecord's display names, and columns with unknown labels
                                // are ignored.
                                Dictionary<String, PropertyInfo> dispHeader = GetDisplayNameHeader(typeof(PluRecord));
                                String strKeyName = String.Empty;
                                int nKeyIndex = -1;
                                // The key column is the one whose property is named by PluRecord's
                                // DefaultPropertyAttribute. Without such a column, the row number
                                // as text is used as the key.
                                DefaultPropertyAttribute dpAttr = (DefaultPropertyAttribute)Attribute.GetCustomAttribute(typeof(PluRecord), typeof(DefaultPropertyAttribute));
                                if (dpAttr != null)
                                {
                                    strKeyName = dpAttr.Name;
                                }

                                int row = dimensions.FirstRow;
                                Dictionary<int, PropertyInfo> htableProperties = new Dictionary<int, PropertyInfo>();
                                for (int col = dimensions.FirstColumn; col <= dimensions.LastColumn; col++)
                                {
                                    PropertyInfo prop;
                                    dispHeader.TryGetValue(worksheet.get_Label(row, col), out prop);
                                    if (prop != null)
                                    {
                                        htableProperties.Add(col, prop);
                                        if (prop.Name == strKeyName)
                                        {
                                            nKeyIndex = col;
                                        }
                                    }
                                }

                                // Every record starts as Old, so records no row touches can be
                                // found after the loop.
                                foreach (PluRecord record in pluCollection)
                                {
                                    record.Tag = PluRecStatus.Old;
                                }

                                Dictionary<int, TypeConverter> htableConverters = GetTypeConverters(htableProperties);

                                String strKey = String.Empty;
                                for (row = dimensions.FirstRow + 1; row <= dimensions.LastRow; row++)
                                {
                                    if (nKeyIndex != -1)
                                        strKey = worksheet.get_Label(row, nKeyIndex);
                                    else
                                        strKey = row.ToString();

                                    // For PluCollection_1_0_35 the key is zero-padded to 13
                                    // characters by the indexer before lookup.
                                    PluRecord record = pluCollection[strKey];
                                    bool bAllocNewRecord = false;
                                    // No matching record means a new slot is allocated. Running
                                    // out of slots stops the whole import with an error.
                                    if (record == null)
                                    {
                                        record = pluCollection.Allocate();
                                        if (record == null)
                                            throw new Exception(Resources.IDS_SEARCH_PLU_RECORD_ERROR);

                                        bAllocNewRecord = true;
                                        record.Tag = PluRecStatus.New;
                                    }
                                    else
                                    {
                                        record.Tag = PluRecStatus.Updated;

                                        foreach (int col in htableProperties.Keys)
                                        {
                                            PropertyInfo prop = htableProperties[col];
                                            // If the sheet's Price differs from the stored one,
                                            // the matched record is removed and a new slot
                                            // allocated. The row's values, including the new
                                            // price, then go into the new record, which is added
                                            // after the row.
                                            if (prop.Name == "Price" && bAllocNewRecord == false)
                                            {
                                                Object value = null;

                                                switch (worksheet.get_CellType(row, col))
                                                {
                                                    case enumDataType.enumDataTypeCurrency:
                                                    case enumDataType.enumDataTypeNumberWithTwoDecimalPlaces:
                                                        value = worksheet.get_Float(row, col);
                                                        break;

                                                    case enumDataType.enumDataTypeNumber:
                                                        value = worksheet.get_Number(row, col);
                                                        break;

                                                    case enumDataType.enumDataTypeTextDate:
                                                    case enumDataType.enumDataTypeShortDate:
                                                    case enumDataType.enumDataTypeLongDate:
                                                        value = worksheet.get_Date(row, col);
                                                        break;

                                                    default:
                                                        value = worksheet.get_Label(row, col);
                                                        break;
                                                }

                                                Decimal current = (Decimal)prop.GetValue(record, null);
                                                Decimal nextValue;

                                                if (value is String)
                                                    nextValue = Decimal.Parse((String)value);
                                                else
                                                    nextValue = Decimal.Parse(value.ToString());

                                                // Prices compare as Decimal, so 12.5 and 12.50 count
                                                // as equal and keep the record.
                                                if (current != nextValue)
                                                {
                                                    pluCollection.Remove(record);

                                                    record = pluCollection.Allocate();
                                                    if (record == null)
                                                        throw new Exception(Resources.IDS_SEARCH_PLU_RECORD_ERROR);

                                                    record.Tag = PluRecStatus.New;

                                                    bAllocNewRecord = true;
                                                }
                                            }
                                        }
                                    }

                                    // Writes every mapped, writable column of the row into the
                                    // record.
                                    foreach (int col in htableProperties.Keys)
                                    {
                                        PropertyInfo prop = htableProperties[col];
                                        Object value = null;

                                        // The cell type picks the reader. Currency and two-decimal
                                        // cells give Double, number cells Int32, date cells a
                                        // date, and anything else the cell label text.
                                        switch (worksheet.get_CellType(row, col))
                                        {
                                            case enumDataType.enumDataTypeCurrency:
                                            case enumDataType.enumDataTypeNumberWithTwoDecimalPlaces:
                                                value = worksheet.get_Float(row, col);
                                                break;

                                            case enumDataType.enumDataTypeNumber:
                                                value = worksheet.get_Number(row, col);
                                                break;

                                            case enumDataType.enumDataTypeTextDate:
                                            case enumDataType.enumDataTypeShortDate:
                                            case enumDataType.enumDataTypeLongDate:
                                                value = worksheet.get_Date(row, col);
                                                break;

                                            default:
                                                value = worksheet.get_Label(row, col);
                                                break;
                                        }

                                        if (prop.CanWrite)
                                        {
                                            if (prop.Name == "Price" && bAllocNewRecord == false)
                                            {
                                                Decimal current = (Decimal)prop.GetValue(record, null);
                                                Decimal nextValue;

                                                if (value is String)
                                                    nextValue = Decimal.Parse((String)value);
                                                else
                                                    nextValue = Decimal.Parse(value.ToString());

                                                if (current != nextValue)
                                                {
                                                    pluCollection.Remove(record);
                                                }
                                            }

                                            // A column with a TypeConverter is set only when the
                                            // converter accepts the cell value's type; otherwise
                                            // the column is skipped without error.
                                            if (htableConverters.ContainsKey(col))
                                            {
                                                TypeConverter tc = htableConverters[col];
                                                if (tc.CanConvertFrom(value.GetType()))
                                                {
                                                    value = tc.ConvertFrom(null, CultureInfo.CurrentUICulture, value);
                                                    prop.SetValue(record, value, null);
                                                }
                                            }
                                            else
                                            {
                                                try
                                                {
                                                    // Decimal properties accept Double, Int32 or text
                                                    // cells; any other cell type fails.
                                                    if (prop.PropertyType == typeof(Decimal))
                                                    {
                                                        switch (worksheet.get_CellType(row, col))
                                                        {
                                                            case enumDataType.enumDataTypeCurrency:
                                                            case enumDataType.enumDataTypeNumberWithTwoDecimalPlaces:
                                                                prop.SetValue(record, (Decimal)(Double)value, null);
                                                                break;

                                                            case enumDataType.enumDataTypeNumber:
                                                                prop.SetValue(record, (Decimal)(Int32)value, null);
                                                                break;

                                                            case enumDataType.enumDataTypeText:
                                                                prop.SetValue(record, Decimal.Parse((String)value), null);
                                                                break;

                                                            default:
                                                                ThrowConvertException(typeof(Decimal), value, worksheet, row, col);
                                                                break;
                                                        }
                                                    }
                                                    else if (prop.PropertyType == typeof(Int32))
                                                    {
                                                        switch (worksheet.get_CellType(row, col))
                                                        {
                                                            case enumDataType.enumDataTypeCurrency:
                                                                // Double values are truncated by the cast, so 12.7
                                                                // becomes 12.
                                                                prop.SetValue(record, (Int32)(Double)value, null);
                                                                break;

                                                            case enumDataType.enumDataTypeNumberWithTwoDecimalPlaces:
                                                                prop.SetValue(record, (Int32)(Double)value, null);
                                                                break;

                                                            case enumDataType.enumDataTypeNumber:
                                                                prop.SetValue(record, (Int32)value, null);
                                                                break;

                                                            case enumDataType.enumDataTypeText:
                                                                // NumberStyles.Any lets text with signs, separators
                                                                // or a currency symbol parse, per the current
                                                                // culture.
                                                                prop.SetValue(record, Int32.Parse((String)value, NumberStyles.Any), null);
                                                                break;

                                                            default:
                                                                ThrowConvertException(typeof(Decimal), value, worksheet, row, col);
                                                                break;
                                                        }
                                                    }
                                                    else if (prop.PropertyType == typeof(String))
                                                        prop.SetValue(record, value.ToString(), null);
                                                    else
                                                        prop.SetValue(record, value, null);
                                                }
                                                catch (Exception)
                                                {
                                                    // Any failure above, including the
                                                    // ThrowConvertException calls inside the try, is
                                                    // replaced here by one message naming the property's
                                                    // own type and the cell.
                                                    ThrowConvertException(prop.PropertyType, value, worksheet, row, col);
                                                }
                                            }
                                        }
                                    }

                                    // New records are added only after all columns are set. Add
                                    // writes them into their page slot and throws on a barcode
                                    // already loaded.
                                    if (bAllocNewRecord)
                                    {
                                        pluCollection.Add(record);
                                    }
                                }

                                // Records still tagged Old are collected first and removed
                                // afterwards, so the collection is not changed while it is being
                                // enumerated.
                                List<PluRecord> delList = new List<PluRecord>();
                                foreach (PluRecord record in pluCollection)
                                {
                                    if ((PluRecStatus)record.Tag == PluRecStatus.Old)
                                    {
                                        delList.Add(record);
                                    }
                                }

                                foreach (PluRecord record in delList)
                                {
                                    pluCollection.Remove(record);
                                }
                            }
                            finally
                            {
                                // The COM objects are released in reverse order of acquisition,
                                // and the workbook is closed, even when the import throws.
                                if (dimensions != null)
                                {
                                    if (Marshal.IsComObject(dimensions)) Marshal.ReleaseComObject(dimensions);
                                }
                            }
                        }
                    }
                    finally
                    {
                        if (worksheet != null)
                        {
                            if (Marshal.IsComObject(worksheet)) Marshal.ReleaseComObject(worksheet);
                        }
                    }
                }
            }
            catch (COMException ex)
            {
                // One known COM error becomes a readable exception; any other code falls through
                // to rethrow the original COMException.
                TryCatchComException(ex);
                throw;
            }
            finally
            {
                if (workbook != null)
                {
                    workbook.Close();
                    if (Marshal.IsComObject(workbook)) Marshal.ReleaseComObject(workbook);
                }
                if (Marshal.IsComObject(wbEngine)) Marshal.ReleaseComObject(wbEngine);
                wbEngine = null;
            }

            return pluCollection;
        }

        /// <summary>
        /// Throws a new exception with the IDS_STG_E_LOCKVIOLATION text for error code 0x80030021
        /// and returns normally for every other code.
        /// </summary>
        protected void TryCatchComException(COMException ex)
        {
            String strError = String.Empty;
            switch (ex.ErrorCode)
            {
                case unchecked((int)0x80030021):
                    strError = Resources.IDS_STG_E_LOCKVIOLATION;
                    throw new Exception(strError);
            }
        }

        /// <summary>
        /// Maps display names to the properties of type. Properties marked Browsable(false) are
        /// skipped. The name comes from the property's DisplayName, else the DisplayName on the
        /// property's type, else the property name. Two properties resolving to the same name make
        /// Add throw.
        /// </summary>
        protected Dictionary<String, PropertyInfo> GetDisplayNameHeader(Type type)
        {
            Dictionary<String, PropertyInfo> dispHeader = new Dictionary<String, PropertyInfo>();
            PropertyInfo[] propertyInfoArray = type.GetProperties();

            foreach (PropertyInfo pi in propertyInfoArray)
            {
                BrowsableAttribute brAttr = (BrowsableAttribute)Attribute.GetCustomAttribute(pi, typeof(BrowsableAttribute));

                if (brAttr == null || brAttr.Browsable)
                {
                    DisplayNameAttribute dpAttr = (DisplayNameAttribute)Attribute.GetCustomAttribute(pi, typeof(DisplayNameAttribute));
                    String propertyName = pi.Name;
                    if (dpAttr != null)
                    {
                        propertyName = dpAttr.DisplayName;
                    }
                    else
                    {
                        dpAttr = (DisplayNameAttribute)Attribute.GetCustomAttribute(pi.PropertyType, typeof(DisplayNameAttribute));
                        if (dpAttr != null)
                        {
                            propertyName = dpAttr.DisplayName;
                        }
                    }

                    dispHeader.Add(propertyName, pi);
                }
            }

            return dispHeader;
        }

        /// <summary>
        /// For each column, finds a TypeConverterAttribute on the property or else on its type, and
        /// creates the converter through its public parameterless constructor. Columns without one,
        /// or whose converter lacks such a constructor, get no entry.
        /// </summary>
        protected Dictionary<int, TypeConverter> GetTypeConverters(Dictionary<int, PropertyInfo> ht)
        {
            Dictionary<int, TypeConverter> htableConverters = new Dictionary<int, TypeConverter>();

            foreach (int key in ht.Keys)
            {
                PropertyInfo prop = ht[key];

                TypeConverter tc = null;

                TypeConverterAttribute tcAttr = (TypeConverterAttribute)Attribute.GetCustomAttribute(prop, typeof(TypeConverterAttribute));

                if (tcAttr == null)
                    tcAttr = (TypeConverterAttribute)Attribute.GetCustomAttribute(prop.PropertyType, typeof(TypeConverterAttribute));

                if (tcAttr != null)
                {
                    Type converterType = Type.GetType(tcAttr.ConverterTypeName);
                    ConstructorInfo ci = converterType.GetConstructor(Type.EmptyTypes);

                    if (ci != null)
                    {
                        tc = (TypeConverter)ci.Invoke(new Object[] {});

                        htableConverters.Add(key, tc);
                    }
                }
            }

            return htableConverters;
        }

        /// <summary>
        /// Creates a new workbook at the path in arglist[0], adds the PLU worksheet, lets SaveToWS
        /// fill it, and then closes and releases everything even on failure. Known COM errors are
        /// turned into readable exceptions as in LoadPLU.
        /// </summary>
        private void SaveToWorkSheetHelper(SaveToWorkSheetDelegate SaveToWS, Object[] arglist)
        {
            CoXlsEngineClass wbEngine = new CoXlsEngineClass();
            IXlsWorkbook workbook = null;

            try
            {
                workbook = wbEngine.New((String)arglist[0]);

                if (workbook != null)
                {
                    IXlsWorksheet worksheet = workbook.AddWorksheet(Resources.IDS_XLS_PLU_WORKSHEET_NAME);
                    try
                    {
                        SaveToWS(worksheet);
                    }
                    finally
                    {
                        if (worksheet != null)
                        {
                            if (Marshal.IsComObject(worksheet)) Marshal.ReleaseComObject(worksheet);
                        }
                    }
                }
            }
            catch (COMException ex)
            {
                TryCatchComException(ex);
                throw;
            }
            finally
            {
                if (workbook != null)
                {
                    workbook.Close();
                    if (Marshal.IsComObject(workbook)) Marshal.ReleaseComObject(workbook);
                }
                if (Marshal.IsComObject(wbEngine)) Marshal.ReleaseComObject(wbEngine);
                wbEngine = null;
            }
        }

        /// <summary>
        /// Writes every record of EcrPLU with the default columns.
        /// </summary>
        private void SavePLUDelegate(IXlsWorksheet ws)
        {
            SaveRecList<PluRecord>(EcrPLU, ws);
        }

        private Object SavePLU(Object[] arglist)
        {
            SaveToWorkSheetHelper(new SaveToWorkSheetDelegate(SavePLUDelegate), arglist);

            return null;
        }

        /// <summary>
        /// Writes each receipt of EcrJournal. The receipt's Items collection is expanded under it,
        /// limited to sale and adjustment items. Enumerating Receipts here may still read flash.
        /// </summary>
        private void SaveJournalDelegate(IXlsWorksheet ws)
        {
            Journal.ReceiptCollection recList = EcrJournal.Receipts;

            IXlsWorksheet sheet = ws;

            List<Type> filter = new List<Type>();
            filter.Add(typeof(Journal.ReceiptItemSell));
            filter.Add(typeof(Journal.ReceiptItemAdj));

            this.SaveRecList<Journal.Receipt>(recList, sheet, filter);
        }

        private Object SaveJournal(Object[] arglist){
            SaveToWorkSheetHelper(new SaveToWorkSheetDelegate(SaveJournalDelegate), arglist);

            return null;
        }

        /// <summary>
        /// Runs when the worker finishes. The error is kept for the waiting callers. On success the
        /// result is routed by type: Options to EcrOptions, PluCollection to EcrPLU, Journal to
        /// EcrJournal, and anything else, including null, to AsyncResult.
        /// </summary>
        private void m_Worker_RunWorkerCompleted(Object sender, RunWorkerCompletedEventArgs e)
        {
            asyncError = e.Error;

            if (e.Cancelled)
                AsyncResult = null;

            if (e.Error == null)
            {
                if (e.Result is Options)
                {
                    this.EcrOptions = e.Result as Options;
                }
                else if (e.Result is PluCollection)
                {
                    this.EcrPLU = e.Result as PluCollection;
                }
                else if (e.Result is Journal)
                {
                    this.EcrJournal = e.Result as Journal;
                }
                else
                {
                    AsyncResult = e.Result;
                }
            }
        }

        /// <summary>
        /// Reads the journal in the background; it becomes EcrJournal when done.
        /// </summary>
        public override void ReadJournal()
        {
            if (!m_Worker.IsBusy)
            {
                DoWork(new GetDelegate(GetJournal));
            }
        }

        /// <summary>
        /// Exports EcrJournal to a new workbook and waits, rethrowing any worker error.
        /// </summary>
        public override void SaveJournal(String filename)
        {
            if (!m_Worker.IsBusy)
            {
                SetDelegate setter = new SetDelegate(SaveJournal);
                DoWork(new SetMethodHelper(setter, new Object[] { filename }));

                while (m_Worker.IsBusy)
                    Application.DoEvents();

                if (asyncError != null)
                    throw asyncError;
            }
        }

        /// <summary>
        /// Shows this class's version string in a message box.
        /// </summary>
        public override void Test()
        {
            MessageBox.Show(@"1.0.035");
        }
        
        /// <summary>
        /// Both reports are empty EcrReport(0) instances for this device.
        /// </summary>
        protected override Report GetFeatureReport()
        {
            return new EcrReport(0);
        }

        protected override Report GetOutputReport()
        {
            return new EcrReport(0);
        }
        
        /// <summary>
        /// Reads an OptionsStorage-sized block from bank 7 at address 32 KB and wraps it. Runs on
        /// the worker thread and returns Options, so the completion handler stores it as
        /// EcrOptions.
        /// </summary>
        protected virtual Options GetOptions()
        {
            return new OptionsBase_1_0_35((OptionsStorage)(Object)Request(new EcrCMD_READ(7, 32 * 1024, (ushort)Marshal.SizeOf(typeof(OptionsStorage))), typeof(OptionsStorage), Resources.IDS_READING_OPTIONS));
        }

        Object SetOptions(Object[] options)
        {
            SetOptions((Options)options[0]);
            return null;
        }

        /// <summary>
        /// Sends the boxed storage from GetStorage with a write command sized to OptionsStorage.
        /// </summary>
        protected virtual void SetOptions(Options options)
        {
            Request(new EcrCMD_OPTIONS_WRITE((ushort)Marshal.SizeOf(typeof(OptionsStorage))), options.GetStorage(), Resources.IDS_WRITING_OPTIONS);
        }

        /// <summary>
        /// Always builds and reads a new collection from the device, replacing EcrPLU when the run
        /// completes.
        /// </summary>
        protected virtual PluCollection GetPLU()
        {
             PluCollection pluCollection = new PluCollection_1_0_35(new PluCollection_1_0_35.ReadPageDelegate(ReadPage), new PluCollection_1_0_35.WritePageDelegate(WritePage));
             pluCollection.Read();

             return pluCollection;
        }

        /// <summary>
        /// Reuses EcrPLU when loaded, and reads from the device only when it is null.
        /// </summary>
        protected virtual PluCollection GetPLU(Object[] filename)
        {
            if (EcrPLU != null)
                return (PluCollection)EcrPLU;

            PluCollection pluCollection = new PluCollection_1_0_35(new PluCollection_1_0_35.ReadPageDelegate(ReadPage), new PluCollection_1_0_35.WritePageDelegate(WritePage));
            pluCollection.Read();

            return pluCollection;
        }
        
        /// <summary>
        /// Writes the collection passed in and returns null, so AsyncResult becomes null.
        /// </summary>
        private Object SetPLU(Object[] plu)
        {
            ((PluCollection)plu[0]).Write();
            return null;
        }

        protected virtual void SetPLU(PluCollection plu)
        {
            plu.Write();
        }

        /// <summary>
        /// Each call uses a new ReadFlashHelper, so the journal is read fresh from the device. Read
        /// loads every receipt before the object is returned.
        /// </summary>
        protected virtual Journal GetJournal()
        {
            Journal journal = new Journal_1_0_35(new ReadFlashHelper(new ReadFlashHelper.ReadFlashDelegate(ReadFlash)), EcrPLU);
            journal.Read();

            return journal;
        }

        /// <summary>
        /// Reads the options block synchronously, not on the worker, and writes its 8192 raw bytes
        /// to the file. The file is closed even if writing fails.
        /// </summary>
        public override void DumpOptions(String filename)
        {
            OptionsDump dump = (OptionsDump)(Object)Request(new EcrCMD_READ(7, 32 * 1024, (ushort)Marshal.SizeOf(typeof(OptionsDump))), typeof(OptionsDump), Resources.IDS_READING_OPTIONS);

            FileStream fs = null;
            try
            {
                fs = File.Create(filename);
                fs.Write(dump.Buffer, 0, dump.Buffer.Length);
            }
            finally
            {
                if (fs != null)
                    fs.Close();
            }
        }

    }
}
