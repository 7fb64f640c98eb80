/*
 * Builds report queries over Orders, [Order Details], Customers, Config and Products, and returns
 * the typed lists that 数据连接.查询 produces for each 指定格式. The order list, the order totals and the
 * sales ranking share one date filter covering whole days from Date1 to Date2. So 日报表 and 日报表合计,
 * given the same arguments, describe the same set of orders. The Dt2 methods turn DataTables with
 * the matching aliases into model lists, and each Async method runs its synchronous counterpart
 * through Task.Run.
 */
using System;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Collections.Generic;

using DORVOLIO.Models;

namespace DORVOLIO.Services
{
    public class 报表
    {
        /// <summary>
        /// LEFT OUTER JOINs keep orders that have no matching employee or customer row, and ISNULL
        /// supplies defaults for them. 未付款 is SubTotal minus Receivd, so 100 billed with 60
        /// received gives 40. 销售员 combines the ID and the user name, so EmployeeID 3 with UserID U1
        /// reads [3]U1.
        /// </summary>
        internal static string 单据列表  = @"
SELECT 
Orders.OrderID, 
Orders.OrderDate as 日期, 
Orders.CustomerID AS 客户ID, 
ISNULL(Customers.CompanyName, '') AS 客户名称,
ISNULL(Customers.Phone, '') AS 电话, 
ISNULL(Customers.Address, '') AS 地址, 
ISNULL(Customers.TaxNumber, '') AS 税号, 
ISNULL(Customers.ConsumerOnOrder, 0) AS 消费合计, 
case when Customers.PriceType is null or Customers.PriceType=0 then 1 else Customers.PriceType end AS 价格方式, 
ISNULL(Customers.VIPID, '') AS VIP卡号, 
CASE WHEN isdate(LastPurchaseDate) = 1 THEN LastPurchaseDate ELSE '1900-1-1' END AS 最后消费日期, 
Orders.AlbaranID, 
Orders.FacturaID, 
Orders.Status as 状态, 
Orders.SubTotal as 合计, 
Orders.Receivd as 已收款, 
Orders.SubTotal - Orders.Receivd AS 未付款, 
Orders.Remark as 备注, 
Orders.ShipAddress as 开单机器,  
Orders.EmployeeID as 销售员ID, 
'[' + CAST(Orders.EmployeeID AS varchar(MAX)) + ']' + Config.UserID AS 销售员,
JSON_VALUE(Orders.fjson, '$.UKEY') as UKEY 
FROM    Orders LEFT OUTER JOIN
            Config ON Orders.EmployeeID = Config.EmployeeID LEFT OUTER JOIN
            Customers ON Orders.CustomerID = Customers.CustomerID
";
        /// <summary>
        /// Uses the same FROM and joins as 单据列表, so the same WHERE text can be appended. ISNULL
        /// turns the sums over an empty selection into 0.
        /// </summary>
        private static string 单据列表合计 = @"
SELECT 
isnull(sum(Orders.SubTotal),0) as 合计, 
isnull(sum(Orders.Receivd),0) as 已收款, 
isnull(sum(Orders.SubTotal - Orders.Receivd),0) AS 未付款
FROM    Orders LEFT OUTER JOIN
            Config ON Orders.EmployeeID = Config.EmployeeID LEFT OUTER JOIN
            Customers ON Orders.CustomerID = Customers.CustomerID
";

        /// <summary>
        /// Each line total applies a percent discount: price 10, quantity 3 and Discount 20 give
        /// 10*3*80/100 = 24. The caller appends the OrderID filter.
        /// </summary>
        private static string 单据票脚合计 = @"
SELECT 
isnull(sum(UnitPrice*Quantity*(100-Discount)/100),0) as 合计, 
isnull(sum(Quantity),0) as 数量, 
isnull(sum(Quantity/QuantityPerUnit),0) AS 包数量
FROM      [Order Details] 
";

