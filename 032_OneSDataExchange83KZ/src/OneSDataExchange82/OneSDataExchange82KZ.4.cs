/*
 * Turns warehouse operations read from the database into Document records, each with a list of
 * DocumentItem lines, and passes each finished document to WriteDocument. Each DataProcessing
 * variant walks the rows of the DataSet's first table and reloads that operation's lines by Acct
 * and OperType. Prices, quantities, sums and VAT are stored as strings with four decimals. A line
 * that matches an existing item is merged into it, and prices are recomputed as sum divided by
 * quantity. Identifiers are prefixed with _prefix and mapped through GetMyObjectID, GetMyPartnerID
 * and GetMyGoodID. The point-of-sale variant gathers every row into one document; the others write
 * one document per row.
 */
using JalreTia;
using JalreTia.Operations;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;

namespace OneSDataExchange82
{
	public partial class OneSDataExchange82KZ : JalreTia.DeviceServer
	{
		/// <summary>
		/// Each row of ds.Tables[0] must carry OperType, Acct, Date and PartnerID. A Document is
		/// built for each row and written only when it ends up with at least one item.
		/// </summary>
		private void DataProcessing(DataSet ds)
		{
			foreach (DataRow dataRow in ds.Tables[0].Rows)
			{
				// num, num2 and val are the running totals of Sum, SumIn and SumOut for the
				// current document, and they restart at zero for every row.
				double num = 0.0;
				double num2 = 0.0;
				double val = 0.0;
				MIOperation mIOperation = (MIOperation)dataRow["OperType"];
				int num3 = Convert.ToInt32(dataRow["Acct"]);
				// Only the time of day is taken from UserRealTime of the first matching operation
				// line; the date part comes from the row's Date column.
				DateTime dateTime = (DateTime)GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 UserRealTime FROM operations WHERE Acct = ? AND OperType = ?", new object[]
				{
					dataRow["Acct"],
					dataRow["OperType"]
				});
				// Called with the operation type as read, before the remap of types 27 and 38
				// further down.
				ModifierExpression(mIOperation, num3);
				OneSDataExchange82KZ.Document document = default(OneSDataExchange82KZ.Document);
				WarehouseProOperation warehouseProOperation = new SaleOperation(GlobalData.WHPro);
				// str names the column used for each item's Price: PriceIn when GetOperationSign
				// returns 1, PriceOut for any other sign.
				string str = (warehouseProOperation.baseOperation.GetOperationSign((Telbebex.Common.CommonModule.TOperType)mIOperation, num3) != 1) ? "PriceOut" : "PriceIn";
				// Loading the operation fills Note and baseOperation.ObjectID, which are read just
				// below.
				warehouseProOperation.baseOperation.LoadOperationFromDatabase((Telbebex.Common.CommonModule.TOperType)mIOperation, num3);
				document.Items = new List<DocumentItem>();
				// The number is prefix + two-digit type + six-digit account; for example type 2
				// and account 1234 give prefix + "02001234". It uses the type before any remap.
				document.Number = this._prefix + ((int)mIOperation).ToString("00") + num3.ToString("000000");
				document.Firm = this._prefix + this.RegistrationFirm(dataRow);
				DateTime dateTime2 = (DateTime)dataRow["Date"];
				// Joins the two parts into a "yyyy-MM-ddTHH:mm:ss" stamp.
				document.Date = dateTime2.ToString("yyyy-MM-dd") + dateTime.ToString("THH:mm:ss");
				document.Comments = warehouseProOperation.Note;
				document.Contract = "";
				document.ObjectID = this._prefix + this.GetMyObjectID(warehouseProOperation.baseOperation.ObjectID.ToString());
				document.OutgoingOperationType = "11";
				document.PriceType = "1";
				document.Rate = "1";
				// Types 27 and 38 are reported as type 39. DocType, the contract lookup and the
				// Production check then see 39, while the item query below still filters on the
				// row's original OperType column.
				if (dataRow["OperType"].ToString() == "27" || dataRow["OperType"].ToString() == "38")
				{
					mIOperation = (MIOperation)39;
				}
				document.DocType = mIOperation;
				document.Currency = this._prefix + "1";
				// For transfers the counterparty is the ObjectID of the OperType 8 line with the
				// same Acct. It becomes both Consignee and PartnerID, and Contract stays empty.
				if (mIOperation == MIOperation.Transfer || mIOperation == MIOperation.Transfer2)
				{
					object obj = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 ObjectID FROM Operations WHERE Acct = ? AND OperType = 8", new object[]
					{
						Convert.ToInt32(dataRow["Acct"])
					});
					document.Consignee = this._prefix + this.GetMyObjectID(obj.ToString());
					document.PartnerID = this._prefix + this.GetMyObjectID(obj.ToString());
				}
				else
				{
					// For all other types the partner comes from the row's PartnerID column. The
					// contract is looked up with the already prefixed partner, the firm, the
					// possibly remapped type and the currency.
					document.Consignee = this._prefix + this.GetMyPartnerID(dataRow["PartnerID"].ToString());
					document.PartnerID = this._prefix + this.GetMyPartnerID(dataRow["PartnerID"].ToString());
					document.Contract = this.GetContract(document.PartnerID, document.Firm, mIOperation, document.Currency);
				}
				// Only lines with GoodId > 0 are read. SrcDocID becomes the item key K, so the
				// same good from different source documents stays on separate lines.
				using (IEnumerator<DataRow> enumerator2 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut,SrcDocID FROM operations a WHERE GoodId > 0 AND OperType = ? AND Acct = ?", new object[]
				{
					dataRow["OperType"],
					num3
				}).Tables[0].Rows.Cast<DataRow>().GetEnumerator())
				{
					while (enumerator2.MoveNext())
					{
						DataRow dataRow2 = (DataRow)enumerator2.Current;
						// DocumentItem is a value type: default gives an item whose string fields
						// are null. List.Find returns such a default when nothing matches.
						OneSDataExchange82KZ.DocumentItem docItem = default(OneSDataExchange82KZ.DocumentItem);
						docItem.K = dataRow2["SrcDocID"].ToString();
						docItem.Code = this._prefix + this.GetMyGoodID(dataRow2["GoodID"].ToString());
						docItem.CustomDeclaration = "";
						// The price is read from the column chosen by the operation sign. Rounding
						// to four places here means every sum below is computed from the rounded
						// values.
						docItem.Price = Convert.ToDouble(dataRow2[str].ToString()).ToString("0.0000");
						docItem.PriceIn = Convert.ToDouble(dataRow2["PriceIn"].ToString()).ToString("0.0000");
						docItem.PriceOut = Convert.ToDouble(dataRow2["PriceOut"].ToString()).ToString("0.0000");
						docItem.Qtty = Convert.ToDouble(dataRow2["Quantity"].ToString()).ToString("0.0000");
						// Sums are price times quantity from the rounded strings, for example
						// "2.5000" × "3.0000" = "7.5000".
						docItem.Sum = (Convert.ToDouble(docItem.Price) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
						docItem.SumIn = (Convert.ToDouble(docItem.PriceIn) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
						docItem.SumOut = (Convert.ToDouble(docItem.PriceOut) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
						docItem.VAT = this.GoodVAT(dataRow2["GoodID"].ToString());
						// VATIn and VATOut are treated as per-unit amounts and multiplied by the
						// quantity.
						docItem.VATIn = (Convert.ToDouble(dataRow2["VATIn"]) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
						docItem.VATOut = (Convert.ToDouble(dataRow2["VATOut"]) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
						// Net amounts subtract per-unit VAT from the raw column prices, not from
						// the rounded strings, and then multiply by quantity.
						docItem.priceIn_vatIn = ((Convert.ToDouble(dataRow2["PriceIn"]) - Convert.ToDouble(dataRow2["VATIn"])) * Convert.ToDouble(dataRow2["Quantity"])).ToString("0.0000");
						docItem.priceOut_vatOut = ((Convert.ToDouble(dataRow2["PriceOut"]) - Convert.ToDouble(dataRow2["VATOut"])) * Convert.ToDouble(dataRow2["Quantity"])).ToString("0.0000");
						// A match needs equal K, Code, PriceIn, PriceOut and VAT strings. With no
						// match, documentItem.Code is null and the check below sees an empty item.
						OneSDataExchange82KZ.DocumentItem documentItem = document.Items.Find(item2 => item2.K.Equals(docItem.K) && (item2.Code.Equals(docItem.Code) && item2.PriceIn.Equals(docItem.PriceIn) && item2.PriceOut.Equals(docItem.PriceOut) && item2.VAT.Equals(docItem.VAT)));
						// Production documents never merge; every one of their lines is added
						// separately.
						bool flag = mIOperation != MIOperation.Production && !string.IsNullOrEmpty(documentItem.Code);
						if (flag)
						{
							// documentItem is a copy of the list entry. The old entry is removed,
							// the copy is updated, and it is added back at the end of the list.
							document.Items.Remove(documentItem);
							documentItem.Qtty = (Convert.ToDouble(documentItem.Qtty) + Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
							documentItem.Sum = (Convert.ToDouble(documentItem.Sum) + Convert.ToDouble(docItem.Sum)).ToString("0.0000");
							documentItem.SumIn = (Convert.ToDouble(documentItem.SumIn) + Convert.ToDouble(docItem.SumIn)).ToString("0.0000");
							documentItem.SumOut = (Convert.ToDouble(documentItem.SumOut) + Convert.ToDouble(docItem.SumOut)).ToString("0.0000");
							documentItem.VATIn = (Convert.ToDouble(documentItem.VATIn) + Convert.ToDouble(docItem.VATIn)).ToString("0.0000");
							documentItem.VATOut = (Convert.ToDouble(documentItem.VATOut) + Convert.ToDouble(docItem.VATOut)).ToString("0.0000");
							documentItem.priceIn_vatIn = (Convert.ToDouble(documentItem.priceIn_vatIn) + Convert.ToDouble(docItem.priceIn_vatIn)).ToString("0.0000");
							documentItem.priceOut_vatOut = (Convert.ToDouble(documentItem.priceOut_vatOut) + Convert.ToDouble(docItem.priceOut_vatOut)).ToString("0.0000");
							// Prices are recomputed as weighted averages; for example Qtty 2 + 3 =
							// 5 and Sum 4 + 6 = 10 give Price 2.0000.
							documentItem.Price = (Convert.ToDouble(documentItem.Sum) / Convert.ToDouble(documentItem.Qtty)).ToString("0.0000");
							documentItem.PriceIn = (Convert.ToDouble(documentItem.SumIn) / Convert.ToDouble(documentItem.Qtty)).ToString("0.0000");
							documentItem.PriceOut = (Convert.ToDouble(documentItem.SumOut) / Convert.ToDouble(documentItem.Qtty)).ToString("0.0000");
							document.Items.Add(documentItem);
						}
						else
						{
							document.Items.Add(docItem);
						}
						// Document totals add every incoming line, whether it was merged or added.
						num += Convert.ToDouble(docItem.Sum);
						num2 += Convert.ToDouble(docItem.SumIn);
						val += Convert.ToDouble(docItem.SumOut);
					}
				}
				// Totals are rounded to four places before formatting.
				document.Sum = Math.Round(num, 4).ToString("0.0000");
				document.SumIn = Math.Round(num2, 4).ToString("0.0000");
				document.SumOut = Math.Round(val, 4).ToString("0.0000");
				// A document with no items is not written.
				bool flag2 = document.Items.Count > 0;
				if (flag2)
				{
					this.WriteDocument(document);
				}
			}
		}

		/// <summary>
		/// Joins goods to vatgroups through TaxGroup and returns the first VATValue as text, or "0"
		/// when the good has no matching group. The result is part of the item merge key.
		/// </summary>
		private string GoodVAT(string goodID)
		{
			DataSet dataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT VATValue FROM goods, vatgroups WHERE goods.TaxGroup = vatgroups.ID AND goods.ID = ?", new object[]
			{
				goodID
			});
			return (dataSet.Tables[0].Rows.Count > 0) ? dataSet.Tables[0].Rows[0]["VATValue"].ToString() : "0";
		}

		/// <summary>
		/// All rows go into one Document that is written once after the loop. Header fields are
		/// overwritten by each row, so the last row's values remain. Comments records ECRID.
		/// </summary>
		private void DataProcessingPointOfSale(DataSet ds, string ECRID)
		{
			// These totals are not reset between rows, so after the loop the document carries the
			// grand total of every row.
			double num = 0.0;
			double num2 = 0.0;
			double num3 = 0.0;
			OneSDataExchange82KZ.Document document = default(OneSDataExchange82KZ.Document);
			document.Items = new List<DocumentItem>();
			IEnumerator enumerator = ds.Tables[0].Rows.GetEnumerator();
			while (enumerator.MoveNext())
			{
				DataRow dataRow = (DataRow)enumerator.Current;
				MIOperation mIOperation = (MIOperation)dataRow["OperType"];
				int num4 = Convert.ToInt32(dataRow["Acct"]);
				DateTime dateTime = (DateTime)GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 UserRealTime FROM operations WHERE Acct = ? AND OperType = ?", new object[]
				{
					dataRow["Acct"],
					dataRow["OperType"]
				});
				WarehouseProOperation warehouseProOperation = new SaleOperation(GlobalData.WHPro);
				string str = (warehouseProOperation.baseOperation.GetOperationSign((Telbebex.Common.CommonModule.TOperType)mIOperation, num4) != 1) ? "PriceOut" : "PriceIn";
				// Sale lines keep their quantity and every other type is negated, so those lines
				// reduce quantities and sums.
				int num5 = (mIOperation != MIOperation.Sale) ? -1 : 1;
				warehouseProOperation.baseOperation.LoadOperationFromDatabase((Telbebex.Common.CommonModule.TOperType)mIOperation, num4);
				// This raw value is replaced further down by the mapped partner ID.
				document.PartnerID = this._prefix + warehouseProOperation.baseOperation.PartnerID;
				document.Number = this._prefix + ((int)mIOperation).ToString("00") + num4.ToString("000000");
				document.Firm = this._prefix + this.RegistrationFirm(dataRow);
				DateTime dateTime2 = (DateTime)dataRow["Date"];
				document.Date = dateTime2.ToString("yyyy-MM-dd") + dateTime.ToString("THH:mm:ss");
				document.Comments = "ECR ID: " + ECRID;
				document.Consignee = this._prefix + this.GetMyPartnerID(warehouseProOperation.baseOperation.PartnerID.ToString());
				document.Contract = "";
				document.ObjectID = this._prefix + this.GetMyObjectID(warehouseProOperation.baseOperation.ObjectID.ToString());
				document.OutgoingOperationType = "11";
				document.PartnerID = this._prefix + this.GetMyPartnerID(warehouseProOperation.baseOperation.PartnerID.ToString());
				document.PriceType = "1";
				document.Rate = "1";
				// DocType is always PointOfSale, while GetContract below receives the row's own
				// type.
				document.DocType = MIOperation.PointOfSale;
				document.Currency = this._prefix + "1";
				document.Contract = this.GetContract(document.PartnerID, document.Firm, mIOperation, document.Currency);
				// Unlike DataProcessing, there is no GoodId filter and no SrcDocID, so items have
				// no K and merge across source documents.
				using (IEnumerator<DataRow> enumerator2 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut FROM operations WHERE Acct = ? AND OperType = ?", new object[]
				{
					dataRow["Acct"],
					dataRow["OperType"]
				}).Tables[0].Rows.Cast<DataRow>().GetEnumerator())
				{
					while (enumerator2.MoveNext())
					{
						DataRow dataRow2 = (DataRow)enumerator2.Current;
						OneSDataExchange82KZ.DocumentItem docItem = default(OneSDataExchange82KZ.DocumentItem);
						docItem.Code = this._prefix + this.GetMyGoodID(dataRow2["GoodID"].ToString());
						docItem.CustomDeclaration = "";
						docItem.Price = Convert.ToDouble(dataRow2[str].ToString()).ToString("0.0000");
						docItem.PriceIn = Convert.ToDouble(dataRow2["PriceIn"].ToString()).ToString("0.0000");
						docItem.PriceOut = Convert.ToDouble(dataRow2["PriceOut"].ToString()).ToString("0.0000");
						// For example, quantity 2 on a non-sale line becomes "-2.0000", and its
						// sums turn negative with it.
						docItem.Qtty = (Convert.ToDouble(dataRow2["Quantity"].ToString()) * (double)num5).ToString("0.0000");
						docItem.Sum = (Convert.ToDouble(docItem.Price) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
						docItem.SumIn = (Convert.ToDouble(docItem.PriceIn) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
						docItem.SumOut = (Convert.ToDouble(docItem.PriceOut) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
						docItem.VAT = this.GoodVAT(dataRow2["GoodID"].ToString());
						// VAT is multiplied by the absolute quantity, so VATIn and VATOut stay
						// positive even for negated lines.
						docItem.VATIn = (Convert.ToDouble(dataRow2["VATIn"].ToString()) * Math.Abs(Convert.ToDouble(docItem.Qtty))).ToString("0.0000");
						docItem.VATOut = (Convert.ToDouble(dataRow2["VATOut"].ToString()) * Math.Abs(Convert.ToDouble(docItem.Qtty))).ToString("0.0000");
						// Matching spans every row of the batch and uses Code, PriceIn, PriceOut
						// and VAT only.
						OneSDataExchange82KZ.DocumentItem documentItem = document.Items.Find(item2 => item2.Code.Equals(docItem.Code) && item2.PriceIn.Equals(docItem.PriceIn) && item2.PriceOut.Equals(docItem.PriceOut) && item2.VAT.Equals(docItem.VAT));
						bool flag = !string.IsNullOrEmpty(documentItem.Code);
						if (flag)
						{
							document.Items.Remove(documentItem);
							documentItem.Qtty = (Convert.ToDouble(documentItem.Qtty) + Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
							documentItem.Sum = (Convert.ToDouble(documentItem.Sum) + Convert.ToDouble(docItem.Sum)).ToString("0.0000");
							documentItem.SumIn = (Convert.ToDouble(documentItem.SumIn) + Convert.ToDouble(docItem.SumIn)).ToString("0.0000");
							documentItem.SumOut = (Convert.ToDouble(documentItem.SumOut) + Convert.ToDouble(docItem.SumOut)).ToString("0.0000");
							documentItem.VATIn = (Convert.ToDouble(documentItem.VATIn) + Convert.ToDouble(docItem.VATIn)).ToString("0.0000");
							documentItem.VATOut = (Convert.ToDouble(documentItem.VATOut) + Convert.ToDouble(docItem.VATOut)).ToString("0.0000");
							// A sale and a return can cancel out, for example 3 + (-3) = 0. The
							// earlier prices are then kept instead of dividing by zero.
							if (Convert.ToDouble(documentItem.Qtty) != 0.0)
							{
								documentItem.Price = (Convert.ToDouble(documentItem.Sum) / Convert.ToDouble(documentItem.Qtty)).ToString("0.0000");
								documentItem.PriceIn = (Convert.ToDouble(documentItem.SumIn) / Convert.ToDouble(documentItem.Qtty)).ToString("0.0000");
								documentItem.PriceOut = (Convert.ToDouble(documentItem.SumOut) / Convert.ToDouble(documentItem.Qtty)).ToString("0.0000");
							}
							document.Items.Add(documentItem);
						}
						else
						{
							document.Items.Add(docItem);
						}
						num += Convert.ToDouble(docItem.Sum);
						num2 += Convert.ToDouble(docItem.SumIn);
						num3 += Convert.ToDouble(docItem.SumOut);
						// Processes pending window messages during the loop, so the UI keeps
						// responding.
						Application.DoEvents();
					}
				}
				// Reassigned after every row. Unlike DataProcessing there is no Math.Round; only
				// the format string rounds.
				document.Sum = num.ToString("0.0000");
				document.SumIn = num2.ToString("0.0000");
				document.SumOut = num3.ToString("0.0000");
			}
			bool flag2 = document.Items.Count > 0;
			if (flag2)
			{
				this.WriteDocument(document);
			}
		}

		/// <summary>
		/// Each row names the produced good (GoodID, Qtty) along with UserRealTime, Note and
		/// ObjectID. The components are the OperType 5 lines of the same Acct. Items carry only
		/// code and quantity, merged by Code.
		/// </summary>
		private void DataProcessingProductionOld(DataSet ds)
		{
			foreach (DataRow dataRow in ds.Tables[0].Rows)
			{
				MIOperation mIOperation = (MIOperation)dataRow["OperType"];
				int num = Convert.ToInt32(dataRow["Acct"]);
				OneSDataExchange82KZ.Document document = default(OneSDataExchange82KZ.Document);
				document.Items = new List<DocumentItem>();
				string str = this._prefix;
				int num2 = (int)mIOperation;
				document.Number = str + num2.ToString("00") + num.ToString("000000");
				document.Firm = this._prefix + this.RegistrationFirm(dataRow);
				DateTime dateTime = (DateTime)dataRow["Date"];
				string str2 = dateTime.ToString("yyyy-MM-dd");
				dateTime = (DateTime)dataRow["UserRealTime"];
				document.Date = str2 + dateTime.ToString("THH:mm:ss");
				document.Comments = dataRow["Note"].ToString();
				// Production documents use prefix + "1" for both Consignee and PartnerID and have
				// no contract.
				document.Consignee = this._prefix + "1";
				document.Contract = "";
				document.ObjectID = this._prefix + this.GetMyObjectID(dataRow["ObjectID"].ToString());
				document.OutgoingOperationType = "11";
				document.PartnerID = this._prefix + "1";
				document.PriceType = "1";
				document.Rate = "1";
				document.DocType = mIOperation;
				document.Currency = this._prefix + "1";
				// GoodID and GoodQtty describe the produced good, separately from the component
				// Items.
				document.GoodID = this._prefix + this.GetMyGoodID(dataRow["GoodID"].ToString());
				document.GoodQtty = Convert.ToDouble(dataRow["Qtty"].ToString()).ToString("0.0000");
				// Component lines are the OperType 5 lines that share the operation's Acct.
				using (IEnumerator<DataRow> enumerator2 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut FROM operations a WHERE OperType = 5 AND Acct = ?", new object[]
				{
					num
				}).Tables[0].Rows.Cast<DataRow>().GetEnumerator())
				{
					while (enumerator2.MoveNext())
					{
						DataRow dataRow2 = (DataRow)enumerator2.Current;
						OneSDataExchange82KZ.DocumentItem docItem = default(OneSDataExchange82KZ.DocumentItem);
						docItem.Code = this._prefix + this.GetMyGoodID(dataRow2["GoodID"].ToString());
						docItem.CustomDeclaration = "";
						docItem.Qtty = Convert.ToDouble(dataRow2["Quantity"].ToString()).ToString("0.0000");
						// Matches by Code only, so repeated components add their quantities.
						OneSDataExchange82KZ.DocumentItem item = document.Items.Find(item2 => item2.Code.Equals(docItem.Code));
						bool flag = !string.IsNullOrEmpty(item.Code);
						if (flag)
						{
							document.Items.Remove(item);
							item.Qtty = (Convert.ToDouble(item.Qtty) + Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
							document.Items.Add(item);
						}
						else
						{
							document.Items.Add(docItem);
						}
					}
				}
				bool flag2 = document.Items.Count > 0;
				if (flag2)
				{
					this.WriteDocument(document);
				}
			}
		}

		/// <summary>
		/// Like DataProcessingProductionOld, but each output row gets its share of the components.
		/// When one operation has several output rows, each row's document takes the fraction of
		/// component quantities that matches its output quantity.
		/// </summary>
		private void DataProcessingProduction(DataSet ds)
		{
			foreach (DataRow dataRow in ds.Tables[0].Rows)
			{
				MIOperation mIOperation = (MIOperation)dataRow["OperType"];
				int num = Convert.ToInt32(dataRow["Acct"]);
				// Total output quantity across all lines of this Acct and type. A total of zero
				// skips the row, so the ratio below never divides by zero.
				double num2 = Convert.ToDouble(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT SUM(Qtty) FROM operations WHERE Acct = ? AND OperType = ?", new object[]
				{
					num,
					(int)mIOperation
				}));
				bool flag = num2 != 0.0;
				if (flag)
				{
					OneSDataExchange82KZ.Document document = default(OneSDataExchange82KZ.Document);
					document.Items = new List<DocumentItem>();
					// The suffix is the last two digits of the row ID, padded to two: ID 7 gives
					// "07" and ID 123 gives "23". Documents from the same operation then get
					// different numbers.
					string text = Convert.ToInt32(dataRow["ID"]).ToString().PadLeft(2, '0');
					text = text.Substring(text.Length - 2, 2);
					string str = this._prefix;
					int num3 = (int)mIOperation;
					document.Number = str + num3.ToString("00") + num.ToString("000000") + text;
					document.Firm = this._prefix + this.RegistrationFirm(dataRow);
					DateTime dateTime = (DateTime)dataRow["Date"];
					string str2 = dateTime.ToString("yyyy-MM-dd");
					dateTime = (DateTime)dataRow["UserRealTime"];
					document.Date = str2 + dateTime.ToString("THH:mm:ss");
					document.Comments = dataRow["Note"].ToString();
					document.Consignee = this._prefix + "1";
					document.Contract = "";
					document.ObjectID = this._prefix + this.GetMyObjectID(dataRow["ObjectID"].ToString());
					document.OutgoingOperationType = "11";
					document.PartnerID = this._prefix + "1";
					document.PriceType = "1";
					document.Rate = "1";
					document.DocType = mIOperation;
					document.Currency = this._prefix + "1";
					document.GoodID = this._prefix + this.GetMyGoodID(dataRow["GoodID"].ToString());
					double num4 = Convert.ToDouble(dataRow["Qtty"].ToString());
					document.GoodQtty = num4.ToString("0.0000");
					// K is this row's share of the output; for example 4 of a total 10 gives 0.4.
					document.K = Convert.ToDouble(dataRow["Qtty"].ToString()) / num2;
					using (IEnumerator<DataRow> enumerator2 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut FROM operations a WHERE OperType = 5 AND Acct = ?", new object[]
					{
						num
					}).Tables[0].Rows.Cast<DataRow>().GetEnumerator())
					{
						while (enumerator2.MoveNext())
						{
							DataRow dataRow2 = (DataRow)enumerator2.Current;
							OneSDataExchange82KZ.DocumentItem docItem = default(OneSDataExchange82KZ.DocumentItem);
							docItem.Code = this._prefix + this.GetMyGoodID(dataRow2["GoodID"].ToString());
							docItem.CustomDeclaration = "";
							// Each component quantity is scaled by K, for example 25 × 0.4 = 10.
							// It is written with six decimals here, but a merged line is
							// reformatted to four.
							num4 = Convert.ToDouble(dataRow2["Quantity"].ToString()) * document.K;
							docItem.Qtty = num4.ToString("0.000000");
							OneSDataExchange82KZ.DocumentItem item = document.Items.Find(item2 => item2.Code.Equals(docItem.Code));
							bool flag2 = !string.IsNullOrEmpty(item.Code);
							if (flag2)
							{
								document.Items.Remove(item);
								// Adds the scaled quantities of repeated components.
								num4 = Convert.ToDouble(item.Qtty) + Convert.ToDouble(docItem.Qtty);
								item.Qtty = num4.ToString("0.0000");
								document.Items.Add(item);
							}
							else
							{
								document.Items.Add(docItem);
							}
						}
					}
					// Only documents that have components are written.
					bool flag3 = document.Items.Count > 0;
					if (flag3)
					{
						this.WriteDocument(document);
					}
				}
			}
		}
	}
}
