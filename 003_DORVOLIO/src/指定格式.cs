/*
 * 指定格式 names the shapes a query result can be converted to; several share names with the 销售
 * converters. Two internal interfaces declare methods; I查询 covers category tables, ID and name
 * lists, and an IP address lookup.
 */
using DORVOLIO.Models;
using System.Collections.Generic; 


namespace DORVOLIO
{
    public enum 指定格式
    {
        原始表,
        商品表,
        客户表,
        销售表,
        销售详表,
        用户表,
        日报表,
        月报表,
        销售排行,
        代金券,
        销售表合计,
        单据票脚,
        状态,
        类别,

    }

    internal interface IParentInterface
    {
        void ParentInterfaceMethod();
    }

    internal interface I查询
    {
        void MethodToImplement();
        List<Categories> Get类别表();
        IEnumerable<int> Get类别IDlist();
        IEnumerable<string> Get类别list();
        string GetIPAddress();
    }
}