        /// <summary>
        /// {datestr} and {Group条件} are filled with string Replace, not string.Format. Only orders
        /// with Status 已结账 are counted. Rows are ranked by summed quantity, highest first.
        /// </summary>
        private static string 销售排行表 = @"SELECT  Products.BarCode as 条码 ,Products.ProductName as 商品, cast(SUM([Order Details].Quantity) as int) AS 销售量 , SUM([Order Details].UnitPrice*[Order Details].Quantity*(100-[Order Details].Discount)/100) AS 金额
            FROM Orders INNER JOIN 
                     [Order Details] ON Orders.OrderID = [Order Details].OrderID LEFT OUTER JOIN
                     Products ON[Order Details].ProductID = Products.ProductID 
            WHERE(Orders.OrderDate {datestr}) AND(Orders.Status = '已结账') 
            {Group条件} 
            Order By SUM([Order Details].Quantity) desc";


        /// <summary>
        /// Reads 客户名称, 电话, 金额 and 日期 from each row. A row that fails conversion is logged and
        /// skipped, and a 日期 that is not a date becomes 1900-1-1.
        /// </summary>
        public static Object Dt2日报表(DataTable dt)
        {
            List<ReportsDay> fls = new List<ReportsDay>();
            foreach (DataRow dr in dt.Rows)
            {
                try
                {
                    fls.Add(new ReportsDay()
                    {
                        客户名称 = dr["客户名称"].ToString(),
                        电话 = dr["电话"].ToString(),
                        金额 = Convert.ToDouble(dr["金额"].ToString()),
                        日期 = 工具.IsDate(dr["日期"].ToString()) ? Convert.ToDateTime(dr["日期"].ToString()) : Convert.ToDateTime("1900-1-1")
                    });
                }
                catch (Exception ex)
                {
                    Console.WriteLine("查询错误 : " + ex.Message);
                }
            }
            return fls;
        }

        /// <summary>
        /// Follows the same pattern as Dt2日报表, reading only 金额 and 日期.
        /// </summary>
        public static Object Dt2月报表(DataTable dt)
        {
            List<ReportsMounth> fls = new List<ReportsMounth>();
            foreach (DataRow dr in dt.Rows)
            {
                try
                {
                    fls.Add(new ReportsMounth()
                    {
                        金额 = Convert.ToDouble(dr["金额"].ToString()),
                        日期 = 工具.IsDate(dr["日期"].ToString()) ? Convert.ToDateTime(dr["日期"].ToString()) : Convert.ToDateTime("1900-1-1")
                    });
                }
                catch (Exception ex)
                {
                    Console.WriteLine("查询错误 : " + ex.Message);
                }
            }
            return fls;
        }

        /// <summary>
        /// Reads 销售量, 商品 and 金额, the aliases that 销售排行表 produces; its 条码 column is not read.
        /// </summary>
        public static Object Dt2销售排行(DataTable dt)
        {
            List<ReportTopSale> fls = new List<ReportTopSale>();
            foreach (DataRow dr in dt.Rows)
            {
                try
                {
                    fls.Add(new ReportTopSale()
                    {
                        销售量 = Convert.ToDouble(dr["销售量"].ToString()),
                        商品 = dr["商品"].ToString(),
                        金额 = Convert.ToDouble(dr["金额"].ToString())
                    });
                }
                catch (Exception ex)
                {
                    Console.WriteLine("查询错误 : " + ex.Message);
                }
            }
            return fls;
        }

        public static Object Dt2代金券(DataTable dt)
        {
            List<Models.Reports代金券> fls = new List<Models.Reports代金券>();
            foreach (DataRow dr in dt.Rows)
            {
                try
                {
                    fls.Add(new Models.Reports代金券()
                    {
                        金额 = Convert.ToDouble(dr["金额"].ToString()),
                        日期 = 工具.IsDate(dr["日期"].ToString()) ? Convert.ToDateTime(dr["日期"].ToString()) : Convert.ToDateTime("1900-1-1")
                    });
                }
                catch (Exception ex)
                {
                    Console.WriteLine("查询错误 : " + ex.Message);
                }
            }
            return fls;
        }

        public static async Task<List<Order>> 日报表Async(DateTime Date1,DateTime Date2, string 查询条件 = "", string Group条件 = "")
        {
            return await Task.Run(() =>
            {
                return 日报表(Date1, Date2, 查询条件, Group条件);
            });
        }

