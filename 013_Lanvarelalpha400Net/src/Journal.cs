using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Runtime.InteropServices;

namespace Lanvarel.alpha400Net
{
	/// <summary>
	/// Электронный журнал кассы (flash, с банка 3, адреса 0x8000-0xFFFF): заголовок смены и цепочка чеков.
	/// Чек: ReceiptHeader (тип, ссылка на следующий чек), ReceiptInfo*, позиции — с 22-го байта чека.
	/// </summary>
	public abstract class Journal : INotifyPropertyChanged
	{
		#region Enums
		public enum ReceiptTypeEnum : byte
		{
			RECEIPT_TYPE_DOC_ONLY = 0x01,
			RECEIPT_TYPE_DOC_NALOG = 0x02,
			RECEIPT_TYPE_SELL = 0x03,
			Sale = RECEIPT_TYPE_SELL,
			RECEIPT_TYPE_INPUT = 0x04,
			RECEIPT_TYPE_OUTPUT = 0x05,
			RECEIPT_TYPE_SELL_ADD = 0x06,
			RECEIPT_TYPE_SELL_ALT = 0x07,
			RECEIPT_TYPE_REPORT_X = 0x08,
			RECEIPT_TYPE_REPORT_Z = 0x09,
			/// <summary> Начало кольца журнала (стертая память) </summary>
			RECEIPT_TYPE_CYCLE_BEGIN = 0xFF
		}

		/// <summary> Признаки чека </summary>
		public enum ReceiptFlagsEnum : byte
		{
			Normal = 0x00,
			Reversal = 0x01,
			RECEIPT_TYPE_FLAGS_FROM_FNO = 0x00,
			RECEIPT_TYPE_FLAGS_OLD = 0x04,
			RECEIPT_TYPE_FLAGS_FROM_CTO = 0x06
		}

		/// <summary> Маски признаков чека и позиции </summary>
		[Flags]
		public enum ReceiptTypeFlagsEnum : byte
		{
			RECEIPT_TYPE_FLAGS_REVERSAL = 0x01,
			RECEIPT_TYPE_FLAGS_SALE_IS_STORNO = 0x02,
			RECEIPT_TYPE_FLAGS_FROM_CTO = 0x06
		}

		public enum ItemTypeEnum : byte
		{
			Null = 0,
			PLU = 1,
			Department = 2,
			PLUBarcode = 3,
			Discount = 4,
			Markup = 5,
			Comment = 6,
			MoneyIn = 7,
			MoneyOut = 8,
			Cashless1 = 9,
			Cashless2 = 10,
			BarcodePrinted = 11,
			ZReset = 12,
			XReset = 13,
			FiscalMemoryReset = 14,
			ECRReset = 15,
			ECRAbort = 16,
			MoneyFromDevice = 17,
			/// <summary> Стертая память: позиций больше нет </summary>
			ITEM_TYPE_UNKNOWN = 0x7F
		}

		/// <summary> Признаки позиции </summary>
		public enum ItemFlagsEnum : byte
		{
			NORMAL = 0x00,
			RETURN = 0x01,
			CANCEL = 0x02
		}

		public enum XReportTypeEnum : byte
		{
			REPORT_TYPE_X = 0,
			REPORT_TYPE_Z = 1,
			REPORT_TYPE_DEPARTMENTS = 2,
			REPORT_TYPE_USERS = 3,
			REPORT_TYPE_PLU = 4
		}
		#endregion

		#region Flash structures
		/// <summary> Дата и время (BCD): секунды, минуты, часы, день, месяц, год </summary>
		[Serializable]
		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		public class RTC_DATETIME
		{
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 6)]
			private byte[] value;

