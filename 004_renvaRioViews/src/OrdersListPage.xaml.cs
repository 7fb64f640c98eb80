/*
 * Shows the orders between two picked dates, filtered by a search keyword and a status picker,
 * with a second list for their totals. 初始化 turns the controls into SQL condition fragments and
 * fills both lists from 报表. It runs on page appear, when the search bar loses focus and when
 * btnFiter is clicked. The month picker only sets the dates and does not reload. New and tapped
 * orders open in OrderPage as its BindingContext.
 */
using DORVOLIO;
using DORVOLIO.Models;
using DORVOLIO.Services;
using System;
using System.Diagnostics;
using Xamarin.Essentials;
using Xamarin.Forms;

namespace renvaRio.Views
{
    public partial class OrdersListPage : ContentPage
    {
        public OrdersListPage()
        {
            InitializeComponent();
            Console.WriteLine($"\r\n***初始化OrdersListPage InitializeComponent 耗时:{App.swpub.ElapsedMilliseconds}毫秒");
            // Both dates start at today, so the first load shows today's orders.
            date1.Date = DateTime.Now;
            date2.Date = DateTime.Now;
            Console.WriteLine($"\r\n***初始化OrdersListPage耗时:{App.swpub.ElapsedMilliseconds}毫秒");
            searchBar.Unfocused += (sender, e) => 初始化();
            btnNew.Clicked += async (sender, e) =>
            {
                await Navigation.PushAsync(new OrderPage() { BindingContext = 销售.新建单据() });
            };
            listViewOrdersList.ItemTapped += async (sender, e) =>
            {
                if (e.Item != null)
                {
                    await Navigation.PushAsync(new OrderPage() { BindingContext = e.Item as Order});
                }
            };
            pickerDates.SelectedIndexChanged += (sender, e) => 
            {
                // Only the twelve months set the range; the entries after them have no month.
                if (pickerDates.SelectedIndex > 11) return;
                // For index 1 this gives February 1 of the current year; AddMonths(1).AddDays(-1)
                // then yields the month's last day (28 or 29).
                var dt = new DateTime(DateTime.Now.Year, pickerDates.SelectedIndex + 1, 1);
                var dt2 = dt.AddMonths(1).AddDays(-1);
                date1.Date = dt;
                date2.Date = dt2;
            };
            btnFiter.Clicked += (sender, e) => 初始化();
        }
        protected override void OnAppearing()
        {
            base.OnAppearing();
            初始化();
        }
        async void 初始化()
        {
            Stopwatch sw = new Stopwatch();
            sw.Start();
            string 状态 = "";
            if (pickerStatus.SelectedItem == null || pickerStatus.SelectedItem.ToString() == "")
            {
                // With no status chosen, the list is limited to these two statuses.
                状态 = " and (Orders.Status=N'服务中' or Orders.Status like N'锁定中%')";
            }
            else
            {
                状态 = pickerStatus.SelectedItem.ToString();
                switch (状态)
                {
                    case "全部":
                        状态 = "";
                        break;
                    case "网络订单":
                        状态 = " and (Orders.Status=N'服务中')";
                        break;
                    case "新网络订单":
                        状态 = " and (Orders.Status=N'服务中')";
                        break;
                    default:
                        // Other items are cut to their first three characters and used as a LIKE
                        // prefix; a five-character item becomes its first three followed by %.
                        if (状态.Length > 3) { 状态= 状态.Substring(0, 3); }
                        状态 = " and (Orders.Status like N'" + 状态 + "%')";
                        break;
                }
            }
            // Doubling single quotes keeps the keyword inside the SQL literals. Null text adds no
            // keyword condition.
            var 关键字 = searchBar.Text?.Replace("'", "''");
            var 查询条件 = 关键字 == null ? "" :
                $" and (\r\nCustomers.CompanyName like N'%{关键字}%' or \r\nCustomers.Phone like N'%{关键字}%' or \r\nCustomers.TaxNumber like N'%{关键字}%' or \r\nCustomers.VIPID like N'%{关键字}%' or \r\nOrders.OrderID like '%{关键字}%' or \r\nOrders.AlbaranID like '%{关键字}%' or \r\nOrders.FacturaID like '%{关键字}%' or \r\nOrders.Remark like N'%{关键字}%' or \r\nOrders.ShipAddress like N'%{关键字}%' or \r\nConfig.UserID like '%{关键字}%' \r\n)";
            // Both fragments begin with " and" or are empty, so they can be joined directly. The
            // totals call reuses the same filter, so its figures match the list.
            listViewOrdersList.ItemsSource = await 报表.日报表Async(date1.Date, date2.Date, 查询条件 + 状态," ORDER BY Orders.OrderDate,Orders.OrderID");
            listViewOrdersListTotal.ItemsSource = await 报表.日报表合计Async(date1.Date, date2.Date, 查询条件 + 状态, "");
            sw.Stop();
            Console.WriteLine($"\r\n*** async 初始化 OrdersListPage  耗时:{sw.ElapsedMilliseconds}毫秒");
        }
    }
}
