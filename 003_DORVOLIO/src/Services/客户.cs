/*
 * Queries and saves rows of the Customers table. 查询 appends an optional WHERE to the fixed 客户查询
 * SELECT, passes it to 数据连接.查询 with 指定格式.客户表, and casts the result to List<Clients>. Dt2客户表 reads
 * the same aliases that SELECT produces. 添加或更新 updates or inserts depending on the ID, then stores
 * Picture bytes in a separate parameterized command. The Async methods wrap the synchronous ones
 * in Task.Run.
 */
using System;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Collections.Generic;

using DORVOLIO.Models;

namespace DORVOLIO.Services
{
    public class 客户
    {
        /// <summary>
        /// Nulls are replaced in SQL before conversion. Text becomes '' and totals become 0. A null
        /// or 0 PriceType becomes 1, and a LastPurchaseDate that is not a date becomes 1900-1-1.
        /// Picture is returned as stored.
        /// </summary>
        private static string 客户查询 = @"
SELECT CustomerID as ID
      ,isnull(CompanyName,'') as 客户名称
      ,isnull([Address],'') as 地址 
      ,isnull(Phone,'') as 电话
      ,isnull(ConsumerOnOrder,0) as 消费合计
      ,isnull(Remark,'') as 备注
      ,case when isdate(LastPurchaseDate)=1 then LastPurchaseDate else '1900-1-1' end as 最后消费日期
      ,isnull(TaxNumber,'') as 税号
      ,case when PriceType is null or PriceType=0 then 1 else PriceType end as 价格方式
      ,isnull(VIPID,'') as VIP卡号
      ,Picture  
  FROM Customers ";

        /// <summary>
        /// A row that fails to convert is logged and skipped instead of stopping the loop. So the
        /// list may hold fewer entries than dt.Rows.
        /// </summary>
        public static object Dt2客户表(DataTable dt)
        {
            List<Clients> fls = new List<Clients>();
            foreach (DataRow dr in dt.Rows)
            {
                try
                {
                    fls.Add(new Clients()
                    {
                        ID = Convert.ToInt32(dr["ID"].ToString()),
                        客户名称 = dr["客户名称"].ToString(),
                        电话 = dr["电话"].ToString(),
                        价格方式 = Convert.ToInt32(dr["价格方式"].ToString()),
                        税号 = dr["税号"].ToString(),
                        地址 = dr["地址"].ToString(),
                        消费合计 = Convert.ToDouble(dr["消费合计"].ToString()),
                        VIP卡号 = dr["VIP卡号"].ToString(),
                        备注 = dr["备注"].ToString(),
                        最后消费日期 = 工具.IsDate(dr["最后消费日期"].ToString()) ? Convert.ToDateTime(dr["最后消费日期"].ToString()) : Convert.ToDateTime("1900-1-1"),
                        Picture = dr["Picture"] == null ? null : 转换.BytesToStream(dr["Picture"] as byte[])
                    });
                }
                catch (Exception ex)
                {
                    Console.WriteLine("查询错误 : " + ex.Message);
                }
            }
            return fls;
        }
        public static async Task<List<Clients>> 查询Async(string 查询文字, string ClientID = "")
        {
            return await Task.Run(() =>
            {
                return 查询(查询文字, ClientID);
            });
        }

