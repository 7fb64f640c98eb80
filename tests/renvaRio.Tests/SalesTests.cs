/*
 * Drives the sales pages of a freshly started app: the order list and its filters, the lines of an
 * order, a product's prices, finishing an order and the day report. Each test calls Start for a
 * new database and app, seeds rows with Exec, Product, Client and the local Order helper, and then
 * acts through Menu, Find, Click, Type and Tap. Checks read both what a page shows, through Texts,
 * Labels and Dialog, and what the database holds, through Exec and Lines. Pages work
 * asynchronously, so results are polled with Wait.
 */
using DORVOLIO.Models;
using renvaRio.Views;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Xamarin.Forms;
using Xunit;
using static renvaRio.Tests.Shop;

namespace renvaRio.Tests
{
    public class SalesTests
    {
        /// <summary>
        /// Inserts an order for employee 1 and returns its id from scope_identity(). With no client
        /// the parameter is DBNull.Value, because AddWithValue with a null value leaves the
        /// parameter unsent and the command fails.
        /// </summary>
        static int Order(DateTime date, string status, double total, double paid, string remark = "", object client = null) =>
            Convert.ToInt32(Exec("insert into Orders (OrderDate, CustomerID, EmployeeID, Status, SubTotal, Receivd, Remark) values (@d, @c, 1, @s, @t, @p, @r) select scope_identity()",
                ("@d", date), ("@c", client ?? DBNull.Value), ("@s", status), ("@t", total), ("@p", paid), ("@r", remark)));

        /// <summary>
        /// Waits until the list's order ids equal ids in exactly that order, and fails through Wait
        /// if they never do.
        /// </summary>
        static List<int> Shows(ListView list, params int[] ids) =>
            list.Rows<Order>(r => r.Select(o => o.OrderID).SequenceEqual(ids)).Select(o => o.OrderID).ToList();

        [Fact]
        public void A8_order_list_filters_by_dates_month_status_and_keyword_with_totals_and_opens_a_new_order()
        {
            Start();
            var now = DateTime.Now;
            // The date is day 15 of the previous month, or of February when the current month is
            // January. This keeps the order in the current year, so the 1 January to 31 December
            // range set later still takes it in.
            var other = new DateTime(now.Year, now.Month == 1 ? 2 : now.Month - 1, 15);
            int open = Order(now.Date.AddHours(9), "服务中", 10, 0, "", Client("Bar Roma", "0612"));
            int paid = Order(now.Date.AddHours(10), "已结账", 20, 20, "mesa 4");
            int old = Order(other, "已结账", 7, 7);
            var page = Menu<OrdersListPage>("销售");
            var list = page.Find<ListView>("listViewOrdersList");
            var totals = page.Find<ListView>("listViewOrdersListTotal");
            // Only the open order is listed at first, although the paid one is also dated today,
            // so the list's starting filter leaves out the 已结账 status.
            Shows(list, open);
            Assert.Equal(new[] { "Bar Roma", now.ToString("MM/dd/yyyy"), "服务中", "流水 " + open, "销售员 [1]ana", "发票 ", "合计 10.00", "订单 ", "" },
                list.Texts(list.Rows<Order>(r => true)[0]));
            // 未付款 is the total less what was received: 10 minus 0 gives 10.00.
            Assert.Equal(new[] { "合计 10.00", "已收款 0.00", "未付款 10.00" }, totals.Texts(totals.Rows<OrderTotal>(r => r.Count == 1)[0]));

            page.Find<Picker>("pickerStatus").SelectedItem = "已结账";
            page.Find<Button>("btnFiter").Click();
            Shows(list, paid);
            Assert.Equal(new[] { "合计 20.00", "已收款 20.00", "未付款 0.00" }, totals.Texts(totals.Rows<OrderTotal>(r => r[0].合计 == 20)[0]));
            page.Find<Picker>("pickerStatus").SelectedItem = "全部";
            page.Find<Button>("btnFiter").Click();
            Shows(list, open, paid);
            page.Find<SearchBar>("searchBar").Type("MESA");
            Shows(list, paid);
            page.Find<SearchBar>("searchBar").Type("");
            Shows(list, open, paid);
            // Choosing a month by index (0 for January) moves date1 to that month's first day.
            // other is the 15th, so 14 days back lands on day 1.
            page.Find<Picker>("pickerDates").SelectedIndex = other.Month - 1;
            Assert.Equal((other.AddDays(-14), other.AddDays(-15).AddMonths(1)), (page.Find<DatePicker>("date1").Date, page.Find<DatePicker>("date2").Date));
            // Index 12 is the entry after the twelve months. The assertion shows it leaves date1
            // where the month choice put it.
            page.Find<Picker>("pickerDates").SelectedIndex = 12;
            Assert.Equal(other.AddDays(-14), page.Find<DatePicker>("date1").Date);
            page.Find<Button>("btnFiter").Click();
            Shows(list, old);
            page.Find<DatePicker>("date1").Date = new DateTime(now.Year, 1, 1);
            page.Find<DatePicker>("date2").Date = new DateTime(now.Year, 12, 31);
            page.Find<Button>("btnFiter").Click();
            // Rows come in date order. In January, other falls in February, after today, so the
            // older order comes last instead of first.
            Shows(list, other < now ? new[] { old, open, paid } : new[] { open, paid, old });
            // The three orders total 10 + 20 + 7 = 37.
            totals.Rows<OrderTotal>(r => r[0].合计 == 37);

            // A new order is written to the database at once, already in status 服務中, before any
            // line is added.
            page.Click("新单");
            var order = (Order)Shown<OrderPage>().BindingContext;
            Assert.Equal("服务中", order.状态);
            Assert.Equal("服务中", Exec("select Status from Orders where OrderID = @o", ("@o", order.OrderID)));
        }

