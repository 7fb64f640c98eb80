/*
 * Tests the database connection set at login and the network printer. Each test catches any error
 * and returns a success or failure message that includes the exception's text, and also prints
 * that message to the console.
 */
using DORVOLIO.Services;
using System;
using System.Data.SqlClient;

namespace DORVOLIO
{
    public class 测试
    {
        /// <summary>Opens the current connection and reports the result.</summary>
        public static string 测试数据连接()
        {
            string 结果;
            try
            {
                // Opening and at once closing the connection is the whole test. Before login
                // ConnectionString is "", and the failed open ends up in the message.
                using (var con = new SqlConnection(MsSQL.ConnectionString))
                    con.Open();
                结果 = "数据连接成功";
            }
            catch (Exception ex)
            {
                结果 = "数据连接失败: " + ex.Message;
            }
            Console.WriteLine(结果);
            return 结果;
        }

        /// <summary>Sends a test ticket to the saved printer and reports the result.</summary>
        public static string 测试网络打印机()
        {
            string 结果;
            try
            {
                // An empty printer name makes 发送 use the saved PrinterIP, so this tests that
                // setting.
                Printer.发送("", "测试打印\n" + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                结果 = "打印机连接成功";
            }
            catch (Exception ex)
            {
                结果 = "打印机连接失败: " + ex.Message;
            }
            Console.WriteLine(结果);
            return 结果;
        }
    }
}
