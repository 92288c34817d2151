/*
 * Base for warehouse documents: subclasses expose the underlying document through baseOperation
 * and implement the AddRow overloads, Save, Payment and Clear, while this class adds header
 * accessors and the AddBy lookups. Every AddBy method looks a good up through whPro.goods and,
 * when found, passes whPro.goods.Good to the matching AddRow overload, so each lookup changes the
 * current good on that shared goods object. Barcode lookups try whPro.barcodesDictionary first,
 * then FindByBarcode, and two of the three also try the text as a code. Most AddByCode overloads
 * fall back to the good returned by Find(1) when the code is not found.
 */
using System;
using Telbebex.Nomenclatures;
using Telbebex.Operations;
using Telbebex.Common.CommonModule;

namespace JalreTia.Operations
{
    public abstract class WarehouseProOperation
    {
        /// <summary>
        /// Assigned by the subclass constructor; every member here dereferences it, so it must be
        /// set before any call.
        /// </summary>
        public WarehousePro whPro;

        /// <summary>
        /// Written by subclasses during Save and read by their InvalidData to decide whether to
        /// return anything.
        /// </summary>
        protected bool hasErrorInfo;
        public abstract TInvalidData? InvalidData { get; }

        /// <summary>
        /// A single row whose GoodID is 0 counts as an empty document. Example: rows [GoodID 0]
        /// give 0, [GoodID 4] gives 1, [GoodID 0, GoodID 5] give 2.
        /// </summary>
        public int RowCount
        {
            get
            {
                int rowCount = baseOperation.OperationTable.Rows.Count;

                if (rowCount == 1 && (int)baseOperation.OperationTable.Rows[0]["GoodID"] == 0)
                    return 0;
                else
                    return rowCount;
            }
        }

        /// <summary>
        /// Reads through to the document; in SimpleProductionOperation the value is assigned during
        /// Save, so it reflects the last save attempt that got past validation.
        /// </summary>
        public int DocNumber
        {
            get { return baseOperation.DocNumber; }
        }

        /// <summary>
        /// Passed straight to the document's date with no check on the value.
        /// </summary>
        public DateTime DocDate
        {
            get { return baseOperation.DocDate; }
            set { baseOperation.DocDate = value; }
        }

        /// <summary>
        /// Maps to DocNote on the document.
        /// </summary>
        public string Note
        {
            get { return baseOperation.DocNote; }
            set { baseOperation.DocNote = value; }
        }

        #region Abstract
        /// <summary>
        /// Every non-abstract member here works on this object, so subclasses must return a
        /// non-null document whenever those members are used.
        /// </summary>
        public abstract operations baseOperation { get; }