        /// <summary>
        /// Search text takes precedence: when 查询文字 is non-empty, ClientID is ignored. When both are
        /// empty, every customer is returned. Neither string may be null. For 查询文字 Li, the filter
        /// matches %Li% in any of CompanyName, Address, Phone, TaxNumber or VIPID.
        /// </summary>
        public static List<Clients> 查询(string 查询文字, string ClientID = "")
        {
            string 查询 = "";
            if (查询文字.Length > 0)
            {
                Console.WriteLine("查询关键字 [" + 查询文字 + "]");
                string 关键字 = SQL转义(查询文字);
                查询 = 
                        "where CompanyName like N'%" + 关键字 + "%'" + 
                        " or Address like N'%" + 关键字 + "%'" +
                        " or Phone like '%" + 关键字 + "%'" +
                        " or TaxNumber like N'%" + 关键字 + "%'" +
                        " or VIPID like N'%" + 关键字 + "%'";
            }
            else if (ClientID.Length > 0)
            {
                查询 = "where CustomerID=N'" + SQL转义(ClientID) + "'";
            }
            var fls = (List<Clients>)数据连接.查询(客户查询+" "+查询, 指定格式.客户表);
            Console.WriteLine(string.Format("客户 记录:{0}", fls.Count()));
            return fls;
        }
        public static async Task<string> 添加或更新Async(Clients 客户)
        {
            return await Task.Run(() =>
            {
                return 添加或更新(客户);
            });
        }

        /// <summary>
        /// ID 0 inserts a row and returns what MsSQL.SQL_quiry1 gives back for select
        /// scope_identity(). The Picture step then uses that string as the CustomerID. Otherwise
        /// the row whose CustomerID equals ID is updated. ConsumerOnOrder and LastPurchaseDate are
        /// not written here.
        /// </summary>
        public static string 添加或更新(Clients 客户)
        {
            string 修改数据 = "";
            if (客户.ID != 0)
            {
                修改数据 = MsSQL.SQL_quiry1(string.Format(@"update Customers set 
       CompanyName=N'{0}'
      ,Address=N'{1}'
      ,Phone = N'{2}'
      ,Remark=N'{3}'
      ,TaxNumber=N'{4}'
      ,PriceType={5}
      ,VIPID=N'{6}' 
       Where CustomerID={7}",
                         SQL转义(客户.客户名称),
                         SQL转义(客户.地址),
                         SQL转义(客户.电话),
                         SQL转义(客户.备注),
                         SQL转义(客户.税号),
                         客户.价格方式,
                         SQL转义(客户.VIP卡号),
                         客户.ID
                     ), false, false);
            }
            else
            {
                修改数据 = MsSQL.SQL_quiry1(
                    string.Format(@"insert into Customers  
           (CompanyName,Address,Phone,
            Remark,TaxNumber,PriceType,VIPID) VALUES
           (N'{0}', 
            N'{1}', 
            N'{2}',
             N'{3}',
            N'{4}',
            {5},
            N'{6}'
            ) select scope_identity()",
                        SQL转义(客户.客户名称),
                        SQL转义(客户.地址),
                        SQL转义(客户.电话),
                        SQL转义(客户.备注),
                        SQL转义(客户.税号),
                        客户.价格方式,
                        SQL转义(客户.VIP卡号)
                    ), false, false);
            }
            Console.WriteLine("客户更新:" + 修改数据);

            // The picture is written only when UpdateImage is set and Picture is non-null. It runs
            // after the row write, so a new customer already has an ID to target.
            if (客户.UpdateImage && 客户.Picture != null)
            {
                string 查询语句 = string.Format(@"update Customers set Picture = @Content Where CustomerID={0}", 客户.ID != 0 ? 客户.ID.ToString() : 修改数据);
                using (System.Data.SqlClient.SqlConnection con = new System.Data.SqlClient.SqlConnection(MsSQL.ConnectionString))
                {
                    using (var cmd = new System.Data.SqlClient.SqlCommand(查询语句, con))
                    {
                        cmd.Parameters.Add("@Content", System.Data.SqlDbType.VarBinary).Value = 转换.StreamToBytes(客户.Picture);
                        con.Open();
                        cmd.ExecuteNonQuery();
                        con.Close();
                    }
                }
            }

            return 修改数据;
        }

        /// <summary>
        /// Doubles single quotes for the N'...' literals, so a'b becomes a''b. Null passes through
        /// and formats as empty text.
        /// </summary>
        private static string SQL转义(string 文字)
        {
            return 文字 == null ? null : 文字.Replace("'", "''");
        }
    }
}
