using System;
using Telbebex.Operations;
using Warehouse.SummerCartSynchronization;
using Telbebex.Common.CommonModule;

namespace Operations
{
    /// <summary>
    /// Операция
    /// </summary>
    public abstract class WarehouseProOperation
    {
        /// <summary>
        /// Подържа класовете внесени в компилацията на Warehouse за достъп до функционалността на приложението
        /// </summary>
        public WarehousePro whPro;
        protected bool hasErrorInfo;

        /// <summary>
        /// Съдържа броя на записаните артикули към момента. Ако единственият ред е празен, връща 0
        /// </summary>
        public int RowCount
        {
            get
            {
                int returnValue = baseOperation.OperationTable.Rows.Count;                
                if (returnValue == 1)
                {
                    int id = (int)baseOperation.OperationTable.Rows[0]["GoodID"];
                    if (id == 0)
                        return 0;
                    else
                        return returnValue;
                }
                else
                    return returnValue;
            }
        }

        /// <summary>
        /// Съдържа номера на документа
        /// </summary>
        public int DocNumber
        {
            get
            {
                return baseOperation.DocNumber;
            }
        }
        /// <summary>
        /// Съдържа/присвоява дата за документа.
        /// </summary>
        public DateTime DocDate
        {
            get
            {
                return baseOperation.DocDate;
            }
            set
            {
                baseOperation.DocDate = value;
            }
        }
        /// <summary>
        /// Съдържа/присвоява забележка на операцията
        /// </summary>
        public string Note
        {
            get
            {
                return baseOperation.DocNote;
            }
            set
            {
                baseOperation.DocNote = value;
            }
        }

        public abstract TInvalidData? InvalidData
        {
            get;
        }

        public abstract operations baseOperation
        {
            get;
        }

        protected WarehouseProOperation()
        {
        }

        /// <summary>
        /// Връща ref на класа Partner, който представлява клиента по подразбиране
        /// </summary>
        /// <returns>класа Partner по подразбиране</returns>
        public TPartner DefaultPartner()
        {
            whPro.partners.Find(1);
            return whPro.partners.Partner;
        }
        /// <summary>
        /// Връща ref на класа Object, който представлява обекта по подразбиране
        /// </summary>
        /// <returns>класа Object по подразбиране</returns>
        public TObject DefaultObject()
        {
            whPro.objects.Find(1);
            return whPro.objects.Object;
        }

