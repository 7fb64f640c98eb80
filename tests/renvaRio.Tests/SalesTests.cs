using DORVOLIO.Models;
using renvaRio.Views;
using System;
using System.Collections.Generic;
using System.Linq;
using Xamarin.Forms;
using Xunit;
using static renvaRio.Tests.Shop;

namespace renvaRio.Tests
{
    public class SalesTests
    {
        static int Order(DateTime date, string status, double total, double paid, string remark = "", object client = null) =>
            Convert.ToInt32(Exec("insert into Orders (OrderDate, CustomerID, EmployeeID, Status, SubTotal, Receivd, Remark) values (@d, @c, 1, @s, @t, @p, @r) select scope_identity()",
                ("@d", date), ("@c", client ?? DBNull.Value), ("@s", status), ("@t", total), ("@p", paid), ("@r", remark)));

        static List<int> Shows(ListView list, params int[] ids) =>
            list.Rows<Order>(r => r.Select(o => o.OrderID).SequenceEqual(ids)).Select(o => o.OrderID).ToList();

        [Fact]
        public void A8_order_list_filters_by_dates_month_status_and_keyword_with_totals_and_opens_a_new_order()
        {
            Start();
            var now = DateTime.Now;
            var other = new DateTime(now.Year, now.Month == 1 ? 2 : now.Month - 1, 15);
            int open = Order(now.Date.AddHours(9), "服务中", 10, 0, "", Client("Bar Roma", "0612"));
            int paid = Order(now.Date.AddHours(10), "已结账", 20, 20, "mesa 4");
            int old = Order(other, "已结账", 7, 7);
            var page = Menu<OrdersListPage>("销售");
            var list = page.Find<ListView>("listViewOrdersList");
            var totals = page.Find<ListView>("listViewOrdersListTotal");
            var row = Shows(list, open);
            Assert.Equal(new[] { "Bar Roma", now.ToString("MM/dd/yyyy"), "服务中", "流水 " + open, "销售员 [1]ana", "发票 ", "合计 10.00", "订单 ", "" },
                list.Texts(list.Rows<Order>(r => true)[0]));
            Assert.Equal(new[] { "合计 10.00", "已收款 0.00", "未付款 10.00" }, totals.Texts(totals.Rows<OrderTotal>(r => r.Count == 1)[0]));

            page.Find<Picker>("pickerStatus").SelectedItem = "已结账";
            page.Find<Button>("btnFiter").Click();
            Shows(list, paid);
            Assert.Equal(new[] { "合计 20.00", "已收款 20.00", "未付款 0.00" }, totals.Texts(totals.Rows<OrderTotal>(r => r[0].合计 == 20)[0]));
            page.Find<Picker>("pickerStatus").SelectedItem = "全部";
            page.Find<SearchBar>("searchBar").Type("MESA");
            Shows(list, paid);
            page.Find<SearchBar>("searchBar").Type("");
            page.Find<Picker>("pickerDates").SelectedIndex = other.Month - 1;
            Assert.Equal((other.AddDays(-14), other.AddDays(-15).AddMonths(1)), (page.Find<DatePicker>("date1").Date, page.Find<DatePicker>("date2").Date));
            page.Find<Button>("btnFiter").Click();
            Shows(list, old);
            page.Find<DatePicker>("date2").Date = now.Date;
            page.Find<Button>("btnFiter").Click();
            Shows(list, old, open, paid);
            totals.Rows<OrderTotal>(r => r[0].合计 == 37);

            page.Click("新单");
            var order = (Order)Shown<OrderPage>().BindingContext;
            Assert.Equal("服务中", order.状态);
            Assert.Equal("服务中", Exec("select Status from Orders where OrderID = @o", ("@o", order.OrderID)));
        }

        [Fact]
        public void A9_plus_and_minus_change_a_line_its_footer_and_total_and_the_order_is_printed()
        {
            Start();
            string cola = "可乐" + Database.Substring(3, 8);
            Product("6901", cola, 3.5, 2);
            Menu<OrdersListPage>("销售").Click("新单");
            var page = Shown<OrderPage>();
            int id = ((Order)page.BindingContext).OrderID;
            Wait(() => page.Find<ListView>("listViewOrdersListTotal").ItemsSource != null, "the order loaded");
            page.Find<SearchBar>("searchBar").Type(cola);
            var list = page.Find<ListView>("listViewOrder");
            var line = list.Cell(list.Rows<OrderDetails>(r => r.Count == 1)[0]);
            Button plus = All(line).OfType<Button>().Single(b => b.Text == "+"), minus = All(line).OfType<Button>().Single(b => b.Text == "-");
            plus.Click();
            Wait(() => Exec("select SubTotal from Orders where OrderID = @o", ("@o", id)) is decimal t && t == 7, "the line of 2");
            plus.Click();
            Wait(() => Exec("select SubTotal from Orders where OrderID = @o", ("@o", id)) is decimal t && t == 14, "the line of 4");
            minus.Click();
            Wait(() => Exec("select SubTotal from Orders where OrderID = @o", ("@o", id)) is decimal t && t == 7, "the line of 2 again");
            Assert.Equal("数量 2", line.Find<Label>("qty").Text);
            var foot = page.Find<ListView>("listViewOrdersListTotal");
            Assert.Equal(new[] { "数量 2", "包数 1", "合计 7.00" }, foot.Texts(foot.Rows<OrderFoots>(r => r[0].合计 == 7)[0]));
            Assert.Contains("合计 7.00", Labels(page.Find<Grid>("orderInfoBox")));

            page.Click("更多");
            page.Find<Button>("btnPrint").Click();
            string ticket = Printed(cola);
            Assert.Contains($"单号: {id}\n{cola}\n  2 x 3.50 -0% = 7.00\n合计: 7.00\n", ticket);
            page.Find<Button>("btnPrintA4").Click();
            Wait(() => Exec("select Task from TaskList") as string == "print=" + id, "the A4 print task");
        }
    }
}
