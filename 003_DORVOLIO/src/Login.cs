using System;
using System.Data.SqlClient;

namespace DORVOLIO
{
    public class Login
    {
        public static bool IsAuthenticated;
        public static string ErrMsg = "";

        public class Session
        {
            public static string PhotoServer = "NO";
            public static string SupplierID = "0";
        }

        /// <summary>
        /// Checks the user against the Config table of that database. On success the connection
        /// string becomes the one the data calls use and Authoritys and Session are filled; on
        /// failure ErrMsg says why.
        /// </summary>
        public static bool ChkLoginOneUser(string 用户, string 密码, string ConnectionString)
        {
            ErrMsg = "";
            try
            {
                using (var con = new SqlConnection(ConnectionString))
                using (var cmd = new SqlCommand("select EmployeeID, isnull(EmployeeName, UserID), Sale_Product_Customer, ReportHide from Config where UserID = @UserID and Password = @Password", con))
                {
                    cmd.Parameters.AddWithValue("@UserID", 用户 ?? "");
                    cmd.Parameters.AddWithValue("@Password", 密码 ?? "");
                    con.Open();
                    using (var reader = cmd.ExecuteReader())
                    {
                        if (!reader.Read())
                        {
                            ErrMsg = "用户名或密码错误";
                            return false;
                        }
                        Authoritys.EmployeeID = reader.GetInt32(0);
                        Authoritys.EmployeName = reader.GetString(1);
                        Authoritys.Sale_Product_Customer = reader.GetBoolean(2);
                        Authoritys.ReportHide = reader.GetBoolean(3);
                    }
                }
                MsSQL.ConnectionString = 数据连接.con = ConnectionString;
                S.读取设置(ConnectionString);
                return true;
            }
            catch (Exception ex)
            {
                ErrMsg = ex.Message;
                return false;
            }
        }
    }

    /// <summary>The logged-in user's rights, from that user's Config row.</summary>
    public class Authoritys
    {
        public static int EmployeeID;
        public static string EmployeName = "";
        public static bool Sale_Product_Customer;
        public static bool ReportHide;
    }
}
