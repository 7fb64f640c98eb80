/*
 * Turns DataTable query results into typed model lists and runs sales-order work: finding products
 * for an order, creating and loading order headers, adding, changing or removing order lines,
 * totaling and finishing orders. Each Dt2 converter builds one item per row and returns the list
 * as object. 查询商品 and 单据头 cast what 数据连接.查询 returns for 指定格式.销售详表 and 销售表 to the matching list
 * type. The order ID is the shared key. 新建单据 creates it, 查询商品 and 商品下单 read and write [Order
 * Details] rows under it, and 单据合计 recomputes the total from those rows. The Async variants only
 * wrap the synchronous calls in Task.Run.
 */
using DORVOLIO.Models;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using static DORVOLIO.Login;
using static DORVOLIO.Tools;
using Session = DORVOLIO.Login.Session;

namespace DORVOLIO.Services
{
    public class 销售
    {
        

        /// <summary>
        /// Maps each row to an Order by column name. A 日期 or 最后消费日期 that fails IsDate becomes
        /// 1900-1-1, and DBNull amounts in 合计, 已收款 and 未付款 become 0.
        /// </summary>
        public static object Dt2销售表(DataTable dt)
        {
            List<Order> items = new List<Order>();
            foreach (DataRow dtRow in dt.Rows)
            {
                // A failed conversion or a missing column is logged and the row is skipped. A
                // missing column throws on every row, so the result is then an empty list.
                try
                {
                    items.Add(new Order()
                    {

                        OrderID = Convert.ToInt32(dtRow["OrderID"].ToString()),
                        日期 = dtRow["日期"].ToString().IsDate() ? Convert.ToDateTime(dtRow["日期"].ToString()) : Convert.ToDateTime("1900-1-1"),
                        客户ID = dtRow["客户ID"].ToString(),
                        客户名称 = dtRow["客户名称"].ToString(),
                        电话 = dtRow["电话"].ToString(),
                        地址 = dtRow["地址"].ToString(),
                        税号 = dtRow["税号"].ToString(),
                        消费合计 = dtRow["消费合计"] == null ? 0.00 : Convert.ToDouble(dtRow["消费合计"].ToString()),
                        价格方式 = dtRow["价格方式"].ToString(),
                        VIP卡号 = dtRow["VIP卡号"].ToString(),
                        最后消费日期 = dtRow["最后消费日期"].ToString().IsDate() ? Convert.ToDateTime(dtRow["最后消费日期"].ToString()) : Convert.ToDateTime("1900-1-1"),
                        FacturaID = dtRow["FacturaID"].ToString(),
                        AlbaranID = dtRow["AlbaranID"].ToString(),
                        状态 = dtRow["状态"].ToString(),
                        合计 = dtRow["合计"] is DBNull ? 0.00 : Convert.ToDouble(dtRow["合计"].ToString()),
                        已收款 = dtRow["已收款"] is DBNull ? 0.00 : Convert.ToDouble(dtRow["已收款"].ToString()),
                        未付款 = dtRow["未付款"] is DBNull ? 0.00 : Convert.ToDouble(dtRow["未付款"].ToString()),
                        备注 = dtRow["备注"].ToString(),
                        开单机器 = dtRow["开单机器"].ToString(),
                        销售员ID = dtRow["销售员ID"].ToString(),
                        销售员 = dtRow["销售员"].ToString(),
                        UKEY = dtRow["UKEY"].ToString() // 从数据表读取UKEY字段
                    });

                }
                catch (Exception ex)
                {
                    Console.WriteLine("查询错误 : " + ex.Message);

                }

            }


            return items;

        }

