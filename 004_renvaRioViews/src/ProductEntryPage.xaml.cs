/*
 * Provides an edit screen for a Products object that callers set as the BindingContext before the
 * page appears or is saved. Either save button passes that object to 商品.添加或更新Async and then pops
 * the page. Cancel pops without that call. A ZXing scanner page pushed modally writes the decoded
 * code into EditorBarcode. Tapping the photo takes or picks a picture: the path always goes into
 * 图片, and the stream goes into Image with UpdateImage set only when
 * App.SettingsItems.ImageSaveToDB is on. Authoritys.Sale_Product_Customer gates saving, scanning
 * and photo changes.
 */
using DORVOLIO;
using Plugin.Permissions;
using Plugin.Permissions.Abstractions;
using System;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using ZXing;
using ZXing.Mobile;
using ZXing.Net.Mobile.Forms;
using DORVOLIO.Models;
using DORVOLIO.Services;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using static renvaRio.App;

namespace renvaRio.Views
{
    public partial class ProductEntryPage : ContentPage
    {
        public ProductEntryPage()
        {
            InitializeComponent();
            // Both save buttons share one handler, so they behave the same.
            btnSave.Clicked += btnSave_Clicked;
            btnSave2.Clicked += btnSave_Clicked;
            btnCancel.Clicked += async (s, e) => await Navigation.PopAsync();
            btnBarcodescan2.Clicked += btnBarcodescan_Clicked;
            var tg = new TapGestureRecognizer();
            tg.Tapped += (s, e) => { CameraButton_Clicked(s, e); };
            PhotoImage.GestureRecognizers.Add(tg);
            // The photo tap has no IsEnabled switch, so CameraButton_Clicked checks this same flag
            // itself.
            btnSave.IsEnabled = Authoritys.Sale_Product_Customer;
            btnSave2.IsEnabled = btnSave.IsEnabled;
            btnBarcodescan2.IsEnabled = btnSave.IsEnabled;
            // ToList hands the picker a snapshot of App.类别list taken when the page is built.
            pickerCategory.ItemsSource = App.类别list.ToList();
            pickerStatus.ItemsSource = MarketingNO.状态List;
        }
        protected override void OnAppearing()
        {
            base.OnAppearing();
            // imgAsync is async void and not awaited, so OnAppearing returns before the image is
            // set.
            imgAsync();
        }
        private async void imgAsync()
        {
            await Device.InvokeOnMainThreadAsync(() =>
                 {
                     // The cast of BindingContext is unchecked. A null context reaches note.Image
                     // and throws NullReferenceException; an object of another type throws
                     // InvalidCastException.
                     Products note = (Products)this.BindingContext;
                     // The null check keeps a photo already chosen on this page from being
                     // replaced by the stored Image when the page appears again.
                     if (PhotoImage.Source == null && note.Image != null)
                     {
                         PhotoImage.Source = ImageSource.FromStream(() => note.Image);
                     }
                 });
        }
        async void btnSave_Clicked(object sender, EventArgs e)
        {
            await 商品.添加或更新Async((Products)BindingContext);
            // The page pops only after the save call completes.
            await Navigation.PopAsync();
        }
        async void btnBarcodescan_Clicked(object sender, EventArgs e)
        {
            try
            {
                var options = new ZXing.Mobile.MobileBarcodeScanningOptions
                {
                    AutoRotate = false,
                    UseFrontCameraIfAvailable = false,
                    TryHarder = true
                };
                // Only these five formats are decoded; other barcode types are ignored.
                options.PossibleFormats = new List<BarcodeFormat>
                {
                    BarcodeFormat.CODE_128,
                    BarcodeFormat.PDF_417,
                    BarcodeFormat.QR_CODE,
                    BarcodeFormat.EAN_8,
                    BarcodeFormat.EAN_13
                };
                var overlay = new ZXingDefaultOverlay
                {
                    TopText = "请扫描条码",
                    BottomText = "请对准红线,支持格式\r\nCode128,PDF417,QR,EAN8,EAN13."
                };

                var QRScanner = new ZXingScannerPage(options, overlay);
                await Navigation.PushModalAsync(QRScanner);
                // Scanning stops first so later frames do not raise more results. The modal is
                // closed and the text is written on the main thread. Example: " abc123 " becomes
                // "ABC123", since it is upper-cased and then trimmed.
                QRScanner.OnScanResult += (result) =>
                {
                    App.震动();
                    QRScanner.IsScanning = false;
                    Device.BeginInvokeOnMainThread(() =>
                    {
                        Navigation.PopModalAsync(true);
                        EditorBarcode.Text = result.Text.ToUpper().Trim();
                    });
                };
            }
            catch (Exception ex)
            {
                // The try block covers building and pushing the scanner only; the result handler
                // runs later, outside it.
                await DisplayAlert("ERROR", "Opening ZXing Failed: " + ex.ToString(), "OK");
            }
        }
        async void CameraButton_Clicked(object sender, EventArgs e)
        {
            Stream photoStream = null;
            // Without the permission the tap does nothing and shows no message.
            if (!Authoritys.Sale_Product_Customer)
                return;
            if (!Plugin.Media.CrossMedia.Current.IsCameraAvailable ||
            !Plugin.Media.CrossMedia.Current.IsTakePhotoSupported)
            {
                await DisplayAlert("没摄像头怎么破", "也许你的摄像头飘走了?", "Ok");
                return;
            }
            var storageStatus = await CrossPermissions.Current.CheckPermissionStatusAsync(Permission.Storage);
            var cameraStatus = await CrossPermissions.Current.CheckPermissionStatusAsync(Permission.Camera);
            // A request is made only if either permission is missing. Its results replace both
            // statuses, so the next check sees the outcome of the request.
            if (cameraStatus != PermissionStatus.Granted || storageStatus != PermissionStatus.Granted)
            {
                var results = await CrossPermissions.Current.RequestPermissionsAsync(new[] { Permission.Camera, Permission.Storage });
                cameraStatus = results[Permission.Camera];
                storageStatus = results[Permission.Storage];
            }
            if (cameraStatus == PermissionStatus.Granted && storageStatus == PermissionStatus.Granted)
            {
                Plugin.Media.Abstractions.MediaFile file = null;
                // Only the exact text "拍照" takes a photo. Any other result, including dismissing
                // the sheet, falls through to picking from the album.
                var selectedPicture = await DisplayActionSheet("选择图片", null, null, "拍照", "或从相册选择");

                if (selectedPicture == "拍照")
                {
                    file = await Plugin.Media.CrossMedia.Current.TakePhotoAsync(new Plugin.Media.Abstractions.StoreCameraMediaOptions()
                    {
                        SaveToAlbum = true,
                        Directory = "Foxy",
                        DefaultCamera = Plugin.Media.Abstractions.CameraDevice.Rear,//Rear(主摄像头) / Front(前摄像头)
                        PhotoSize = Plugin.Media.Abstractions.PhotoSize.Medium,//要支持一个属性PhotoSize，它的值为Full(原图), Large, Medium, Small
                        CompressionQuality = 92,
                    });
                    // A null file means nothing was captured, so the page and the product stay
                    // unchanged.
                    if (file == null)
                        return;
                    var path = file.Path; // the factory runs after the media file is disposed
                    PhotoImage.Source = ImageSource.FromStream(() => { var stream = File.OpenRead(path); photoStream = stream; return stream; });
                    // The preview reads the file by path, while this stream from the media file is
                    // what goes into Image. With ImageSaveToDB off, only the path in 图片 is kept.
                    photoStream = file.GetStream();
                    ((Products)BindingContext).图片 = file.Path;
                    if (App.SettingsItems.ImageSaveToDB)
                    {
                        ((Products)BindingContext).Image = photoStream;
                        ((Products)BindingContext).UpdateImage = true;
                    }
                    // Dispose comes after the path and stream are taken from the file.
                    file.Dispose();
                }
                else
                {
                    // This branch does the same as the camera branch but with a photo picked from
                    // the album.
                    file = await Plugin.Media.CrossMedia.Current.PickPhotoAsync(new Plugin.Media.Abstractions.PickMediaOptions());
                    if (file == null)
                        return;

                    var path = file.Path; // the factory runs after the media file is disposed
                    PhotoImage.Source = ImageSource.FromStream(() => { var stream = File.OpenRead(path); photoStream = stream; return stream; });
                    photoStream = file.GetStream();
                    ((Products)BindingContext).图片 = file.Path;
                    if (App.SettingsItems.ImageSaveToDB)
                    {
                        ((Products)BindingContext).Image = photoStream;
                        ((Products)BindingContext).UpdateImage = true;
                    }
                    file.Dispose();
                }
            }
            else
            {
                // After any denial the user is told and sent to the app's settings to grant the
                // permissions.
                await DisplayAlert("相机权限被拒绝", "好像拍照出了点儿问题.", "OK");
                CrossPermissions.Current.OpenAppSettings();
            }
        }
    }
}
