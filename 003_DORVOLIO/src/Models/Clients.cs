/*
 * Client record with contact, tax and VIP card fields, a running 消费合计 with the last purchase date,
 * 价格方式 as an int, and a picture stream with an UpdateImage flag.
 */
using System;
using System.IO;

namespace DORVOLIO.Models
{
    public class Clients
    {


        public int ID { get; set; }
        public string 客户名称 { get; set; }
        public string 电话 { get; set; }
        public int 价格方式 { get; set; }
        public string 税号 { get; set; }
        public string 地址 { get; set; }
        public double 消费合计 { get; set; }
        public string VIP卡号 { get; set; }
        public string 备注 { get; set; }
        public DateTime 最后消费日期 { get; set; }
        public Stream Picture { get; set; }
        public bool UpdateImage { get; set; }

    }
}
