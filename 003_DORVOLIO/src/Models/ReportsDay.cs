/*
 * Four plain result-row classes for reports: dated amounts with client name and phone, dated
 * amounts alone, per-product sales volume with amount, and dated amounts in Reports代金券.
 */
using System;

namespace DORVOLIO.Models
{
    public class ReportsDay
    {
        public DateTime 日期 { get; set; }
        public string 客户名称 { get; set; }
        public string 电话 { get; set; }
        public double 金额 { get; set; }
    }
    public class ReportsMounth
    {
        public DateTime 日期 { get; set; }
        public double 金额 { get; set; }
    }
    public class ReportTopSale
    {
        public string 商品 { get; set; }
        public double 销售量 { get; set; }
        public double 金额 { get; set; }
    }
   

    public class Reports代金券
    {
        public DateTime 日期 { get; set; }
        public double 金额 { get; set; }

    }

}
