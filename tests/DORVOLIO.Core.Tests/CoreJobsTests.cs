using DORVOLIO.Models;
using DORVOLIO.Services;
using System;
using System.Globalization;
using System.Linq;
using Xunit;

namespace DORVOLIO.Core.Tests
{
    public class CoreJobsTests
    {
        [Fact]
        public void Product_is_added_updated_and_found_by_text()
        {
            Db.New();
            // it-IT writes 3.5 as 3,5, so the price assertions below only hold if prices are
            // stored and read back without depending on the thread culture.
            CultureInfo.CurrentCulture = new CultureInfo("it-IT");
            string id = 商品.添加或更新(new Products { 条码 = "8001", 编号 = "V1", 商品 = "Vino Rosso", 价格 = 3.5, QuantityPerUnit = 6 });
            // The lowercase "rosso" finding "Vino Rosso" shows the text search ignores case.
            Assert.Equal("Vino Rosso", 商品.查询("rosso", false).Single().商品);

            // Passing the ID returned by the first call updates that row instead of adding one,
            // which is why "rosso" no longer matches afterwards.
            商品.添加或更新(new Products { ID = int.Parse(id), 条码 = "8001", 编号 = "V1", 商品 = "Vino Bianco", 价格 = 4 });
            var found = 商品.查询("8001", false).Single();
            Assert.Equal(("Vino Bianco", 4.0), (found.商品, found.价格));
            Assert.Empty(商品.查询("rosso", false));
        }

        [Fact]
        public void Client_is_added_updated_and_found_by_text_and_by_id()
        {
            Db.New();
            string id = 客户.添加或更新(new Clients { 客户名称 = "Bar Roma", 电话 = "0612", 价格方式 = 2, VIP卡号 = "VIP9" });
            // The search text also matches the VIP card number, again regardless of case.
            Assert.Equal(2, 客户.查询("vip9").Single().价格方式);

            客户.添加或更新(new Clients { ID = int.Parse(id), 客户名称 = "Bar Milano", 电话 = "0612", 价格方式 = 0 });
            var byId = 客户.查询("", id).Single();
            // The update sent 价格方式 = 0 but 1 is expected back, so a zero price mode is read as 1.
            Assert.Equal(("Bar Milano", 1), (byId.客户名称, byId.价格方式));
            Assert.Empty(客户.查询("Roma"));
        }

        [Fact]
        public void Order_lines_change_by_pack_and_checkout_records_the_payment()
        {
            string con = Db.New();
            Db.User("ana", "1", true);
            Assert.True(Login.ChkLoginOneUser("ana", "1", con));
            CultureInfo.CurrentCulture = new CultureInfo("it-IT");
            Db.Product("111", "Agua", 1.5, 6);
            var order = 销售.新建单据();
            Assert.Equal("服务中", order.状态);
            string id = order.OrderID.ToString();

            // The second call with the same barcode and price replaces the quantity 6 with 12
            // rather than adding to it, since only one line of 12 is expected. The expected total
            // 21 equals 12 × 1.5 = 18 plus 3, which is half of 3 × 2.0, so "50" acts as a 50
            // percent cut. 包数量 2.5 is 15 units over the pack size of 6.
            销售.商品下单(id, 6, "111", 1.5);
            销售.商品下单(id, 12, "111", 1.5);
            销售.商品下单(id, 3, "111", 2.0, "50");
            var lines = 销售.查询商品("", order.OrderID, true, false);
            Assert.Equal(new[] { (12f, 1.5), (3f, 2.0) }, lines.Select(l => (l.数量, l.价格)).OrderBy(l => l.Item2));
            var foot = 报表.单据票脚(order.OrderID).Single();
            Assert.Equal((21.0, 15f, 2.5f), (foot.合计, foot.数量, foot.包数量));
            Assert.Equal(21, 销售.单据合计(id, order).合计);

            // Quantity 0 at price 2.0 drops that line, leaving the total at 18.
            销售.商品下单(id, 0, "111", 2.0);
            Assert.Equal(18, 报表.单据票脚(order.OrderID).Single().合计);

            Orders.ReplaceRemark(id, "sin hielo", "", "");
            // Checkout marks the order 已结账 and records the full 18 as received, together with the
            // given pay mode text.
            Orders.FinOrders(order.OrderID, true, true, "Cash", "Dinero.", 2, "", false);
            var head = 销售.单据头(order.OrderID);
            Assert.Equal(("已结账", 18.0, 18.0, "sin hielo"), (head.状态, head.合计, head.已收款, head.备注));
            Assert.Equal("Dinero.", MsSQL.SQL_quiry1("select PayMode from Orders where OrderID=" + id));
        }

        [Fact]
        public void Daily_list_and_totals_follow_date_range_status_and_keyword()
        {
            Db.New();
            string today = DateTime.Today.ToString("yyyy-MM-dd");
            Db.Exec("insert into Customers (CompanyName) values (N'Bar Roma')");
            // Two orders fall on today and one on yesterday. The open order has 10 - 4 = 6 unpaid
            // and is the only one linked to Bar Roma, so the keyword totals cover just it.
            Db.Exec($"insert into Orders (OrderDate, CustomerID, Status, SubTotal, Receivd) values ('{today} 09:00:00', 1, N'服务中', 10, 4)");
            Db.Exec($"insert into Orders (OrderDate, Status, SubTotal, Receivd) values ('{today} 18:30:00', N'已结账', 5, 5)");
            Db.Exec($"insert into Orders (OrderDate, Status, SubTotal, Receivd) values ('{DateTime.Today.AddDays(-1):yyyy-MM-dd} 12:00:00', N'服务中', 7, 0)");

            Assert.Equal(2, 报表.日报表(DateTime.Today, DateTime.Today).Count);
            Assert.Equal(3, 报表.日报表(DateTime.Today.AddDays(-1), DateTime.Today).Count);
            const string inService = " and (Orders.Status=N'服务中' or Orders.Status like N'锁定中%')";
            var open = 报表.日报表(DateTime.Today, DateTime.Today, inService).Single();
            Assert.Equal(("Bar Roma", 6.0), (open.客户名称, open.未付款));
            var total = 报表.日报表合计(DateTime.Today, DateTime.Today, " and (Customers.CompanyName like N'%roma%')").Single();
            Assert.Equal((10.0, 4.0, 6.0), (total.合计, total.已收款, total.未付款));
        }

