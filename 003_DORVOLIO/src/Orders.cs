/*
 * Writes orders to the database through MsSQL.执行, which opens the connection set at login, runs
 * one parameterised batch and returns its first value as text, letting any SQL error reach the
 * caller. NewOrder creates the order and returns its ID, SaveDetailsII adds lines to it, and
 * FinOrders totals it and, on checkout, closes it and logs that through Set_log_sale.
 * ReplaceRemark edits the remark. Every new order and log line carries Authoritys.EmployeeID, so a
 * successful login must come first; before it the ID is 0.
 */
using System;
using Newtonsoft.Json.Linq;
using Xamarin.Essentials;

namespace DORVOLIO
{
    public class Orders
    {
        /// <summary>Writes one line of the sale log for the logged-in employee.</summary>
        public static void Set_log_sale(int OrderID, string 操作, double 数量, string 条码, string 备注)
        {
            // The insert returns no row, so 执行 gives "" and nothing is returned. A null text
            // argument is stored as "" rather than NULL.
            MsSQL.执行(@"insert into LogSale (LogDate, OrderID, EmployeeID, Action, Quantity, BarCode, Remark)
values (GETDATE(), @OrderID, @EmployeeID, @Action, @Quantity, @BarCode, @Remark)",
                cmd =>
                {
                    cmd.Parameters.AddWithValue("@OrderID", OrderID);
                    cmd.Parameters.AddWithValue("@EmployeeID", Authoritys.EmployeeID);
                    cmd.Parameters.AddWithValue("@Action", 操作 ?? "");
                    cmd.Parameters.AddWithValue("@Quantity", 数量);
                    cmd.Parameters.AddWithValue("@BarCode", 条码 ?? "");
                    cmd.Parameters.AddWithValue("@Remark", 备注 ?? "");
                });
        }

        /// <summary>
        /// Inserts an order in service (服务中) for the logged-in employee and this device and
        /// returns its OrderID.
        /// </summary>
        public static int NewOrder(string CustomerID, string STEP, string UKEY, string Remark)
        {
            // SupplierID comes from the Settings rows read at login, and is "0" when that setting
            // is absent. UKEY is added only when non-empty, so STEP "1" with UKEY "" stores
            // {"SupplierID":"0","STEP":"1"}.
            var fjson = new JObject { ["SupplierID"] = Login.Session.SupplierID, ["STEP"] = STEP };
            if (!string.IsNullOrEmpty(UKEY)) fjson["UKEY"] = UKEY;
            // The batch ends with scope_identity(). 执行 turns its value into text, and
            // Convert.ToInt32 turns that into the new OrderID. The order starts with SubTotal and
            // Receivd at 0.
            return Convert.ToInt32(MsSQL.执行(@"insert into Orders (OrderDate, CustomerID, EmployeeID, Status, SubTotal, Receivd, Remark, ShipAddress, fjson)
values (GETDATE(), @CustomerID, @EmployeeID, N'服务中', 0, 0, @Remark, @ShipAddress, @fjson) select scope_identity()",
                cmd =>
                {
                    // A CustomerID that isn't a whole number, such as "" or null, is stored as
                    // NULL.
                    cmd.Parameters.AddWithValue("@CustomerID", int.TryParse(CustomerID, out int id) ? (object)id : DBNull.Value);
                    cmd.Parameters.AddWithValue("@EmployeeID", Authoritys.EmployeeID);
                    cmd.Parameters.AddWithValue("@Remark", Remark ?? "");
                    // ShipAddress holds the device, not an address: the platform, a space, then
                    // the model and version joined with no separator.
                    cmd.Parameters.AddWithValue("@ShipAddress", $"{DeviceInfo.Platform} {DeviceInfo.Model}{DeviceInfo.VersionString}");
                    cmd.Parameters.AddWithValue("@fjson", fjson.ToString(Newtonsoft.Json.Formatting.None));
                }));
        }

