/*
 * Links the goods and document database in GlobalData.WHPro to a sales device, either live over
 * TCP or through exported journal files, and stores what the device reports as sale, refund and
 * cash in/out documents. In network mode a Windows Forms timer drives ScanPacketTick, which
 * reconnects when needed and passes each packet to ProcessPacket. Item and card lookups are
 * answered at once, while sale, discount and payment packets build the receipt field until a close
 * packet stores it through CreateReceipt. Journal records, fetched at start or read from files,
 * are parsed by tagRCMD and replayed by ProcessArchiveRecord into the same flow, and a per-server
 * file keeps the last handled journal number.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using Telbebex.Common;
using Telbebex.Data;
using Telbebex.Nomenclatures;
using JalreTia;
using JalreTia.Managers;
using JalreTia.Operations;
using Telbebex.Common.CommonModule;

namespace DatecsDP500Plus
{
	/// <summary>
	/// Device server for one TCP or file source. Most state lives in instance fields (socket,
	/// receipt, operation), but the encoding, the client discount and the text converter are static
	/// and shared. Work started from the timer runs on the thread that pumps window messages, and
	/// the many Application.DoEvents calls keep that loop alive during long reads and lookups.
	/// </summary>
	public class DatecsDP500Plus : DeviceServer
	{
		#region Constants and Variables
		
		/// <summary>
		/// Имя сервера
		/// </summary>
		public const string SERVER_TYPE_NAME = "Datecs DP 500+";
		
		/// <summary>
		/// Таймер
		/// </summary>
		private System.Windows.Forms.Timer _scanPacket;
		
		/// <summary>
		/// Флаг завершения обработки данных
		/// </summary>
		private bool dataCollected;

		/// <summary>
		/// Флаг старта сбора данных
		/// </summary>
		private bool startCollect;

		/// <summary>
		/// Encodings
		/// </summary>
		private static Encoding defString;

		/// <summary>
		/// Требуемые структуры
		/// </summary>
		internal enum Cop : byte
		{
			/// <summary>
			/// Command codes go in byte 2 of a packet and are matched by value in ProcessPacket.
			/// Several members share a value (0x80, 0x81, 0x84 and 0x04 each appear twice), so a
			/// received 0x84 always lands in the GetItemInfoByBarcode case, which then uses the
			/// packet's Set byte to tell item lookups from card lookups.
			/// </summary>
			OpenSet = 0x01,
			CloseSet = 0x02,

			GetItemInfoByCode = 0x81,
			GetItemInfoByBarcode = 0x84,

			RefuseItemInfo = 0x05,
			ItemInfo = 0x04,

			ItemSold = 0x80,
			ItemSoldToDepartment = 0x93,

			ItemDiscount = 0x86,

			Payment = 0x88,

			CloseReceipt = 0x92,

			PayInPayOut = 0x8F,

			PaymentCardFromKeyboard = 0x80,
			PaymentCardFromReader = 0x81,

			DiscountCardFromKeyboard = 0x82,
			DiscountCardFromReader = 0x83,

			ClientCardFromKeyboard = 0x84,

			ClientCardFromReader = 0x85,

			/// <summary>
			/// DeleteAll, ProgramItem, GetTableRow and Bell are only sent, in the Program set. They
			/// clear the device's item table, load items, read numbered table rows and finish a
			/// goods upload.
			/// </summary>
			DeleteAll = 0x0C,
			ProgramItem = 0x06,
			GetItemSold = 0x08,
			GetTableRow = 0x04,
			Bell = 0x0E
		}

		/// <summary>
		/// Set codes travel in byte 1. OpenSocket sends one OpenSet packet per set, and
		/// ProcessPacket compares the received Set byte with 0x01 (Sale) and 0x09 (Pay).
		/// </summary>
		internal enum Set : byte
		{
			Sale = 0x01,
			Pay = 0x09,
			Program = 0x05,
			Info = 0xff
		}

		/// <summary>
		/// The shown code assigns only NoError, ReceiptInvalid (null or blank code) and
		/// ItemInfoAbsent (a miss in Populate). ProcessPacket sends a refusal for any value other
		/// than NoError.
		/// </summary>
		public enum ErrorCodes
		{
			NoError,
			ItemInfoAbsent,
			NotEnoughQtty,
			SaleRestricted,
			ReceiptInvalid,
			ECRBlocked,

			CardInfoAbsent
		}

		/// <summary>
		/// ParseDiscountInfo maps the device's type field 0, 1, 2 and 3 to PercentValue,
		/// TotalPercentValue, SumValue and TotalSumValue. Any other value leaves the enum default,
		/// PercentValue.
		/// </summary>
		internal enum DiscounTypes
		{
			PercentValue,
			SumValue,
			TotalPercentValue,
			TotalSumValue
		}

		/// <summary>
		/// Collects one document between its opening and closing packets or journal records. Number
		/// plus POSNumber identify it, both when matching the close and in the duplicate check of
		/// OperationExists.
		/// </summary>
		internal class Receipt
		{
			#region Constructor

			/// <summary>
			/// Starts with whOperation PAYMENT and whReceipt None. The sale, refund, pay-in/out and
			/// report handlers overwrite both, and InsertReceiptData fills whReceipt in from
			/// whOperation when it is still None.
			/// </summary>
			public Receipt()
			{
				Items = new List<ItemStruct>();
				refundRows = new List<int>();
				Payments = new List<ECRPayment>();
				IsRefund = false;
				whReceipt = MIReceiptType.None;
				whOperation = MIOperation.PAYMENT;
			}

			#endregion

			#region GlobalVariables

			public int Number;

			public string POSNumber;

			public DateTime Date;

			public List<ItemStruct> Items;

			public int PartnerID;
			public double Sum;
			/// <summary>
			/// Running absolute value of unmatched negative lines. CreateReceipt overwrites it with
			/// Sum when the whole receipt is a refund, and InsertReceiptData adds it to or uses it
			/// as the logged total.
			/// </summary>
			public double RefundSum;
			/// <summary>
			/// One-based positions of negative-quantity lines that matched no earlier line.
			/// CreateReceipt only checks whether the list is empty before building its separate
			/// refund document.
			/// </summary>
			public List<int> refundRows;
			public bool IsRefund;
			public List<ECRPayment> Payments;
			public MIOperation whOperation;
			public MIReceiptType whReceipt;
			public bool IsAnnulment;

			#endregion

			/// <summary>
			/// Adds a line and folds a negative quantity into an earlier line with the same code
			/// and price. For example, an existing line of qty 3 at 2.50 plus an incoming -1 at
			/// 2.50 leaves one line of qty 2, moved to the end, while an incoming -3 removes the
			/// line. An unmatched -2 at 4.50 stays as its own line, records its future position in
			/// refundRows and adds 9 to RefundSum.
			/// </summary>
			public void Add(ItemStruct item)
			{
				// Normalises the code through an int, so "007" becomes "7" and matching below is
				// by numeric code. A code that is not a whole number throws FormatException or
				// OverflowException.
				item.Code = Convert.ToInt32(item.Code).ToString();

				if (item.Qtty < 0)
				{
					ItemStruct rowToReturn =
						Items.Find(
							myItem =>
							myItem.Code == item.Code
							&& myItem.Price == item.Price);
					if (rowToReturn != null)
					{
						Items.Remove(rowToReturn);
						rowToReturn.Qtty += item.Qtty;
						// ItemStruct is a reference type, so rowToReturn is the stored object
						// itself. It is removed first and, if its new quantity is not zero,
						// appended again below.
						item = rowToReturn;
					}
					else
					{
						refundRows.Add(Items.Count + 1);
						RefundSum += Math.Abs(item.Qtty*item.Price);
					}
				}

				// Zero-quantity lines are dropped, which is how a fully returned line disappears
				// from Items.
				if (item.Qtty != 0)
					Items.Add(item);
			}
		}

		/// <summary>
		/// One payment line. Live packets fill value with the paid amount, while
		/// ProcessArchiveRecord uses the tendered sum minus change.
		/// </summary>
		public class ECRPayment
		{
			public TPaymentType paymentType;
			public double value;
		}

		/// <summary>
		/// One item line as exchanged with the device. The lookup constructors copy from whatever
		/// good the shared GlobalData.WHPro.goods lookup currently holds, so each Find must run
		/// immediately before the fields are read.
		/// </summary>
		public class ItemStruct
		{
			/// <summary>
			/// Resolves a code to a good and copies its fields. Section is set first because the
			/// "-1" path below reads it. A null code, or one that is blank after trimming, gives
			/// ReceiptInvalid with padded empty fields. Any other code ends with NoError, because a
			/// miss falls back to the good with ID 1. Price comes from Good.PriceOut.
			/// </summary>
			public ItemStruct(string code, byte section)
			{
				Section = section;
				
				bool found = false;
				if (code == null)
				{
					ErrorCode = ErrorCodes.ReceiptInvalid;
					Name = "".PadLeft(15, ' ');
					Code = "0";
					Barcode = "".PadLeft(13, ' ');
					PLU = 0;
					Price = 0;
					VAT = 0;
				}
				else
				{
					// Strips surrounding whitespace, then NUL characters, so padded fields from
					// packets compare as plain codes.
					code = code.Trim().Trim('\0');
					if (code == string.Empty)
					{
						ErrorCode = ErrorCodes.ReceiptInvalid;
						Name = "".PadLeft(15, ' ');
						Code = "0";
						Barcode = "".PadLeft(13, ' ');
						PLU = 0;
						Price = 0;
						VAT = 0;
					}
					else
					{
						try
						{
							// Normalises numeric codes, for example "00123" becomes "123", so they
							// match stored codes. A non-numeric code keeps its text because the
							// exception is swallowed.
							code = Convert.ToDecimal(code).ToString();
						}
						catch (Exception ex)
						{
						}

						// The code "-1" marks a sale to a section rather than to an item;
						// ItemSoldToDepartment and DPxSELL create it. The path looks for a good
						// whose code is the section number. Without one it takes the good with ID
						// 1 and changes its tax group in the database to the VAT group found for
						// Section, or to 1 when none is found. For example, Section 3 with no good
						// coded "3" and a VAT group 3 whose ID differs from good 1's makes good 1
						// take that ID.
						if (code == "-1")
						{
							INomenclature.SearchResultsType searchResult = GlobalData.WHPro.goods.Find(Section.ToString());
							if (searchResult != INomenclature.SearchResultsType.Found)
							{
								GlobalData.WHPro.goods.Find(1); //служебный
								searchResult = GlobalData.WHPro.vatgroups.Find(Section);
								if (searchResult == INomenclature.SearchResultsType.Found)
								{
									if (GlobalData.WHPro.vatgroups.VATGroup.ID != GlobalData.WHPro.goods.Good.VATGroupID)
									{
										GlobalData.WHPro.dbApp.ExecuteNonQuery(
											"UPDATE goods SET TaxGroup = ? WHERE ID = ?",
											GlobalData.WHPro.vatgroups.VATGroup.ID, GlobalData.WHPro.goods.Good.ID);
										// LoadGoods rebuilds the goods list, so Find(1) is
										// repeated to select good 1 again before its updated
										// fields are copied below.
										GlobalData.WHPro.LoadGoods();
										GlobalData.WHPro.goods.Find(1);
									}
								}
								else
								{
									if (GlobalData.WHPro.goods.Good.VATGroupID != 1)
									{
										GlobalData.WHPro.dbApp.ExecuteNonQuery(
											"UPDATE goods SET TaxGroup = 1 WHERE ID = ?", GlobalData.WHPro.goods.Good.ID);
										GlobalData.WHPro.LoadGoods();
										GlobalData.WHPro.goods.Find(1);
									}
								}
							}
						}
						else
						{
							// Lookup order is barcode, then code. If both miss, goods are reloaded
							// from the database and both are tried again, so goods added since the
							// last load are still found.
							if (GlobalData.WHPro.goods.FindByBarcode(code))
								found = true;
							else
							{
								if (GlobalData.WHPro.goods.Find(code) == INomenclature.SearchResultsType.Found)
									found = true;
								else
								{
									GlobalData.WHPro.LoadGoods();
									if (GlobalData.WHPro.goods.FindByBarcode(code))
										found = true;
									else
									{
										if (GlobalData.WHPro.goods.Find(code) == INomenclature.SearchResultsType.Found)
											found = true;
									}
								}
							}

							// A code that matches nothing still produces a line, built from the
							// good with ID 1.
							if (!found)
							{
								GlobalData.WHPro.goods.Find(1);
							}
						}

						// PLU is the digits of the good's code read as an int, so "A-0042" gives
						// 42 and a code without digits gives 0. More digits than an int holds
						// throw OverflowException.
						PLU = Convert.ToInt32(GetDigits(GlobalData.WHPro.goods.Good.Code));
						Barcode = GetDigits(GlobalData.WHPro.goods.Good.BarCode1);
						// Name is cut, or space-padded on the right, to exactly 22 characters,
						// keeping its start.
						Name = GetString(GlobalData.WHPro.goods.Good.Name, 22, false);
						Price = GlobalData.WHPro.goods.Good.PriceOut;
						// Stock is a fixed 1000 and is not read from the database.
						Stock = 1000;
						Section = (byte) Math.Abs(GlobalData.WHPro.goods.Good.VATGroupID);
						Group = (byte) Math.Abs(GlobalData.WHPro.goods.Good.GroupID);
						// Measure is 1 when the good's first barcode contains "w" in either case,
						// otherwise 0.
						Measure = GlobalData.WHPro.goods.Good.BarCode1.ToLower().Contains("w") ? (byte)1 : (byte)0;
						// VAT is the raw tax group ID cast to byte. GetBytes later writes 1 over
						// any value outside 1 to 8.
						VAT = (byte) GlobalData.WHPro.goods.Good.VATGroupID;
						// Discount starts from the static ClientDiscount, which ParseCardInfo sets
						// when a card is read and several handlers reset to 0.
						Discount = ClientDiscount;					

						// Code is rebuilt from PLU, so the line carries the numeric good code even
						// when the device searched by barcode.
						Code = PLU.ToString();
						ErrorCode = ErrorCodes.NoError;
						ID = GlobalData.WHPro.goods.Good.ID;
					}
				}

			}

			/// <summary>
			/// Same null, blank, normalising, "-1" and fallback rules as the two-argument
			/// constructor. It differs in leaving Section at its default until it is copied from
			/// the good, and in taking Price from GetPriceOut.
			/// </summary>
			public ItemStruct(string code)
			{
				bool found = false;
				if (code == null)
				{
					ErrorCode = ErrorCodes.ReceiptInvalid;
					Name = "".PadLeft(15, ' ');
					Code = "0";
					Barcode = "".PadLeft(13, ' ');
					PLU = 0;
					Price = 0;
					VAT = 0;
				}
				else
				{
					code = code.Trim().Trim('\0');
					if (code == string.Empty)
					{
						ErrorCode = ErrorCodes.ReceiptInvalid;
						Name = "".PadLeft(15, ' ');
						Code = "0";
						Barcode = "".PadLeft(13, ' ');
						PLU = 0;
						Price = 0;
						VAT = 0;
					}
					else
					{
						try
						{
							code = Convert.ToDecimal(code).ToString();
						}
						catch (Exception ex)
						{
						}

						if (code == "-1")
						{
							INomenclature.SearchResultsType searchResult = GlobalData.WHPro.goods.Find(Section.ToString());
							if (searchResult != INomenclature.SearchResultsType.Found)
							{
								GlobalData.WHPro.goods.Find(1); //служебный
								searchResult = GlobalData.WHPro.vatgroups.Find(Section);
								if (searchResult == INomenclature.SearchResultsType.Found)
								{
									if (GlobalData.WHPro.vatgroups.VATGroup.ID != GlobalData.WHPro.goods.Good.VATGroupID)
									{
										GlobalData.WHPro.dbApp.ExecuteNonQuery(
											"UPDATE goods SET TaxGroup = ? WHERE ID = ?",
											GlobalData.WHPro.vatgroups.VATGroup.ID, GlobalData.WHPro.goods.Good.ID);
										GlobalData.WHPro.LoadGoods();
										GlobalData.WHPro.goods.Find(1);
									}
								}
								else
								{
									if (GlobalData.WHPro.goods.Good.VATGroupID != 1)
									{
										GlobalData.WHPro.dbApp.ExecuteNonQuery(
											"UPDATE goods SET TaxGroup = 1 WHERE ID = ?", GlobalData.WHPro.goods.Good.ID);
										GlobalData.WHPro.LoadGoods();
										GlobalData.WHPro.goods.Find(1);
									}
								}
							}
						}
						else
						{
							if (GlobalData.WHPro.goods.FindByBarcode(code))
								found = true;
							else
							{
								if (GlobalData.WHPro.goods.Find(code) == INomenclature.SearchResultsType.Found)
									found = true;
								else
								{
									GlobalData.WHPro.LoadGoods();
									if (GlobalData.WHPro.goods.FindByBarcode(code))
										found = true;
									else
									{
										if (GlobalData.WHPro.goods.Find(code) == INomenclature.SearchResultsType.Found)
											found = true;
									}
								}
							}

							if (!found)
							{
								GlobalData.WHPro.goods.Find(1);
							}
						}

						PLU = Convert.ToInt32(GetDigits(GlobalData.WHPro.goods.Good.Code));
						Barcode = GetDigits(GlobalData.WHPro.goods.Good.BarCode1);
						Name = GetString(GlobalData.WHPro.goods.Good.Name, 22, false);
						// Price goes through GlobalData.WHPro.GetPriceOut for the current good,
						// not the raw PriceOut field read by the other lookup paths.
						Price = GlobalData.WHPro.GetPriceOut(GlobalData.WHPro.goods.Good);
						Stock = 1000;
						Section = (byte) Math.Abs(GlobalData.WHPro.goods.Good.VATGroupID);
						Group = (byte) Math.Abs(GlobalData.WHPro.goods.Good.GroupID);
						Measure = GlobalData.WHPro.goods.Good.BarCode1.ToLower().Contains("w") ? (byte)1 : (byte)0;						
						VAT = (byte) GlobalData.WHPro.goods.Good.VATGroupID;
						Discount = ClientDiscount;
						Code = PLU.ToString();
						ErrorCode = ErrorCodes.NoError;
						ID = GlobalData.WHPro.goods.Good.ID;
					}
				}
			}

			/// <summary>
			/// Builds a line straight from a good already loaded, with no lookup and with no client
			/// discount. SendGoodsToECR uses it for every good it uploads.
			/// </summary>
			public ItemStruct(TGood good)
			{
				PLU = Convert.ToInt32(GetDigits(good.Code));
				Barcode = GetDigits(good.BarCode1);
				Name = GetString(good.Name, 22, false);
				Price = GlobalData.WHPro.GetPriceOut(good);
				Stock = 1000;
				Section = (byte) Math.Abs(good.VATGroupID);
				Group = (byte) Math.Abs(good.GroupID);
				Measure = good.BarCode1.ToLower().Contains("w") ? (byte)1 : (byte)0;				
				VAT = (byte) good.VATGroupID;
				Discount = 0;

				Code = PLU.ToString();
				ErrorCode = ErrorCodes.NoError;
				ID = good.ID;
			}

			// Методы
			public byte[] GetBytes()
			{
				// VAT values outside 1 to 8 are written back as 1, so the object itself changes,
				// not only the output.
				if (VAT < 1 || VAT > 8)
					VAT = 1;

				// Record for an ItemInfo reply: code, 22-character name, VAT, barcode, price with
				// two decimals, a literal 1, VAT twice, quantity twice with three decimals,
				// discount, then two empty fields. For example, Code "12", VAT 2, Barcode "4800",
				// Price 3.5, Qtty 2 and Discount 0 give
				// "12;<name>;2;4800;3.50;1;2;2;2.000;2.000;0;;". The decimal separator follows the
				// current culture.
				string itemData = $"{Code};{Name};{VAT};{Barcode};{Price:F2};{1};{VAT};{VAT};{Qtty:F3};{Qtty:F3};{Discount};;";
				
				// GetEncodedString uses the Arabic converter when the encoding is utf-8 or
				// windows-1256, and the plain encoding otherwise.
				return DatecsDP500Plus.GetEncodedString(itemData);
			}

			public byte[] GetBytes(bool iB)
			{
				if (VAT < 1 || VAT > 8)
					VAT = 1;
				// Item programming record for SendGoodsToECR: a leading 0, then code, name, VAT,
				// barcode, price, a literal 1, VAT twice and empty trailing fields, with no
				// quantity or discount.
				string itemData = $"0;{Code};{Name};{VAT};{Barcode};{Price:F2};{1};{VAT};{VAT};;;;";
				
				return DatecsDP500Plus.GetEncodedString(itemData);
			}

			/// <summary>
			/// Fills an existing object from a code. Unlike the constructors, it reloads goods
			/// first and tries barcode then code only once. A non-numeric code throws from
			/// Convert.ToDecimal, and a miss sets ItemInfoAbsent with zeroed fields instead of
			/// falling back to good 1.
			/// </summary>
			public void Populate(string code)
			{
				bool found = false;
				if (code == null)
				{
					ErrorCode = ErrorCodes.ReceiptInvalid;
					Name = "".PadLeft(15, ' ');
					Code = "0";
					Barcode = "".PadLeft(13, ' ');
					PLU = 0;
					Price = 0;
					VAT = 0;
				}
				else
				{
					GlobalData.WHPro.LoadGoods();
					code = Convert.ToDecimal(code).ToString();
					if (code == "-1")
					{
						// Section must be set before the call for this "-1" path, which otherwise
						// works as in the constructors.
						INomenclature.SearchResultsType searchResult = GlobalData.WHPro.goods.Find(Section.ToString());
						if (searchResult != INomenclature.SearchResultsType.Found)
						{
							GlobalData.WHPro.goods.Find(1); //служебный
							searchResult = GlobalData.WHPro.vatgroups.Find(Section);
							if (searchResult == INomenclature.SearchResultsType.Found)
							{
								if (GlobalData.WHPro.vatgroups.VATGroup.ID != GlobalData.WHPro.goods.Good.VATGroupID)
								{
									GlobalData.WHPro.dbApp.ExecuteNonQuery(
										"UPDATE goods SET TaxGroup = ? WHERE ID = ?",
										GlobalData.WHPro.vatgroups.VATGroup.ID, GlobalData.WHPro.goods.Good.ID);
									GlobalData.WHPro.LoadGoods();
									GlobalData.WHPro.goods.Find(1);
								}
							}
							else
							{
								if (GlobalData.WHPro.goods.Good.VATGroupID != 1)
								{
									GlobalData.WHPro.dbApp.ExecuteNonQuery(
										"UPDATE goods SET TaxGroup = 1 WHERE ID = ?", GlobalData.WHPro.goods.Good.ID);
									GlobalData.WHPro.LoadGoods();
									GlobalData.WHPro.goods.Find(1);
								}
							}
						}
					}
					else
					{
						if (GlobalData.WHPro.goods.FindByBarcode(code))
							found = true;
						else
						{
							if (GlobalData.WHPro.goods.Find(code) == INomenclature.SearchResultsType.Found)
								found = true;
						}

						if (!found)
						{
							ErrorCode = ErrorCodes.ItemInfoAbsent;
							Name = "".PadLeft(15, ' ');
							Code = "0";
							Barcode = "".PadLeft(13, ' ');
							PLU = 0;
							Price = 0;
							VAT = 0;

							return;
						}
						
						
					}

					PLU = Convert.ToInt32(GetDigits(GlobalData.WHPro.goods.Good.Code));
					Barcode = GetDigits(GlobalData.WHPro.goods.Good.BarCode1);
					Name = GetString(GlobalData.WHPro.goods.Good.Name, 22, false);
					// Uses the raw PriceOut and a zero Discount, so a client card discount is not
					// applied here.
					Price = GlobalData.WHPro.goods.Good.PriceOut;
					Stock = 1000;
					Section = (byte) Math.Abs(GlobalData.WHPro.goods.Good.VATGroupID);
					Group = (byte) Math.Abs(GlobalData.WHPro.goods.Good.GroupID);
					Measure = GlobalData.WHPro.goods.Good.BarCode1.ToLower().Contains("w") ? (byte)1 : (byte)0;					
					VAT = (byte) GlobalData.WHPro.goods.Good.VATGroupID;
					Discount = 0;

					Code = PLU.ToString();
					ErrorCode = ErrorCodes.NoError;
					ID = GlobalData.WHPro.goods.Good.ID;
				}
			}

			#region Variables

			/// <summary>
			/// PLU is the numeric good code. Code repeats it as text, and Receipt.Add matches on it
			/// and CreateReceipt adds lines by it.
			/// </summary>
			public int PLU;
			public string Barcode;
			public string Name; //22-байтовая строка
			public double Price;
			public double Stock;
			public byte Section;
			public byte Group;
			public byte Measure;
			public byte VAT;
			public double Discount;
			public byte Flags;

			public string Code;
			/// <summary>
			/// Decides in ProcessPacket whether an ItemInfo or a RefuseItemInfo reply is sent.
			/// </summary>
			public ErrorCodes ErrorCode;
			/// <summary>
			/// Callers set Qtty after construction. A negative value marks a returned line in
			/// Receipt.Add and CreateReceipt.
			/// </summary>
			public double Qtty;
			/// <summary>
			/// Database ID of the good. CreateReceipt adds lines with an ID above 1 by Code, and
			/// the rest by ID.
			/// </summary>
			public int ID;

			#endregion
		}

		/// <summary>
		/// One framed message. Outgoing bytes are length, set, command, extra, logical number,
		/// error, then data, where the length byte counts everything after itself. Incoming buffers
		/// are read with byte 3 into ExtraData and byte 4 into Error. Byte 5 is skipped and the
		/// payload starts at byte 6, and the Parse methods split it on semicolons.
		/// </summary>
		internal class PacketObject
		{
			#region Constructor

			/// <summary>
			/// ToECR is built at once. GetBytes also fills Len.
			/// </summary>
			public PacketObject(Set set, Cop cop, int logN, byte[] data)
			{
				Set = (byte) set;
				Cop = (byte) cop;
				this.LogN = (byte) logN;
				Data = data;

				ToECR = GetBytes();

			}

			public PacketObject(Set set, Cop cop, int logN)
			{
				Set = (byte) set;
				Cop = (byte) cop;
				this.LogN = (byte) logN;
				Data = new byte[] {};

				ToECR = GetBytes();
			}

			/// <summary>
			/// Parses a received buffer. FromECR is sized to the buffer length minus 6, but only
			/// Len - 5 bytes are copied into it. With the 256-byte buffer from ReceiveFromECR and
			/// Len 20, it holds bytes 6 to 20 followed by zeros up to 250 bytes. A buffer shorter
			/// than 6 bytes throws.
			/// </summary>
			public PacketObject(byte[] data)
			{
				Len = data[0];
				Set = data[1];
				Cop = data[2];
				ExtraData = data[3];
				Error = data[4];

				FromECR = new byte[data.Length - 6];
				if (data.Length > 6)
					Array.ConstrainedCopy(data, 6, FromECR, 0, Math.Max(0, Math.Min(Len - 5, FromECR.Length)));
			}

			#endregion

			/// <summary>
			/// Same header reading as the byte-array constructor, but it copies every byte after
			/// index 5 whatever Len says.
			/// </summary>
			public void SetFromECR(byte[] data)
			{
				Len = data[0];
				Set = data[1];
				Cop = data[2];
				ExtraData = data[3];
				Error = data[4];

				FromECR = new byte[data.Length - 6];
				if (data.Length > 6)
					Array.ConstrainedCopy(data, 6, FromECR, 0, data.Length - 6);
			}

			#region Variables

			public byte Len;
			public byte Set;
			public byte Cop;
			public byte ExtraData;
			public byte LogN;
			public byte Error;
			public byte[] Data;
			public byte[] ToECR;
			public byte[] FromECR;

			public string ECRID;
			public string ItemCode;
			public string ItemBarcode;
			public double ItemPrice;
			public double ItemQtty;
			public int ItemVAT;
			public string CardNumber;
			public int ReceiptNumber;
			public int ReceiptOperationNumber;
			public double ReceiptSum;
			public double ReceiptMoney;
			public double Discount;
			public DiscounTypes DiscountType;
			public bool IsRefund;
			public ECRPayment Payment;
			public bool IsAnnulment;

			#endregion

			#region Methods

			/// <summary>
			/// With no data the packet is six bytes and the length byte is 5; 12 data bytes give 18
			/// bytes and a length of 17. The whole packet must stay within 256 bytes, because the
			/// length is cast to one byte.
			/// </summary>
			public byte[] GetBytes()
			{
				var op = new List<byte>();
				op.Add(0x00);
				op.Add(Set);
				op.Add(Cop);
				op.Add(ExtraData);
				op.Add(LogN);
				op.Add(Error);
				op.AddRange(Data);

				Len = (byte) (op.Count - 1);
				op[0] = (byte) (op.Count - 1);

				return op.ToArray();
			}

			/// <summary>
			/// t[0] becomes ECRID with a "DT" prefix, t[2] is the item code or barcode, t[3] the
			/// price and t[4] the quantity. Numbers parse with the current culture, and fewer than
			/// five fields throw.
			/// </summary>
			public void ParseItemInfo()
			{
				string data = defString.GetString(FromECR);
				string[] t = data.Split(';');
				ECRID = "DT" + t[0];
				ItemCode = t[2];
				ItemPrice = Convert.ToDouble(t[3]);
				ItemQtty = Convert.ToDouble(t[4]);
			}

			/// <summary>
			/// Also reads the line discount amount t[5] (empty means 0), the receipt number t[7]
			/// and the operation number t[8]. ProcessPacket treats operation number 1 as the first
			/// line of a new receipt.
			/// </summary>
			public void ParseItemSoldInfo()
			{
				string data = defString.GetString(FromECR);
				string[] t = data.Split(';');
				ECRID = "DT" + t[0];
				ItemCode = t[2];
				ItemPrice = Convert.ToDouble(t[3]);
				ItemQtty = Convert.ToDouble(t[4]);
				Discount = String.IsNullOrEmpty(t[5]) ? 0 : Convert.ToDouble(t[5]);
				ReceiptNumber = Convert.ToInt32(t[7]);
				ReceiptOperationNumber = Convert.ToInt32(t[8]);
			}

			/// <summary>
			/// Payment type t[2] values 0, 1 and 2 become cash, card and bank. Value 10 marks an
			/// annulment and keeps the numeric cast, and any other number counts as foreign. t[7]
			/// is the receipt number, t[10] the total and t[11] the paid amount stored in Payment.
			/// A non-numeric t[2] throws in the first cast.
			/// </summary>
			public void ParsePaymentInfo()
			{
				double paidForeign = 0;
				string data = defString.GetString(FromECR);
				string[] t = data.Split(';');
				ECRID = "DT" + t[0];
				TPaymentType paymentType = (TPaymentType) Convert.ToInt16(t[2]);
				switch (t[2])
				{
					case "0":
						paymentType = TPaymentType.CASH;
						break;
					case "1":
						paymentType = TPaymentType.CARD;
						break;
					case "2":
						paymentType = TPaymentType.BANK;
						break;
					case "10":
						IsAnnulment = true;
						break;
					default:
						paymentType = TPaymentType.FOREIGN;
						break;
				}
				ReceiptNumber = Convert.ToInt32(t[7]);
				ReceiptSum = Convert.ToDouble(t[10]);
				ReceiptMoney = Convert.ToDouble(t[11]);

				Payment = new ECRPayment { paymentType = paymentType, value = ReceiptMoney };

				// Counts the non-empty fields t[12] to t[15]. If the payload has fewer fields, the
				// index exception is logged and the count reached so far is kept.
				try
				{
					for (int i = 12; i < 16; i++)
					{
						paidForeign += String.IsNullOrEmpty(t[i])? 0: 1;
					}
				}
				catch (Exception ex)
				{
					Logger.RegisterMessage(this, ex.Message);
				}

				// The receipt counts as a refund when none of those fields held anything. For
				// example, t[12] to t[15] all empty give IsRefund true, while a single filled one
				// gives false.
				IsRefund = (paidForeign == 0);
			}

			/// <summary>
			/// Only the device id and the receipt number t[7] are needed to match the close against
			/// the open receipt.
			/// </summary>
			public void ParseCloseReceiptInfo()
			{
				string data = defString.GetString(FromECR);
				string[] t = data.Split(';');
				ECRID = "DT" + t[0];
				ReceiptNumber = Convert.ToInt32(t[7]);
			}

			/// <summary>
			/// Section sale: ItemCode is forced to "-1" so ItemStruct takes its section path. t[2]
			/// becomes ItemVAT, which ProcessPacket passes on as the section.
			/// </summary>
			public void ParseFreeSumInfo()
			{
				string data = defString.GetString(FromECR);
				string[] t = data.Split(';');
				ECRID = "DT" + t[0];
				ItemCode = "-1";
				ReceiptNumber = Convert.ToInt32(t[7]);
				ItemVAT = Convert.ToInt32(t[2]);
				ItemPrice = Convert.ToDouble(t[3]);
				ItemQtty = Convert.ToDouble(t[4]);
			}

			/// <summary>
			/// The sign of t[4] is flipped, so a device value of -5 is stored as a Discount of 5
			/// and a positive value becomes negative.
			/// </summary>
			public void ParseDiscountInfo()
			{
				string data = defString.GetString(FromECR);
				string[] t = data.Split(';');
				ECRID = "DT" + t[0];
				switch (t[2])
				{
					case "0":
						DiscountType = DiscounTypes.PercentValue;
						break;
					case "1":
						DiscountType = DiscounTypes.TotalPercentValue;
						break;
					case "2":
						DiscountType = DiscounTypes.SumValue;
						break;
					case "3":
						DiscountType = DiscounTypes.TotalSumValue;
						break;
				}
				Discount = Convert.ToDouble(t[4])*-1;
			}

			/// <summary>
			/// Looks up the card in partners and, as a side effect, stores the result in the static
			/// ClientDiscount, so item lines built afterwards start with it. A card with no partner
			/// row gives 0.
			/// </summary>
			public void ParseCardInfo()
			{
				string data = defString.GetString(FromECR);
				string[] t = data.Split(';');
				ECRID = "DT" + t[0];
				string cardNumber = t[2];
				DiscountType = DiscounTypes.PercentValue;
				Discount = GetDiscountByCard(cardNumber);
				ClientDiscount = Discount;
			}

			/// <summary>
			/// t[7] is the receipt number and t[10] the signed sum, whose sign ProcessPacket uses
			/// to choose pay-in or pay-out.
			/// </summary>
			public void ParsePayInOut()
			{
				string data = defString.GetString(FromECR);
				string[] t = data.Split(';');
				ECRID = "DT" + t[0];
				ReceiptNumber = Convert.ToInt32(t[7]);
				ReceiptSum = Convert.ToDouble(t[10]);
			}

			#endregion
		}

		/// <summary>
		/// Объект подключения
		/// </summary>
		private Socket socket;

		/// <summary>
		/// Объект чека
		/// </summary>
		private Receipt receipt;
		private Receipt receiptFromArchive;
		/// <summary>
		/// Объект продажи
		/// </summary>
		private WarehouseProOperation operation;

		/// <summary>
		/// Логический номер фискального устройства
		/// </summary>
		private int ECRLogicNumber;

		/// <summary>
		/// Счетчик цикла получения данных
		/// </summary>
		private long CycleCounter;

		/// <summary>
		/// Maps a record's position in the current file's operations list to its journal number, so
		/// InsertReceiptData can store the number of the record being replayed.
		/// </summary>
		private Dictionary<int, int> journalDictionary;

		/// <summary>
		/// Position of the record being replayed from a file. GetArchiveFromFile sets it and
		/// InsertReceiptData reads it.
		/// </summary>
		private int currentRecord;

		/// <summary>
		/// Static client-card discount percent shared by every instance. ParseCardInfo sets it, the
		/// code-based ItemStruct constructors copy it, and close, clear and open handlers reset it
		/// to 0.
		/// </summary>
		private static double ClientDiscount;

		#endregion

		#region Overriders

		/// <summary>
		/// Sets every listed base-class option flag to true in one chained assignment. It requires
		/// a license and offers the Network and File interfaces, with 4999 as default port. It also
		/// replaces the static Arabic converter, so all instances share the one made last.
		/// </summary>
		public DatecsDP500Plus()
		{
			ECRLogicNumber = 1;
			_AutoStart =
				_BaudRate =
				_Clients =
				_DataBits =
				_Enabled =
				_Interface =
				_Parity =
				_PortNumber =
				_RequestInterval =
				_ServerId =
				_ServerName =
				_ServerType =
				_Started =
				_StopBit =
				_SupportedInterfaces =
				_ECRSerialNumber =
				_Liter =
				_Partner =
				_Object =
				_RecordId =
				_ServerEncoding =
				_ServerObject =
				_ServerPartner =
				_IPAddress =
				_IPPort =
				_AlternativeUnload =
				_GoodsGroupList =  
				_GlobalExchangeFolderIn = true;
			LicenseRequired = true;
			SupportedInterfaces = new List<Interfaces>
			                      	{
			                      		Interfaces.Network,
			                      		Interfaces.File
			                      	};
			SetCulture();

			DefaultPort = "4999";

			AssemblyVersion = Assembly.GetExecutingAssembly().GetName().ToString();

			arabic = new Arabic();
		}

		/// <summary>
		/// Returns early when the database could not be initialised. Both modes set the encoding
		/// before anything else, because packet parsing and GetEncodedString use it. Network mode
		/// then, if not yet started, optionally uploads goods, connects, catches up on the journal
		/// with GetArchive, and only then starts the timer. File mode processes every journal file
		/// once and stops itself.
		/// </summary>
		public override void StartWorking()
		{
			base.StartWorking();

			GlobalData.WHProInit(true);

			if (GlobalData.WHPro == null)
			{
				return;
			}

			switch (Interface)
			{
				#region IP

				case Interfaces.Network:
					{
						_scanPacket = new System.Windows.Forms.Timer();

						defString = Encoding.GetEncoding(GlobalData.EncodingDictionary[ServerEncoding]);

						try
						{
							// Everything below runs only while the server is not yet marked
							// started.
							if (!Started)
							{
								_scanPacket.Interval = RequestInterval;
								_scanPacket.Tick += ScanPacketTick;
								Started = true;
								Application.DoEvents();
								Logger.RegisterMessage(this, "Started");
								// SendGoodsToECR ends with DisconnectECR, so ECRConnected opens
								// the connection again just after.
								if (AlternativeUnload)
									SendGoodsToECR();
								if (ECRConnected())
								{
									GetArchive();
									_scanPacket.Start();
								}
								else
								{
									// A failed connection stops the server again; Started is
									// already true, so StopWorking disposes the timer just
									// created.
									StopWorking();
								}
							}
						}
						catch (Exception ex)
						{
							Logger.RegisterMessage(this, ex);
						}
					}
					break;

				#endregion

				#region File

				case Interfaces.File:
					{
						Started = true;
						ServerActiveState = ServerActiveState.Working;
						defString = Encoding.GetEncoding(GlobalData.EncodingDictionary[ServerEncoding]);
						GetDataFromFiles();
						StopWorking();
					}
					break;

				#endregion
			}

		}

		/// <summary>
		/// Acts only while Started. Network mode stops and disposes the timer before DisconnectECR,
		/// so no tick runs against a closing socket. Exceptions are logged, not thrown.
		/// </summary>
		public override void StopWorking()
		{
			try
			{
				if (Started)
				{
					switch (Interface)
					{
						case Interfaces.Network:
							{
								_scanPacket.Stop();
								_scanPacket.Dispose();
								DisconnectECR();
								Started = false;
								_scanPacket = null;
								GC.Collect();
								base.StopWorking();
								Logger.RegisterMessage(this, "Stopped");

								ServerActiveState = ServerActiveState.Stopped;
							}
							break;

						case Interfaces.File:
							{
								Started = false;
								GC.Collect();
								base.StopWorking();
								Logger.RegisterMessage(this, "Stopped");

								ServerActiveState = ServerActiveState.Stopped;
							}
							break;
					}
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

		#endregion

		#region EventProcedures

		/// <summary>
		/// Core of network mode. The timer is stopped while a tick runs and restarted at the end,
		/// so DoEvents calls inside cannot start a second tick. Each tick reconnects a missing or
		/// dropped socket and reads one packet when bytes are waiting. After more than 1000 ticks
		/// it also reloads goods and opens the Info set.
		/// </summary>
		private void ScanPacketTick(object sender, EventArgs e)
		{
			Application.DoEvents();

			// Counts ticks. With a 100 ms interval, the reload below comes roughly every 100
			// seconds plus processing time.
			CycleCounter++;

			try
			{
				_scanPacket.Stop();

				if (socket == null || !socket.Connected)
				{
					Application.DoEvents();
					DisconnectECR();

					ECRConnected();
				}

				if (socket != null && socket.Available > 0)
					ReceiveFromECR(socket);
				// The counter is reset here, so the reload repeats every 1001 ticks.
				if (socket != null && socket.Connected & CycleCounter > 1000)
				{
					GlobalData.WHPro.LoadGoods();
					CycleCounter = 0;
					// OpenSocket reuses the connected socket. It returns null when the reply
					// length does not match, and the next tick then reconnects.
					socket = OpenSocket(Set.Info);
				}

				_scanPacket.Start();
			}
			catch (Exception ex)
			{
				// Any failure drops the connection and nulls the field, then restarts the timer,
				// so the next tick starts a fresh connection.
				Logger.RegisterMessage(this, ex.Message);
				try
				{
					DisconnectECR();
					if (socket != null)
						socket.Disconnect(true);
				}
				catch (Exception) { }
				socket = null;
				if (_scanPacket != null)
					_scanPacket.Start();
			}

		}

		#endregion

		#region Methods

		/// <summary>
		/// Reads bytes as a little-endian number by building hex from the last byte to the first,
		/// so {0x34, 0x12} gives 0x1234, which is 4660. Eight bytes with the top bit set come back
		/// negative. An empty array or any conversion failure returns 0.
		/// </summary>
		public static long LongFromArchive(byte[] data)
		{
			long result = 0;
			string hex = "";
			for (int i = data.Length - 1; i >= 0; i--)
			{
				hex += string.Format("{0:X2}", data[i]);
			}
			try
			{
				result = Convert.ToInt64(hex, 16);
			}
			catch (Exception)
			{
			}
			return result;
		}

		/// <summary>
		/// Decodes with the shared encoding and trims whitespace. A decoding error yields an empty
		/// string.
		/// </summary>
		public static string StringFromArchive(byte[] data)
		{
			string result = "";
			try
			{
				result = defString.GetString(data);
			}
			catch (Exception)
			{
			}
			return result.Trim();
		}

		/// <summary>
		/// The bytes are day, month, years after 2000, hour, minute and second. An impossible value
		/// such as month 13 gives the current local time instead.
		/// </summary>
		public static DateTime DateTimeFromArchive(byte[] data)
		{
			DateTime result = DateTime.Now;
			try
			{
				result = new DateTime(2000 + data[2], data[1], data[0], data[3], data[4], data[5]);
			}
			catch (Exception)
			{
			}
			return result;
		}

		/// <summary>
		/// Only ItemStruct records pass through here. Other packets call defString.GetBytes
		/// directly.
		/// </summary>
		private static byte[] GetEncodedString(string text)
		{
			switch (defString.BodyName)
			{
				case "utf-8":
				case "windows-1256":
					return arabic.GetBytes(text);
			}
			return defString.GetBytes(text);
		}

		/// <summary>
		/// Writes value × 10^power as a binary integer, least significant byte first. For example,
		/// 12.34 with power 2 and 2 bytes is 1234, which is 0x04D2, giving {0xD2, 0x04}. Digits
		/// beyond power are cut off by the long cast.
		/// </summary>
		private byte[] ToBCDFormatA(double value, short power, short qbytes)
		{
			var result = new byte[qbytes];
			string format = "{0:X" + (qbytes*2).ToString() + "}";
			string hex = string.Format(format, (long) (value*Math.Pow(10, power)));
			for (int i = 0; i < qbytes; i++)
			{
				result[i] = Convert.ToByte(hex.Substring((qbytes - i - 1)*2, 2), 16);
			}
			return result;
		}

		/// <summary>
		/// Scale 0: only the integer part of value is written.
		/// </summary>
		private byte[] ToBCDFormatA(double value, short qbytes)
		{
			return ToBCDFormatA(value, 0, qbytes);
		}

		/// <summary>
		/// Reverses ToBCDFormatA by reading bytes least significant first, so {0xD2, 0x04} gives
		/// 0x04D2, which is 1234.
		/// </summary>
		private static long FromBCDFormatA(IEnumerable data)
		{
			string hex = "";
			foreach (object item in data)
			{
				hex = string.Format("{0:X2}", item) + hex;
			}
			return Convert.ToInt64(hex.Trim(), 16);
		}

		private byte[] ToBCD(double value, short qbytes)
		{
			return ToBCD(value, 0, qbytes);
		}

		/// <summary>
		/// Same binary value as ToBCDFormatA, but most significant byte first, so 12.34 with power
		/// 2 and 2 bytes gives {0x04, 0xD2}.
		/// </summary>
		private byte[] ToBCD(double value, short power, short qbytes)
		{
			var result = new byte[qbytes];
			string format = "{0:X" + (qbytes*2).ToString() + "}";
			string hex = string.Format(format, (long) (value*Math.Pow(10, power)));
			for (int i = 0; i < qbytes; i++)
			{
				result[i] = Convert.ToByte(hex.Substring(i*2, 2), 16);
			}
			return result;
		}

		/// <summary>
		/// Writes decimal digits two per byte, so 12.34 with power 2 and 2 bytes becomes "1234",
		/// giving {0x12, 0x34}. A value with more digits than qbytes × 2 keeps them in the string,
		/// and only the leading ones are used.
		/// </summary>
		private byte[] ToBCDX(double value, short power, short qbytes)
		{
			var result = new byte[qbytes];
			string format = "".PadLeft(qbytes*2, '0');
			string digits = ((long) (value*Math.Pow(10, power))).ToString(format);
			for (int i = 0; i < qbytes; i++)
			{
				result[i] = Convert.ToByte(digits.Substring(i*2, 2), 16);
			}
			return result;
		}

		/// <summary>
		/// Writes one decimal digit per byte. 12.34 with power 2 and 2 bytes gives the digits
		/// "1234", expanded to "01020304"; its last four characters give {0x03, 0x04}, so only the
		/// lowest qbytes digits survive.
		/// </summary>
		private byte[] ToBCDXDoubles(double value, short power, short qbytes)
		{
			var result = new byte[qbytes];
			string format = "".PadLeft(qbytes*2, '0');
			string digits = ((long) (value*Math.Pow(10, power))).ToString(format);
			string doubled = "";
			for (int i = 0; i < digits.Length; i++)
			{
				doubled = doubled + "0" + digits.Substring(i, 1);
			}
			doubled = doubled.Substring(doubled.Length - qbytes*2);
			for (int i = 0; i < qbytes; i++)
			{
				result[i] = Convert.ToByte(doubled.Substring(i*2, 2), 16);
			}
			return result;
		}

		/// <summary>
		/// Keeps ASCII digits only, so "A1-2b" gives "12" and a string without digits gives "0". A
		/// null argument throws.
		/// </summary>
		private static string GetDigits(string argString)
		{
			string digits = "";
			for (int i = 0; i < argString.Length; i++)
			{
				if (argString[i] >= '0' && argString[i] <= '9')
					digits += argString[i];
			}
			if (digits == "")
				digits = "0";
			return digits;
		}

		/// <summary>
		/// Forces an exact length. "123456" with length 4 gives "1234", or "3456" when
		/// fromRightSide is set. "12" gives "1200", or "0012" when fromRightSide is set.
		/// </summary>
		private static string GetDigits(string argString, int length, bool fromRightSide)
		{
			argString = GetDigits(argString);
			if (argString.Length > length)
			{
				int excess = argString.Length - length;
				argString = argString.Remove(fromRightSide ? 0 : length, excess);
			}
			else if (argString.Length < length)
			{
				argString = fromRightSide ? argString.PadLeft(length, '0') : argString.PadRight(length, '0');
			}
			return argString;
		}

		/// <summary>
		/// Same cut-or-pad rule with spaces. ItemStruct calls it with 22 and false, keeping the
		/// start of the name and padding on the right.
		/// </summary>
		private static string GetString(string argString, int length, bool fromRightSide)
		{
			if (argString.Length > length)
			{
				int excess = argString.Length - length;
				argString = argString.Remove(fromRightSide ? 0 : length, excess);
			}
			else if (argString.Length < length)
			{
				argString = fromRightSide ? argString.PadLeft(length, ' ') : argString.PadRight(length, ' ');
			}
			return argString;
		}

		/// <summary>
		/// Reads bytes most significant first, so {0x12, 0x34} gives 0x1234, which is 4660. The
		/// leading "0" lets an empty input parse as 0.
		/// </summary>
		private static long FromBCD(IEnumerable data)
		{
			string hex = "0";
			foreach (object item in data)
			{
				hex += string.Format("{0:X2}", item);
			}
			return Convert.ToInt64(hex.Trim(), 16);
		}

		/// <summary>
		/// Sums every byte from index 2 onward and returns the low byte of the sum. For example,
		/// bytes 0x10 and 0xF5 after the first two sum to 0x105, giving 0x05. BitConverter.GetBytes
		/// on a long returns eight bytes, so the first branch is the one taken.
		/// </summary>
		private byte CRC(byte[] sequence)
		{
			long sum = 0;
			for (int i = 2; i < sequence.Length; i++)
				sum += sequence[i];
			byte[] sumBytes = BitConverter.GetBytes(sum);
			if (sumBytes.Length > 2)
				sumBytes = new[] {sumBytes[0], sumBytes[1]};
			else if (sumBytes.Length < 2)
				sumBytes = new byte[] {sumBytes[0], 0};
			return sumBytes[0];
		}

		public override string ToString()
		{
			return SERVER_TYPE_NAME;
		}

		/// <summary>
		/// Reads the discount of the first partner row with that card number. No row gives 0.
		/// </summary>
		private static double GetDiscountByCard(string cardNumber)
		{
			string sqlQuery = "SELECT TOP 1 Discount FROM partners WHERE CardNumber = ?";

			object discount = GlobalData.WHPro.dbApp.ExecuteScalar(sqlQuery, cardNumber);

			return discount == null ? 0 : Convert.ToDouble(discount);
		}

		/// <summary>
		/// Opens the Sale set. Returns false when no socket came back from OpenSocket.
		/// </summary>
		private bool ConnectECR()
		{
			socket = OpenSocket(Set.Sale);
			return socket != null ? socket.Connected : false;
		}

		/// <summary>
		/// Returns the existing socket while it is connected, so later OpenSocket calls share one
		/// TCP connection. Otherwise it makes up to ten connect attempts, each after about two
		/// seconds in WaitAnswer, so an unreachable address can block for about twenty seconds plus
		/// connect time while messages are still pumped. A malformed IPAddress or IPPort setting
		/// throws from Parse.
		/// </summary>
		private Socket InitSocket()
		{
			if (socket != null && socket.Connected)
				return socket;
			ServerActiveState = ServerActiveState.DeviceConnecting;
			var sc = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);

			sc.ExclusiveAddressUse = false;

			IPAddress ipAdd = System.Net.IPAddress.Parse(IPAddress);
			int port = int.Parse(IPPort);
			if (ipAdd == null)
				return null;

			var sRemote = new IPEndPoint(ipAdd, port);

			int i = 0;
			while (!sc.Connected && i < 10)
			{
				i++;
				WaitAnswer(200, 10);
				try
				{
					sc.Connect(sRemote);
				}
				catch (Exception ex)
				{
					Logger.RegisterMessage(this, ex.Message);
				}
			}

			// The socket is returned whether or not an attempt succeeded. A Send on it then throws
			// to the caller if it never connected.
			ServerActiveState = ServerActiveState.Working;
			return sc;
		}

		/// <summary>
		/// Blocks for about cycleCount × period milliseconds while letting the UI process messages;
		/// 200 × 10 is two seconds.
		/// </summary>
		private void WaitAnswer(int cycleCount, int period)
		{
			for (int i = 0; i < cycleCount; i++)
			{
				Application.DoEvents();
				Thread.Sleep(period);
			}
		}

		/// <summary>
		/// Sends OpenSet for one set and accepts the socket only when a single Receive returns
		/// exactly the length announced in its first byte plus one. A reply split across reads, or
		/// any other length, returns null. Receive blocks until something arrives.
		/// </summary>
		private Socket OpenSocket(Set set)
		{
			Socket cs = InitSocket();

			if (cs == null)
				return null;

			cs.Send(new PacketObject(set, Cop.OpenSet, ECRLogicNumber).GetBytes());

			const int packetLength = 255;

			var buff = new byte[packetLength];

			int recLen = cs.Receive(buff);

			if (recLen == (buff[0] + 1))
				return cs;
			return null;
		}

		/// <summary>
		/// Sends CloseSet and reads the reply, which passes through ProcessPacket like any other.
		/// Failures are swallowed so DisconnectECR can still close the remaining sets.
		/// </summary>
		private void CloseSocket(Set set)
		{
			try
			{
				if (socket != null)
				{
					socket.Send(new PacketObject(set, Cop.CloseSet, ECRLogicNumber).GetBytes());
					ReceiveFromECR(socket);
				}
			}
			catch (Exception ex)
			{
			}
		}

		/// <summary>
		/// Opens Sale, Pay and Program in that order. It returns true once Sale opened, whatever
		/// the later replies. The field ends with what the Program open returns, so a mismatch
		/// there leaves it null for the next tick to reconnect. A mismatch on Pay makes the Program
		/// open build a fresh connection.
		/// </summary>
		private bool ECRConnected()
		{
			if (!ConnectECR())
				return false;

			socket = OpenSocket(Set.Pay);
			socket = OpenSocket(Set.Program);
			return true;
		}

		/// <summary>
		/// Reads one packet into a 256-byte buffer, looping while bytes are waiting or until the
		/// count reaches the length byte, with messages pumped between reads. It then hands the
		/// buffer to ProcessPacket and returns the decoded payload. That text still ends in NUL
		/// characters after the real data.
		/// </summary>
		private string ReceiveFromECR(Socket socket)
		{
			const int Size = 256;
			var buff = new byte[Size];

			int recLen = 0;

			bool dataLoaded = false;

			while ((socket.Available > 0 || !dataLoaded) && recLen < Size)
			{
				Application.DoEvents();
				recLen += socket.Receive(buff, recLen, Math.Min(socket.Available, Size - recLen), SocketFlags.None);
				dataLoaded = recLen > 0 && recLen >= buff[0];
			}

			return ProcessPacket(new PacketObject(buff));
		}

		/// <summary>
		/// Dispatches on the command byte. Item and card lookups are answered at once on the shared
		/// socket. Sale, discount and payment packets build the receipt field, and close or
		/// pay-in/out packets store it. Every path returns the payload as text, which GetArchive,
		/// GetECRID and RefreshLastArchiveRecord split on semicolons.
		/// </summary>
		private string ProcessPacket(PacketObject _packet)
		{
			Application.DoEvents();

			switch ((Cop) _packet.Cop)
			{
				case Cop.OpenSet:
					{

					}
					break;
				case Cop.CloseSet:
					{

					}
					break;
				case Cop.GetItemInfoByCode:
					{
						_packet.ParseItemInfo();

						// Any non-blank code resolves, through the fallback to good 1, so a
						// refusal is sent only for a blank code.
						var stock = new ItemStruct(_packet.ItemCode);
						stock.Qtty = _packet.ItemQtty;

						if (stock.ErrorCode == ErrorCodes.NoError)
							socket.Send(new PacketObject(Set.Sale, Cop.ItemInfo, ECRLogicNumber, stock.GetBytes()).GetBytes());
						else
							socket.Send(new PacketObject(Set.Sale, Cop.RefuseItemInfo, ECRLogicNumber).GetBytes());
					}
					break;
				case Cop.GetItemInfoByBarcode:
					{
						// 0x84 in the Sale set (0x01) is a barcode lookup, and in the Pay set
						// (0x09) a card lookup. Any other set gets no reply.
						if (_packet.Set == 0x01)
						{
							_packet.ParseItemInfo();

							var stock = new ItemStruct(_packet.ItemCode);
							// The reply carries the barcode the device sent, not the one stored
							// for the good.
							stock.Barcode = _packet.ItemCode;
							stock.Qtty = _packet.ItemQtty;

							if (stock.ErrorCode == ErrorCodes.NoError)
								socket.Send(new PacketObject(Set.Sale, Cop.ItemInfo, ECRLogicNumber, stock.GetBytes()).GetBytes());
							else
								socket.Send(new PacketObject(Set.Sale, Cop.RefuseItemInfo, ECRLogicNumber).GetBytes());
						}
						else
						{
							if (_packet.Set == 0x09)
							{
								_packet.ParseCardInfo();
								if (_packet.Discount != 0)
								{
									// Card reply: the discount percent negated and rounded to two
									// decimals, so 5 gives "C;0;-5;;;;". A card without a discount
									// gets a refusal instead.
									string itemData = $"C;0;{Math.Round(_packet.Discount*-1, 2)};;;;";
									socket.Send(new PacketObject(Set.Pay, Cop.ItemInfo,
										ECRLogicNumber, defString.GetBytes(itemData)).GetBytes());
								}
								else
								{
									socket.Send(new PacketObject(Set.Pay, Cop.RefuseItemInfo, ECRLogicNumber).GetBytes());
								}
							}
						}
					}
					break;
				case Cop.RefuseItemInfo:
					{

					}
					break;
				case Cop.ItemInfo:
					{

					}
					break;
				case Cop.ItemSold:
					{
						_packet.ParseItemSoldInfo();

						var stock = new ItemStruct(_packet.ItemCode);
						stock.Price = _packet.ItemPrice;
						stock.Qtty = _packet.ItemQtty;
						// Turns the line's discount amount into a percent of its gross value, so
						// price 10, qty 2 and discount 3 give 15. This replaces the client
						// discount the constructor set, and a zero gross value skips the division
						// and keeps that client discount.
						if (_packet.ItemPrice*_packet.ItemQtty != 0)
							stock.Discount = Math.Round(_packet.Discount*100/(_packet.ItemPrice*_packet.ItemQtty), 2);

						// Operation number 1 starts a new receipt and discards any unfinished one.
						// Later lines join the current receipt.
						if (_packet.ReceiptOperationNumber == 1 || receipt == null)
						{
							receipt = new Receipt();
						}
						receipt.Number = _packet.ReceiptNumber;
						receipt.POSNumber = _packet.ECRID;
						receipt.Date = DateTime.Now;
						receipt.whOperation = MIOperation.Sale;
						receipt.whReceipt = MIReceiptType.Sale;

						receipt.Add(stock);
					}
					break;
				case Cop.ItemSoldToDepartment:
					{
						_packet.ParseFreeSumInfo();

						// The VAT number from the packet is passed as the section, so the "-1"
						// lookup can find or adjust the matching good.
						var stock = new ItemStruct("-1", (byte) _packet.ItemVAT);
						stock.Section = (byte) _packet.ItemVAT;
						stock.Price = _packet.ItemPrice;
						stock.Qtty = _packet.ItemQtty;
						if (_packet.ItemPrice*_packet.ItemQtty != 0)
							stock.Discount = Math.Round(_packet.Discount*100/(_packet.ItemPrice*_packet.ItemQtty), 2);

						if (_packet.ReceiptOperationNumber == 1 || receipt == null)
						{
							receipt = new Receipt();
						}
						receipt.Number = _packet.ReceiptNumber;
						receipt.POSNumber = _packet.ECRID;
						receipt.Date = DateTime.Now;
						receipt.whOperation = MIOperation.Sale;
						receipt.whReceipt = MIReceiptType.Sale;

						receipt.Add(stock);
					}
					break;
				case Cop.ItemDiscount:
					{
						// Discounts are stored as percents and combined with any existing one by
						// 100 - (100 - new)(100 - old)/100, so 20 on top of 10 gives 28. The
						// percent and sum kinds touch the last line, the total kinds every line. A
						// receipt must already exist.
						_packet.ParseDiscountInfo();
						ItemStruct rowToDiscount;
						int cnt;

						switch (_packet.DiscountType)
						{
							case DiscounTypes.PercentValue:
								if (receipt.Items.Count > 0)
								{
									// ItemStruct is a reference type, so writing through the list
									// or through rowToDiscount changes the same object.
									rowToDiscount = receipt.Items[receipt.Items.Count - 1];
									if (rowToDiscount.Discount == 0)
										receipt.Items[receipt.Items.Count - 1].Discount = _packet.Discount;
									else
									{
										receipt.Items[receipt.Items.Count - 1].Discount =
											100 - ((100 - _packet.Discount)*(100 - rowToDiscount.Discount))/100;
									}
								}
								break;
							case DiscounTypes.SumValue:
								if (receipt.Items.Count > 0)
								{
									rowToDiscount = receipt.Items[receipt.Items.Count - 1];
									// A zero-value line cannot turn an amount into a percent, so
									// the discount is ignored. This break leaves the inner switch.
									if (rowToDiscount.Price*rowToDiscount.Qtty == 0)
									{
										break;
									}
									if (rowToDiscount.Discount == 0)
										rowToDiscount.Discount = 100*_packet.Discount/(rowToDiscount.Price*rowToDiscount.Qtty);
									else
									{
										receipt.Items[receipt.Items.Count - 1].Discount =
											100 -
											(100 - ((100*_packet.Discount)/(rowToDiscount.Price*rowToDiscount.Qtty)))
											*(100 - rowToDiscount.Discount)/100;
									}
									receipt.Items[receipt.Items.Count - 1] = rowToDiscount;
								}
								break;
							case DiscounTypes.TotalPercentValue:
								cnt = 0;
								for (; cnt < receipt.Items.Count; cnt++)
								{
									rowToDiscount = receipt.Items[cnt];
									if (rowToDiscount.Discount == 0)
										receipt.Items[cnt].Discount = _packet.Discount;
									else
									{
										receipt.Items[cnt].Discount = 100 - ((100 - _packet.Discount)*(100 - rowToDiscount.Discount))/100;
									}
								}
								break;
							case DiscounTypes.TotalSumValue:
								// Spreads an amount as one percent of the already discounted
								// receipt total. Lines of 10 at 0% and 20 at 10% give a sumSale of
								// 28, so 2.8 off is 10%. That leaves the first line at 10% and,
								// after combining, the second at 19%.
								double sumSale = 0;
								double percToDiscount = 0;
								cnt = 0;
								for (; cnt < receipt.Items.Count; cnt++)
								{
									rowToDiscount = receipt.Items[cnt];
									sumSale += rowToDiscount.Price*rowToDiscount.Qtty*(1 - (rowToDiscount.Discount/100));
								}
								if (sumSale == 0)
								{
									break;
								}
								percToDiscount = 100*_packet.Discount/sumSale;
								cnt = 0;
								for (; cnt < receipt.Items.Count; cnt++)
								{
									rowToDiscount = receipt.Items[cnt];
									if (rowToDiscount.Discount == 0)
										receipt.Items[cnt].Discount = percToDiscount;
									else
									{
										receipt.Items[cnt].Discount = 100 - ((100 - percToDiscount)*(100 - rowToDiscount.Discount))/100;
									}
								}
								break;
						}
					}
					break;
				case Cop.Payment:
					{
						// A payment may arrive with no receipt open, so an empty one is made to
						// hold it.
						if (receipt == null)
							receipt = new Receipt();

						_packet.ParsePaymentInfo();

						// An annulment discards the receipt without storing anything.
						if (_packet.IsAnnulment)
						{
							receipt = null;
						}
						else
						{
							receipt.Sum = _packet.ReceiptSum;
							// Each payment packet adds a line, so split payments accumulate. Sum
							// and IsRefund take the values from the latest packet.
							receipt.Payments.Add(_packet.Payment);
							receipt.IsRefund = _packet.IsRefund;							
							if (receipt.IsRefund)
							{
								receipt.whOperation = MIOperation.Refund;
								receipt.whReceipt = MIReceiptType.Refund;
							}
						}
					}
					break;
				case Cop.CloseReceipt:
					{
						_packet.ParseCloseReceiptInfo();
						// Stores the receipt only when the close refers to it by number and device
						// id; otherwise it is dropped. GetECRID sends a request and reads its
						// reply, which also passes through ProcessPacket, before CreateReceipt
						// runs. The stored POSNumber is therefore field 2 of table row 16, not the
						// DT-prefixed packet value.
						if (receipt != null && receipt.Number == _packet.ReceiptNumber && receipt.POSNumber == _packet.ECRID)
						{
							receipt.POSNumber = GetECRID();
							CreateReceipt(receipt);
						}
						// The client discount and receipt are cleared after every close, matched
						// or not.
						ClientDiscount = 0;
						receipt = null;
					}
					break;
				case Cop.PayInPayOut:
					{
						_packet.ParsePayInOut();
					    // ParsePayInOut does not fill ReceiptOperationNumber, so it stays 0 and a
					    // new receipt is made only when none is open.
					    if (_packet.ReceiptOperationNumber == 1 || receipt == null)
					    {
					        receipt = new Receipt();
					    }

					    receipt.Number = _packet.ReceiptNumber;
						receipt.POSNumber = _packet.ECRID;
						receipt.Date = DateTime.Now;
						receipt.whOperation = MIOperation.PAYMENT;
                        receipt.Sum = _packet.ReceiptSum;
						// A positive sum is a pay-in; zero or negative is a pay-out.
						receipt.whReceipt = _packet.ReceiptSum > 0 ? MIReceiptType.PayIn : MIReceiptType.PayOut;
						// Number and POSNumber were copied from the packet just above, so this
						// check passes and the document is stored at once.
						if (receipt.Number == _packet.ReceiptNumber && receipt.POSNumber == _packet.ECRID)
						{
							receipt.POSNumber = GetECRID();
							CreateReceipt(receipt);
						}
						ClientDiscount = 0;
						receipt = null;
					}
					break;
				case Cop.DiscountCardFromKeyboard:
					{
						// In the Pay set this follows the same reply rules as the card branch of
						// the 0x84 case. The same code in any other set gets no reply.
						if (_packet.Set == 0x09)
						{
							_packet.ParseCardInfo();
							if (_packet.Discount != 0)
							{
								string itemData = $"C;0;{Math.Round(_packet.Discount*-1, 2)};;;;";
								socket.Send(new PacketObject(Set.Pay, Cop.ItemInfo,
									ECRLogicNumber, defString.GetBytes(itemData)).GetBytes());
							}
							else
							{
								socket.Send(new PacketObject(Set.Pay, Cop.RefuseItemInfo, ECRLogicNumber).GetBytes());
							}
						}
					}
					break;
				case Cop.DiscountCardFromReader:
					{
						// Same handling as the keyboard discount card case above.
						if (_packet.Set == 0x09)
						{
							_packet.ParseCardInfo();
							if (_packet.Discount != 0)
							{
								string itemData = $"C;0;{Math.Round(_packet.Discount*-1, 2)};;;;";
								socket.Send(new PacketObject(Set.Pay, Cop.ItemInfo,
									ECRLogicNumber, defString.GetBytes(itemData)).GetBytes());
							}
							else
							{
								socket.Send(new PacketObject(Set.Pay, Cop.RefuseItemInfo, ECRLogicNumber).GetBytes());
							}
						}
					}
					break;
				case Cop.ClientCardFromReader:
					{
						// Same handling as the discount card cases above.
						if (_packet.Set == 0x09)
						{
							_packet.ParseCardInfo();
							if (_packet.Discount != 0)
							{
								string itemData = $"C;0;{Math.Round(_packet.Discount*-1, 2)};;;;";
								socket.Send(new PacketObject(Set.Pay, Cop.ItemInfo,
									ECRLogicNumber, defString.GetBytes(itemData)).GetBytes());
							}
							else
							{
								socket.Send(new PacketObject(Set.Pay, Cop.RefuseItemInfo, ECRLogicNumber).GetBytes());
							}
						}
					}
					break;
				case Cop.DeleteAll:
					// The reply to ClearECRItems arrives here and clears the client discount.
					ClientDiscount = 0;
					break;
				default:
					// Any code not listed above also resets the client discount.
					ClientDiscount = 0;
					break;
			}
			return defString.GetString(_packet.FromECR);
		}

		/// <summary>
		/// Replays one journal record into the receipt field, in journal order. OPEN_BON starts a
		/// receipt; sale, void, payment, discount, pay-in/out and report records fill it; ALL_VOID
		/// discards it; CLOSE_BON stores it. Kinds with empty cases are read but ignored. The void,
		/// PAYMENT, OTS_NDB and BEGPAY cases expect a receipt to exist already.
		/// </summary>
		private void ProcessArchiveRecord(tagRCMD record)
		{
			Application.DoEvents();
			switch (record.type)
			{
				case tagRClass.UNKNOWN:
					break;
				case tagRClass.PLUSELL:
					{
						if (receipt == null)
							receipt = new Receipt();

						// icode is the numeric item code from the record. The record's price and
						// quantity replace the ones taken from the database.
						ItemStruct stock = new ItemStruct(record.sell.icode);
						stock.Price = record.sell.prc;
						stock.Qtty = record.sell.qty;

						receipt.whOperation = MIOperation.Sale;
						receipt.whReceipt = MIReceiptType.Sale;

						receipt.Add(stock);
					}
					break;
				case tagRClass.DPxSELL:
					{
						if (receipt == null)
							receipt = new Receipt();

						// dep is passed as the section for the "-1" lookup, then Section is
						// overwritten with the record's vat byte.
						var stock = new ItemStruct("-1", record.sell.dep);
						stock.Section = record.sell.vat;
						stock.Price = record.sell.prc;
						stock.Qtty = record.sell.qty;

						receipt.whOperation = MIOperation.Sale;
						receipt.whReceipt = MIReceiptType.Sale;

						receipt.Add(stock);
					}
					break;
				case tagRClass.VD_PLUSELL:
					{
						// A void record removes the last line, without checking which item it was.
						if (receipt.Items.Count > 0)
							receipt.Items.RemoveAt(receipt.Items.Count - 1);
					}
					break;
				case tagRClass.VD_DPxSELL:
					{
						if (receipt.Items.Count > 0)
							receipt.Items.RemoveAt(receipt.Items.Count - 1);
					}
					break;
				case tagRClass.PAYMENT:
					{
						// Payment subtypes 0 to 3 become TPaymentType values 1 to 4, and all
						// others become 1. The kept amount is the tendered sum minus change, so 50
						// in and 12.50 back give 37.50.
						byte paymentType = (int) record.pay.subtype <= 3 ? (byte) ((int) record.pay.subtype + 1) : (byte) 1;
						var payment = new ECRPayment
						              	{
						              		paymentType = (TPaymentType) paymentType,
						              		value = record.pay.sInput - record.pay.sResto
						              	};
						receipt.Payments.Add(payment);
					}
					break;
				case tagRClass.RA_PO:
					{
						if (receipt == null)
							receipt = new Receipt();

						// Positive input is a pay-in; zero or negative is a pay-out. The input
						// also becomes the receipt total.
						receipt.whReceipt = record.rapo.sInput > 0
							? MIReceiptType.PayIn
							: MIReceiptType.PayOut;
						receipt.whOperation = MIOperation.PAYMENT;
						receipt.Sum = record.rapo.sInput;
					}
					break;
				case tagRClass.QTYSET:
					{

					}
					break;
				case tagRClass.PRCSET:
					{

					}
					break;
				case tagRClass.OTS_NDB:
					{
						switch (record.perc.subtype)
						{
							case tagRSubClassPerc.PERC_SURCHARGE:
							case tagRSubClassPerc.PERC_DISCOUNT:
								{
									// A surcharge has its percent negated, so it is stored as a
									// negative discount and combined by the same formula.
									if (record.perc.subtype == tagRSubClassPerc.PERC_SURCHARGE)
										record.perc.percIncDec *= -1;

									// flagSTL 0 applies the percent to the last line only; any
									// other value applies it to every line.
									if (record.perc.flagSTL == 0)
									{
										if (receipt.Items.Count > 0)
										{
											ItemStruct rowToDiscount = receipt.Items[receipt.Items.Count - 1];
											if (rowToDiscount.Discount == 0)
												receipt.Items[receipt.Items.Count - 1].Discount = record.perc.percIncDec;
											else
											{
												receipt.Items[receipt.Items.Count - 1].Discount =
													100 - (100 - record.perc.percIncDec)*(100 - rowToDiscount.Discount)/100;
											}
										}
									}
									else
									{
										int cnt = 0;
										for (; cnt < receipt.Items.Count; cnt++)
										{
											ItemStruct rowToDiscount = receipt.Items[cnt];
											if (rowToDiscount.Discount == 0)
												receipt.Items[cnt].Discount = record.perc.percIncDec;
											else
											{
												receipt.Items[cnt].Discount = 100 - ((100 - record.perc.percIncDec)*(100 - rowToDiscount.Discount))/100;
											}
										}
									}
								}
								break;
							case tagRSubClassPerc.VAL_SURCHARGE:
							case tagRSubClassPerc.VAL_DISCOUNT:
								{

									if (record.perc.subtype == tagRSubClassPerc.VAL_SURCHARGE)
										record.perc.percIncDec *= -1;

									if (record.perc.flagSTL == 0)
									{
										if (receipt.Items.Count > 0)
										{
											ItemStruct rowToDiscount = receipt.Items[receipt.Items.Count - 1];
											if (rowToDiscount.Price*rowToDiscount.Qtty == 0)
											{
												// On a zero-value line nothing is applied; this
												// break leaves the subtype switch.
												break;
											}
											if (rowToDiscount.Discount == 0)
												rowToDiscount.Discount = 100*record.perc.percIncDec/
												                         (rowToDiscount.Price*rowToDiscount.Qtty);
											else
											{
												receipt.Items[receipt.Items.Count - 1].Discount =
													100 - (100 - ((100*record.perc.percIncDec)/(rowToDiscount.Price*rowToDiscount.Qtty)))
													*(100 - rowToDiscount.Discount)
													/100;
											}
											receipt.Items[receipt.Items.Count - 1] = rowToDiscount;
										}
									}
									else
									{
										// Spreads the amount over the receipt exactly as the live
										// TotalSumValue case does.
										double sumSale = 0;
										double percToDiscount = 0;
										int cnt = 0;
										for (; cnt < receipt.Items.Count; cnt++)
										{
											ItemStruct rowToDiscount = receipt.Items[cnt];
											sumSale += rowToDiscount.Price*rowToDiscount.Qtty*(1 - (rowToDiscount.Discount/100));
										}
										if (sumSale == 0)
										{
											break;
										}
										percToDiscount = 100*record.perc.percIncDec/sumSale;
										cnt = 0;
										for (; cnt < receipt.Items.Count; cnt++)
										{
											ItemStruct rowToDiscount = receipt.Items[cnt];
											if (rowToDiscount.Discount == 0)
												receipt.Items[cnt].Discount = percToDiscount;
											else
											{
												receipt.Items[cnt].Discount = 100 - ((100 - percToDiscount)*(100 - rowToDiscount.Discount))/100;
											}
										}
									}
								}
								break;
						}
					}
					break;
				case tagRClass.VD_OTS_NDB:
					{

					}
					break;
				case tagRClass.ABONAT:
					{

					}
					break;
				case tagRClass.BEGPAY:
					// The total from this record becomes the receipt Sum.
					receipt.Sum = record.begpay.sSTL;
					break;
				case tagRClass.BOTTLE:
					{

					}
					break;
				case tagRClass.VD_BOTTLE:
					{

					}
					break;
				case tagRClass.COUPON:
					{

					}
					break;
				case tagRClass.TICKET:
					{

					}
					break;
				case tagRClass.RETURN_PLUSELL:
					{

					}
					break;
				case tagRClass.ALL_VOID:
					{
						// A full void discards the receipt, so the following CLOSE_BON finds
						// nothing and returns.
						receipt = null;
					}
					break;
				case tagRClass.REPORTS:
					{
						if (receipt == null)
							receipt = new Receipt();

						// Only daily Z and X reports set a receipt kind. Other subtypes leave
						// whReceipt as it was.
						switch (record.reports.subtype)
						{
							case tagRSubClassReports.REPORT_DAILYZ:
								receipt.whReceipt = MIReceiptType.ZReport;
								break;

							case tagRSubClassReports.REPORT_DAILYX:
								receipt.whReceipt = MIReceiptType.XReport;
								break;
						}

						receipt.whOperation = MIOperation.PAYMENT;
					}
					break;
				case tagRClass.TEXT_LINE:
					{
					}
					break;
				case tagRClass.OPEN_BON:
					{
						// Starts a fresh receipt, replacing any unfinished one, and clears the
						// client discount.
						ClientDiscount = 0;

						receipt = new Receipt();
						receipt.Number = record.open_close.nDoc;
						receipt.POSNumber = record.open_close.ECR_idn;
						receipt.Date = record.open_close.date_time;
					}
					break;
				case tagRClass.CLOSE_BON:
					{
						if (receipt == null)
							return;

						// Stores the receipt only when number and device id match the opening
						// record. Z reports go straight to InsertReceiptData as PAYMENT, and
						// everything else goes through CreateReceipt.
						if (receipt.Number == record.open_close.nDoc
						    && receipt.POSNumber == record.open_close.ECR_idn)
						{
							receipt.Number = record.open_close.nDoc;
							receipt.POSNumber = record.open_close.ECR_idn;
							receipt.Date = record.open_close.date_time;
							if (receipt.whReceipt == MIReceiptType.ZReport)
							{
								InsertReceiptData(receipt, MIOperation.PAYMENT);
							}
							else
							{
								CreateReceipt(receipt);
							}
						}

						receipt = null;
						ClientDiscount = 0;
					}
					break;
				case tagRClass.HEADER_FOOTER:
					{

					}
					break;
				case tagRClass.INTERNAL:
					{

					}
					break;
			}
		}

		/// <summary>
		/// Turns a finished receipt into database documents. PAYMENT receipts (pay-in/out and X
		/// reports) are only logged by InsertReceiptData. Others become a sale, or a refund when
		/// IsRefund is set, holding the positive-quantity lines and the payments. Partner and
		/// object come from the server settings, falling back to ID 1. The document is logged when
		/// Save succeeds, and unmatched negative lines then go into a second refund document.
		/// </summary>
		private void CreateReceipt(Receipt _receipt)
		{
			if (_receipt.whOperation == MIOperation.PAYMENT)
			{
				InsertReceiptData(_receipt, _receipt.whOperation);

				if (operation != null)
					operation.Clear();

				operation = null;
				_receipt = null;
				return;
			}

			if (GlobalData.WHPro.partners.Find(ServerPartner) != INomenclature.SearchResultsType.Found)
				GlobalData.WHPro.partners.Find(1);
			if (GlobalData.WHPro.objects.Find(ServerObject) != INomenclature.SearchResultsType.Found)
				GlobalData.WHPro.objects.Find(1);

			// A sale operation is always built first and replaced by a refund operation when the
			// receipt is a refund.
			operation = new SaleOperation(GlobalData.WHPro);
			((SaleOperation) operation).Init(GlobalData.WHPro.partners.Partner, GlobalData.WHPro.objects.Object);

			if (_receipt.IsRefund)
			{
				operation = new RefundOperation(GlobalData.WHPro);
				((RefundOperation) operation).Init(GlobalData.WHPro.partners.Partner, GlobalData.WHPro.objects.Object);
				_receipt.RefundSum = _receipt.Sum;
			}

			int i = 0;

			for (; i < _receipt.Items.Count; i++)
			{
				ItemStruct item = _receipt.Items[i];

				if (item.Qtty > 0) //обычные
				{
					// Lines with an ID above 1 are added by code; IDs of 1 or less are added by
					// ID.
					if (item.ID > 1)
						operation.AddByCode(item.Code, item.Qtty, item.Price, item.Discount);
					else
						operation.AddByID(item.ID, item.Qtty, item.Price, item.Discount);
				}
				Application.DoEvents();
			}

			foreach (ECRPayment payment in _receipt.Payments)
			{
				operation.Payment(payment.paymentType, payment.value);
				Application.DoEvents();
			}

			// Nothing is saved or logged when no line was added, and nothing is logged when Save
			// fails.
			if (operation.RowCount != 0 && operation.Save())
				InsertReceiptData(_receipt, _receipt.IsRefund ? MIOperation.Refund : MIOperation.Sale);
			operation.Clear();
			operation = null;

			// Negative lines left after Receipt.Add folded the matched ones go into a separate
			// refund document with positive quantities.
			if (_receipt.refundRows.Count > 0)
			{
				operation = new RefundOperation(GlobalData.WHPro);
				((RefundOperation) operation).Init(GlobalData.WHPro.partners.Partner, GlobalData.WHPro.objects.Object);

				i = 0;
				for (; i < _receipt.Items.Count; i++)
				{
					ItemStruct item = _receipt.Items[i];

					if (item.Qtty > 0)
						continue;
					if (item.ID > 1)
						operation.AddByCode(item.Code, Math.Abs(item.Qtty), item.Price, item.Discount);
					else
						operation.AddByID(item.ID, Math.Abs(item.Qtty), item.Price, item.Discount);
					Application.DoEvents();
				}

				if (operation.RowCount != 0 && operation.Save())
					InsertReceiptData(_receipt, MIOperation.Refund);
				operation.Clear();
				operation = null;
			}
		}

		/// <summary>
		/// Records the journal position first, so it advances even when the receipt is then skipped
		/// as a duplicate. Network mode stores the device's last record number, and file mode the
		/// journal number of the record being replayed. Sale and PAYMENT receipts already logged
		/// for the same number and device id are skipped, while refunds are always written.
		/// </summary>
		private void InsertReceiptData(Receipt _receipt, MIOperation miOperation)
		{
			if (Interface == Interfaces.Network)
				RefreshLastArchiveRecord();
			// journalDictionary and currentRecord are filled by GetArchiveFromFile, so file mode
			// must reach this through it.
			if(Interface == Interfaces.File)
				SetLastRecordRegistered(journalDictionary[currentRecord]);

			// The total logged below is Sum plus RefundSum for sales and PAYMENT, and RefundSum
			// alone for refunds.
			if (miOperation == MIOperation.Sale && OperationExists(_receipt))
			{
				return;
			}
			if (miOperation == MIOperation.PAYMENT && OperationExists(_receipt))
			{
				return;
			}

			if (_receipt.whReceipt == MIReceiptType.None)
			{
				switch (_receipt.whOperation)
				{
					case MIOperation.Sale:
						_receipt.whReceipt = MIReceiptType.Sale;
						break;
					case MIOperation.Refund:
						_receipt.whReceipt = MIReceiptType.Refund;
						break;
				}
			}

			// Acct is the held operation's document number, or 0 when none is held, as for PAYMENT
			// receipts.
			GlobalData.WHPro.dbApp.ExecuteNonQuery(
				"INSERT INTO ecrreceipts" +
				"(OperType, Acct, ReceiptID, ReceiptDate, ReceiptType, ECRID, [Description] , Total, UserID, UserRealTime) VALUES" +
				"(?,?,?,?,?,?,?,?,?,?)",
				(int) miOperation, operation == null ? 0 : operation.DocNumber,
				_receipt.Number, _receipt.Date, (int) _receipt.whReceipt,
				_receipt.POSNumber,
				"Description",
				miOperation == MIOperation.Sale || miOperation == MIOperation.PAYMENT
					? _receipt.Sum + _receipt.RefundSum
					: _receipt.RefundSum,
				GlobalData.WHPro.activeUser.ID, DateTime.Now);
		}

		/// <summary>
		/// True when a row with this receipt number and device id is already logged.
		/// </summary>
		private static bool OperationExists(Receipt _receipt)
		{
			return
				GlobalData.WHPro.dbApp.ExecuteScalar(
					@"SELECT ID FROM ecrreceipts WHERE ReceiptID = ? AND ECRID = ? ",
					_receipt.Number, _receipt.POSNumber) != null;
		}
		/// <summary>
		/// Closes the Sale, Program and Pay sets in that order, each allowed to fail, then
		/// disconnects. The field is set to null, so InitSocket builds a new socket next time.
		/// </summary>
		private void DisconnectECR()
		{
			if (socket != null)
			{
				CloseSocket(Set.Sale);
				Application.DoEvents();

				CloseSocket(Set.Program);
				Application.DoEvents();

				CloseSocket(Set.Pay);
				Application.DoEvents();

				socket.Disconnect(true);
				socket = null;
			}
		}

		/// <summary>
		/// Catches up on journal records written while the server was not listening. Table row
		/// "90;1;" gives the device's last record number in field 5. Rows "80;n;" are then fetched
		/// from the stored number up to it, replayed, and the following number is stored. For
		/// example, stored 120 with the device at 125 fetches 120 to 125 and stores 126. A failure
		/// is logged and skips that final store.
		/// </summary>
		private void GetArchive()
		{
			try
			{
				ServerActiveState = ServerActiveState.DataCollection;
				socket.Send(new PacketObject(Set.Program, Cop.GetTableRow, ECRLogicNumber, defString.GetBytes("90;1;")).GetBytes());
				string lastJournalRecordData = ReceiveFromECR(socket);
				
				int lastJournalRecord = Convert.ToInt32(lastJournalRecordData.Split(';')[5]);
				int lastRecord = GetLastRecordRegistered();
				// This local shadows the currentRecord field that file mode uses.
				int currentRecord = 1;
				var operations = new List<string>();
				{
					currentRecord = lastRecord;
					for (; currentRecord < lastJournalRecord + 1; currentRecord++)
					{
						string askData = "80;" + currentRecord.ToString() + ";";
						socket.Send(new PacketObject(Set.Program, Cop.GetTableRow, ECRLogicNumber, defString.GetBytes(askData)).GetBytes());
						string financialData = ReceiveFromECR(socket);
						var result = financialData.Trim('\0');
						// Replies starting with "E000" are skipped without processing.
						if (result.StartsWith("E000"))
							continue;
						// Drops the echoed request prefix and the final character, leaving the hex
						// text tagRCMD expects. For example, "80;7;" plus the payload and a
						// trailing ";" leaves just the payload.
						result = result.Substring(askData.Length, result.Length - askData.Length - 1);
						operations.Add(result);
						Application.DoEvents();
					}

					int i = 0;
					for (; i < operations.Count; i++)
					{
						ProcessArchiveRecord(new tagRCMD(operations[i]));
						Application.DoEvents();
					}
					// After the loop currentRecord is one past the device's last record, which is
					// where the next catch-up starts.
					SetLastRecordRegistered(currentRecord);
				}
			}
			catch (Exception ex)
			{
				Logger.RegisterMessage(this, ex.Message);
			}
			ServerActiveState = ServerActiveState.Working;
		}

		/// <summary>
		/// Reads one exported journal file line by line. Each line holds a journal number from
		/// character 3 up to the next semicolon, then the hex record. For example, "ab;57;0102;"
		/// gives journal number 57 and payload "0102". The kept records are then replayed in order,
		/// with the currentRecord field set so InsertReceiptData can store each one's journal
		/// number.
		/// </summary>
		private void GetArchiveFromFile(string fileName)
		{
			ServerActiveState = ServerActiveState.DataProcessing;
			journalDictionary = new Dictionary<int, int>();
			List<string> operations = new List<string>();
			using (StreamReader strReader = new StreamReader(fileName))
			{
				int currentRecord = 0;
				int lastRecord = GetLastRecordRegistered();
				while (!strReader.EndOfStream)
				{
					Application.DoEvents();
					string financialData = strReader.ReadLine();
					if (financialData != null)
					{
						int journalNumber =
							Convert.ToInt32(
								financialData.Substring(3, financialData.IndexOf(';', 3) - 3));
						// Lines at or below the stored number were handled in an earlier run.
						if (lastRecord >= journalNumber)
							continue;
						financialData = financialData.Substring(financialData.IndexOf(';', 3) + 1).TrimEnd(';');
						operations.Add(financialData);
						journalDictionary.Add(currentRecord, journalNumber);

						currentRecord++;
					}
				}
			}

			int currentJournalRecord = 0;
			for (; currentJournalRecord < operations.Count; currentJournalRecord++)
			{
				currentRecord = currentJournalRecord;
				ProcessArchiveRecord(new tagRCMD(operations[currentJournalRecord]));
				Application.DoEvents();
			}
		}

		/// <summary>
		/// Asks the device for its last journal number and stores it. This is called while a
		/// receipt is being stored, so the saved position follows the device's newest record.
		/// </summary>
		private void RefreshLastArchiveRecord()
		{
			socket.Send(new PacketObject(Set.Program, Cop.GetTableRow, ECRLogicNumber, defString.GetBytes("90;1;")).GetBytes());
			int lastRecord = Convert.ToInt32(ReceiveFromECR(socket).Split(';')[5]);
			SetLastRecordRegistered(lastRecord);
		}

		/// <summary>
		/// Reads table row "16;1;" and returns its third field, used as POSNumber for receipts
		/// stored from live packets.
		/// </summary>
		private string GetECRID()
		{
			socket.Send(new PacketObject(Set.Program, Cop.GetTableRow, ECRLogicNumber, defString.GetBytes("16;1;")).GetBytes());
			string result = ReceiveFromECR(socket).Split(';')[2];
			return result;
		}

		/// <summary>
		/// Reads the stored journal position from a per-server file under the working folder's Logs
		/// directory. A missing file or unreadable content gives 1.
		/// </summary>
		private int GetLastRecordRegistered()
		{
			string filename = GlobalData.AppWorkingFolder + @"Logs\" + ServerName + @"\dp500lastRecord.num";
			if (File.Exists(filename))
			{
				try
				{
					return Convert.ToInt32(File.ReadAllText(filename));
				}
				catch (Exception ex)
				{
					return 1;
				}
				
			}
			return 1;
		}

		/// <summary>
		/// Creates the folder if needed and overwrites the file with the number.
		/// </summary>
		private void SetLastRecordRegistered(int number)
		{
			string filename = GlobalData.AppWorkingFolder + @"Logs\" + ServerName + @"\dp500lastRecord.num";
			Directory.CreateDirectory(Path.GetDirectoryName(filename));
			File.WriteAllText(filename, number.ToString());
		}

		/// <summary>
		/// Replaces the device's item table with the goods of the configured groups. It returns
		/// quietly when the connection, the server object, the server partner or any matching good
		/// is missing. Otherwise it sends a text, clears all items, sends one ProgramItem per good,
		/// then sends Bell and a closing text, and disconnects.
		/// </summary>
		private void SendGoodsToECR()
		{
			if (!ECRConnected())
				return;
			Application.DoEvents();
			// Drops the first and last characters of GoodsGroupsIDList and uses the rest as the IN
			// list, so a value such as "[3,5]" becomes "3,5".
			string gGroups = GoodsGroupsIDList.Substring(1, GoodsGroupsIDList.Length - 2);
			TGood good =
				new TGood();

			DataSet set = new DataSet();
			if (GlobalData.WHPro.objects.Find(ServerObject) != INomenclature.SearchResultsType.Found)
				return;
			if (GlobalData.WHPro.partners.Find(ServerPartner) != INomenclature.SearchResultsType.Found)
				return;
			TObject o = GlobalData.WHPro.objects.Object;
			TPartner p = GlobalData.WHPro.partners.Partner;
			GlobalData.WHPro.SetDisplayPriceOut(ref p, ref o);
			set = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM goods WHERE GroupID IN (" + gGroups + ")", "goods");

			if (set.Tables[0].Rows.Count < 1)
				return;
			// A text of exactly 120 characters, dot-padded, sent under the RefuseItemInfo code in
			// the Program set; its reply is read before clearing starts.
			string validData = "....Goods Uploading";
			validData = validData.PadRight(120, '.');
			socket.Send(new PacketObject(Set.Program, Cop.RefuseItemInfo, ECRLogicNumber, defString.GetBytes(validData)).GetBytes());
			ReceiveFromECR(socket);
			ClearECRItems();
			ServerActiveState = ServerActiveState.LoadDataToDevice;
			GlobalData.WHPro.LoadGoods();
			int i = 0;
			while (i < set.Tables[0].Rows.Count)
			{
				Application.DoEvents();
				// IDs no longer found after the reload are skipped.
				if (GlobalData.WHPro.goods.Find(Convert.ToInt32(set.Tables[0].Rows[i]["ID"])) == INomenclature.SearchResultsType.Found)
				{
					good = GlobalData.WHPro.goods.Good;
					ItemStruct item = new ItemStruct(good);
					socket.Send(new PacketObject(Set.Program, Cop.ProgramItem, ECRLogicNumber, item.GetBytes(true)).GetBytes());
					ReceiveFromECR(socket);
				}
				i++;
			}
			socket.Send(new PacketObject(Set.Program, Cop.Bell, ECRLogicNumber, defString.GetBytes("2500;1000;")).GetBytes());
			ReceiveFromECR(socket);
			validData = "....Goods Uploaded";
			validData = validData.PadRight(120, '.');
			socket.Send(new PacketObject(Set.Program, Cop.RefuseItemInfo, ECRLogicNumber, defString.GetBytes(validData)).GetBytes());
			ReceiveFromECR(socket);
			DisconnectECR();
			ServerActiveState = ServerActiveState.Working;
		}

		/// <summary>
		/// Sends DeleteAll in the Program set and waits for the reply, which also resets
		/// ClientDiscount in ProcessPacket.
		/// </summary>
		private void ClearECRItems()
		{
			socket.Send(new PacketObject(Set.Program, Cop.DeleteAll, ECRLogicNumber).GetBytes());
			string lastRecord = ReceiveFromECR(socket);
		}

		/// <summary>
		/// Processes every file whose name starts with EJ in the exchange folder, in the order
		/// Directory.GetFiles returns. Each file rereads the stored position, so records already
		/// stored from an earlier file are skipped.
		/// </summary>
		private void GetDataFromFiles()
		{
			string[] allFileNames = Directory.GetFiles(GlobalExchangeFolderIn, @"EJ*");
			if (allFileNames.Length < 1)
				return;
			for (int i = 0; i < allFileNames.Length; i++)
			{
				string filename = allFileNames[i];
				GetArchiveFromFile(filename);
			}
			ServerActiveState = ServerActiveState.Working;
		}
		#endregion

		#region LocalVariables

		/// <summary>
		/// Static, shared by all instances and replaced by each constructor call.
		/// </summary>
		private static Arabic arabic;

		#endregion

		#region Archive structures

		/// <summary>
		/// Record kind, taken from the first byte of each 96-byte journal record. tagRCMD builds
		/// sub-structures only for the kinds ProcessArchiveRecord uses, and throws for values not
		/// listed.
		/// </summary>
		public enum tagRClass
		{
			UNKNOWN = 0x00,
			PLUSELL = 0x01,
			DPxSELL = 0x02,
			PAYMENT = 0x03,
			OTS_NDB = 0x04,
			RA_PO = 0x05,
			QTYSET = 0x06,
			PRCSET = 0x07,
			VD_PLUSELL = 0x08,
			VD_DPxSELL = 0x09,
			VD_OTS_NDB = 0x0A,
			ABONAT = 0x0B,
			BEGPAY = 0x0C,
			BOTTLE = 0x0D,
			VD_BOTTLE = 0x0E,
			COUPON = 0x0F,
			TICKET = 0x10,
			RETURN_PLUSELL = 0x11,
			ALL_VOID = 0x12,
			REPORTS = 0x13,
			TEXT_LINE = 0x14,
			OPEN_BON = 0x15,
			CLOSE_BON = 0x16,
			HEADER_FOOTER = 0x17,
			INTERNAL = 0xfe
		}

		public enum tagRSubClassBottle
		{
			BOTTLE_SELL = 0,
			BOTTLE_TAKE = 1
		}

		/// <summary>
		/// ProcessArchiveRecord maps only values 0 to 3 to payment types; all others count as type
		/// 1.
		/// </summary>
		public enum tagRSubClassPay
		{
			PY_PY0 = 0,
			PY_PY1 = 1,
			PY_PY2 = 2,
			PY_PY3 = 3,
			PY_PY4 = 4,
			PY_PY5 = 5,
			PY_FOREIGN1 = 6,
			PY_TOTAL = 7,
			PY_STL = 14,
			PY_STL_FOREIGN = 15,
			PY_RESTO = 16,
			PY_RESTO_FOREIG = 17,
			PY_ORDERS = 18
		}

		/// <summary>
		/// ProcessArchiveRecord handles the percent and value surcharge and discount kinds and
		/// ignores the others.
		/// </summary>
		public enum tagRSubClassPerc
		{
			PERC_NONE = 0,
			PERC_SURCHARGE = 1,
			PERC_DISCOUNT = 2,
			VAL_SURCHARGE = 3,
			VAL_DISCOUNT = 4,
			PERC_UNKNOWN = 5,
			VAL_DISCOUNTplu = 6,
			VAL_DISCOUNTstl = 7
		}

		public enum tagRSubClassRAPO
		{
			RECD_ON = 0,
			PAID_OUT = 1,
			RECD_ON_FOREIGN = 2,
			PAID_OUT_FOREIGN = 3
		}

		public enum tagRSubClassRecType
		{
			REC_SERVICE = 0,
			REC_FISCAL = 1,
			REC_NONFISCAL = 2,
			REC_BILL_ORDER = 3,
			REC_BILL_FINAL = 4,
			REC_BILL_INDIVIDUAL = 5,
			REC_INV_FISCAL = 6,
			REC_INV_NONFISCAL = 7,
			REC_STORNO_FISCAL = 8,
			REC_STORNO_NONFISCAL = 9
		}

		/// <summary>
		/// Only the daily Z and X subtypes are turned into receipt kinds.
		/// </summary>
		public enum tagRSubClassReports
		{
			REPORT_DAILYZ = 0,
			REPORT_DAILYX = 1,
			REPORT_OPERZ = 2,
			REPORT_OPERX = 3,
			REPORT_PLUZ = 4,
			REPORT_PLUX = 5,
			REPORT_PLUPARAM = 6,
			REPORT_DEPART = 7,
			REPORT_ITEMGRP = 8
		}

		/// <summary>
		/// Parses one journal record from a hex string two characters per byte, so "15A0" gives
		/// {0x15, 0xA0}, then fills only the part for its kind and leaves the others null. An
		/// odd-length string throws from Substring, and a non-hex pair throws from Convert.ToByte.
		/// </summary>
		public class tagRCMD
		{
			public tagRClass type;
			public tagRCMDsell sell;
			public tagRCMDpay pay;
			public tagRCMDrapo rapo;
			public tagRCMDperc perc;
			public tagRCMDtotal begpay;
			public tagRCMDallvoid allvoid;
			public tagRCMDinternal every32;
			public tagRCMDbon_open_close open_close;
			public tagRCMDabonat abonat;
			public tagRCMDtextline text;
			public tagRCMDreports reports;
			public tagRCMDhdrftr hdr_ftr;

			public tagRCMD(string dataString)
			{
				List<byte> data = new List<byte>();
				for (int i = 0; i < dataString.Length; i += 2)
				{
					data.Add(Convert.ToByte(dataString.Substring(i, 2), 16));
				}

				type = (tagRClass) data[0];
				switch (type)
				{
					case tagRClass.UNKNOWN:

						break;
					case tagRClass.PLUSELL:
					case tagRClass.DPxSELL:
					case tagRClass.VD_PLUSELL:
					case tagRClass.VD_DPxSELL:
						sell = new tagRCMDsell(data);
						break;
					case tagRClass.PAYMENT:
						pay = new tagRCMDpay(data);
						break;
					case tagRClass.RA_PO:
						rapo = new tagRCMDrapo(data);
						break;
					case tagRClass.QTYSET:

						break;
					case tagRClass.PRCSET:

						break;
					case tagRClass.OTS_NDB:
					case tagRClass.VD_OTS_NDB:
						perc = new tagRCMDperc(data);
						break;
					case tagRClass.ABONAT:
						break;
					case tagRClass.BEGPAY:
						begpay = new tagRCMDtotal(data);
						break;
					case tagRClass.BOTTLE:

						break;
					case tagRClass.VD_BOTTLE:

						break;
					case tagRClass.COUPON:

						break;
					case tagRClass.TICKET:

						break;
					case tagRClass.RETURN_PLUSELL:

						break;
					case tagRClass.ALL_VOID:
						allvoid = new tagRCMDallvoid(data);
						break;
					case tagRClass.REPORTS:
						reports = new tagRCMDreports(data);
						break;
					case tagRClass.TEXT_LINE:

						break;
					case tagRClass.OPEN_BON:
					case tagRClass.CLOSE_BON:
						open_close = new tagRCMDbon_open_close(data);
						break;
					case tagRClass.HEADER_FOOTER:

						break;
					case tagRClass.INTERNAL:

						break;
					// A kind byte not in tagRClass throws. GetArchive logs it, which ends the
					// catch-up without storing the position.
					default:
						throw new ArgumentOutOfRangeException();
				}
			}
		}

		public class tagRCMDabonat
		{
			public tagRClass type;
			public String AbonatNomer; /* 2000..2127  */
			public String AbonatKarta; /* 1..2000  */
			public String filler1;
			public Byte checksum;
		}

		public class tagRCMDallvoid
		{
			public tagRClass type;
			public string filler0;
			public Double sTL;
			public String sVAT;
			public string filler1;
			public byte checksum;

			/// <summary>
			/// Offsets are within the 96-byte record, and the checksum byte sits at index 95, so
			/// shorter records throw from GetRange or the indexer. Money is read as little-endian
			/// hundredths.
			/// </summary>
			public tagRCMDallvoid(List<byte> data)
			{
				type = (tagRClass) data[0];
				filler0 = DatecsDP500Plus.StringFromArchive(data.GetRange(1, 7).ToArray());
				sTL = DatecsDP500Plus.LongFromArchive(data.GetRange(8, 8).ToArray()) / 100.0;
				sVAT = DatecsDP500Plus.LongFromArchive(data.GetRange(16, 64).ToArray()).ToString();
				filler1 = DatecsDP500Plus.StringFromArchive(data.GetRange(80, 15).ToArray());
				checksum = data[95];
			}
		}

		public class tagRCMDbon_open_close
		{
			public tagRClass type;
			public DateTime date_time;
			public Byte nECRlogN;
			public int nDoc;
			public int nZrep;
			public Byte nOperator;
			public String NameOperator;
			public String ECR_idn;
			public String ECR_fmn;
			public String sha1;
			public tagRSubClassRecType rec_type;
			public int cnt_sells;
			public Byte EcrExtendedReceipt;
			public Byte EcrDoveriteli;
			public Byte BarcodePrint;
			public Byte DoveritelPrint;
			public Byte ForeignPrint;
			public Byte VatPrint;
			public String vVAT;
			public String vVAT9;
			public Byte flZRep;
			public Byte table;
			public int nOrder;
			public Byte place;
			public Byte checksum;

			/// <summary>
			/// Date and time occupy bytes 1 to 6, the receipt number nDoc is a 2-byte little-endian
			/// value at 8, and the device id text is at 23 to 32. ProcessArchiveRecord uses nDoc,
			/// ECR_idn and date_time to match and date receipts.
			/// </summary>
			public tagRCMDbon_open_close(List<byte> data) 
			{
				type = (tagRClass) data[0];
				date_time = DatecsDP500Plus.DateTimeFromArchive(data.GetRange(1, 6).ToArray());
				nECRlogN = data[7];
				nDoc = (int) DatecsDP500Plus.LongFromArchive(data.GetRange(8, 2).ToArray());
				nZrep = (int) DatecsDP500Plus.LongFromArchive(data.GetRange(10, 2).ToArray());
				nOperator = data[12];
				NameOperator = DatecsDP500Plus.StringFromArchive(data.GetRange(13, 10).ToArray());
				ECR_idn = DatecsDP500Plus.StringFromArchive(data.GetRange(23, 10).ToArray());
				ECR_fmn = DatecsDP500Plus.StringFromArchive(data.GetRange(33, 10).ToArray());
				sha1 = DatecsDP500Plus.StringFromArchive(data.GetRange(43, 14).ToArray());
				rec_type = (tagRSubClassRecType) data[63];
				cnt_sells = (int) DatecsDP500Plus.LongFromArchive(data.GetRange(64, 2).ToArray());
				EcrExtendedReceipt = data[66];
				EcrDoveriteli = data[67];
				BarcodePrint = data[68];
				DoveritelPrint = data[69];
				ForeignPrint = data[70];
				VatPrint = data[71];
				vVAT = DatecsDP500Plus.StringFromArchive(data.GetRange(72, 16).ToArray());
				vVAT9 = DatecsDP500Plus.StringFromArchive(data.GetRange(72, 2).ToArray());
				flZRep = data[90];
				table = data[91];
				nOrder = (int) DatecsDP500Plus.LongFromArchive(data.GetRange(92, 2).ToArray());
				place = data[94];
				checksum = data[95];
			}
		}

		public class tagRCMDhdrftr
		{
			public tagRClass type;
			public Byte subtype;
			public int nLine;
			public String text;
			public String filler1;
			public Byte checksum;
		}

		public class tagRCMDinternal
		{
			public tagRClass type;
			public DateTime date_time;
			public Byte filler0;
			public long ArchiveSeqN;
			public long ArchiveVer;
			public int nZreport;
			public DateTime date_timeZ;
			public int nMemFailure;
			public DateTime date_timeM;
			public String filler1;
			public Byte checksum;
		}

		public class tagRCMDpay
		{
			public tagRClass type;
			public tagRSubClassPay subtype;
			public string name_currency;
			public double sInput;
			public double sResto;    
			public double sRestoForeign;
			public double sPYN;
			public double sPYosnov;
			public double sTLneosn;
			public double sExchRate;
			public string pay_name;
			public string filler1;
			public byte checksum;

			/// <summary>
			/// Money fields are 8-byte little-endian hundredths, so raw 10000 is 100.00. The
			/// exchange rate at byte 56 is in hundred-thousandths.
			/// </summary>
			public tagRCMDpay(List<byte> data)
			{
				type = (tagRClass) data[0];
				subtype = (tagRSubClassPay) data[1];
				name_currency = DatecsDP500Plus.StringFromArchive(data.GetRange(2, 6).ToArray());
				sInput = DatecsDP500Plus.LongFromArchive(data.GetRange(8, 8).ToArray())/100.0;
				sResto = DatecsDP500Plus.LongFromArchive(data.GetRange(16, 8).ToArray())/100.0;
				sRestoForeign = DatecsDP500Plus.LongFromArchive(data.GetRange(24, 8).ToArray())/100.0;
				sPYN = DatecsDP500Plus.LongFromArchive(data.GetRange(32, 8).ToArray())/100.0;
				sPYosnov = DatecsDP500Plus.LongFromArchive(data.GetRange(40, 8).ToArray())/100.0;
				sTLneosn = DatecsDP500Plus.LongFromArchive(data.GetRange(48, 8).ToArray())/100.0;
				sExchRate = DatecsDP500Plus.LongFromArchive(data.GetRange(56, 4).ToArray())/100000.0;
				pay_name = DatecsDP500Plus.StringFromArchive(data.GetRange(60, 10).ToArray());
				filler1 = DatecsDP500Plus.StringFromArchive(data.GetRange(70, 25).ToArray());
				checksum = data[95];
			}
		}

		public class tagRCMDperc
		{
			public tagRClass type;
			public tagRSubClassPerc subtype;
			public byte cancel;
			public byte flagSTL;
			public byte nVAT;
			public byte dep;
			public byte grp;
			public byte filler0;
			public double sSuma;
			public double sSTL;
			public string sVAT;
			public double percIncDec;
			public String filler1;
			public byte checksum;

			/// <summary>
			/// percIncDec is a 2-byte value in hundredths, so raw 1000 gives 10.00; it is used as a
			/// percent or an amount depending on subtype. flagSTL at byte 3 chooses last line or
			/// whole receipt.
			/// </summary>
			public tagRCMDperc(List<byte> data)
			{
				type = (tagRClass) data[0];
				subtype = (tagRSubClassPerc) data[1];
				cancel = data[2];
				flagSTL = data[3];
				nVAT = data[4];
				dep = data[5];
				grp = data[6];
				filler0 = data[7];
				sSuma = DatecsDP500Plus.LongFromArchive(data.GetRange(8, 8).ToArray())/100.0;
				sSTL = DatecsDP500Plus.LongFromArchive(data.GetRange(16, 8).ToArray())/100.0;
				sVAT = DatecsDP500Plus.LongFromArchive(data.GetRange(24, 64).ToArray()).ToString();
				percIncDec = DatecsDP500Plus.LongFromArchive(data.GetRange(88, 2).ToArray())/100.0;
				filler1 = DatecsDP500Plus.StringFromArchive(data.GetRange(90, 5).ToArray());
				checksum = data[95];
			}
		}

		public class tagRCMDrapo
		{
			public tagRClass type;
			public tagRSubClassRAPO subtype;
			public string name_currency;
			public double sInput;
			public double sExchRate;
			public string filler1;
			public byte checksum;

			/// <summary>
			/// sInput is read from 8 bytes in hundredths. Its sign later decides pay-in or pay-out,
			/// and it is negative only when the top bit of those eight bytes is set.
			/// </summary>
			public tagRCMDrapo(List<byte> data)
			{
				type = (tagRClass) data[0];
				subtype = (tagRSubClassRAPO) data[1];
				name_currency = DatecsDP500Plus.StringFromArchive(data.GetRange(2, 6).ToArray());
				sInput = DatecsDP500Plus.LongFromArchive(data.GetRange(8, 8).ToArray()) / 100.0;
				sExchRate = DatecsDP500Plus.LongFromArchive(data.GetRange(16, 4).ToArray()) / 100000.0;
				filler1 = DatecsDP500Plus.StringFromArchive(data.GetRange(20, 71).ToArray());
				checksum = data[95];
			}
		}

		public class tagRCMDreports
		{
			public tagRClass type;
			public tagRSubClassReports subtype;
			public string filler0;
			public int nBeg;
			public int nEnd;
			public int ReportNum;
			public String filler1;
			public byte checksum;

			/// <summary>
			/// Only subtype is used later. The counters come from 8-byte and 2-byte little-endian
			/// fields.
			/// </summary>
			public tagRCMDreports(List<byte> data)
			{
				type = (tagRClass) data[0];
				subtype = (tagRSubClassReports) data[1];
				filler0 = DatecsDP500Plus.StringFromArchive(data.GetRange(2, 6).ToArray());
				nBeg = (int) DatecsDP500Plus.LongFromArchive(data.GetRange(8, 8).ToArray());
				nEnd = (int) DatecsDP500Plus.LongFromArchive(data.GetRange(16, 8).ToArray());
				ReportNum = (int) DatecsDP500Plus.LongFromArchive(data.GetRange(24, 2).ToArray());
				filler1 = DatecsDP500Plus.StringFromArchive(data.GetRange(26, 69).ToArray());
				checksum = data[95];
			}
		}

		public class tagRCMDsell
		{
			public tagRClass type;
			public byte cancel;
			public byte fMyPluDB;
			public byte vat;
			public double prc;
			public double suma;
			public string icode;
			public string bcode; 
			public double qty;
			public string name; 
			public tagRSubClassPerc typeIncDec;
			public byte dep;
			public double sIncDec;
			public byte grp;
			public byte filler1;
			public string ext_name; 
			public string filler2;
			public byte checksum;

			/// <summary>
			/// Price is a 4-byte value in hundredths and quantity 4 bytes in thousandths, so raw
			/// 1500 is 1.5. icode is the 8-byte item number as decimal text, which ItemStruct looks
			/// up.
			/// </summary>
			public tagRCMDsell(List<byte> data)
			{
				type = (tagRClass) data[0];
				cancel = data[1];
				fMyPluDB = data[2];
				vat = data[3];
				prc = DatecsDP500Plus.LongFromArchive(data.GetRange(4, 4).ToArray()) / 100.0;
				suma = DatecsDP500Plus.LongFromArchive(data.GetRange(8, 8).ToArray()) / 100.0;
				icode = DatecsDP500Plus.LongFromArchive(data.GetRange(16, 8).ToArray()).ToString();
				bcode = DatecsDP500Plus.StringFromArchive(data.GetRange(24, 8).ToArray());
				qty = DatecsDP500Plus.LongFromArchive(data.GetRange(32, 4).ToArray()) / 1000.0;
				name = DatecsDP500Plus.StringFromArchive(data.GetRange(36, 22).ToArray());
				typeIncDec = (tagRSubClassPerc)data[58];
				dep = data[59];
				sIncDec = DatecsDP500Plus.LongFromArchive(data.GetRange(60, 4).ToArray()) / 100.0;
				grp = data[64];
				filler1 = data[65];
				ext_name = DatecsDP500Plus.StringFromArchive(data.GetRange(66, 23).ToArray());
				filler2 = DatecsDP500Plus.StringFromArchive(data.GetRange(89, 7).ToArray());
				checksum = data[95];
			}
		}

		public class tagRCMDtextline
		{
			public tagRClass type;
			public Byte filler0;
			public String text;
			public String filler1;
			public Byte checksum;
		}

		public class tagRCMDtotal
		{
			public tagRClass type;
			public string name_currency;
			public byte filler0;
			public Double sSTL;
			public string sVAT;
			public String sVAT9;
			public double sExchRate;
			public String filler1;
			public byte checksum;

			/// <summary>
			/// Only sSTL, the receipt total in hundredths, is used, by the BEGPAY case.
			/// </summary>
			public tagRCMDtotal(List<byte> data)
			{
				type = (tagRClass) data[0];
				name_currency = DatecsDP500Plus.StringFromArchive(data.GetRange(1, 6).ToArray());
				filler0 = data[7];
				sSTL = DatecsDP500Plus.LongFromArchive(data.GetRange(8, 8).ToArray()) / 100.0;
				sVAT = DatecsDP500Plus.StringFromArchive(data.GetRange(16, 64).ToArray());
				sVAT9 = DatecsDP500Plus.StringFromArchive(data.GetRange(80, 8).ToArray());
				sExchRate = DatecsDP500Plus.LongFromArchive(data.GetRange(88, 4).ToArray()) / 100000.0;
				filler1 = DatecsDP500Plus.StringFromArchive(data.GetRange(92, 3).ToArray());
				checksum = data[95];
			}
		}

		public class tagRCMDunknown
		{
			public tagRClass type;
		}

		#endregion

		#region Arabic

		/// <summary>
		/// Converts text to single bytes using four lookup tables, one per letter position in a
		/// word (Last, Middle, First, Indep), and reverses the bytes of words that contain mapped
		/// letters. The fields position, needReverse and needGlobalReverse carry state between
		/// GetBytes, GetWordBytes and GetSymbol, so one instance must not serve two callers at
		/// once.
		/// </summary>
		internal class Arabic
		{
			private Dictionary<string, byte> last;
			private Dictionary<string, byte> middle;
			private Dictionary<string, byte> first;
			private Dictionary<string, byte> indep;

			private Position position;

			private bool needReverse = false;
			private bool needGlobalReverse = false;

			enum Position
			{
				Last,
				Middle,
				First,
				Indep
			}

			/// <summary>
			/// Each table is keyed by single characters, plus four two-letter sequences and "|",
			/// which GetWordBytes substitutes for those sequences. Every entry holds one fixed
			/// byte.
			/// </summary>
			public Arabic()
			{
				last = new Dictionary<string, byte>();
				middle = new Dictionary<string, byte>();
				first = new Dictionary<string, byte>();
				indep = new Dictionary<string, byte>();

				last.Add("آ", 0xCA);
				last.Add("أ", 0xC2);
				last.Add("ؤ", 0xDC);
				last.Add("إ", 0xC9);
				last.Add("ئ", 0xFD);
				last.Add("ا", 0xDE);
				last.Add("ب", 0xDF);
				last.Add("ة", 0xCB);
				last.Add("ت", 0xE0);
				last.Add("ث", 0xE1);
				last.Add("ج", 0xE2);
				last.Add("ح", 0xE3);
				last.Add("خ", 0xE4);
				last.Add("د", 0xE5);
				last.Add("ذ", 0xE6);
				last.Add("ر", 0xE7);
				last.Add("ز", 0xE8);
				last.Add("س", 0xE9);
				last.Add("ش", 0xEA);
				last.Add("ص", 0xEB);
				last.Add("ض", 0xEC);
				last.Add("ط", 0xED);
				last.Add("ظ", 0xEE);
				last.Add("ع", 0xEF);
				last.Add("غ", 0xF0);
				last.Add("ف", 0xF1);
				last.Add("ق", 0xF2);
				last.Add("ك", 0xF3);
				last.Add("ل", 0xF4);
				last.Add("م", 0xF5);
				last.Add("ن", 0xF6);
				last.Add("ه", 0xF7);
				last.Add("و", 0xF8);
				last.Add("ى", 0xCC);
				last.Add("ي", 0xF9);
				last.Add("٠", 0x80);
				last.Add("١", 0x81);
				last.Add("٢", 0x82);
				last.Add("٣", 0x83);
				last.Add("٤", 0x84);
				last.Add("٥", 0x85);
				last.Add("٦", 0x86);
				last.Add("٧", 0x87);
				last.Add("٨", 0x88);
				last.Add("٩", 0x89);
				last.Add("،", 0xFF);
				last.Add("ء", 0xFE);
				last.Add("لا", 0x7E);
				last.Add("لإ", 0x7E);
				last.Add("لأ", 0x7E);
				last.Add("لآ", 0x7E);
				last.Add("|", 0x7E);

				middle.Add("آ", 0xCA);
				middle.Add("أ", 0xC2);
				middle.Add("ؤ", 0xDC);
				middle.Add("إ", 0xC9);
				middle.Add("ئ", 0xFC);
				middle.Add("ا", 0xDE);
				middle.Add("ب", 0xC3);
				middle.Add("ة", 0xCB);
				middle.Add("ت", 0xC4);
				middle.Add("ث", 0xC5);
				middle.Add("ج", 0xC6);
				middle.Add("ح", 0xC7);
				middle.Add("خ", 0xC8);
				middle.Add("د", 0xE5);
				middle.Add("ذ", 0xE6);
				middle.Add("ر", 0xE7);
				middle.Add("ز", 0xE8);
				middle.Add("س", 0xCD);
				middle.Add("ش", 0xCE);
				middle.Add("ص", 0xCF);
				middle.Add("ض", 0xD0);
				middle.Add("ط", 0xD1);
				middle.Add("ظ", 0xD2);
				middle.Add("ع", 0xD3);
				middle.Add("غ", 0xD4);
				middle.Add("ف", 0xD5);
				middle.Add("ق", 0xD6);
				middle.Add("ك", 0xD7);
				middle.Add("ل", 0xD8);
				middle.Add("م", 0xD9);
				middle.Add("ن", 0xDA);
				middle.Add("ه", 0xDB);
				middle.Add("و", 0xF8);
				middle.Add("ى", 0xCC);
				middle.Add("ي", 0xDD);
				middle.Add("٠", 0x80);
				middle.Add("١", 0x81);
				middle.Add("٢", 0x82);
				middle.Add("٣", 0x83);
				middle.Add("٤", 0x84);
				middle.Add("٥", 0x85);
				middle.Add("٦", 0x86);
				middle.Add("٧", 0x87);
				middle.Add("٨", 0x88);
				middle.Add("٩", 0x89);
				middle.Add("،", 0xFF);
				middle.Add("ء", 0xFE);
				middle.Add("لا", 0x7E);
				middle.Add("لإ", 0x7E);
				middle.Add("لأ", 0x7E);
				middle.Add("لآ", 0x7E);
				middle.Add("|", 0x7E);

				first.Add("آ", 0xAE);
				first.Add("أ", 0xA6);
				first.Add("ؤ", 0xC0);
				first.Add("إ", 0xAD);
				first.Add("ئ", 0xFB);
				first.Add("ا", 0x8A);
				first.Add("ب", 0xA7);
				first.Add("ة", 0xAF);
				first.Add("ت", 0xA8);
				first.Add("ث", 0xA9);
				first.Add("ج", 0xAA);
				first.Add("ح", 0xAB);
				first.Add("خ", 0xAC);
				first.Add("د", 0x91);
				first.Add("ذ", 0x92);
				first.Add("ر", 0x93);
				first.Add("ز", 0x94);
				first.Add("س", 0xB1);
				first.Add("ش", 0xB2);
				first.Add("ص", 0xB3);
				first.Add("ض", 0xB4);
				first.Add("ط", 0xB5);
				first.Add("ظ", 0xB6);
				first.Add("ع", 0xB7);
				first.Add("غ", 0xB8);
				first.Add("ف", 0xB9);
				first.Add("ق", 0xBA);
				first.Add("ك", 0xBB);
				first.Add("ل", 0xBC);
				first.Add("م", 0xBD);
				first.Add("ن", 0xBE);
				first.Add("ه", 0xBF);
				first.Add("و", 0xA4);
				first.Add("ى", 0xB0);
				first.Add("ي", 0xC1);
				first.Add("٠", 0x80);
				first.Add("١", 0x81);
				first.Add("٢", 0x82);
				first.Add("٣", 0x83);
				first.Add("٤", 0x84);
				first.Add("٥", 0x85);
				first.Add("٦", 0x86);
				first.Add("٧", 0x87);
				first.Add("٨", 0x88);
				first.Add("٩", 0x89);
				first.Add("،", 0xFF);
				first.Add("ء", 0xFE);
				first.Add("لا", 0x7F);
				first.Add("لإ", 0x7F);
				first.Add("لأ", 0x7F);
				first.Add("لآ", 0x7F);
				first.Add("|", 0x7F);

				indep.Add("آ", 0xAE);
				indep.Add("أ", 0xA6);
				indep.Add("ؤ", 0xC0);
				indep.Add("إ", 0xAD);
				indep.Add("ئ", 0xFA);
				indep.Add("ا", 0x8A);
				indep.Add("ب", 0x8B);
				indep.Add("ة", 0xAF);
				indep.Add("ت", 0x8C);
				indep.Add("ث", 0x8D);
				indep.Add("ج", 0x8E);
				indep.Add("ح", 0x8F);
				indep.Add("خ", 0x90);
				indep.Add("د", 0x91);
				indep.Add("ذ", 0x92);
				indep.Add("ر", 0x93);
				indep.Add("ز", 0x94);
				indep.Add("س", 0x95);
				indep.Add("ش", 0x96);
				indep.Add("ص", 0x97);
				indep.Add("ض", 0x98);
				indep.Add("ط", 0x99);
				indep.Add("ظ", 0x9A);
				indep.Add("ع", 0x9B);
				indep.Add("غ", 0x9C);
				indep.Add("ف", 0x9D);
				indep.Add("ق", 0x9E);
				indep.Add("ك", 0x9F);
				indep.Add("ل", 0xA0);
				indep.Add("م", 0xA1);
				indep.Add("ن", 0xA2);
				indep.Add("ه", 0xA3);
				indep.Add("و", 0xA4);
				indep.Add("ى", 0xB0);
				indep.Add("ي", 0xA5);
				indep.Add("٠", 0x80);
				indep.Add("١", 0x81);
				indep.Add("٢", 0x82);
				indep.Add("٣", 0x83);
				indep.Add("٤", 0x84);
				indep.Add("٥", 0x85);
				indep.Add("٦", 0x86);
				indep.Add("٧", 0x87);
				indep.Add("٨", 0x88);
				indep.Add("٩", 0x89);
				indep.Add("،", 0xFF);
				indep.Add("ء", 0xFE);
				indep.Add("لا", 0x7F);
				indep.Add("لإ", 0x7F);
				indep.Add("لأ", 0x7F);
				indep.Add("لآ", 0x7F);
				indep.Add("|", 0x7F);
			}

			/// <summary>
			/// Encodes word by word after trimming. Once any word contains a mapped letter, that
			/// word and every later one are inserted at the front instead of appended, so word
			/// order from there on is reversed. The result is cut to the trimmed length and padded
			/// with zero bytes to the original length. For example, "  ab" (length 4, trimmed "ab")
			/// gives the two letter bytes followed by two zeros.
			/// </summary>
			public byte[] GetBytes(string text)
			{
				int textLen = text.Length;
				text = text.Trim();
				string[] words = text.Split(' ');

				List<byte> allBytes = new List<byte>();

				needGlobalReverse = false;

				foreach (string word in words)
				{
					needReverse = false;
					byte[] wordBytes = GetWordBytes(word);

					if (needReverse)
						needGlobalReverse = true;

					if (needGlobalReverse)
					{
						allBytes.Insert(0, 0x20);
						allBytes.InsertRange(0, GetWordBytes(word));
					}
					else
					{
						allBytes.AddRange(GetWordBytes(word));
						allBytes.Add(0x20);
					}
				}

				// Removes the trailing space added after the last word, which also keeps the
				// padding count below from going negative.
				if (allBytes.Count > text.Length)
					allBytes.RemoveRange(text.Length, allBytes.Count - text.Length);

				allBytes.AddRange(new byte[textLen - allBytes.Count]);

				return allBytes.ToArray();
			}

			/// <summary>
			/// Replaces four two-letter sequences with "|", so each becomes one table entry, then
			/// picks each character's position form and looks it up. Words come from Split(' ') and
			/// hold no spaces, so a single letter is Indep, the first letter First, the last Last,
			/// and inner letters Middle, or First after a letter from IsGhost. An empty word gives
			/// no bytes.
			/// </summary>
			public byte[] GetWordBytes(string text)
			{
				text = text.Replace("لا", "|");
				text = text.Replace("لإ", "|");
				text = text.Replace("لأ", "|");
				text = text.Replace("لآ", "|");

				List<byte> textBytes = new List<byte>();

				int finish = text.Length - 1;
				int begin = 0;

				for (int i = begin; i <= finish; i++)
				{
					if (i == begin)
					{
						// The first character is Indep when it is the only one or a space follows,
						// otherwise First.
						position = (i == finish || text[i + 1] == ' ') ? Position.Indep : Position.First;
					}
					else if (i == finish)
					{
						position = text[i - 1] == ' ' ? Position.Indep : Position.Last;
					}
					else
					{
						if ((text[i + 1] == ' ') && (text[i - 1] == ' '))
						{
							position = Position.Indep;
						}

						if (text[i - 1] != ' ' && text[i + 1] == ' ')
						{
							if (IsGhost(text[i - 1])) position = Position.First;
							else position = Position.Last;
						}

						if (text[i - 1] == ' ' && text[i + 1] != ' ')
						{
							position = Position.First;
						}

						if (text[i - 1] != ' ' && text[i + 1] != ' ')
						{
							if (IsGhost(text[i - 1])) position = Position.First;
							else position = Position.Middle;
						}
					}

					var symbol = GetSymbol(text[i].ToString());
					if (symbol != 0x00)
					{
						textBytes.Add(symbol);
					}
					else
					{
						// Characters missing from the table keep the low byte of their UTF-16
						// code.
						textBytes.Add((byte)text[i]);
					}
				}

				if (needReverse) textBytes.Reverse();

				return textBytes.ToArray();
			}

			/// <summary>
			/// Looks the character up in the table for the current position, which GetWordBytes
			/// must set first. A hit sets needReverse, and a miss returns 0.
			/// </summary>
			private byte GetSymbol(string s)
			{
				switch (position)
				{
					case Position.Last:
						byte value;
						if (last.TryGetValue(s, out value))
						{
							needReverse = true;
							return value;
						}
						break;

					case Position.Middle:
						if (middle.TryGetValue(s, out value))
						{
							needReverse = true;
							return value;
						}
						break;

					case Position.First:
						if (first.TryGetValue(s, out value))
						{
							needReverse = true;
							return value;
						}
						break;

					case Position.Indep:
						if (indep.TryGetValue(s, out value))
						{
							needReverse = true;
							return value;
						}

						break;
				}

				return 0x00;
			}

			/// <summary>
			/// True for the listed letters and, since the list is space-separated, for a space too.
			/// The letter following one of them takes the First form in GetWordBytes.
			/// </summary>
			private bool IsGhost(char c)
			{
				return "د ذ ر ز و ؤ آ أ إ ا".Contains(c.ToString());
			}
		}

		#endregion
	}
}
