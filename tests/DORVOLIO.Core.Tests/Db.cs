/*
 * Gives the core tests a database of their own and helpers to seed it and to read printed jobs.
 * New must run first. It builds a connection to a database named core_ plus a new GUID and stores
 * it in both MsSQL.ConnectionString and 数据连接.con. Exec, Product and User all connect through
 * MsSQL.ConnectionString.
 */
using System;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace DORVOLIO.Core.Tests
{
    /// <summary>A fresh database on the SQL Server stand-in, made the current one of the core's data calls.</summary>
    static class Db
    {
        public static string Port => Environment.GetEnvironmentVariable("SQLSERVER_PORT") ?? "14330";

        public static string Connection(string database) =>
            $@"Server=127.0.0.1\SQLEXPRESS,{Port};Database={database};user id=sa;pwd=YOUR_DB_PASSWORD";

        public static string New()
        {
            string con = Connection("core_" + Guid.NewGuid().ToString("N"));
            MsSQL.ConnectionString = 数据连接.con = con;
            return con;
        }

        public static object Exec(string sql, params (string, object)[] values)
        {
            using (var con = new SqlConnection(MsSQL.ConnectionString))
            using (var cmd = new SqlCommand(sql, con))
            {
                // Unlike Shop.Exec in the app tests, the scalar is returned as it is, so an SQL
                // NULL comes back as DBNull.Value.
                foreach (var (name, value) in values) cmd.Parameters.AddWithValue(name, value);
                con.Open();
                return cmd.ExecuteScalar();
            }
        }

        /// <summary>
        /// The batch inserts the row and then selects scope_identity() in one command, so the
        /// scalar is the new product's id. BarCode also fills UserCode.
        /// </summary>
        public static int Product(string barcode, string name, double price, int perUnit = 1) =>
            Convert.ToInt32(Exec("insert into Products (BarCode, UserCode, ProductName, UnitPrice, QuantityPerUnit, Discount) values (@b, @b, @n, @p, @q, 0) select scope_identity()",
                ("@b", barcode), ("@n", name), ("@p", price), ("@q", perUnit)));

        public static void User(string user, string password, bool rights)
        {
            Exec("insert into Config (UserID, Password, EmployeeName, Email, Sale_Product_Customer, ReportHide) values (@u, @p, @u, @e, @r, @r)",
                ("@u", user), ("@p", password), ("@e", user + "@shop.example"), ("@r", rights));
        }

        /// <summary>The text of the job the printer stand-in kept that holds the marker, or "".</summary>
        public static string Printed(string marker)
        {
            string folder = Environment.GetEnvironmentVariable("PRINTER_OUT") ?? Path.Combine(Path.GetTempPath(), "printer-out");
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
            var gb = Encoding.GetEncoding("GB18030");
            // Makes up to 50 passes with a 100 ms pause after each miss, about five seconds in
            // all. Jobs are decoded as GB18030, which needs the code-pages provider registered
            // first.
            for (int i = 0; i < 50; i++, Thread.Sleep(100))
                foreach (var job in Directory.GetFiles(folder, "job-*"))
                {
                    string text = gb.GetString(File.ReadAllBytes(job));
                    if (text.Contains(marker)) return text;
                }
            return "";
        }
    }
}
