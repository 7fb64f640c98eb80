/*
 * A product search page that lists matching products, opens an entry page for a new or tapped
 * product, and lets a barcode scan fill the search box. The list reloads through 初始化 when the
 * search bar loses focus and each time the page appears. A scanned code only sets the search text,
 * so the list changes the next time 初始化 runs.
 */
using DORVOLIO;
using DORVOLIO.Models;
using DORVOLIO.Services;
using System;
using System.Collections.Generic;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using ZXing.Mobile;
using ZXing.Net.Mobile.Forms;

namespace renvaRio.Views
{
    public partial class ProductsPage : ContentPage
    {
        public ProductsPage()
        {
            InitializeComponent();
            searchBar.Unfocused += (object sender, FocusEventArgs e) =>
            {
                 初始化();
            };

            btnNew.Clicked += async (sender, e) =>
            {
                // A new, empty Products object serves as the entry page's binding context.
                await Navigation.PushAsync(new ProductEntryPage
                {
                    BindingContext = new Products(),
                });
            };

            listView.ItemTapped += async (sender, e) =>
            {
                if (e.Item == null)
                    return;
                // The `as` cast yields a null binding context if the tapped item is not a
                // Products.
                await Navigation.PushAsync(new ProductEntryPage
                {
                    BindingContext = e.Item as Products,
                });
            };

            btnBarcodescan.Clicked += btnBarcodescan_Clicked;
            #region 权限
            // The button is enabled only when the permission flag is true.
            btnNew.IsEnabled = Authoritys.Sale_Product_Customer;
            #endregion
        }

        async void 初始化()
        {
            // A non-null BindingContext outranks the search text, so a context of "A1" is searched
            // even when the bar shows "B2"; null search text becomes "".
            string key = BindingContext != null ? BindingContext.ToString() : searchBar.Text == null ? "" : searchBar.Text;
            // An empty key clears the list instead of running a query.
            if (key == "")
            {
                listView.ItemsSource = null;
                return;
            }
            listView.ItemsSource = await 商品.查询Async(key, App.SettingsItems.ImageSaveToDB);
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            btnNew.IsEnabled = Authoritys.Sale_Product_Customer; // the menu keeps this page across logins
            初始化();
        }

        private async void btnBarcodescan_Clicked(object sender, EventArgs e)
        {
            try
            {
                var options = new MobileBarcodeScanningOptions
                {
                    AutoRotate = false,
                    UseFrontCameraIfAvailable = false,
                    TryHarder = true,
                    PossibleFormats = new List<ZXing.BarcodeFormat> {
                        ZXing.BarcodeFormat.CODE_128,
                        ZXing.BarcodeFormat.PDF_417,
                        ZXing.BarcodeFormat.QR_CODE,
                        ZXing.BarcodeFormat.EAN_8,
                        ZXing.BarcodeFormat.EAN_13
                    }
                };

                var customOverlay = new ZXingDefaultOverlay
                {
                    TopText = "请扫描条码",
                    BottomText = "请对准红线,支持格式\r\nCode128,PDF417,QR,EAN8,EAN13."
                };

                var QRScanner = new ZXingScannerPage(options, customOverlay);

                //Open scanner in front of the current page.
                await Navigation.PushModalAsync(QRScanner);

                // The handler is attached only after the push has finished.
                QRScanner.OnScanResult += (result) =>
                {
                    App.震动();

                    //启动一个震动提示设备收到扫描结果
                    QRScanner.IsScanning = false;
                    // Page navigation and the search bar are changed on the main thread, since a
                    // scan result may arrive on another thread.
                    Device.BeginInvokeOnMainThread(() =>
                    {
                        Navigation.PopModalAsync(true);
                        // A scanned " abc123 " becomes "ABC123".
                        searchBar.Text= result.Text.ToUpper().Trim();
                    });
                };
            }
            catch (Exception ex)
            {
                await DisplayAlert("ERROR", "Opening ZXing Failed: " + ex, "OK");
            }
        }
    }
}
