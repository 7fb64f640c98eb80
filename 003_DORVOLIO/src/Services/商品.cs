/*
 * Reads and writes rows of the products table. 查询 builds a SELECT whose column aliases are the
 * keys Dt2商品表 reads, passes it to 数据连接.查询 with 指定格式.商品表, and casts the result to List<Products>.
 * 添加或更新 writes one Products with UPDATE or INSERT depending on its ID, then stores the image bytes
 * in a second, parameterized command. Each Async method runs its synchronous counterpart on the
 * thread pool through Task.Run.
 */
using System;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Collections.Generic;

using DORVOLIO.Models;

namespace DORVOLIO.Services
{
    public class 商品
    {
        /// <summary>
        /// Builds a Products from each DataRow by converting every column from its string form. A
        /// row whose conversion throws is logged and left out, for example when 折扣 is empty and
        /// Convert.ToInt32 cannot parse it. So the list can be shorter than dt.Rows, and an empty
        /// table gives an empty list.
        /// </summary>
        public static Object Dt2商品表(DataTable dt)
        {
            List<Products> fls = new List<Products>();
            foreach (DataRow dr in dt.Rows)
            {
                try
                { 
                    // 日期 falls back to 1900-1-1 when 工具.IsDate rejects the text. This matches the
                    // SQL in 查询, which already maps a null ProductName3 to that date.
                    fls.Add(new Products()
                    {
                        ID = Convert.ToInt32(dr["ID"].ToString()),
                        条码 = dr["条码"].ToString(),
                        编号 = dr["编号"].ToString(),
                        商品 = dr["商品"].ToString(),
                        价格 = Convert.ToDouble(dr["价格"].ToString()),
                        价格2 = Convert.ToDouble(dr["价格2"].ToString()),
                        价格3 = Convert.ToDouble(dr["价格3"].ToString()),
                        价格4 = Convert.ToDouble(dr["价格4"].ToString()),
                        价格5 = Convert.ToDouble(dr["价格5"].ToString()),
                        折扣 = Convert.ToInt32(dr["折扣"].ToString()),
                        库存 = Convert.ToSingle(dr["库存"].ToString()),
                        QuantityPerUnit = Convert.ToInt32(dr["QuantityPerUnit"].ToString()),
                        图片 = dr["图片"].ToString(),
                        日期 = 工具.IsDate(dr["日期"].ToString()) ? Convert.ToDateTime(dr["日期"].ToString()) : Convert.ToDateTime("1900-1-1"),
                        QuantityPerUnit2nd = Convert.ToInt32(dr["QuantityPerUnit2nd"].ToString()),
                        CategoryID = Convert.ToInt32(dr["CategoryID"].ToString()),
                        MarketingNO = Convert.ToInt32(dr["MarketingNO"].ToString()),
                        Image = dr["Image"] == null ? null: 转换.BytesToStream(dr["Image"] as byte[])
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
        /// Any exception thrown by 查询 surfaces when the returned task is awaited.
        /// </summary>
        public static async Task<List<Products>> 查询Async(string 查询文字, bool ImageSaveToDB)
        {
            return await Task.Run(() =>
            {
                return 查询(查询文字, ImageSaveToDB);
            });
        }

        /// <summary>
        /// 查询文字 must not be null, because its Length is read. An empty 查询文字 adds no WHERE.
        /// ImageSaveToDB decides whether the Image bytes are fetched or replaced by null.
        /// </summary>
        public static List<Products> 查询(string 查询文字, bool ImageSaveToDB)
        {
            string 查询 = "";
            // This prefix goes before Picture to form 图片. The SQL leaves 图片 empty when Picture is
            // null or this value is 'NO'. Otherwise prefix P and Picture 12 give P12.jpg.
            string 照片 = Login.Session.PhotoServer;

            if (查询文字.Length > 0)
            {
                Console.WriteLine("查询关键字 [" + 查询文字 + "]");

                string 查询商品Where = MsSQL.查询商品Where(查询文字, 0, false);
                // The fragment can begin with an AND connector. Remove(1, 4) drops the four
                // characters after the leading space, so " and x = 1" becomes " x = 1" and can
                // follow the word where.
                if (查询商品Where.StartsWith(" and", StringComparison.OrdinalIgnoreCase))
                {
                    查询商品Where = 查询商品Where.Remove(1, 4);
                }
                查询 = "where " + 查询商品Where;
            }
            // CONVERT style 23 returns dates as yyyy-mm-dd. Ordering by DATALENGTH before UserCode
            // puts shorter codes first, so 10, 9 and 100 come back as 9, 10, 100 rather than in
            // plain text order.
            var fls = (List<Products>)数据连接.查询(@"
select  
BarCode as 条码, 
UserCode as 编号,
ProductName as 商品,
isnull(UnitPrice,0) as 价格,
isnull(UnitPrice2,0) as 价格2,
isnull(UnitPrice3,0) as 价格3,
isnull(UnitPrice4,0) as 价格4,
isnull(UnitPrice5,0) as 价格5,
isnull(Discount,0) as 折扣,
isnull(UnitsInStock,0) as 库存,
isnull(QuantityPerUnit,1) as QuantityPerUnit,
isnull(QuantityPerUnit2nd,1) as QuantityPerUnit2nd,
isnull(CategoryID,0) as CategoryID,
isnull(MarketingNO,0) as MarketingNO,
Convert(varchar(10),Convert(DateTime, case when ProductName3 is null then '1900-1-1' else ProductName3 end ),23) as 日期,
case when cast(Products.Picture as nvarchar(max)) is null then '' else case when '" + 照片 + @"' = 'NO' or '" + 照片 + @"' is null then '' else '" + 照片 + @"' + cast(Products.Picture as nvarchar(max)) + '.jpg' end end as 图片,
" + (ImageSaveToDB?"":"null as ") + @"Image,
ProductID as ID 
from products 
" + 查询 + @" 
ORDER BY DATALENGTH(Products.UserCode),Products.UserCode", 指定格式.商品表);
            Console.WriteLine(string.Format("查询记录:{0}", fls.Count()));
            return fls;
        }
        public static async Task<string> 添加或更新Async(Products 商品)
        {
            return await Task.Run(() =>
            {
                return 添加或更新(商品);
            });
        }

        /// <summary>
        /// ID 0 means a new row. The INSERT ends with select scope_identity(), and the string
        /// returned by MsSQL.SQL_quiry1 is later used as the ProductID for the image step. Both
        /// branches stamp ProductName3 with today's date as yyyy-mm-dd, which 查询 reads back as 日期.
        /// </summary>
        public static string 添加或更新(Products 商品)
        {
            string 修改数据 = "";
            if (商品.ID!=0)
            {
                // InvariantCulture keeps a dot as the decimal separator, so a 价格 of 3.5 is written
                // as 3.5, never 3,5. Text fields pass through SQL转义 before being placed in N'...'
                // literals.
                修改数据 = MsSQL.SQL_quiry1(
                     string.Format(System.Globalization.CultureInfo.InvariantCulture, @"update products set 
BarCode=N'{0}', 
UserCode=N'{1}', 
ProductName=N'{2}',
UnitPrice = {3},
UnitPrice2 = {4},
UnitPrice3 = {5},
UnitPrice4 = {6},
UnitPrice5 = {7},
Discount ={8},
ProductName3=CONVERT(VARCHAR(10), GETDATE(), 23),
QuantityPerUnit={9},
QuantityPerUnit2nd={10},
CategoryID={11},
MarketingNO={12},
Picture=N'{13}'
Where ProductID={14}",
                         SQL转义(商品.条码), 
                         SQL转义(商品.编号),
                         SQL转义(商品.商品),
                         商品.价格,
                         商品.价格2,
                         商品.价格3,
                         商品.价格4,
                         商品.价格5,
                         商品.折扣,
                         商品.QuantityPerUnit,
                         商品.QuantityPerUnit2nd,
                         商品.CategoryID,
                         商品.MarketingNO,
                         SQL转义(商品.图片),
                         商品.ID
                     ), false, false
                   );
            }
            else
            {
                修改数据 = MsSQL.SQL_quiry1(string.Format(System.Globalization.CultureInfo.InvariantCulture, @"insert into products  
           (BarCode,UserCode,ProductName,
            UnitPrice,UnitPrice2,UnitPrice3,UnitPrice4,UnitPrice5,
            Discount,ProductName3,QuantityPerUnit,QuantityPerUnit2nd,CategoryID,MarketingNO,Picture 
          ) VALUES
           (N'{0}', 
            N'{1}', 
            N'{2}',
            {3},
            {4},
            {5},
            {6},
            {7},
            {8},
            CONVERT(VARCHAR(10), GETDATE(), 23),
            {9},
            {10},
            {11},
            {12},
            N'{13}' 
            ) select scope_identity()",
                    SQL转义(商品.条码),
                    SQL转义(商品.编号),
                    SQL转义(商品.商品),
                    商品.价格,
                    商品.价格2,
                    商品.价格3,
                    商品.价格4,
                    商品.价格5,
                    商品.折扣,
                    商品.QuantityPerUnit,
                    商品.QuantityPerUnit2nd,
                    商品.CategoryID,
                    商品.MarketingNO,
                    SQL转义(商品.图片)
                ), false, false);
            }

            // This step runs only when UpdateImage is set and an Image stream exists. It comes
            // after the row write, so an inserted row already has its ID. The bytes go in as a
            // VarBinary parameter on a separate connection.
            if (商品.UpdateImage && 商品.Image != null)
            {
                string 查询语句 = string.Format(@"update products set Image = @Content Where ProductID={0}", 商品.ID != 0 ? 商品.ID.ToString() : 修改数据);
                using (System.Data.SqlClient.SqlConnection con = new System.Data.SqlClient.SqlConnection(MsSQL.ConnectionString))
                {
                    using (var cmd = new System.Data.SqlClient.SqlCommand(查询语句, con))
                    {
                        cmd.Parameters.Add("@Content", System.Data.SqlDbType.VarBinary).Value = 转换.StreamToBytes(商品.Image);
                        con.Open();
                        cmd.ExecuteNonQuery();
                        con.Close();
                    }
                }
            }
            Console.WriteLine("商品更新:" + 修改数据);
            return 修改数据;
        }

        /// <summary>
        /// Doubles each single quote, so a'b becomes a''b inside an N'...' literal. Null stays
        /// null, and string.Format renders a null argument as empty text.
        /// </summary>
        private static string SQL转义(string 文字)
        {
            return 文字 == null ? null : 文字.Replace("'", "''");
        }

    }
}