			public DateTime Value
			{
				get
				{
					try
					{
						return new DateTime(2000 + bcd_hex.ToHex(value[5]), bcd_hex.ToHex(value[4]), bcd_hex.ToHex(value[3]),
							bcd_hex.ToHex(value[2]), bcd_hex.ToHex(value[1]), bcd_hex.ToHex(value[0]));
					}
					catch (ArgumentException)
					{
						return DateTime.MinValue;
					}
				}
			}
		}

		/// <summary> Заголовок смены (16 байт) </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		public class ShiftHeader
		{
			private ushort number;
			private RTC_DATETIME opened;
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
			private byte[] reserved;

			[DisplayName("Номер смены")]
			public int Number
			{
				get { return number; }
			}

			[DisplayName("Открыта")]
			public DateTime Opened
			{
				get { return opened.Value; }
			}
		}

		/// <summary> Ссылка на запись журнала: банк и адрес </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		public class NextItem
		{
			private byte bank;
			private ushort address;

			public NextItem(int bank, int address)
			{
				Normalize(bank, address);
			}

			public NextItem(NextItem item, int offset)
			{
				Normalize(item.Bank, item.Address + offset);
			}

			private void Normalize(int bank, int address)
			{
				while (address >= 0x10000)
				{
					address -= 0x8000;
					bank++;
				}
				this.bank = (byte)bank;
				this.address = (ushort)address;
			}

			public int Bank
			{
				get { return bank; }
			}

			public int Address
			{
				get { return address; }
			}

			public override string ToString()
			{
				return bank + ":" + address.ToString("X4");
			}
		}

		/// <summary> Тип чека и его признаки </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		public class ReceiptType
		{
			private byte type;
			private byte flags;

			public ReceiptTypeEnum Type
			{
				get { return (ReceiptTypeEnum)type; }
			}

			public ReceiptFlagsEnum Flags
			{
				get { return (ReceiptFlagsEnum)flags; }
			}

			public override string ToString()
			{
				return Type + (Flags == ReceiptFlagsEnum.Reversal ? " (" + ReceiptFlagsEnum.Reversal + ")" : "");
			}
		}

		/// <summary> Тип позиции: младшие 7 бит — тип, старший — продажа товара из справочника; признаки </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		public class ItemType
		{
			private byte type;
			private byte flags;

			public ItemTypeEnum Type
			{
				get { return (ItemTypeEnum)(type & 0x7F); }
			}

			public ItemFlagsEnum Flags
			{
				get { return (ItemFlagsEnum)flags; }
			}

			public bool IsPLU
			{
				get { return (type & 0x80) != 0; }
			}

			public override string ToString()
			{
				return Type + (Flags != ItemFlagsEnum.NORMAL ? " (" + Flags + ")" : "");
			}
		}

		/// <summary> Заголовок чека (5 байт) </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		public class ReceiptHeader
		{
			private ReceiptType type;
			private NextItem next;

			public ReceiptType Type
			{
				get { return type; }
			}

			public NextItem NextReceipt
			{
				get { return next; }
			}
		}

		/// <summary> Номер, дата, кассир чека (11 байт) </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		public class ReceiptInfo
		{
			private ushort num;
			private RTC_DATETIME date;
			private byte user;
			private ReceiptType storno_type;

			public int Num
			{
				get { return num; }
			}

			public DateTime DateTime
			{
				get { return date.Value; }
			}

			public int User
			{
				get { return user; }
			}

			public ReceiptType StornoType
			{
				get { return storno_type; }
			}
		}

		/// <summary> Код проверки документа (6 байт BCD) </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		public class ReceiptKPK
		{
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 6)]
			private byte[] value;

			public override string ToString()
			{
				return BitConverter.ToString(value).Replace("-", "");
			}
		}

		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		public class ReceiptInfoDoc : ReceiptInfo
		{
			private ReceiptKPK kpk;

			public ReceiptKPK KPK
			{
				get { return kpk; }
			}
		}

		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		public class ReceiptInfoRep : ReceiptInfo
		{
			private byte report_type;
			private ushort report_num;

			public XReportTypeEnum ReportType
			{
				get { return (XReportTypeEnum)report_type; }
			}

			public int ReportNum
			{
				get { return report_num; }
			}
		}

		/// <summary> Позиция чека (2 байта типа; потомки добавляют свои поля) </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		public class ReceiptItem
		{
			private ItemType type;

			[DisplayName("Тип")]
			public ItemType Type
			{
				get { return type; }
			}

			/// <summary> Класс позиции данного типа </summary>
			public static Type GetReceiptItemType(ItemType itemType)
			{
				switch (itemType.Type)
				{
					case ItemTypeEnum.PLU:
						return typeof(ReceiptItemSellPluCount);
					case ItemTypeEnum.Department:
						return itemType.IsPLU ? typeof(ReceiptItemSellPlu) : typeof(ReceiptItemSell);
					case ItemTypeEnum.Discount:
					case ItemTypeEnum.Markup:
						return typeof(ReceiptItemAdj);
					case ItemTypeEnum.MoneyIn:
					case ItemTypeEnum.MoneyOut:
					case ItemTypeEnum.Cashless1:
					case ItemTypeEnum.Cashless2:
					case ItemTypeEnum.MoneyFromDevice:
						return typeof(ReceiptItemCost);
					default:
						return typeof(ReceiptItem);
				}
			}

			/// <summary> Ссылка на позицию, следующую за позицией данного типа </summary>
			public static NextItem GetNextItem(ItemType itemType, NextItem item)
			{
				return new NextItem(item, Marshal.SizeOf(GetReceiptItemType(itemType)));
			}
		}

		/// <summary> Позиция с суммой </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		public class ReceiptItemCost : ReceiptItem
		{
			private bcd_uint cost;

			[DisplayName("Сумма")]
			public decimal Cost
			{
				get { return cost.ToDecimal(2); }
			}
		}

		/// <summary> Продажа в отдел </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		public class ReceiptItemSell : ReceiptItemCost
		{
			private byte dept;

			[DisplayName("Отдел")]
			public int Dept
			{
				get { return dept; }
			}
		}

		/// <summary> Продажа товара из справочника (по индексу записи PLU) </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		public class ReceiptItemSellPlu : ReceiptItemSell
		{
			private ushort plu_index;

			[DisplayName("Товар")]
			public PluRecord PluRec
			{
				get { return pluCollection == null ? null : pluCollection.GetRawPluRecord(plu_index); }
			}
		}

		/// <summary> Продажа товара с количеством </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		public class ReceiptItemSellPluCount : ReceiptItemSellPlu
		{
			private bcd_float count;

			[DisplayName("Количество")]
			public decimal Count
			{
				get { return count.ToDecimal(); }
			}
		}

		/// <summary> Скидка/наценка на чек </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		public class ReceiptItemAdj : ReceiptItemCost
		{
			private byte adj_type;

			[DisplayName("Вид")]
			public ADJ_TYPE AdjType
			{
				get { return adj_type; }
			}
		}
		#endregion

		#region Collections
		public abstract class Receipt
		{
			[DisplayName("Тип")]
			public abstract ReceiptType Type { get; }
			[Browsable(false)]
			public abstract NextItem NextReceipt { get; }
			[DisplayName("Номер")]
			public abstract int Number { get; }
			[DisplayName("КПК")]
			public abstract ReceiptKPK KPK { get; }
			[DisplayName("Дата")]
			public abstract DateTime Date { get; }
			[DisplayName("Кассир")]
			public abstract int User { get; }
			[DisplayName("Тип отчета")]
			public abstract XReportTypeEnum ReportType { get; }
			[DisplayName("Номер отчета")]
			public abstract int ReportNum { get; }
			[DisplayName("Тип сторно")]
			public abstract ReceiptType StornoType { get; }
			[DisplayName("Позиции")]
			public abstract ReceiptItemCollection Items { get; }
			[DisplayName("Итог")]
			public abstract decimal Total { get; }
		}

		public class ReceiptCollection : IEnumerable<Receipt>
		{
			private List<Receipt> receipts = new List<Receipt>();

			public void Add(Receipt receipt)
			{
				receipts.Add(receipt);
			}

			public void Clear()
			{
				receipts.Clear();
			}

			public virtual IEnumerator<Receipt> GetEnumerator()
			{
				return new List<Receipt>(receipts).GetEnumerator();
			}

			System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
			{
				return GetEnumerator();
			}
		}

		public class ReceiptItemCollection : IEnumerable<ReceiptItem>
		{
			private List<ReceiptItem> items = new List<ReceiptItem>();

			public void Add(ReceiptItem item)
			{
				items.Add(item);
			}

			public virtual IEnumerator<ReceiptItem> GetEnumerator()
			{
				return new List<ReceiptItem>(items).GetEnumerator();
			}

			System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
			{
				return GetEnumerator();
			}

			public override string ToString()
			{
				return string.Empty;
			}
		}
		#endregion

		/// <summary> Справочник товаров, по которому позиции находят свои записи </summary>
		protected static PluCollection pluCollection;

		public event PropertyChangedEventHandler PropertyChanged;

		public abstract void Read();

		public abstract ShiftHeader Header { get; }

		public abstract ReceiptCollection Receipts { get; }

		public abstract void WriteTo(Stream stream);

		public abstract void ReadFrom(Stream stream);

		protected void NotifyPropertyChanged(string name)
		{
			if (PropertyChanged != null) PropertyChanged(this, new PropertyChangedEventArgs(name));
		}
	}
}