        /// <summary>
        /// The range runs from Date1 at 0:0:0 to Date2 at 23:59:59, so equal dates select one whole
        /// day. 查询条件 is appended right after the closing bracket of the date test, so it must start
        /// with a connector such as AND. Group条件 goes last, after the WHERE.
        /// </summary>
        public static List<Order> 日报表(DateTime Date1, DateTime Date2, string 查询条件 = "", string Group条件 = "")
        {
            string 日期条件 = "BETWEEN '" + 转换.ConvDate(Date1) + " 0:0:0' AND '" + 转换.ConvDate(Date2) + " 23:59:59'";
            string 查询 = "WHERE (Orders.OrderDate " + 日期条件 + ") ";
            if (查询条件.Length > 0)
            {
                查询 +=" " + 查询条件 + " ";
            }
            var fls = (List<Order>)数据连接.查询(单据列表 + " "+ 查询 + " "+ Group条件, 指定格式.销售表);
            Console.WriteLine(string.Format("日报表 记录:{0}", fls.Count()));
            return fls;
        }

        public static async Task<List<OrderTotal>> 日报表合计Async(DateTime Date1, DateTime Date2, string 查询条件 = "", string Group条件 = "")
        {
            return await Task.Run(() =>
            {
                return 日报表合计(Date1, Date2, 查询条件, Group条件);
            });
        }

        /// <summary>
        /// Builds the same filter as 日报表 and applies it to the totals query. With no Group条件 and no
        /// matching orders, the ISNULLs make the single row 0, 0, 0.
        /// </summary>
        public static List<OrderTotal> 日报表合计(DateTime Date1, DateTime Date2, string 查询条件 = "", string Group条件 = "")
        {
            string 日期条件 = "BETWEEN '" + 转换.ConvDate(Date1) + " 0:0:0' AND '" + 转换.ConvDate(Date2) + " 23:59:59'";
            string 查询 = "WHERE (Orders.OrderDate " + 日期条件 + ") ";
            if (查询条件.Length > 0)
            {
                查询 += " " + 查询条件 + " ";
            }
            var fls = (List<OrderTotal>)数据连接.查询(单据列表合计 + " " + 查询 + " " + Group条件, 指定格式.销售表合计);
            Console.WriteLine(string.Format("日报表合计 记录:{0}", fls.Count()));
            return fls;
        }

        public static async Task<List<OrderFoots>> 单据票脚Async(int New_OrderID)
        {
            return await Task.Run(() =>
            {
                return 单据票脚(New_OrderID);
            });
        }

        /// <summary>
        /// Returns the totals for one order, selected by OrderID = New_OrderID.
        /// </summary>
        public static List<OrderFoots> 单据票脚(int New_OrderID)
        {
            var fls = (List<OrderFoots>)数据连接.查询(string.Format("{0} Where (OrderID = {1})", 单据票脚合计, New_OrderID), 指定格式.单据票脚);
            Console.WriteLine(string.Format("单据票脚 记录:{0}", fls.Count()));
            return fls;
        }

        public static async Task<List<ReportTopSale>> 销售排行Async(DateTime Date1, DateTime Date2, string Group条件 = "GROUP BY Products.ProductName, Products.BarCode")
        {
            return await Task.Run(() =>
            {
                return 销售排行(Date1, Date2, Group条件);
            });
        }

        /// <summary>
        /// Takes no extra condition beyond the dates. The default groups by ProductName and
        /// BarCode, giving one row per product. A custom Group条件 must still allow the SELECT's 条码,
        /// 商品, 销售量 and 金额 columns.
        /// </summary>
        public static List<ReportTopSale> 销售排行(DateTime Date1, DateTime Date2, string Group条件 = "GROUP BY Products.ProductName, Products.BarCode")
        {
            string 日期条件 = "BETWEEN '" + 转换.ConvDate(Date1) + " 0:0:0' AND '" + 转换.ConvDate(Date2) + " 23:59:59'";

            var fls = (List<ReportTopSale>)数据连接.查询(销售排行表.Replace("{datestr}", 日期条件).Replace("{Group条件}", Group条件), 指定格式.销售排行);
            Console.WriteLine(string.Format("销售排行 记录:{0}", fls.Count()));
            return fls;
        }
    }
}
