/*
 * Prints orders. PrintAsync reads the order's lines, builds a text ticket and hands it to 发送,
 * which opens a TCP connection on port 9100 and writes the ESC/POS bytes. PrintA4Async only queues
 * a TaskList row. Both async methods run their work on a pool thread.
 */
using System;
using System.Data.SqlClient;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using Xamarin.Essentials;

namespace DORVOLIO.Services
{
    public class Printer
    {
        /// <summary>
        /// Prints the order's ticket as ESC/POS over TCP port 9100 to the printer given, or when ""
        /// to the saved PrinterIP. Returns "" when sent, else the error.
        /// </summary>
        public static async Task<string> PrintAsync(string 打印机, string OrderID, string 标题)
        {
            return await Task.Run(() =>
            {
                try
                {
                    var 票 = new StringBuilder();
                    // The title line is left out when the title is empty. Every line of the ticket
                    // ends in "\n".
                    票.Append(标题.Length > 0 ? 标题 + "\n" : "").Append("单号: " + OrderID + "\n");
                    double 合计 = 0;
                    // The ticket's total is the sum of each line's amount as computed here, not
                    // Orders.SubTotal, and it is not rounded before formatting.
                    using (var con = new SqlConnection(MsSQL.ConnectionString))
                    using (var cmd = new SqlCommand(@"select isnull(ProductName, BarCode), Quantity, UnitPrice, Discount, UnitPrice * Quantity * (100 - Discount) / 100
from [Order Details] where OrderID = @OrderID order by ID", con))
                    {
                        cmd.Parameters.AddWithValue("@OrderID", Convert.ToInt32(OrderID));
                        con.Open();
                        using (var reader = cmd.ExecuteReader())
                            while (reader.Read())
                            {
                                double 金额 = Convert.ToDouble(reader[4]);
                                合计 += 金额;
                                // Quantity 3, price 10 and discount 20 print "  3 x 10.00 -20% =
                                // 24.00". A NULL name prints the barcode instead.
                                票.Append($"{reader[0]}\n  {Convert.ToDouble(reader[1])} x {Convert.ToDouble(reader[2]):N2} -{Convert.ToDouble(reader[3])}% = {金额:N2}\n");
                            }
                    }
                    票.Append($"合计: {合计:N2}\n{DateTime.Now:yyyy-MM-dd HH:mm:ss}\n");
                    发送(打印机, 票.ToString());
                    return "";
                }
                catch (Exception ex)
                {
                    // Any error, whether from the query or the socket, is returned instead of
                    // thrown, so callers test the result for "".
                    Console.WriteLine("打印错误 : " + ex.Message);
                    return ex.Message;
                }
            });
        }

        /// <summary>Leaves the task "print=OrderID" that the print server takes.</summary>
        public static async Task<string> PrintA4Async(int OrderID)
        {
            // The insert returns no row, so the result is "". Errors are thrown through the task.
            return await Task.Run(() => MsSQL.执行("insert into TaskList (Task) values (@Task)",
                cmd => cmd.Parameters.AddWithValue("@Task", "print=" + OrderID)));
        }

        /// <summary>Sends the text as an ESC/POS job (initialise, GB18030 text, feed and cut).</summary>
        internal static void 发送(string 打印机, string 文字)
        {
            // Preferences.Get falls back to "" when no PrinterIP was saved.
            if (打印机.Length == 0) 打印机 = Preferences.Get("PrinterIP", "");
            // Registering the code-page provider lets GetEncoding find GB18030. The three extra
            // newlines feed the paper before the cut.
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
            var 文字字节 = Encoding.GetEncoding("GB18030").GetBytes(文字 + "\n\n\n");
            using (var client = new TcpClient(打印机, 9100))
            using (var stream = client.GetStream())
            {
                // The initialise bytes must go before the text and the cut bytes after it.
                // Disposing the client and stream closes the connection once everything is
                // written.
                stream.Write(new byte[] { 0x1B, 0x40 }, 0, 2);
                stream.Write(文字字节, 0, 文字字节.Length);
                stream.Write(new byte[] { 0x1D, 0x56, 0x00 }, 0, 3);
            }
        }
    }
}