        [Fact]
        public void A9_plus_and_minus_change_a_line_its_footer_and_total_and_the_order_is_printed()
        {
            Start();
            // Database is rv_ followed by 32 hex digits, so characters 3 to 10 give the product a
            // name of its own. The printer folder is shared by all tests, and Printed(cola) then
            // matches only this test's job.
            string cola = "可乐" + Database.Substring(3, 8);
            // The product is sold in packs of 2 at 3.50, so each plus adds 2 to the line: 7, then
            // 14, and minus brings it back to 7.
            Product("6901", cola, 3.5, 2);
            Menu<OrdersListPage>("销售").Click("新单");
            var page = Shown<OrderPage>();
            int id = ((Order)page.BindingContext).OrderID;
            // The footer list is filled only once the order has loaded, so the search waits for
            // that.
            Wait(() => page.Find<ListView>("listViewOrdersListTotal").ItemsSource != null, "the order loaded");
            page.Find<SearchBar>("searchBar").Type(cola);
            var list = page.Find<ListView>("listViewOrder");
            var line = list.Cell(list.Rows<OrderDetails>(r => r.Count == 1)[0]);
            Button plus = All(line).OfType<Button>().Single(b => b.Text == "+"), minus = All(line).OfType<Button>().Single(b => b.Text == "-");
            plus.Click();
            // SubTotal comes back as a decimal. The pattern fails on anything else, including null
            // before the first save.
            Wait(() => Exec("select SubTotal from Orders where OrderID = @o", ("@o", id)) is decimal t && t == 7, "the line of 2");
            plus.Click();
            Wait(() => Exec("select SubTotal from Orders where OrderID = @o", ("@o", id)) is decimal t && t == 14, "the line of 4");
            minus.Click();
            Wait(() => Exec("select SubTotal from Orders where OrderID = @o", ("@o", id)) is decimal t && t == 7, "the line of 2 again");
            Assert.Equal("数量 2", line.Find<Label>("qty").Text);
            var foot = page.Find<ListView>("listViewOrdersListTotal");
            // 包数 1 counts packs: 2 items in packs of 2.
            Assert.Equal(new[] { "数量 2", "包数 1", "合计 7.00" }, foot.Texts(foot.Rows<OrderFoots>(r => r[0].合计 == 7)[0]));
            Assert.Contains("合计 7.00", Labels(page.Find<Grid>("orderInfoBox")));

            page.Click("更多");
            page.Find<Button>("btnPrint").Click();
            string ticket = Printed(cola);
            // The receipt lists quantity times price, the discount and the line total (2 x 3.50
            // -0% = 7.00), then the order's total.
            Assert.Contains($"单号: {id}\n{cola}\n  2 x 3.50 -0% = 7.00\n合计: 7.00\n", ticket);
            page.Find<Button>("btnPrintA4").Click();
            // The A4 print is not a printer job. It shows up as a TaskList row reading print=
            // followed by the order id.
            Wait(() => Exec("select Task from TaskList") as string == "print=" + id, "the A4 print task");

            Exec("update [Order Details] set Quantity = 1 where OrderID = @o", ("@o", id)); // below its pack of 2
            page.Find<Button>("btnRefresh").Click();
            All(list.Cell(list.Rows<OrderDetails>(r => r.Count == 1 && r[0].数量 == 1)[0])).OfType<Button>().Single(b => b.Text == "-").Click();
            // Lines returns an empty string when no row of the order remains, so the line is
            // removed rather than kept at zero or a negative quantity.
            Wait(() => Lines(id) == "", "the line taken to zero, not below");
        }

