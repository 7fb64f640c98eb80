/*
 * Sales data shapes. Order is one header row with client, payment and seller data. OrderDetails is
 * one product line, carrying five tier prices besides the applied 价格. OrderTotal and OrderFoots
 * hold summary figures. 销售 fills Order, OrderDetails, OrderTotal and OrderFoots from DataTable
 * rows. The SQLite attributes mark OrderID and ID as auto-assigned keys when these classes are
 * stored through sqlite-net.
 */
using SQLite;
using System;
using System.Collections.Generic;

namespace DORVOLIO.Models
{
    public enum OrderStatus
    {
        None,            // 无状态
        New,             // 新订单
        Processing,      // 处理中
        Shipped,         // 已发货
        Received,         // 已完成
    }




    /// <summary>
    /// Filled column by column by 销售.Dt2销售表. 状态 is kept as free text here, not as the OrderStatus
    /// enum.
    /// </summary>
    public class Order
    {

        [PrimaryKey, AutoIncrement]
        public int OrderID { get; set; }
        public DateTime 日期 { get; set; }
        public string 客户ID { get; set; }
        public string 客户名称 { get; set; }
        public string 电话 { get; set; }
        public string 地址 { get; set; }
        public string 税号 { get; set; }
        public double 消费合计 { get; set; }
        public string 价格方式 { get; set; }
        public string VIP卡号 { get; set; }
        public DateTime 最后消费日期 { get; set; }
        public string FacturaID { get; set; }
        public string AlbaranID { get; set; }
        public string 状态 { get; set; }
        public double 合计 { get; set; }
        public double 已收款 { get; set; }
        public double 未付款 { get; set; }
        public string 备注 { get; set; }
        public string 开单机器 { get; set; }
        public string 销售员ID { get; set; }
        public string 销售员 { get; set; }
        public string UKEY { get; set; }

    }

    public class OrderDetails
    {
        /// <summary>
        /// Writes a console line on every construction, so converting a result set logs once per
        /// row.
        /// </summary>
        public OrderDetails()
        {
            Console.WriteLine("OrderDetails 对象已创建");
        }

        [PrimaryKey, AutoIncrement]
        public int ID { get; set; }
        public int OrderID { get; set; }
        public string 条码 { get; set; }
        public string 编号 { get; set; }
        public string 商品 { get; set; }
        public double 价格 { get; set; }
        public int 折扣 { get; set; }
        public float 数量 { get; set; }
        public float 库存 { get; set; }
        public int QuantityPerUnit { get; set; } = 1;

        public int QuantityPerUnit2nd { get; set; } = 1;
        public string 图片 { get; set; }
        public int MarketingNO { get; set; }
        public DateTime 日期 { get; set; }
        public string 备注 { get; set; }
        public bool 可编辑 { get; set; }

        public double 价格1 { get; set; }
        public double 价格2 { get; set; }
        public double 价格3 { get; set; }
        public double 价格4 { get; set; }
        public double 价格5 { get; set; }

        public int CategoryID { get; set; } = 1;

        public System.IO.Stream Image { get; set; }


        /// <summary>
        /// Returns the five tier prices in fixed order: index 0 is 价格1 and index 4 is 价格5.
        /// </summary>
        public List<double> ToList()
        {
            return new List<double> { 价格1, 价格2, 价格3, 价格4, 价格5 };
        }
        /// <summary>
        /// Gives the same five prices as ToList, formatted with N2 in the current culture (1234.5
        /// becomes "1,234.50" under en-US), plus a sixth entry "自定价格". Indexes 0–4 line up with
        /// ToList, and index 5 is that extra text entry.
        /// </summary>
        public List<string> ToStringList()
        {
            return new List<string> { 价格1.ToString("N2"), 价格2.ToString("N2"), 价格3.ToString("N2"), 价格4.ToString("N2"), 价格5.ToString("N2"),"自定价格" };
        }
    }
    /// <summary>
    /// Adds order-line fields to the full product shape. Its own ID hides the ID inherited from
    /// Products.
    /// </summary>
    public class OrderDetails2 : Products
    {
        public int ID { get; set; }
        public int OrderID { get; set; }
        public float 数量 { get; set; }
        public string 备注 { get; set; }
        public bool 可编辑 { get; set; }


    }

    public class OrderFoots
    {

        [PrimaryKey, AutoIncrement]

        public float 数量 { get; set; }
        public float 包数量 { get; set; }
        public double 合计 { get; set; }
    }

    /// <summary>
    /// Filled by 销售.Dt2销售表合计, one instance per result row.
    /// </summary>
    public class OrderTotal
    {
        public double 合计 { get; set; }
        public double 已收款 { get; set; }
        public double 未付款 { get; set; }

    }
}