        /// <summary>
        /// Методът трие артикул по неговия индекс
        /// </summary>
        /// <param name="rowIndex">индекс на реда за триене</param>
        public void DeleteRow(int rowIndex)
        {
            baseOperation.DeleteOperationRow(rowIndex);
        }
        /// <summary>
        /// Метод за добавка на артикули по тяхното ID (id, qtty)
        /// </summary>
        /// <param name="id">вътрешното ID на артикула</param>
        /// <param name="qtty">броят, който да бъде добавен</param>
        /// <returns>възвръща true, ако е намерен и добавен продукт</returns>
        public bool AddByID(int id, double qtty)
        {
            if (whPro.goods.Find(id) == INomenclature.SearchResultsType.srFound)
            {
                AddRow(whPro.goods.Good, qtty);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Метод за добавка на артикули по тяхното ID (id, qtty, price)
        /// </summary>
        /// <param name="id">вътрешното ID на артикула</param>
        /// <param name="qtty">броят, който да бъде добавен</param>
        /// <param name="price">цената (цената на артикула при доставката)</param>
        /// <returns>възвръща true, ако е намерен и добавен продукт</returns>
        public bool AddByID(int id, double qtty, double price)
        {
            if (whPro.goods.Find(id) == INomenclature.SearchResultsType.srFound)
            {
                AddRow(whPro.goods.Good, qtty, price);
                return true;
            }
            return false;
        }
        
        /// <summary>
        /// Метод за добавка на артикули по тяхното ID  (id, qtty, priceOut, discount, priceIn, VATValue)
        /// </summary>
        /// <param name="id">вътрешното ID на артикула</param>
        /// <param name="qtty">броят, който да бъде добавен</param>
        /// <param name="priceOut">цената (цената на артикула с която търгуваме)</param>
        /// <param name="discount">отстъпка</param>
        /// <param name="priceIn">доставна цена</param>
        /// <param name="VATValue">стойността на ДДС</param>
        /// <returns>възвръща true, ако е намерен и добавен продукт</returns>
        public bool AddByID(int id, double qtty, double priceOut, double discount, double priceIn, double VATValue)
        {
            if (whPro.goods.Find(id) == INomenclature.SearchResultsType.srFound)
            {
                AddRow(whPro.goods.Good, qtty, priceOut, discount, priceIn, VATValue);
                return true;
            }
            return false;
        }
        /// <summary>
        /// Метод за добавка на артикули по тяхното ID  (id, qtty, priceOut, option1, option2, option3)
        /// </summary>
        /// <param name="id">вътрешното ID на артикула</param>
        /// <param name="qtty">броят, който да бъде добавен</param>
        /// <param name="priceOut">цената (цената на артикула с която търгуваме)</param>
        /// <param name="option1">опция 1</param>
        /// <param name="option2">опция 2</param>
        /// <param name="option3">опция 3</param>
        /// <returns>възвръща true, ако е намерен и добавен продукт</returns>
        public bool AddByID(int id, double qtty, double priceOut, string option1, string option2, string option3)
        {
            if (whPro.goods.Find(id) == INomenclature.SearchResultsType.srFound)
            {
                AddRow(whPro.goods.Good, qtty, priceOut, option1, option2, option3);
                return true;
            }
            return false;
        }
        

#region ADD BY BARCODE
        /// <summary>
        /// метод за добавка на артикули по тяхния баркод (barcode, qtty, price, discount)
        /// </summary>
        /// <param name="barcode">баркода по който ще търсим</param>
        /// <param name="qtty">броят, който да бъде добавен</param>
        /// <param name="price">цената по която ще продаваме артикула</param>
        /// <param name="discount">отстъпка</param>
        /// <returns>възвръща true, ако е намерен и добавен продукт</returns>
        public bool AddByBarcode(string barcode, double qtty, double price, double discount)
        {
            if (whPro.barcodesDictionary != null)
            {
                int id;
                if (whPro.barcodesDictionary.TryGetValue(barcode, out id))
                {
                    if (whPro.goods.Find(id) == INomenclature.SearchResultsType.srFound)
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
            else if (whPro.goods.Find(barcode) == INomenclature.SearchResultsType.srFound)
            {
                AddRow(whPro.goods.Good, qtty, price, discount);
                return true;
            }
            else
                return false;
        }
/// <summary>
/// метод за добавка на артикули по тяхния баркод (barcode, qtty, price)
/// </summary>
/// <param name="barcode">баркода по който ще търсим</param>
/// <param name="qtty">количество</param>
/// <param name="price">цената по която ще продаваме артикула</param>
/// <returns>възвръща true, ако е намерен и добавен продукт</returns>
        public bool AddByBarcode(string barcode, double qtty, double price)
        {
            if (whPro.barcodesDictionary != null)
            {
                int id;
                if (whPro.barcodesDictionary.TryGetValue(barcode, out id))
                {
                    if (whPro.goods.Find(id) == INomenclature.SearchResultsType.srFound)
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
            else if (whPro.goods.Find(barcode.ToString()) == INomenclature.SearchResultsType.srFound)
            {
                AddRow(whPro.goods.Good, qtty, price);
                return true;
            }
            else
                return false;
        }
/// <summary>
/// метод за добавка на артикули по тяхния баркод (barcode, qtty)
/// </summary>
/// <param name="barcode">баркода по който ще търсим</param>
/// <param name="qtty">броят, който да бъде добавен</param>
/// <returns>възвръща true, ако е намерен и добавен продукт</returns>
        public bool AddByBarcode(string barcode, double qtty)
        {
            if (whPro.barcodesDictionary != null)
            {
                int id;
                if (whPro.barcodesDictionary.TryGetValue(barcode, out id))
                {
                    if (whPro.goods.Find(id) == INomenclature.SearchResultsType.srFound)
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
#endregion
#region ADD BY CODE
/// <summary>
/// добави по код. Подходящ за оригиналния код на стоките
/// </summary>
/// <param name="code">код на продукта</param>
/// <param name="qtty">количество</param>
/// <returns>възвръща true, ако е намерен и добавен продукт</returns>
        public bool AddByCode(string code, double qtty)
        {
            if (whPro.goods.Find(code.ToString()) == INomenclature.SearchResultsType.srFound)
            {
                AddRow(whPro.goods.Good, qtty);
                return true;
            }
            return false;
        }
/// <summary>
/// добави по код. Подходящ за оригиналния код на стоките
/// </summary>
/// <param name="code">код на продукта</param>
/// <param name="qtty">количество</param>
/// <param name="priceOut">цената (цената на артикула с която търгуваме)</param>
/// <param name="discount">отстъпка</param>
/// <param name="priceIn">доставна цена</param>
/// <returns>възвръща true, ако е намерен и добавен продукт</returns>
        public bool AddByCode(string code, double qtty, double priceOut, double discount, double priceIn)
        {
            if (whPro.goods.Find(code.ToString()) == INomenclature.SearchResultsType.srFound)
            {
                AddRow(whPro.goods.Good, qtty, priceOut, discount, priceIn);
                return true;
            }
            return false;
        }
/// <summary>
/// добави по код. Подходящ за оригиналния код на стоките
/// </summary>
/// <param name="code">код на продукта</param>
/// <param name="qtty">количество</param>
/// <param name="priceOut">цената (цената на артикула с която търгуваме)</param>
/// <param name="discount">отстъпка</param>
/// <param name="priceIn">доставна цена</param>
/// <param name="VATValue">стойността на ДДС</param>
/// <returns>възвръща true, ако е намерен и добавен продукт</returns>
        public bool AddByCode(string code, double qtty, double priceOut, double discount, double priceIn, double VATValue)
        {
            if (whPro.goods.Find(code.ToString()) == INomenclature.SearchResultsType.srFound)
            {
                AddRow(whPro.goods.Good, qtty, priceOut, discount, priceIn, VATValue);
                return true;
            }
            return false;
        }
/// <summary>
/// добави по код. Подходящ за оригиналния код на стоките
/// </summary>
/// <param name="code">код на продукта</param>
/// <param name="qtty">количество</param>
/// <param name="priceOut">цената (цената на артикула с която търгуваме)</param>
/// <param name="discount">отстъпка</param>
/// <returns>възвръща true, ако е намерен и добавен продукт</returns>
        public bool AddByCode(string code, double qtty, double priceOut, double discount)
        {
            if (whPro.goods.Find(code.ToString()) == INomenclature.SearchResultsType.srFound)
            {
                AddRow(whPro.goods.Good, qtty, priceOut, discount);
                return true;
            }
            return false;
        }
/// <summary>
/// добави по код. Подходящ за оригиналния код на стоките
/// </summary>
/// <param name="code">код на продукта</param>
/// <param name="qtty">количество</param>
/// <param name="price">цената (цената на артикула с която търгуваме)</param>
/// <returns>възвръща true, ако е намерен и добавен продукт</returns>
        public bool AddByCode(string code, double qtty, double price)
        {
            if (whPro.goods.Find(code.ToString()) == INomenclature.SearchResultsType.srFound)
            {
                AddRow(whPro.goods.Good, qtty, price);
                return true;
            }
            return false;
        }
#endregion
        protected abstract void AddRow(TGood item, double qtty, double price, double discount);

        protected abstract void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn);

        protected abstract void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn, double VATValue);

        protected abstract void AddRow(TGood item, double qtty, double price);

        protected abstract void AddRow(TGood item, double qtty, double price, string option1, string option2, string option3);
        

        protected abstract void AddRow(TGood item, double qtty);

        public abstract bool Save();

        /// <summary>
        /// Premahni vsichki zapisi ot dokumenta
        /// </summary>
        public abstract void Clear();
    }
}