        /// <summary>An order of today in service with 2 of the product at 3.50, opened from the order list.</summary>
        static OrderPage OpenOrder(out int id)
        {
            Start();
            // Shop.Product also stores UnitPrice2 as twice the price, 7.00, which is the second
            // price the entry page offers.
            Product("6901", "可乐", 3.5);
            id = Order(DateTime.Now, "服务中", 0, 0);
            // The line is inserted directly with ProductID 1, the first product of a fresh
            // database, while the order's SubTotal stays 0. The order finished in A11 still ends
            // at 7.00.
            Exec("insert into [Order Details] (OrderID, ProductID, BarCode, ProductName, UnitPrice, Quantity) values (@o, 1, '6901', N'可乐', 3.5, 2)", ("@o", id));
            var list = Menu<OrdersListPage>("销售").Find<ListView>("listViewOrdersList");
            list.Tap(list.Rows<Order>(r => r.Count == 1)[0]);
            var page = Shown<OrderPage>();
            Wait(() => page.Find<ListView>("listViewOrdersListTotal").ItemsSource != null, "the order loaded");
            return page;
        }

        /// <summary>
        /// Describes each line of the order as quantity x price - discount, so 2 at 3.50 with no
        /// discount gives 2x3.5-0. It joins them sorted, so row order does not matter. An order
        /// without lines gives an empty string.
        /// </summary>
        static string Lines(int id)
        {
            using (var con = new System.Data.SqlClient.SqlConnection(Connection))
            using (var cmd = new System.Data.SqlClient.SqlCommand("select Quantity, UnitPrice, Discount from [Order Details] where OrderID = " + id, con))
            {
                con.Open();
                var lines = new List<string>();
                using (var r = cmd.ExecuteReader())
                    while (r.Read()) lines.Add($"{r[0]}x{Convert.ToDouble(r[1])}-{r[2]}");
                return string.Join(" ", lines.OrderBy(l => l));
            }
        }

        [Fact]
        public void A10_a_line_keeps_its_price_opens_a_new_line_with_discount_or_takes_a_price_of_its_own()
        {
            var page = OpenOrder(out int id);
            var lines = page.Find<ListView>("listViewOrder");
            lines.Tap(lines.Rows<OrderDetails>(r => r.Count == 1)[0]);
            var entry = Shown<OrdersProductEntryPage>();
            var price = entry.Find<Picker>("pickerPrice");
            // The picker lists UnitPrice 3.50, UnitPrice2 7.00, three more prices that read 0.00
            // here, and 自定价格 for a typed price.
            Assert.Equal(new[] { "3.50", "7.00", "0.00", "0.00", "0.00", "自定价格" }, price.ItemsSource.Cast<string>());

            // An answer must be queued before the action that opens its dialog. Choosing 保持原价格
            // sets the picker back to the line's 3.50.
            renvaRio.Host.Phone.Answers.Enqueue("保持原价格");
            price.SelectedItem = "7.00";
            Assert.Equal("如何使用新价格(7.00)? [改为选定价格|保持原价格|新开一行]", Dialog("如何使用新价格"));
            Assert.Equal("3.50", price.SelectedItem);

            renvaRio.Host.Phone.Answers.Enqueue("新开一行");
            price.SelectedItem = "7.00";
            // 新开一行 starts a new line at quantity 0. The first plus makes it 1 at 7.00 with the 10
            // discount, while the old line stays.
            Assert.Equal("0", entry.Find<Editor>("qty").Text);
            entry.Find<Editor>("pickerDiscount").Type("10");
            Button plus = All(entry).OfType<Button>().Single(b => b.Text == "+"), minus = All(entry).OfType<Button>().Single(b => b.Text == "-");
            plus.Click();
            Wait(() => Lines(id) == "1x7-10 2x3.5-0", "the new line");
            plus.Click();
            Wait(() => Lines(id) == "2x3.5-0 2x7-10", "the new line of 2");
            minus.Click();
            // 2 x 3.50 plus 1 x 7.00 less 10% gives 7 + 6.3 = 13.3.
            Wait(() => Exec("select SubTotal from Orders where OrderID = @o", ("@o", id)) is decimal t && t == 13.3m && Lines(id) == "1x7-10 2x3.5-0", "the total");

            Exec("update [Order Details] set Quantity = 1000 where UnitPrice = 7");
            // Picking 3.50 first makes the later choice of 7.00 a change again, since setting a
            // picker to the item it already holds raises no change.
            price.SelectedItem = "3.50";
            renvaRio.Host.Phone.Answers.Enqueue("切换到存在的数量");
            price.SelectedItem = "7.00";
            // 切换到存在的数量 moves to the existing 7.00 line, so the quantity editor shows its 1000 and
            // plus makes 1001.
            Wait(() => entry.Find<Editor>("qty").Text == "1000", "the quantity at 7.00");
            plus.Click();
            Wait(() => Lines(id) == "1001x7-10 2x3.5-0", "the line of 1001");

            var culture = CultureInfo.CurrentCulture;
            CultureInfo.CurrentCulture = new CultureInfo("de-DE"); // a phone that writes 4,2
            // The first answer is the typed price in that culture's format. The second is the
            // choice of how to apply it.
            renvaRio.Host.Phone.Answers.Enqueue("4,2");
            renvaRio.Host.Phone.Answers.Enqueue("改为选定价格");
            price.SelectedItem = "自定价格";
            Dialog("自定价格");
            Assert.Same(page, Shown<OrderPage>());
            // The culture is restored before Lines, whose number formatting follows the current
            // culture and would otherwise write 4,2.
            CultureInfo.CurrentCulture = culture;
            Assert.Equal("1001x7-10 2x4.2-0", Lines(id));
        }

