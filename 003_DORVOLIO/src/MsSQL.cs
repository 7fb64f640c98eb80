using DORVOLIO.Models;
using DORVOLIO.Services;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Threading.Tasks;

namespace DORVOLIO
{
    public class MsSQL
    {
        public static string ConnectionString = "";

        /// <summary>
        /// Runs the batch and returns the first column of the first row as text; "" when there is
        /// no row, the value is NULL or the batch fails (the error is written to the console, or
        /// thrown when 抛出异常 is set).
        /// </summary>
        public static string SQL_quiry1(string sql, bool 显示SQL = false, bool 抛出异常 = false)
        {
            if (显示SQL) Console.WriteLine(sql);
            try
            {
                return 执行(sql, cmd => { });
            }
            catch (Exception ex)
            {
                if (抛出异常) throw;
                Console.WriteLine("SQL错误 : " + ex.Message);
                return "";
            }
        }

        /// <summary>Runs a parameterised batch on the current connection; returns the first value as text.</summary>
        internal static string 执行(string sql, Action<SqlCommand> 参数)
        {
            using (var con = new SqlConnection(ConnectionString))
            using (var cmd = new SqlCommand(sql, con))
            {
                参数(cmd);
                con.Open();
                var value = cmd.ExecuteScalar();
                return value == null || value == DBNull.Value ? "" : Convert.ToString(value);
            }
        }

        /// <summary>
        /// The product filter " and (...)" on barcode, code and name that callers put after "where".
        /// The callers pass the defaults of the last two arguments.
        /// </summary>
        public static string 查询商品Where(string 查询文字, int 方式 = 0, bool 精确 = false)
        {
            string 关键字 = 查询文字.Replace("'", "''");
            return " and (Products.BarCode like N'%" + 关键字 + "%' or Products.UserCode like N'%" + 关键字 +
                   "%' or Products.ProductName like N'%" + 关键字 + "%')";
        }
    }

    public class 数据连接
    {
        public static string con = "";

        /// <summary>
        /// Fills a DataTable from the query and hands it to the converter of the format. A failed
        /// query gives the converter an empty table.
        /// </summary>
        public static object 查询(string sql, 指定格式 格式)
        {
            var dt = new DataTable();
            try
            {
                using (var da = new SqlDataAdapter(sql, con))
                    da.Fill(dt);
            }
            catch (Exception ex)
            {
                Console.WriteLine("查询错误 : " + ex.Message);
            }
            switch (格式)
            {
                case 指定格式.商品表: return 商品.Dt2商品表(dt);
                case 指定格式.客户表: return 客户.Dt2客户表(dt);
                case 指定格式.销售表: return 销售.Dt2销售表(dt);
                case 指定格式.销售详表: return 销售.Dt2销售详表(dt);
                case 指定格式.销售表合计: return 销售.Dt2销售表合计(dt);
                case 指定格式.单据票脚: return 销售.Dt2单据票脚(dt);
                case 指定格式.日报表: return 报表.Dt2日报表(dt);
                case 指定格式.月报表: return 报表.Dt2月报表(dt);
                case 指定格式.销售排行: return 报表.Dt2销售排行(dt);
                case 指定格式.代金券: return 报表.Dt2代金券(dt);
                case 指定格式.类别:
                    var 类别 = new List<Categories>();
                    foreach (DataRow dr in dt.Rows)
                        类别.Add(new Categories() { ID = Convert.ToInt32(dr["ID"]), 类别 = dr["类别"].ToString() });
                    return 类别;
                default: return dt;
            }
        }
    }

    public class S
    {
        /// <summary>
        /// The shop's settings (Settings table: Name, TransString) as a JObject; null when the
        /// database can't be reached. PhotoServer and SupplierID go into Login.Session.
        /// </summary>
        public static async Task<JObject> 初始化Async(string ConnectionString)
        {
            return await Task.Run(() =>
            {
                try
                {
                    return 读取设置(ConnectionString);
                }
                catch (Exception ex)
                {
                    Console.WriteLine("数据连接异常 : " + ex.Message);
                    return null;
                }
            });
        }

        internal static JObject 读取设置(string ConnectionString)
        {
            var cfgs = new JObject();
            using (var con = new SqlConnection(ConnectionString))
            using (var cmd = new SqlCommand("select Name, TransString from Settings order by ID", con))
            {
                con.Open();
                using (var reader = cmd.ExecuteReader())
                    while (reader.Read())
                        cfgs[reader.GetString(0)] = reader.IsDBNull(1) ? "" : reader.GetString(1);
            }
            Login.Session.PhotoServer = (string)cfgs["PhotoServer"] ?? "NO";
            Login.Session.SupplierID = (string)cfgs["SupplierID"] ?? "0";
            return cfgs;
        }

        public static async Task<string> SQL_quiry1A(string sql, bool 显示SQL = false, bool 抛出异常 = false)
        {
            return await Task.Run(() => MsSQL.SQL_quiry1(sql, 显示SQL, 抛出异常));
        }
    }
}