        [Fact]
        public void Top_sellers_count_checked_out_orders_only()
        {
            Db.New();
            Db.Product("111", "Agua", 1.5);
            Db.Product("222", "Pan", 1);
            string today = DateTime.Today.ToString("yyyy-MM-dd");
            Db.Exec($"insert into Orders (OrderDate, Status, SubTotal) values ('{today} 10:00:00', N'已结账', 10)");
            Db.Exec($"insert into Orders (OrderDate, Status, SubTotal) values ('{today} 11:00:00', N'服务中', 10)");
            // Order 2 is still 服务中, so its 9 units of Agua are left out. Pan gives 5 × 1 = 5 and
            // Agua 2 × 1.5 = 3. Pan leads on both quantity and amount, so the test does not show
            // which of the two sets the order.
            Db.Exec("insert into [Order Details] (OrderID, ProductID, BarCode, UnitPrice, Quantity) values (1, 1, '111', 1.5, 2), (1, 2, '222', 1, 5), (2, 1, '111', 1.5, 9)");

            var top = 报表.销售排行(DateTime.Today, DateTime.Today);
            Assert.Equal(new[] { ("Pan", 5.0, 5.0), ("Agua", 2.0, 3.0) }, top.Select(t => (t.商品, t.销售量, t.金额)));
        }

        [Fact]
        public async System.Threading.Tasks.Task Settings_and_categories_load_and_an_unreachable_database_gives_null()
        {
            string con = Db.New();
            Db.Exec("insert into Settings (Name, TransString) values ('PhotoServer', 'http://photos.example/'), ('SupplierID', '7')");
            Db.Exec("insert into Categories (CategoryName) values (N'Bebidas'), (N'Pan')");
            Db.Exec("insert into Products (BarCode, ProductName, Picture) values ('9', 'Te', 'te9')");

            var cfgs = await S.初始化Async(con);
            Assert.Equal(("http://photos.example/", "7"), ((string)cfgs["PhotoServer"], Login.Session.SupplierID));
            // The picture URL is the PhotoServer setting, then Picture, then ".jpg".
            Assert.Equal("http://photos.example/te9.jpg", 商品.查询("Te", false).Single().图片);
            Assert.Equal(new[] { "Bebidas", "Pan" }, 其他.查询类别().Select(c => c.类别));
            Assert.Null(await S.初始化Async(@"Server=127.0.0.1,1;Database=x;user id=sa;pwd=x;Connect Timeout=2"));
        }

        [Fact]
        public void Login_accepts_the_user_and_refuses_a_wrong_password_or_server()
        {
            string con = Db.New();
            Db.User("ana", "1", true);
            Db.User("bob", "2", false);
            // Clearing the connection strings first lets the next assertions show that a
            // successful login sets MsSQL.ConnectionString to con.
            MsSQL.ConnectionString = 数据连接.con = "";

            Assert.True(Login.ChkLoginOneUser("bob", "2", con));
            // bob was created with false, so Sale_Product_Customer stays false, and ErrMsg is
            // empty after a successful login.
            Assert.Equal(("bob", false, ""), (Authoritys.EmployeName, Authoritys.Sale_Product_Customer, Login.ErrMsg));
            Assert.Equal(con, MsSQL.ConnectionString);
            Assert.False(Login.ChkLoginOneUser("ana", "9", con));
            Assert.Equal("用户名或密码错误", Login.ErrMsg);
            Assert.False(Login.ChkLoginOneUser("ana", "1", @"Server=127.0.0.1,1;Database=x;user id=sa;pwd=x;Connect Timeout=2"));
            Assert.NotEqual("", Login.ErrMsg);
        }

        [Fact]
        public async System.Threading.Tasks.Task Ticket_reaches_the_printer_and_A4_print_leaves_a_task()
        {
            string con = Db.New();
            Db.User("ana", "1", true);
            Login.ChkLoginOneUser("ana", "1", con);
            // The random suffix lets Db.Printed pick out this ticket by its product name.
            string name = "Agua " + Guid.NewGuid().ToString("N");
            Db.Product("111", name, 1.5);
            var order = 销售.新建单据();
            销售.商品下单(order.OrderID.ToString(), 4, "111", 1.5);

            Assert.Equal("", await Printer.PrintAsync("127.0.0.1", order.OrderID.ToString(), ""));
            string ticket = Db.Printed(name);
            // Each ticket line shows quantity, unit price, discount and line total, here 4 x 1.50
            // -0% = 6.00.
            Assert.Contains("单号: " + order.OrderID + "\n" + name + "\n  4 x 1.50 -0% = 6.00", ticket);
            Assert.Contains("合计: 6.00", ticket);

            await Printer.PrintA4Async(order.OrderID);
            // A4 printing is checked only through the TaskList row it leaves, with Code null and
            // Task "print=" followed by the order ID.
            Assert.Equal("print=" + order.OrderID, MsSQL.SQL_quiry1("select Task from TaskList where Code is null"));
        }
    }
}