        [Fact]
        public void A11_finishing_saves_the_remark_and_checks_the_order_out()
        {
            // PopAsync is not awaited. Shown then waits for the order list, and tapping the order
            // builds a new OrderPage.
            OpenOrder(out int id).Navigation.PopAsync();
            var list = Shown<OrdersListPage>().Find<ListView>("listViewOrdersList");
            list.Tap(list.Rows<Order>(r => r.Count == 1)[0]); // the order again, on a new page
            var page = Shown<OrderPage>();
            page.Click("更多");
            // btnComfir opens OrderFinPage. Saving the remark there returns to this same page,
            // shows the remark and stores it in Orders.Remark.
            page.Find<Button>("btnComfir").Click();
            var fin = Shown<OrderFinPage>();
            fin.Find<Entry>("Remark").Type("外卖");
            fin.Find<Button>("SaveRemark").Click();
            Assert.Same(page, Shown<OrderPage>());
            Wait(() => Labels(page.Find<Grid>("orderInfoBox")).Contains("外卖"), "the remark shown");
            Assert.Equal("外卖", Exec("select Remark from Orders where OrderID = @o", ("@o", id)));

            page.Find<Button>("btnComfir").Click();
            // The answer is queued before FinishOrder, so the 确认出单 dialog is answered with going
            // back to the list.
            renvaRio.Host.Phone.Answers.Enqueue("返回单据列表");
            Shown<OrderFinPage>().Find<Button>("FinishOrder").Click();
            Assert.Equal($"确认出单 : {id} [返回单据列表|停留本页]", Dialog("确认出单"));
            Shown<OrdersListPage>();
            Assert.Single(Dialogs, d => d.StartsWith("确认出单"));
            // Finishing sets 已结账, records the full 7.00 (2 x 3.50) as received and keeps the
            // remark.
            Assert.Equal("已结账|7.00|7.00|外卖", Exec("select Status + '|' + cast(SubTotal as nvarchar(9)) + '|' + cast(Receivd as nvarchar(9)) + '|' + Remark from Orders where OrderID = @o", ("@o", id)));
        }

        [Fact]
        public void A12_report_shows_the_orders_and_totals_of_a_date_range_and_opens_one()
        {
            Start();
            int today = Order(DateTime.Now, "服务中", 10, 0);
            int before = Order(DateTime.Now.AddDays(-3), "已结账", 20, 20, "mesa 4");
            var page = Menu<ReportDay>("报表");
            var list = page.Find<ListView>("listViewOrdersList");
            // Unlike the order list, the report's default range of today includes the open order.
            Shows(list, today);
            // Moving date1 five days back takes in the order from three days ago, and rows come
            // oldest first.
            page.Find<DatePicker>("date1").Date = DateTime.Today.AddDays(-5);
            page.Find<Button>("btnFiter").Click();
            Shows(list, before, today);
            var totals = page.Find<ListView>("listViewOrdersListTotal");
            Assert.Equal(new[] { "合计 30.00", "已收款 20.00", "未付款 10.00" }, totals.Texts(totals.Rows<OrderTotal>(r => r[0].合计 == 30)[0]));
            var row = list.Rows<Order>(r => true)[0];
            // The report row lays out its labels differently from the order list: date, status,
            // total, salesman, remark, and ID with the order's id.
            Assert.Equal(new[] { DateTime.Now.AddDays(-3).ToString("MM/dd/yyyy"), "已结账", "合计 20.00", "", "销售员 [1]ana", "mesa 4", "ID " + before, "F ", "A " }, list.Texts(row));
            list.Tap(row);
            Assert.Equal(before, ((Order)Shown<OrderPage>().BindingContext).OrderID);
        }
    }
}