        /// <summary>
        /// Builds one OrderTotal per row from the 合计, 已收款 and 未付款 columns. A row that fails
        /// conversion is logged and left out.
        /// </summary>
        public static object Dt2销售表合计(DataTable dt)
        {
            List<OrderTotal> items = new List<OrderTotal>();
            foreach (DataRow dtRow in dt.Rows)
            {
                try
                {
                    items.Add(new OrderTotal()
                    {

                        合计 = dtRow["合计"] == null ? 0.00 : Convert.ToDouble(dtRow["合计"].ToString()),
                        已收款 = dtRow["已收款"] == null ? 0.00 : Convert.ToDouble(dtRow["已收款"].ToString()),
                        未付款 = dtRow["未付款"] == null ? 0.00 : Convert.ToDouble(dtRow["未付款"].ToString())

                    });

                }
                catch (Exception ex)
                {
                    Console.WriteLine("查询错误 : " + ex.Message);

                }

            }
            return items;

        }
        /// <summary>
        /// Builds OrderFoots rows, with 合计 as double and 包数量 and 数量 as float. A row whose values do
        /// not convert is logged and dropped.
        /// </summary>
        public static object Dt2单据票脚(DataTable dt)
        {
            List<OrderFoots> items = new List<OrderFoots>();
            foreach (DataRow dtRow in dt.Rows)
            {
                try
                {
                    items.Add(new OrderFoots()
                    {

                        合计 = dtRow["合计"] == null ? 0.00 : Convert.ToDouble(dtRow["合计"].ToString()),
                        包数量 = dtRow["包数量"] == null ? 0.00f : Convert.ToSingle(dtRow["包数量"].ToString()),
                        数量 = dtRow["数量"] == null ? 0.00f : Convert.ToSingle(dtRow["数量"].ToString())

                    });

                }
                catch (Exception ex)
                {
                    Console.WriteLine("查询错误 : " + ex.Message);

                }

            }
            return items;

        }
        /// <summary>
        /// Converts product-line rows like those selected by 查询商品. 可编辑 comes back as the text
        /// "True" or "False" and is parsed with Convert.ToBoolean. Image is null-selected when
        /// images are not stored in the database.
        /// </summary>
        public static object Dt2销售详表(DataTable dt)
        {
            List<OrderDetails> items = new List<OrderDetails>();
            foreach (DataRow dtRow in dt.Rows)
            {
                try
                {
                    // ID is the list position, not the row's ID column. It counts only rows that
                    // converted: if rows 0, 1 and 2 arrive and row 1 fails, the kept rows get IDs
                    // 0 and 1.
                    items.Add(new OrderDetails()
                    {
                        ID = items.Count,
                        OrderID = Convert.ToInt32(dtRow["OrderID"].ToString()),
                        条码 = dtRow["条码"].ToString(),
                        编号 = dtRow["编号"].ToString(),
                        商品 = dtRow["商品"].ToString(),
                        价格 = Convert.ToDouble(dtRow["价格"].ToString()),
                        价格1 = Convert.ToDouble(dtRow["价格1"].ToString()),
                        价格2 = Convert.ToDouble(dtRow["价格2"].ToString()),
                        价格3 = Convert.ToDouble(dtRow["价格3"].ToString()),
                        价格4 = Convert.ToDouble(dtRow["价格4"].ToString()),
                        价格5 = Convert.ToDouble(dtRow["价格5"].ToString()),
                        折扣 = Convert.ToInt32(dtRow["折扣"].ToString()),
                        库存 = Convert.ToSingle(dtRow["库存"].ToString()),
                        QuantityPerUnit = Convert.ToInt32(dtRow["QuantityPerUnit"].ToString()),
                        QuantityPerUnit2nd = Convert.ToInt32(dtRow["QuantityPerUnit2nd"].ToString()),
                        数量 = Convert.ToSingle(dtRow["数量"].ToString()),
                        图片 = dtRow["图片"].ToString(),
                        日期 = dtRow["日期"].ToString().IsDate() ? Convert.ToDateTime(dtRow["日期"].ToString()) : Convert.ToDateTime("1900-1-1"),
                        备注 = dtRow["备注"].ToString(),
                        可编辑 = Convert.ToBoolean(dtRow["可编辑"].ToString()),
                        CategoryID =  Convert.ToInt32(dtRow["CategoryID"].ToString()),
                        MarketingNO = Convert.ToInt32(dtRow["MarketingNO"].ToString()),
                        Image = dtRow["Image"] == null ? null : (dtRow["Image"] as byte[]).BytesToStream()

                    });

                }
                catch (Exception ex)
                {
                    Console.WriteLine("查询错误 : " + ex.Message);

                }

            }
            return items;

        }

