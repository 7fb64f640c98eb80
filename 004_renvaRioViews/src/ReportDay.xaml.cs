/*
 * Shows a day report: two date pickers set the range, and 初始化 loads the matching order rows and a
 * totals row from DORVOLIO.Services.报表 into two list views. The constructor sets both dates to now
 * and calls 初始化 once. It then wires the search bar, refresh and filter buttons to reload. Picking
 * an order pushes an OrderPage bound to that Order.
 */
using System;
using System.Diagnostics;

using Xamarin.Forms;
using DORVOLIO.Models;

namespace renvaRio.Views
{
    public partial class ReportDay : ContentPage
    {
        public ReportDay()
        {
            InitializeComponent();
            Console.WriteLine($"\r\n***初始化OrdersListPage InitializeComponent 耗时:{App.swpub.ElapsedMilliseconds}毫秒");

            // Both dates start at now, so the first load covers the current day.
            date1.Date = DateTime.Now;
            date2.Date = DateTime.Now;

            初始化();
            Console.WriteLine($"\r\n***初始化OrdersListPage耗时:{App.swpub.ElapsedMilliseconds}毫秒");

            // Leaving the search bar reloads, though 初始化 never reads the bar's text.
            searchBar.Unfocused += (sender, e) =>
            {
                初始化();
            };

            btnSearch.Clicked += (sender, e) =>
            {
                searchBar.IsVisible = !searchBar.IsVisible;

                if (searchBar.IsVisible)
                {
                    searchBar.Focus();
                }
            };

            listViewOrdersList.ItemSelected += async (sender, e) =>
            {
                // A cleared selection arrives as null and is skipped.
                if (e.SelectedItem != null)
                {
                    await Navigation.PushAsync(new OrderPage()
                    {
                        BindingContext = e.SelectedItem as Order
                    })
                    ;
                }
            };

            btnRefresh.Clicked += (sender, e) =>
            {
                初始化();
            };

            pickerDates.SelectedIndexChanged += (sender, e) =>
            {
                // Only resets both dates; nothing reloads until another trigger calls 初始化.
                date1.Date = DateTime.Now;
                date2.Date = DateTime.Now;
            };

            btnFiter.Clicked += (sender, e) =>
            {
                初始化();
            };


        }

        /// <summary>
        /// Being async void, callers can't await it, so repeated triggers may overlap; each run
        /// awaits the rows before the totals.
        /// </summary>
        private async void 初始化()
        {
            Stopwatch sw = new Stopwatch();
            sw.Start();

            string 状态 = "";

            string 查询条件 = "";
            DateTime 开始 = date1.Date, 结束 = date2.Date;

            // Rows sort by order date, then order ID.
            listViewOrdersList.ItemsSource = await DORVOLIO.Services.报表.日报表Async(开始, 结束, 查询条件+状态, $" ORDER BY Orders.OrderDate,Orders.OrderID");
            listViewOrdersListTotal.ItemsSource = await DORVOLIO.Services.报表.日报表合计Async(开始, 结束, 查询条件 + 状态, "");
            sw.Stop();

            Console.WriteLine($"\r\n*** async 初始化 OrdersListPage  耗时:{sw.ElapsedMilliseconds}毫秒");
        }


        protected override void OnAppearing()
        {
            base.OnAppearing();

            Console.WriteLine($"\r\n***初始化OrdersListPage OnAppearing 耗时:{App.swpub.ElapsedMilliseconds}毫秒");

        }
    }//** end CS
}//** end namespace