        /// <summary>
        /// Adds a line to the order copying the product's data; an empty discount takes the
        /// product's own.
        /// </summary>
        public static void SaveDetailsII(string OrderID, string BarCode, int Quantity, double UnitPrice, string Discount)
        {
            // Only the product with the lowest ProductID among those with this barcode is copied.
            // With no match the select yields no row, so no line is added and no error is raised.
            // PriceBase uses the given discount, else the product's, else 0: price 10, quantity 3
            // and discount 20 give 10*3*80/100 = 24.
            MsSQL.执行(@"insert into [Order Details] (OrderID, ProductID, BarCode, ProductName, UnitPrice, Quantity, Discount, QuantityPerUnit, PriceBase, Tax)
select top 1 @OrderID, ProductID, BarCode, ProductName, @UnitPrice, @Quantity, isnull(@Discount, isnull(Discount, 0)), isnull(QuantityPerUnit, 1),
 @UnitPrice * @Quantity * (100 - isnull(@Discount, isnull(Discount, 0))) / 100, 0
from Products where BarCode = @BarCode order by ProductID",
                cmd =>
                {
                    cmd.Parameters.AddWithValue("@OrderID", Convert.ToInt32(OrderID));
                    cmd.Parameters.AddWithValue("@UnitPrice", UnitPrice);
                    cmd.Parameters.AddWithValue("@Quantity", Quantity);
                    // A Discount of "", or any text that doesn't parse, becomes NULL, which lets
                    // isnull fall back to the product's discount.
                    cmd.Parameters.AddWithValue("@Discount", double.TryParse(Discount, out double d) ? (object)d : DBNull.Value);
                    cmd.Parameters.AddWithValue("@BarCode", BarCode ?? "");
                });
        }

        /// <summary>
        /// Recomputes the lines and the order's total; with checkout records the payment and sets
        /// the status 已结账. Returns the message for the user.
        /// </summary>
        public static string FinOrders(int OrderID, bool 结账 = true, bool 全额收款 = true, string 付款类型 = "Cash", string PayMode = "Dinero.", int 小数位 = 2, string 备注 = "", bool 打印 = false)
        {
            // Each line's PriceBase is recomputed from its stored discount before the sum, so
            // changes to price, quantity or discount are counted. Lines of 24 and 10.005 sum to
            // 34.005, which rounds at 2 digits to 34.01. The value of the last select is the total
            // both messages show.
            string 合计 = MsSQL.执行(@"update [Order Details] set PriceBase = UnitPrice * Quantity * (100 - Discount) / 100 where OrderID = @OrderID;
update Orders set SubTotal = round((select isnull(sum(PriceBase), 0) from [Order Details] where OrderID = @OrderID), @Digits) where OrderID = @OrderID;
select SubTotal from Orders where OrderID = @OrderID",
                cmd =>
                {
                    cmd.Parameters.AddWithValue("@OrderID", OrderID);
                    cmd.Parameters.AddWithValue("@Digits", 小数位);
                });
            // Without checkout only the total is returned; the status, payment and log stay as
            // they were.
            if (!结账) return $"单号 {OrderID} 合计 {合计}";

            // Receivd becomes SubTotal only for a full payment. Otherwise it keeps its value,
            // which is 0 for an order from NewOrder.
            MsSQL.执行(@"update Orders set Status = N'已结账', PayMode = @PayMode,
Receivd = case when @Full = 1 then SubTotal else Receivd end where OrderID = @OrderID",
                cmd =>
                {
                    cmd.Parameters.AddWithValue("@OrderID", OrderID);
                    cmd.Parameters.AddWithValue("@PayMode", PayMode ?? "");
                    cmd.Parameters.AddWithValue("@Full", 全额收款);
                });
            // 付款类型 goes only into the log's action text, while PayMode is what Orders stores. The
            // log line has quantity 0 and no barcode.
            Set_log_sale(OrderID, "结账 " + 付款类型, 0, "", 备注);
            return $"单号 {OrderID} 已结账 合计 {合计}";
        }

        /// <summary>Replaces the order's remark. The callers pass "" for the last two arguments.</summary>
        public static void ReplaceRemark(string OrderID, string 备注, string 备用1 = "", string 备用2 = "")
        {
            // Only the remark is written, with a null remark stored as "". A non-numeric OrderID
            // throws in Convert.ToInt32 before the query runs.
            MsSQL.执行("update Orders set Remark = @Remark where OrderID = @OrderID", cmd =>
            {
                cmd.Parameters.AddWithValue("@OrderID", Convert.ToInt32(OrderID));
                cmd.Parameters.AddWithValue("@Remark", 备注 ?? "");
            });
        }
    }
}