        /// <summary>
        /// Runs 查询商品 on a thread-pool thread so the caller does not block on the database.
        /// </summary>
        public static async Task<List<OrderDetails>>  查询商品Async(string 查询文字,
                int New_OrderID,
                bool 可编辑,
                bool ImageSaveToDB)
        {
            return await Task.Run(() => 查询商品(查询文字, New_OrderID, 可编辑, ImageSaveToDB));
        }
        /// <summary>
        /// Lists products together with their quantities in order New_OrderID. 查询文字 must not be
        /// null because its Length is read.
        /// </summary>
        public static List<OrderDetails> 查询商品(string 查询文字, 
                int New_OrderID, 
                bool 可编辑,
                bool ImageSaveToDB)
        {
             

            string where = "";
            string RIGHT_LEFT = "LEFT OUTER JOIN";
            string DB_PhotoServer = Session.PhotoServer;

            // A non-empty search keeps every product that matches the filter. An empty search
            // switches to a right join, so only products already on the order are listed.
            if (查询文字.Length > 0)
            {
                Console.WriteLine("查询关键字 [" + 查询文字 + "]");

                where = MsSQL.查询商品Where(查询文字);

                // Trims a leading " and" from the filter: Remove(1, 4) deletes "and ", so " and x
                // like 'a'" becomes " x like 'a'", then "where  x like 'a'".
                if (where.StartsWith(" and", StringComparison.OrdinalIgnoreCase))
                {
                    where = where.Remove(1, 4);
                }
                where = "where " + where;
            }
            else
            {
                RIGHT_LEFT = "RIGHT OUTER JOIN";
            }
            
            // The derived table sums [Order Details] quantities per ProductID and UnitPrice, so
            // one product sold at two prices gives two rows. 价格 takes the order's price first,
            // then Products.UnitPrice, then 0. 图片 is PhotoServer + Picture + ".jpg" (server "P/"
            // and picture "abc" give "P/abc.jpg"), or '' when Picture is null or PhotoServer is
            // 'NO'. Without ImageSaveToDB, "null as Image" keeps the column present for the
            // converter. The sort puts lines with a quantity first, since SQL Server sorts NULL
            // lowest. Codes then go by length and text, so "9" comes before "10".
            List<OrderDetails> items = (List<OrderDetails>)DORVOLIO.数据连接.查询($@"
SELECT
'{可编辑}' as 可编辑,
{New_OrderID} as OrderID,
case when Products.BarCode is null then '' else Products.BarCode end AS 条码, 
case when Products.UserCode is null then '' else Products.UserCode end as 编号,
Products.ProductName AS 商品, 
isnull(derivedtbl_1.UnitPrice,isnull(Products.UnitPrice,0)) as 价格,
isnull(Products.UnitPrice,0) as 价格1,
isnull(Products.UnitPrice2,0) as 价格2,
isnull(Products.UnitPrice3,0) as 价格3,
isnull(Products.UnitPrice4,0) as 价格4,
isnull(Products.UnitPrice5,0) as 价格5,
isnull(Products.Discount,0) as 折扣,
isnull(Products.UnitsInStock,0) AS 库存,
isnull(Products.QuantityPerUnit,1) as QuantityPerUnit,
isnull(Products.QuantityPerUnit2nd,1) as QuantityPerUnit2nd,
CONVERT(varchar(10), CONVERT(DateTime,CASE WHEN ProductName3 IS NULL THEN '1900-1-1' ELSE ProductName3 END), 23) AS 日期, 
case when cast(Products.Picture as nvarchar(max)) is null then '' else (case when '{DB_PhotoServer }' = 'NO' or '{DB_PhotoServer}' is null then '' else '{DB_PhotoServer}' + cast(Products.Picture as nvarchar(max))+ '.jpg'  end) end AS 图片, 
Products.ProductID AS ID, 
case when derivedtbl_1.Quantity is null then 0 else derivedtbl_1.Quantity end as 数量, 
'' as 备注,
isnull(Products.CategoryID,0) as CategoryID,
isnull(Products.MarketingNO,0) as MarketingNO,
{(ImageSaveToDB ? "" : "null as ")}Image

FROM    Products {RIGHT_LEFT}
                    (SELECT   ProductID, SUM(Quantity) AS Quantity,UnitPrice
                     FROM      [Order Details]
                     WHERE   (OrderID = {New_OrderID})
                     GROUP BY ProductID,UnitPrice) AS derivedtbl_1 ON Products.ProductID = derivedtbl_1.ProductID 
{where} 
ORDER BY derivedtbl_1.Quantity desc,DATALENGTH(Products.UserCode),Products.UserCode"
, 指定格式.销售详表);

            Console.WriteLine($"销售 记录:{items.Count()}");

            return items;
            
        }
        /// <summary>
        /// Logs the action, creates an order through Orders.NewOrder, and returns that order's
        /// header loaded by 单据头.
        /// </summary>
        public static Order 新建单据()
        {
            Orders.Set_log_sale(0, "   {Button新建单据.Click}", 9999, "", "");
            return 单据头(Orders.NewOrder("", "新开单", "", ""));

        }
        /// <summary>
        /// Loads an order header through the 报表.单据列表 query, filtered to New_OrderID.
        /// </summary>
        public static Order 单据头(int New_OrderID)
        {
            MsSQL.SQL_quiry1($@" Select  JSON_VALUE(fjson, '$.UKEY') as 参考号   FROM [Orders] 
            WHERE JSON_VALUE(fjson, '$.SupplierID')= {Session.SupplierID}
            and([Status] like '锁定中%' or([Status] = N'服务中' and JSON_VALUE(fjson, '$.STEP') like '%【生成网络订单】')
             and JSON_VALUE(fjson, '$.UKEY') is not null ) and OrderID = {New_OrderID}");

            List<Order> items = (List<Order>)DORVOLIO.数据连接.查询($"{报表.单据列表} WHERE   (Orders.OrderID = {New_OrderID}) ", 指定格式.销售表);


            // At least one row must match. With an empty list the indexer throws
            // ArgumentOutOfRangeException.
            return items[0];

        }
        /// <summary>
        /// Runs 商品下单 on a thread-pool thread.
        /// </summary>
        public static async Task<string> 商品下单Async(string SQL_OrderID, int SQL_Quantity, string SQL_BarCode, double SQL_UnitPrice, string SQL_Discount = "")
        {
            return await Task.Run(() => 商品下单(SQL_OrderID, SQL_Quantity, SQL_BarCode, SQL_UnitPrice, SQL_Discount));
        }
        /// <summary>
        /// Sets the quantity of one product line in an order, where a line is keyed by order,
        /// barcode and unit price. A quantity of 0 removes the line. A new key is handed to
        /// Orders.SaveDetailsII with the original, unprocessed arguments. Always returns "".
        /// </summary>
        public static string 商品下单(string SQL_OrderID,
                int SQL_Quantity,
                string SQL_BarCode,
                double SQL_UnitPrice,
                string SQL_Discount = "")
        {
            // The order ID is reduced to an integer literal and quotes in the barcode are doubled
            // before both go into SQL text.
            string orderId = SqlNumber(SQL_OrderID);
            string barCode = SqlText(SQL_BarCode);
            // Invariant culture keeps the decimal point a dot, so 1.5 never becomes "1,5" inside
            // the SQL.
            string unitPrice = SQL_UnitPrice.ToString(System.Globalization.CultureInfo.InvariantCulture);

            // A non-empty result from SQL_quiry1 is taken to mean lines already exist for this
            // order, barcode and price. The same barcode at a different price counts as a
            // different line.
            if (MsSQL.SQL_quiry1($@"Select  sum(Quantity) As QuantityTotal  FROM [Order Details] where OrderID={orderId} And  BarCode = N'{barCode}' and UnitPrice={unitPrice}",true).Length > 0)
            {
                //更新购物车中产品
                if (SQL_Quantity == 0)
                {
                    MsSQL.SQL_quiry1($@"delete from [Order Details] where OrderID={orderId} and BarCode=N'{barCode}' and UnitPrice={unitPrice}");
                }
                else
                {
                    MsSQL.SQL_quiry1($@"UPDATE [Order Details] SET Quantity={SQL_Quantity} WHERE BarCode=N'{barCode}' and OrderID={orderId} and UnitPrice={unitPrice};delete  from [Order Details] where ID not in ( 
                        select max(ID) from[Order Details] where OrderID = {orderId} And BarCode = N'{barCode}' and UnitPrice = {unitPrice}
                        ) and OrderID = {orderId} And BarCode = N'{barCode}' and UnitPrice = {unitPrice}");
                }
            }
            else
            {
                //添加新产品到购物车

                Orders.SaveDetailsII(SQL_OrderID, SQL_BarCode, SQL_Quantity, SQL_UnitPrice, SQL_Discount);

            }

            return "";


        }


        /// <summary>
        /// Recomputes OrderInfo.合计 from the order's lines, changes the passed object, and returns
        /// that same object.
        /// </summary>
        public static Order 单据合计(string SQL_OrderID, Order OrderInfo)
        {
            // Discount is a percentage. Price 10, quantity 3 and discount 20 give
            // 10*3*(100-20)/100 = 24.
            var 合计 = MsSQL.SQL_quiry1($@"SELECT   sum(UnitPrice* Quantity*(100-Discount)/100)  FROM [Order Details] where OrderID=" + SqlNumber(SQL_OrderID));

            // When the returned text fails IsNumeric, the total is set to 0.
            if (合计.IsNumeric())
            {
                OrderInfo.合计 = double.Parse(合计);
            }
            else
            {
                OrderInfo.合计 = 0;
            }

            return OrderInfo;
        }

        /// <summary>
        /// Runs Orders.FinOrders on a thread-pool thread. isCheckout defaults to true.
        /// </summary>
        public static async Task<string> FinOrdersAsync(int SQL_OrderID, bool isCheckout = true)
        {
            return await Task.Run(() => Orders.FinOrders(SQL_OrderID, isCheckout));
        }

        /// <summary>
        /// Doubles each single quote so the text stays inside an N'…' literal. Null input returns
        /// null.
        /// </summary>
        private static string SqlText(string value)
        {
            return value?.Replace("'", "''");
        }

        /// <summary>
        /// Keeps only text that parses as a long. "12" stays "12", while "12a" or null become "0",
        /// so the statement then targets OrderID 0.
        /// </summary>
        private static string SqlNumber(string value)
        {
            return long.TryParse(value, out long number) ? number.ToString() : "0";
        }

        
    }


}
