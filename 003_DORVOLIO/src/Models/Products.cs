/*
 * Product record. The strings default to "" and 日期 defaults to the construction time, so a new
 * instance has no null text. It has 价格 plus 价格2–价格5 but no 价格1, unlike OrderDetails. Image with
 * UpdateImage mirrors the picture pair in Clients and User.
 */
using System;
using System.Data.Common;

namespace DORVOLIO.Models
{
    public class Products
    {
        public int ID { get; set; }
        public string 条码 { get; set; } = "";
        public string 编号 { get; set; } = "";
        public string 商品 { get; set; } = "";
        public double 价格 { get; set; }
        public double 价格2 { get; set; }
        public double 价格3 { get; set; }
        public double 价格4 { get; set; }
        public double 价格5 { get; set; }
        public int QuantityPerUnit { get; set; } = 1;

        public string 图片 { get; set; } = "";
        public int 折扣 { get; set; }
        public DateTime 日期 { get; set; } = DateTime.Now;
        public float 库存 { get; set; }
        public int QuantityPerUnit2nd { get; set; } = 1;
        public int CategoryID { get; set; } = 1;
        public int MarketingNO { get; set; }

        public System.IO.Stream Image { get; set; }

        public bool UpdateImage { get; set; }

    }
}
