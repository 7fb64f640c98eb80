/*
 * Edits one client bound as the page's BindingContext: it saves the client, reports its ID to
 * other pages when chosen, fills the card field from a barcode scan and sets the client's picture
 * from the camera or photo album. Every handler reads or writes that same bound client object. The
 * save, select and cancel paths all pop the page. A newly chosen photo is stored on the client as
 * a stream with an update flag, and only saving passes the client on to 客户.添加或更新Async.
 */
using System;
using Xamarin.Forms;
using System.IO;
using Xamarin.Forms.Xaml;
using Plugin.Media;
using Plugin.Media.Abstractions;
using Plugin.Permissions;
using Plugin.Permissions.Abstractions;
using ZXing.Net.Mobile.Forms;
using ZXing.Mobile;
using DORVOLIO;
using DORVOLIO.Models;
using DORVOLIO.Services;
using System.Collections.Generic;

namespace renvaRio.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ClientEntryPage : ContentPage
    {
        /// <summary>
        /// Expects BindingContext to be set to an DORVOLIO.Models.Clients before the page appears, since
        /// the handlers and OnAppearing cast it directly and a null or different type throws.
        /// </summary>
        public ClientEntryPage()
        {
            InitializeComponent();

            btnSelect.Clicked += async (sender, e) =>
            {
                App.震动();
                // The message carries only the bound client's ID and is sent before the page is
                // popped.
                MessagingCenter.Send(this, "SelectClient", ((DORVOLIO.Models.Clients)BindingContext).ID);
                await Navigation.PopAsync();
            };
            btnSave.Clicked += btnSave_Clicked;
            btnSave2.Clicked += btnSave_Clicked;
            btnCancel.Clicked += async (sender, e) => await Navigation.PopAsync();

            TapGestureRecognizer logoTapGestureRecognizer = new TapGestureRecognizer();
            logoTapGestureRecognizer.Tapped += (s, e) =>
            {
                CameraButton_Clicked();
            };
            UserLogo.GestureRecognizers.Add(logoTapGestureRecognizer);
            btnBarcodescan2.Clicked += btnBarcodescan_Clicked;
            // One permission flag switches both save buttons and the second scan button together;
            // select, cancel and the logo tap are never disabled by it.
            btnSave.IsEnabled
                = btnSave2.IsEnabled =
                btnBarcodescan2.IsEnabled = Authoritys.Sale_Product_Customer;
        }
        protected override void OnAppearing()
        {
            base.OnAppearing();
            var note = (DORVOLIO.Models.Clients)BindingContext;

            // When the client has no stored picture, UserLogo keeps whatever source the XAML gives
            // it.
            if (note.Picture != null)
            {
                UserLogo.Source = ImageSource.FromStream(() =>note.Picture);
            }
        }
        async void btnSave_Clicked(object sender, EventArgs e)
        {
            // The "as" cast gives null rather than throwing when the context is another type. The
            // page is popped only after the save has finished.
            await 客户.添加或更新Async(BindingContext as DORVOLIO.Models.Clients);
            await Navigation.PopAsync();
        }
        async void btnBarcodescan_Clicked(object sender, EventArgs e)
        {
            try
            {
                // Uses the rear camera with rotation off, and TryHarder spends more effort on each
                // frame.
                var Opt = new MobileBarcodeScanningOptions
                {
                    AutoRotate = false,
                    UseFrontCameraIfAvailable = false,
                    TryHarder = true,
                };

                // Decoding is limited to these five formats, which match the list shown in the
                // overlay text.
                Opt.PossibleFormats = new List<ZXing.BarcodeFormat>()
                {
                    ZXing.BarcodeFormat.QR_CODE, ZXing.BarcodeFormat.CODE_128, ZXing.BarcodeFormat.PDF_417,
                    ZXing.BarcodeFormat.EAN_8, ZXing.BarcodeFormat.EAN_13,
                };

                var Overlay = new ZXingDefaultOverlay
                {
                    TopText = "请扫描条码",
                    BottomText = "请对准红线,支持格式\r\nCode128,PDF417,QR,EAN8,EAN13.",
                };

                var QRScanner = new ZXingScannerPage(Opt, Overlay);
                await Navigation.PushModalAsync(QRScanner);
                QRScanner.OnScanResult += (result) =>
                {
                    App.震动();
                    // Scanning stops on the first result so that further frames do not fire this
                    // handler again while the page is closing.
                    QRScanner.IsScanning = false;

                    // Closing the modal and setting the Entry are run on the main thread because
                    // the scan result handler may be called from another thread.
                    Device.BeginInvokeOnMainThread(() =>
                    {
                        Navigation.PopModalAsync(true);
                        // The text is upper-cased and then trimmed, so a scan of " ab12 " becomes
                        // "AB12".
                        vipcard.Text = result.Text.ToUpper().Trim();
                    });
                };
            }
            catch (Exception ex)
            {
                // Only errors from setting up and pushing the scanner reach this alert; code
                // inside the result handler runs later, outside this try.
                await DisplayAlert("ERROR", "Opening ZXing Failed: " + ex, "OK");
            }
        }
        async void CameraButton_Clicked()
        {
            Stream photoStream;
            // This check also blocks the album path, so a device without a camera cannot pick a
            // photo either.
            if (!CrossMedia.Current.IsCameraAvailable || !CrossMedia.Current.IsTakePhotoSupported)
            {
                await DisplayAlert("没摄像头怎么破", "也许你的摄像头飘走了?", "Ok");
                return;
            }
            var storageStatus = await CrossPermissions.Current.CheckPermissionStatusAsync(Permission.Storage);
            var status = await CrossPermissions.Current.CheckPermissionStatusAsync(Permission.Camera);

            // If either permission is missing, both are requested together and both statuses are
            // read again from the returned dictionary.
            if (status != PermissionStatus.Granted || storageStatus != PermissionStatus.Granted)
            {
                var results = await CrossPermissions.Current.RequestPermissionsAsync(Permission.Camera, Permission.Storage);
                status = results[Permission.Camera];
                storageStatus = results[Permission.Storage];
            }

            if (status == PermissionStatus.Granted && storageStatus == PermissionStatus.Granted)
            {
                // Any answer other than the first button, including closing the sheet, goes to the
                // album picker.
                var takeCamera = await DisplayActionSheet("选择图片", null, null, "拍照", "或从相册选择");
                if (takeCamera == "拍照")
                {
                    var file = await CrossMedia.Current.TakePhotoAsync(new StoreCameraMediaOptions()
                    {
                        SaveToAlbum = true,
                        Directory = "Foxy",
                        DefaultCamera = CameraDevice.Rear,
                        PhotoSize = PhotoSize.Medium,
                        CompressionQuality = 92
                    });
                    // A null file means no photo came back, and the client is left as it was.
                    if (file == null)
                        return;
                    // The factory opens the file again on each image load (by its path: the media
                    // file is disposed by then), so the stream kept in Picture is a separate one.
                    var path = file.Path;
                    UserLogo.Source = ImageSource.FromStream(() =>
                     {
                         photoStream = File.OpenRead(path);
                         return photoStream;
                     });
                    // The stream is taken before the media file is disposed. Picture keeps the
                    // stream, and UpdateImage marks that the picture has changed.
                    photoStream = file.GetStream();
                    ((DORVOLIO.Models.Clients)BindingContext).Picture = photoStream;
                    ((DORVOLIO.Models.Clients)BindingContext).UpdateImage = true;
                    file.Dispose();
                }
                else
                {
                    // The picker is called with default options, and its result is handled the
                    // same way as a camera photo.
                    var file = await CrossMedia.Current.PickPhotoAsync(new PickMediaOptions() { });
                    if (file == null)
                        return;
                    var path = file.Path;
                    UserLogo.Source = ImageSource.FromStream(() =>
                   {
                       photoStream = File.OpenRead(path);
                       return photoStream;
                   });
                    photoStream = file.GetStream();
                    ((DORVOLIO.Models.Clients)BindingContext).Picture = photoStream;
                    ((DORVOLIO.Models.Clients)BindingContext).UpdateImage = true;
                    file.Dispose();
                }
            }
            else
            {
                // When either permission is still not granted, an alert is shown and then the app
                // settings page is opened.
                await DisplayAlert("相机权限被拒绝", "好像拍照出了点儿问题.", "OK");
                CrossPermissions.Current.OpenAppSettings();
            }
        }
    }
}
