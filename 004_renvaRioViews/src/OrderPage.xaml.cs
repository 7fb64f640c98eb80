/*
 * Shows one order's lines and footer totals, and lets the user filter them by text or barcode,
 * change line quantities, print, open the client page and move on to the confirmation page.
 * OnAppearing takes the Order from BindingContext into ContextOrder and New_OrderID, then calls
 * 初始化, which reads that same BindingContext. Quantity buttons save each change at once, recompute
 * the order totals and rebind the header. MessagingCenter messages from ClientEntryPage and
 * OrderFinPage update the header of this page after those pages act.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using Xamarin.Forms;
using DORVOLIO;
using DORVOLIO.Models;

namespace renvaRio.Views
{
    public partial class OrderPage : ContentPage, INotifyPropertyChanged
    {
        /// <summary>
        /// Copied from ContextOrder.OrderID in OnAppearing; printing, loading and saving lines all
        /// key on it.
        /// </summary>
        public int New_OrderID;
        /// <summary>
        /// Holds the rows from the last 初始化 call; PressMeButton_Clicked indexes it by the button's
        /// CommandParameter, so that number must match the row's position here.
        /// </summary>
        private List<OrderDetails> OrderItems;
        private Order ContextOrder;

        public OrderPage()
        {
            InitializeComponent();

            // Leaving the search bar reloads the lines, filtered by its current text.
            searchBar.Unfocused += (sender, e) =>
            {
                初始化();
            };

            btnClient.Clicked += async (sender, e) => await Navigation.PushAsync(new ClientsPage() { BindingContext = ContextOrder.客户ID });

            btnPrint.Clicked += async (sender, e) =>
            {
                await DORVOLIO.Services.Printer.PrintAsync("", New_OrderID.ToString(), "");
            };

            btnPrintA4.Clicked += async (sender, e) =>
            {
                await DORVOLIO.Services.Printer.PrintA4Async(New_OrderID);
            };

            btnRefresh.Clicked += (sender, e) =>
            {
                初始化();
            };

            // Opens the entry page for the tapped line, with that OrderDetails as its binding
            // context.
            listViewOrder.ItemTapped += async (sender, e) =>
            {
                if (e.Item != null) await Navigation.PushAsync(new OrdersProductEntryPage()
                {
                    BindingContext = e.Item as OrderDetails
                });
            };

            btnComfir.Clicked += (sender, e) =>
            {
                确认单据();
            };

            btnOrderInfo.Clicked += (sender, e) =>
            {
                orderInfoBox.IsVisible = !orderInfoBox.IsVisible;
                // Focus is moved only when the box has just been shown.
                if (orderInfoBox.IsVisible) orderInfoBox.Focus();
            };

            btnBarcodescan.Clicked += btnBarcodescan_Clicked;

            // The int sent with "SelectClient" is written to this order's CustomerID. It is then
            // set as both client fields and the title, and BindingContext is assigned again so the
            // header shows the change.
            MessagingCenter.Subscribe<ClientEntryPage, int>(this, "SelectClient", async (sender, arg) =>
            {
                if (Parent == null) return; // the page of an order closed before, still subscribed
                await DORVOLIO.S.SQL_quiry1A($"Update Orders set CustomerID={arg} where OrderID={ContextOrder.OrderID}",false,false);
                ContextOrder.客户ID = arg.ToString();
                ContextOrder.客户名称 = arg.ToString();
                this.Title = ContextOrder.客户名称;
                this.BindingContext = ContextOrder;
                OnPropertyChanged();
            });

            // Reloads the header by OrderID. If the first dialog button is chosen, the alert
            // returns true and the page pops back.
            MessagingCenter.Subscribe<OrderFinPage, int>(this, "FinOrders", async (sender, arg) =>
            {
                if (Parent == null) return;
                orderInfoBox.IsVisible = true;
                this.BindingContext = DORVOLIO.Services.销售.单据头(ContextOrder.OrderID);
                if (await DisplayAlert("确认出单 ", $"{arg}", "返回单据列表", "停留本页")) await Navigation.PopAsync();
            });

            // Same header reload as "FinOrders", but without the dialog.
            MessagingCenter.Subscribe<OrderFinPage, int>(this, "Refresh", (sender, arg) =>
            {
                if (Parent == null) return;
                orderInfoBox.IsVisible = true;
                this.BindingContext = DORVOLIO.Services.销售.单据头(ContextOrder.OrderID);
            });
            
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            // BindingContext must already be an Order here, or the cast throws.
            ContextOrder = (Order)this.BindingContext;  
            // Set before 初始化, which queries by New_OrderID.
            New_OrderID = ContextOrder.OrderID;                      
            初始化();
            this.Title = ContextOrder.客户名称;
        }

        private async void 初始化()
        {
            // Lines are editable only when the status equals "服务中" exactly or starts with "锁定中",
            // compared ignoring case.
            bool EditAble = (((Order)BindingContext).状态.Equals("服务中")|| ((Order)BindingContext).状态.StartsWith("锁定中", StringComparison.OrdinalIgnoreCase));
            // A null search text is sent as an empty filter.
            OrderItems = await DORVOLIO.Services.销售.查询商品Async(searchBar.Text == null ? "" : searchBar.Text, New_OrderID, EditAble, App.SettingsItems.ImageSaveToDB);
            listViewOrder.ItemsSource = OrderItems;
            listViewOrdersListTotal.ItemsSource = await DORVOLIO.Services.报表.单据票脚Async(New_OrderID);
        }

        private async void 确认单据()
        {
            // The confirmation page shares this page's Order; its results come back through the
            // "FinOrders" and "Refresh" messages.
            await Navigation.PushAsync(new OrderFinPage()
            {
                BindingContext = this.BindingContext
            });
        }
        async void PressMeButton_Pressed(object sender, EventArgs e)
        {
            // Each press turns the button a further 45 degrees over 100 ms.
            await (sender as Button).RelRotateTo(45, 100);

        }

        private async void PressMeButton_Clicked(object sender, EventArgs e)
        {
            var btn = (Button)sender;
            int indexOrder = int.Parse(btn.CommandParameter.ToString());
            
            // The quantity is read from the sibling label "qty", whose text has the form "数量 N";
            // "数量 12" gives 12.
            var tLabel = (Label)btn.Parent.FindByName("qty");

            int tQty = int.Parse(tLabel.Text.Replace("数量 ", ""));
            int step = OrderItems[indexOrder].QuantityPerUnit;
            double price = OrderItems[indexOrder].价格;
            string code = OrderItems[indexOrder].条码;
           
            // Any other button text leaves the quantity unchanged, but the line is still saved
            // below.
            switch (btn.Text)
            {
                case "-":
                    // At zero, "-" returns before anything is saved. Otherwise quantity moves by
                    // one QuantityPerUnit pack, e.g. step 6 takes 12 to 6, and stops at zero (4 to 0).
                    if (tQty == 0) return;
                    tQty -= Math.Min(step, tQty);
                    break;
                case "+":
                    // Adds one pack, e.g. step 6 takes 12 to 18.
                    tQty += step;
                    break;
            }
            tLabel.Text = "数量 " + tQty.ToString();
            // The label and the in-memory row change first, so the screen shows the new quantity
            // while the save runs.
            OrderItems[indexOrder].数量 = tQty;  

            // Saves the line by barcode at its listed price, then 单据合计 recomputes the order totals
            // into ContextOrder.
            await DORVOLIO.Services.销售.商品下单Async(New_OrderID.ToString(), tQty, code, price, "");
            ContextOrder = DORVOLIO.Services.销售.单据合计(New_OrderID.ToString(), ContextOrder);
            BindingContext = null; // 单据合计 returns the same Order, and setting it again would not rebind the header
            BindingContext = ContextOrder;
            // The footer totals are fetched again after the line was saved.
            listViewOrdersListTotal.ItemsSource = await DORVOLIO.Services.报表.单据票脚Async(New_OrderID);           
            await DORVOLIO.Services.销售.FinOrdersAsync(New_OrderID, false);
            OnPropertyChanged();

        }
        async void btnBarcodescan_Clicked(object sender, EventArgs e)
        {
            ZXing.Net.Mobile.Forms.ZXingScannerPage QRScanner;
            try
            {
                // Scanning uses the back camera and these five formats only.
                var options = new ZXing.Mobile.MobileBarcodeScanningOptions
                {
                    AutoRotate = false,
                    UseFrontCameraIfAvailable = false,
                    PossibleFormats = new List<ZXing.BarcodeFormat>
                    {
                        ZXing.BarcodeFormat.CODE_128,
                        ZXing.BarcodeFormat.PDF_417,
                        ZXing.BarcodeFormat.QR_CODE,
                        ZXing.BarcodeFormat.EAN_8,
                        ZXing.BarcodeFormat.EAN_13,
                    },
                    TryHarder = true
                };
                
                var overlay = new ZXing.Net.Mobile.Forms.ZXingDefaultOverlay
                {
                    TopText = "请扫描条码",
                    BottomText = "请对准红线,支持格式\r\nCode128,PDF417,QR,EAN8,EAN13."
                };

                QRScanner = new ZXing.Net.Mobile.Forms.ZXingScannerPage(options, overlay);

                await Navigation.PushModalAsync(QRScanner);

                QRScanner.OnScanResult += (result) =>
                {
                    // On a result the device vibrates and scanning stops. The scanner is then
                    // closed on the main thread, and the text goes into the search bar upper-cased
                    // and trimmed, e.g. " ab12 " becomes "AB12".
                    App.震动();
                    QRScanner.IsScanning = false;
                    Device.BeginInvokeOnMainThread(() =>
                    {
                        Navigation.PopModalAsync(true);
                        searchBar.Text = result.Text.ToUpper().Trim();
                    });
                };

            }
            catch (Exception ex)
            {
                // The alert shows the full exception text.
                await DisplayAlert("ERROR", "Opening ZXing Failed: " + ex, "OK");
            }
        }
    }
}
