/*
 * Reads the category list and stores a user's photo, both through the data helpers on the
 * connection set at login.
 */
using DORVOLIO.Models;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;

namespace DORVOLIO.Services
{
    public class 其他
    {
        public static List<Categories> 查询类别()
        {
            // The aliases ID and 类别 are the column names the 类别 format reads. A failed query
            // yields an empty list.
            return (List<Categories>)数据连接.查询("select CategoryID as ID, CategoryName as 类别 from Categories order by CategoryID", 指定格式.类别);
        }

        public class 个人配置更新
        {
            /// <summary>Stores the user's photo in that user's Config row.</summary>
            public static async Task<string> 更新Async(Stream 照片, int EmployeeID)
            {
                // The stream is read into bytes on the caller's thread, before the task starts.
                // The update returns no row, so the result is "".
                var bytes = 转换.StreamToBytes(照片);
                return await Task.Run(() => MsSQL.执行("update Config set Photo = @Photo where EmployeeID = @EmployeeID", cmd =>
                {
                    // Size -1 makes the parameter varbinary(max), so the photo's length isn't
                    // capped by the parameter.
                    cmd.Parameters.Add("@Photo", System.Data.SqlDbType.VarBinary, -1).Value = bytes;
                    cmd.Parameters.AddWithValue("@EmployeeID", EmployeeID);
                }));
            }
        }
    }
}
