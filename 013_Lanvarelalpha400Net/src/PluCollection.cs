using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.InteropServices;

namespace Lanvarel.alpha400Net
{
	#region Flash pages
	/// <summary>
	/// Справочник товаров во flash кассы, страницами по 528 байт:
	/// страницы 0-1279 — записи (8 записей по 64 байта и служебная область SpareStruct со смещения 512),
	/// страницы 1280 и далее — индекс (номера записей по возрастанию штрих-кода), страница 4094 — свойства.
	/// </summary>
	[Serializable]
	[StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Ansi)]
	public struct PLU_RECORD
	{
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst = 14)]
		public string pr_barcode;
		/// <summary> Наименование в кодировке 1251 (байты, чтобы не зависеть от ANSI-кодировки среды) </summary>
		[MarshalAs(UnmanagedType.ByValArray, SizeConst = 21)]
		public byte[] pr_name;
		public bcd_uint pr_price;
		public byte pr_dept;
		public DEPARTMENT_TYPE pr_type;
		public DEPARTMENT_NALOG pr_nalog;
		public bcd_uint pr_sell_total;
		public bcd_float pr_sell_count;
		[MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
		public byte[] pr_reserved;

		public static PLU_RECORD Empty()
		{
			PLU_RECORD r;
			r.pr_barcode = "0000000000000";
			r.pr_dept = 0;
			r.pr_name = new byte[21];
			r.pr_price = new bcd_uint(0);
			r.pr_type = (byte)0;
			r.pr_nalog = (byte)0;
			r.pr_sell_total = new bcd_uint(0);
			r.pr_sell_count = new bcd_float(0, 4);
			r.pr_reserved = new byte[8];
			return r;
		}
	}

	[Serializable]
	[StructLayout(LayoutKind.Sequential, Pack = 1)]
	public class SpareStruct
	{
		public enum STATUS : byte
		{
			RECORD_STATUS_USED = 0x01,
			RECORD_STATUS_UNKNOWN = 0xFF
		}

		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		public struct RecordStatusStruct
		{
			private byte status;
			private byte zreport;

			public STATUS Status
			{
				get { return status == (byte)STATUS.RECORD_STATUS_USED ? STATUS.RECORD_STATUS_USED : STATUS.RECORD_STATUS_UNKNOWN; }
				set { status = (byte)value; }
			}

			/// <summary> Запись продавалась после последнего Z-отчета (касса сбрасывает байт в 0) </summary>
			public bool IsZReport
			{
				get { return zreport == 0; }
				set { zreport = value ? (byte)0 : (byte)0xFF; }
			}
		}

		[MarshalAs(UnmanagedType.ByValArray, SizeConst = RecordsPage.RECORDS_PER_PAGE)]
		public RecordStatusStruct[] Status;
	}

	[Serializable]
	[StructLayout(LayoutKind.Sequential, Pack = 1)]
	public class RecordsPage
	{
		public const int RECORDS_PER_PAGE = 8;
		public const int PAGE_COUNT = 1280;

		[MarshalAs(UnmanagedType.ByValArray, SizeConst = RECORDS_PER_PAGE)]
		public PLU_RECORD[] Records;
		public SpareStruct Spare;

		/// <summary> Страница записи с данным номером </summary>
		public static ushort GetPage(ushort recordIndex)
		{
			return (ushort)(recordIndex / RECORDS_PER_PAGE);
		}

		/// <summary> Номер страницы flash для данной страницы записей </summary>
		public static ushort GetOffset(ushort page)
		{
			return page;
		}
	}

	[Serializable]
	[StructLayout(LayoutKind.Sequential, Pack = 1)]
	public class IndexPage
	{
		public const int INDEX_PER_PAGE = 264;
		public const int FIRST_PAGE = RecordsPage.PAGE_COUNT;

		[MarshalAs(UnmanagedType.ByValArray, SizeConst = INDEX_PER_PAGE)]
		public ushort[] Index;

		public static int GetOffset(int page)
		{
			return FIRST_PAGE + page;
		}
	}

	[Serializable]
	[StructLayout(LayoutKind.Sequential, Pack = 1)]
	public class PropertiesPage
	{
		public const int PAGE = 4094;

		public ushort RecordCount;
		public ushort ZReportNum;
		[MarshalAs(UnmanagedType.ByValArray, SizeConst = 524)]
		public byte[] Reserved;
	}

	public abstract class PageDescriptor<T>
	{
		protected PageDescriptor(int pageIndex, T pageData)
		{
			PageIndex = pageIndex;
			PageData = pageData;
		}

		public int PageIndex { get; private set; }

		public T PageData { get; private set; }

		public int PageOffset
		{
			get { return 0; }
		}

		public bool Invalidate { get; set; }
	}

	public class RecordsPageDescriptor : PageDescriptor<RecordsPage>
	{
		public RecordsPageDescriptor(int pageIndex, RecordsPage page) : base(pageIndex, page)
		{
		}

		public int Length
		{
			get { return PageData.Records.Length; }
		}

		public PluRecord this[int index]
		{
			get { return new PluRecordInt(PageData.Records[index], this, PageData.Spare.Status[index].Status, index); }
			set
			{
				((PluRecordInt)value).SetStatus(SpareStruct.STATUS.RECORD_STATUS_USED);
				PageData.Records[index] = ((PluRecordInt)value).Record;
				PageData.Spare.Status[index].Status = SpareStruct.STATUS.RECORD_STATUS_USED;
				PageData.Spare.Status[index].IsZReport = false;
				Invalidate = true;
			}
		}

		/// <summary> Свободная запись страницы (еще не добавленная в справочник) или null </summary>
		public PluRecord Allocate()
		{
			for (int i = 0; i < Length; i++)
				if (PageData.Spare.Status[i].Status == SpareStruct.STATUS.RECORD_STATUS_UNKNOWN)
					return new PluRecordInt(PLU_RECORD.Empty(), this, SpareStruct.STATUS.RECORD_STATUS_UNKNOWN, i);
			return null;
		}

		internal IEnumerable<PluRecordInt> UsedRecords()
		{
			for (int i = 0; i < Length; i++)
				if (PageData.Spare.Status[i].Status == SpareStruct.STATUS.RECORD_STATUS_USED)
					yield return (PluRecordInt)this[i];
		}
	}

	public class IndexPageDescriptor : PageDescriptor<IndexPage>
	{
		public IndexPageDescriptor(int pageIndex, IndexPage page) : base(pageIndex, page)
		{
		}

		public int Length
		{
			get { return PageData.Index.Length; }
		}

		public ushort this[int index]
		{
			get { return PageData.Index[index]; }
			set
			{
				PageData.Index[index] = value;
				Invalidate = true;
			}
		}
	}

	public class PropertiesPageDescriptor : PageDescriptor<PropertiesPage>
	{
		public PropertiesPageDescriptor(PropertiesPage page) : base(PropertiesPage.PAGE, page)
		{
		}

		public static explicit operator PropertiesPageDescriptor(PropertiesPage page)
		{
			return new PropertiesPageDescriptor(page);
		}
	}

	public class RecordsParser : IEnumerable<RecordsPageDescriptor>
	{
		private List<RecordsPageDescriptor> pages = new List<RecordsPageDescriptor>();

		public void Add(RecordsPageDescriptor page)
		{
			pages.Add(page);
		}

		/// <summary> Занятые записи всех страниц </summary>
		public ICollection Records
		{
			get
			{
				ArrayList list = new ArrayList();
				foreach (RecordsPageDescriptor pd in pages)
					foreach (PluRecordInt pr in pd.UsedRecords())
						list.Add(pr);
				return list;
			}
		}

		public int InvalidPageCount
		{
			get { return pages.FindAll(p => p.Invalidate).Count; }
		}

		public IEnumerator<RecordsPageDescriptor> GetEnumerator()
		{
			return new List<RecordsPageDescriptor>(pages).GetEnumerator();
		}

		IEnumerator IEnumerable.GetEnumerator()
		{
			return GetEnumerator();
		}
	}

	public class IndexParser : IEnumerable<IndexPageDescriptor>
	{
		private List<IndexPageDescriptor> pages = new List<IndexPageDescriptor>();

		public void Add(IndexPageDescriptor page)
		{
			pages.Add(page);
		}

		public int RecordCount { get; set; }

		public int Count
		{
			get { return pages.Count; }
		}

		public static int RequiredPageCount(int recordCount)
		{
			return (recordCount + IndexPage.INDEX_PER_PAGE - 1) / IndexPage.INDEX_PER_PAGE;
		}

		public static int RequiredByteCount(int recordCount)
		{
			return RequiredPageCount(recordCount) * Marshal.SizeOf(typeof(IndexPage));
		}

		/// <summary> Страницы записей, на которые ссылаются первые RecordCount элементов индекса </summary>
		public ushort[] RequiredRecordsPageList
		{
			get
			{
				SortedSet<ushort> list = new SortedSet<ushort>();
				int n = 0;
				foreach (IndexPageDescriptor pd in pages)
					for (int i = 0; i < pd.Length && n < RecordCount; i++, n++)
						list.Add(RecordsPage.GetPage(pd[i]));
				return new List<ushort>(list).ToArray();
			}
		}

		public IEnumerator<IndexPageDescriptor> GetEnumerator()
		{
			return new List<IndexPageDescriptor>(pages).GetEnumerator();
		}

		IEnumerator IEnumerable.GetEnumerator()
		{
			return GetEnumerator();
		}
	}

	public class PropertyParser : IEnumerable<PropertiesPageDescriptor>
	{
		private List<PropertiesPageDescriptor> pages = new List<PropertiesPageDescriptor>();

		public void Add(PropertiesPageDescriptor page)
		{
			pages.Add(page);
		}

		public int RecordCount
		{
			get { return pages[0].PageData.RecordCount; }
			set
			{
				pages[0].PageData.RecordCount = (ushort)value;
				pages[0].Invalidate = true;
			}
		}

		public int ZReportNum
		{
			get { return pages[0].PageData.ZReportNum; }
			set
			{
				pages[0].PageData.ZReportNum = (ushort)value;
				pages[0].Invalidate = true;
			}
		}

		public IEnumerator<PropertiesPageDescriptor> GetEnumerator()
		{
			return new List<PropertiesPageDescriptor>(pages).GetEnumerator();
		}

		IEnumerator IEnumerable.GetEnumerator()
		{
			return GetEnumerator();
		}
	}
	#endregion

	#region Records
	/// <summary> Запись справочника товаров </summary>
	[DefaultProperty("BarCode")]
	public class PluRecord
	{
		private PLU_RECORD record;

		/// <summary> Вызывается после изменения записи </summary>
		protected virtual void OnChanged()
		{
		}

		public PluRecord(PLU_RECORD record)
		{
			this.record = record;
		}

		[Browsable(false)]
		public PLU_RECORD Record
		{
			get { return record; }
		}

		[Browsable(false)]
		public object Tag { get; set; }

		private static readonly System.Text.Encoding NameEncoding = System.Text.Encoding.GetEncoding(1251);

		[DisplayName("Штрих-код")]
		public string BarCode
		{
			get { return record.pr_barcode; }
			set { record.pr_barcode = (value ?? "").PadLeft(13, '0'); OnChanged(); }
		}

		[DisplayName("Наименование")]
		public string Name
		{
			get
			{
				int n = Array.IndexOf(record.pr_name, (byte)0);
				return NameEncoding.GetString(record.pr_name, 0, n < 0 ? record.pr_name.Length : n);
			}
			set
			{
				byte[] name = new byte[21];
				byte[] text = NameEncoding.GetBytes(value ?? "");
				Array.Copy(text, name, Math.Min(text.Length, name.Length - 1));
				record.pr_name = name;
				OnChanged();
			}
		}

		[DisplayName("Цена")]
		public decimal Price
		{
			get { return record.pr_price.ToDecimal(2); }
			set { record.pr_price = new bcd_uint(value, 2); OnChanged(); }
		}

		[DisplayName("Отдел")]
		public int Dept
		{
			get { return record.pr_dept; }
			set { record.pr_dept = (byte)value; OnChanged(); }
		}

		public DEPARTMENT_TYPE Type
		{
			get { return record.pr_type; }
			set { record.pr_type = value; OnChanged(); }
		}

		public DEPARTMENT_NALOG Nalog
		{
			get { return record.pr_nalog; }
			set { record.pr_nalog = value; OnChanged(); }
		}

		[DisplayName("Продано на сумму")]
		public decimal SellTotal
		{
			get { return record.pr_sell_total.ToDecimal(2); }
		}

		[DisplayName("Продано, кол-во")]
		public decimal SellCount
		{
			get { return record.pr_sell_count.ToDecimal(); }
		}

		public override string ToString()
		{
			return BarCode + " " + Name;
		}
	}

	/// <summary> Запись справочника, привязанная к месту во flash </summary>
	public class PluRecordInt : PluRecord
	{
		private SpareStruct.STATUS status;

		public PluRecordInt(PLU_RECORD record, RecordsPageDescriptor page, SpareStruct.STATUS status, int index) : base(record)
		{
			Page = page;
			Index = index;
			this.status = status;
		}

		[Browsable(false)]
		public RecordsPageDescriptor Page { get; private set; }

		[Browsable(false)]
		public int Index { get; private set; }

		[Browsable(false)]
		public bool ReadOnly { get; set; }

		/// <summary> Номер записи в справочнике </summary>
		[Browsable(false)]
		public ushort RawIndex
		{
			get { return (ushort)(Page.PageIndex * RecordsPage.RECORDS_PER_PAGE + Index); }
		}

		/// <summary> Изменение записи справочника переносится на ее страницу </summary>
		protected override void OnChanged()
		{
			if (status != SpareStruct.STATUS.RECORD_STATUS_USED) return;
			Page.PageData.Records[Index] = Record;
			Page.Invalidate = true;
		}

		public void SetStatus(SpareStruct.STATUS status)
		{
			this.status = status;
			Page.PageData.Spare.Status[Index].Status = status;
			Page.Invalidate = true;
		}
	}

	/// <summary>
	/// Справочник товаров кассы: записи в памяти; Write переписывает во flash измененные страницы.
	/// </summary>
	public abstract class PluCollection : IEnumerable<PluRecord>, INotifyPropertyChanged
	{
		private ArrayList innerList = new ArrayList();

		protected IndexParser indexParser;
		protected RecordsParser recordsParser;
		protected PropertyParser propertyParser;

		public event PropertyChangedEventHandler PropertyChanged;

		protected ArrayList InnerList
		{
			get { return innerList; }
		}

		public int Count
		{
			get { return innerList.Count; }
		}

		protected abstract IndexParser Index { get; }
		protected abstract RecordsParser Records { get; }
		protected abstract PropertyParser Properties { get; }
		protected abstract IndexParser BuildIndex(int recordCount);
		protected abstract RecordsParser BuildRecords(ushort[] pages);
		protected abstract PropertyParser BuildProperties();

		/// <summary> Читает справочник из кассы </summary>
		public virtual void Read()
		{
			indexParser = null;
			recordsParser = null;
			propertyParser = null;
			RecordsParser records = Records;
			NotifyPropertyChanged(String.Empty);
		}

		public abstract void Write();

		/// <summary> Номера записей справочника по возрастанию штрих-кода </summary>
		public ushort[] GetGoodsIndex()
		{
			List<PluRecordInt> list = new List<PluRecordInt>();
			foreach (PluRecordInt pr in innerList)
				list.Add(pr);
			list.Sort((a, b) => string.CompareOrdinal(a.BarCode, b.BarCode));
			return list.ConvertAll(pr => pr.RawIndex).ToArray();
		}

		protected virtual void SaveGoods()
		{
			Index.RecordCount = Count;
		}

		public abstract PluRecord GetRawPluRecord(ushort index);

		public abstract PluRecord Allocate();

		public virtual void Add(PluRecord item)
		{
			innerList.Add(item);
		}

		public virtual bool Remove(PluRecord item)
		{
			if (!innerList.Contains(item)) return false;
			innerList.Remove(item);
			return true;
		}

		public virtual void Clear()
		{
			innerList.Clear();
		}

		public abstract PluRecord this[string barcode] { get; }

		/// <summary> Записи, продававшиеся после последнего Z-отчета; счетчики продаж сбрасываются </summary>
		public abstract List<PluRecord> ZReport();

		public IEnumerator<PluRecord> GetEnumerator()
		{
			foreach (PluRecord pr in new ArrayList(innerList))
				yield return pr;
		}

		IEnumerator IEnumerable.GetEnumerator()
		{
			return GetEnumerator();
		}

		protected void NotifyPropertyChanged(string name)
		{
			if (PropertyChanged != null) PropertyChanged(this, new PropertyChangedEventArgs(name));
		}
	}
	#endregion
}