        public abstract bool Save();
        public abstract bool Payment(TPaymentType paymentType, double value);
        public abstract void Clear();
        protected abstract void AddRow(TGood item, double qtty, double price, double discount);
        protected abstract void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn);
        protected abstract void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn, double VATValue);
        protected abstract void AddRow(TGood item, double qtty, double price);
        /// <summary>
        /// The overloads differ in which values the caller supplies; whatever is not supplied is
        /// filled in by the subclass, for example from the good.
        /// </summary>
        protected abstract void AddRow(TGood item, double qtty);
        #endregion

        /// <summary>
        /// The result of Find(1) is not checked: the returned partner is whatever
        /// whPro.partners.Partner holds after the call.
        /// </summary>
        public TPartner DefaultPartner()
        {
            whPro.partners.Find(1);
            return whPro.partners.Partner;
        }

        /// <summary>
        /// Works like DefaultPartner, for whPro.objects and its Object.
        /// </summary>
        public TObject DefaultObject()
        {
            whPro.objects.Find(1);
            return whPro.objects.Object;
        }

        /// <summary>
        /// The index goes to DeleteOperationRow unchanged, so it counts rows in the document's
        /// table, a placeholder row included.
        /// </summary>
        public void DeleteRow(int rowIndex)
        {
            baseOperation.DeleteOperationRow(rowIndex);
        }

        #region Добавление товаров в таблицу
        /// <summary>
        /// Returns false, adding nothing, when Find does not report Found; the AddByID overloads
        /// differ only in which AddRow overload receives the good.
        /// </summary>
        public bool AddByID(int id, double qtty)
        {
            if (whPro.goods.Find(id) == INomenclature.SearchResultsType.Found)
            {
                AddRow(whPro.goods.Good, qtty);

                return true;
            }
            else
                return false;
        }

        public bool AddByID(int id, double qtty, double price)
        {
            if (whPro.goods.Find(id) == INomenclature.SearchResultsType.Found)
            {
                AddRow(whPro.goods.Good, qtty, price);

                return true;
            }
            else
                return false;
        }

        public bool AddByID(int id, double qtty, double priceOut, double discount, double priceIn, double VATValue)
        {
            if (whPro.goods.Find(id) == INomenclature.SearchResultsType.Found)
            {
                AddRow(whPro.goods.Good, qtty, priceOut, discount, priceIn, VATValue);

                return true;
            }
            else
                return false;
        }

        public bool AddByID(int id, double qtty, double priceOut, double discount, double priceIn)
        {
            if (whPro.goods.Find(id) == INomenclature.SearchResultsType.Found)
            {
                AddRow(whPro.goods.Good, qtty, priceOut, discount, priceIn);

                return true;
            }
            else
                return false;
        }

        public bool AddByID(int id, double qtty, double priceOut, double discount)
        {
            if (whPro.goods.Find(id) == INomenclature.SearchResultsType.Found)
            {
                AddRow(whPro.goods.Good, qtty, priceOut, discount);

                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Three lookups in turn: the barcode's ID from barcodesDictionary when it is loaded, then
        /// FindByBarcode, then Find with the barcode text as a code. Example: a barcode in the
        /// dictionary whose ID Find does not locate is still tried by FindByBarcode and then as a
        /// code; false comes only after all three miss.
        /// </summary>
        public bool AddByBarcode(string barcode, double qtty, double price, double discount)
        {
            if (whPro.barcodesDictionary != null)
            {
                int id;
                // With a null dictionary this step is skipped and the search starts at
                // FindByBarcode.
                if (whPro.barcodesDictionary.TryGetValue(barcode, out id))
                {
                    if (whPro.goods.Find(id) == INomenclature.SearchResultsType.Found)
                    {
                        AddRow(whPro.goods.Good, qtty, price, discount);

                        return true;
                    }
                }
            }
            if (whPro.goods.FindByBarcode(barcode))
            {
                AddRow(whPro.goods.Good, qtty, price, discount);

                return true;
            }
            else if (whPro.goods.Find(barcode) == INomenclature.SearchResultsType.Found)
            {
                AddRow(whPro.goods.Good, qtty, price, discount);

                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Same three-step lookup as the four-argument overload, passing a price but no discount.
        /// </summary>
        public bool AddByBarcode(string barcode, double qtty, double price)
        {
            if (whPro.barcodesDictionary != null)
            {
                int id;
                if (whPro.barcodesDictionary.TryGetValue(barcode, out id))
                {
                    if (whPro.goods.Find(id) == INomenclature.SearchResultsType.Found)
                    {
                        AddRow(whPro.goods.Good, qtty, price);

                        return true;
                    }
                }
            }
            if (whPro.goods.FindByBarcode(barcode))
            {
                AddRow(whPro.goods.Good, qtty, price);

                return true;
            }
            else if (whPro.goods.Find(barcode.ToString()) == INomenclature.SearchResultsType.Found)
            {
                AddRow(whPro.goods.Good, qtty, price);

                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Only two steps here, the dictionary and FindByBarcode; the barcode is not tried as a
        /// code, so a miss in both returns false.
        /// </summary>
        public bool AddByBarcode(string barcode, double qtty)
        {
            if (whPro.barcodesDictionary != null)
            {
                int id;
                if (whPro.barcodesDictionary.TryGetValue(barcode, out id))
                {
                    if (whPro.goods.Find(id) == INomenclature.SearchResultsType.Found)
                    {
                        AddRow(whPro.goods.Good, qtty);

                        return true;
                    }
                }
            }
            if (whPro.goods.FindByBarcode(barcode))
            {
                AddRow(whPro.goods.Good, qtty);

                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// An unknown code does not fail: the good that Find(1) locates is added instead with the
        /// given quantity, and false comes only if that lookup also fails. A null code throws at
        /// ToString before any lookup.
        /// </summary>
        public bool AddByCode(string code, double qtty)
        {
            if (whPro.goods.Find(code.ToString()) == INomenclature.SearchResultsType.Found)
            {
                AddRow(whPro.goods.Good, qtty);
                return true;
            }
            else if (whPro.goods.Find(1) == INomenclature.SearchResultsType.Found)
            {
                AddRow(whPro.goods.Good, qtty);
                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Integer codes go through the same Find(int) that AddByID uses, with the same Find(1)
        /// fallback.
        /// </summary>
        public bool AddByCode(int code, double qtty)
        {
            if (whPro.goods.Find(code) == INomenclature.SearchResultsType.Found)
            {
                AddRow(whPro.goods.Good, qtty);
                return true;
            }
            else if (whPro.goods.Find(1) == INomenclature.SearchResultsType.Found)
            {
                AddRow(whPro.goods.Good, qtty);
                return true;
            }
            else
                return false;
        }

        public bool AddByCode(string code, double qtty, double priceOut, double discount, double priceIn)
        {
            if (whPro.goods.Find(code.ToString()) == INomenclature.SearchResultsType.Found)
            {
                AddRow(whPro.goods.Good, qtty, priceOut, discount, priceIn);
                return true;
            }
            else if (whPro.goods.Find(1) == INomenclature.SearchResultsType.Found)
            {
                AddRow(whPro.goods.Good, qtty, priceOut, discount, priceIn);
                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Unlike the other AddByCode overloads, this one has no Find(1) fallback and returns false
        /// when the code is not found.
        /// </summary>
        public bool AddByCode(int code, double qtty, double priceOut, double discount, double priceIn)
        {
            if (whPro.goods.Find(code) == INomenclature.SearchResultsType.Found)
            {
                AddRow(whPro.goods.Good, qtty, priceOut, discount, priceIn);
                return true;
            }
            else 
                return false;
        }

        /// <summary>
        /// Same code-then-Find(1) order, passing the VAT value through as well.
        /// </summary>
        public bool AddByCode(string code, double qtty, double priceOut, double discount, double priceIn, double VATValue)
        {
            if (whPro.goods.Find(code.ToString()) == INomenclature.SearchResultsType.Found)
            {
                AddRow(whPro.goods.Good, qtty, priceOut, discount, priceIn, VATValue);
                return true;
            }
            else if (whPro.goods.Find(1) == INomenclature.SearchResultsType.Found)
            {
                AddRow(whPro.goods.Good, qtty, priceOut, discount, priceIn, VATValue);
                return true;
            }
            else
                return false;
        }

        public bool AddByCode(string code, double qtty, double priceOut, double discount)
        {
            if (whPro.goods.Find(code.ToString()) == INomenclature.SearchResultsType.Found)
            {
                AddRow(whPro.goods.Good, qtty, priceOut, discount);
                return true;
            }
            else if (whPro.goods.Find(1) == INomenclature.SearchResultsType.Found)
            {
                AddRow(whPro.goods.Good, qtty, priceOut, discount);
                return true;
            }
            else
                return false;
        }

        public bool AddByCode(int code, double qtty, double priceOut, double discount)
        {
            if (whPro.goods.Find(code) == INomenclature.SearchResultsType.Found)
            {
                AddRow(whPro.goods.Good, qtty, priceOut, discount);
                return true;
            }
            else if (whPro.goods.Find(1) == INomenclature.SearchResultsType.Found)
            {
                AddRow(whPro.goods.Good, qtty, priceOut, discount);
                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Same code-then-Find(1) order, passing only a price.
        /// </summary>
        public bool AddByCode(string code, double qtty, double price)
        {
            if (whPro.goods.Find(code.ToString()) == INomenclature.SearchResultsType.Found)
            {
                AddRow(whPro.goods.Good, qtty, price);
                return true;
            }
            else if (whPro.goods.Find(1) == INomenclature.SearchResultsType.Found)
            {
                AddRow(whPro.goods.Good, qtty, price);
                return true;
            }
            else
                return false;
        }
        #endregion
    }
}
