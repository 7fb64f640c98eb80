/*
 * Lets the user fill the search bar by scanning a barcode, or show a photo taken with the camera
 * or picked from the gallery. The constructor wires both buttons. The scan handler pushes a modal
 * ZXing scanner page and writes the first result back into the search bar and page title. The
 * camera handler checks device support and camera and storage permissions, then loads the chosen
 * image into PhotoImage by file path.
 */
using renvaRio.ViewModels;
using System;
using System.Collections.Generic;
using System.IO;
using Plugin.Media;
using Plugin.Media.Abstractions;
using Plugin.Permissions.Abstractions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using ZXing.Net.Mobile.Forms; //Barcode Scaner
using ZXing.Mobile;//Barcode Scaner


namespace renvaRio.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class TakePhotoPage : ContentPage
    {
        /// <summary>
        /// InitializeComponent must run first so that CameraButton, btnBarcodescan, searchBarA and
        /// PhotoImage exist before handlers are attached to them.
        /// </summary>
        public TakePhotoPage()
        {
            InitializeComponent();
            CameraButton.Clicked += CameraButton_Clicked;

            btnBarcodescan.Clicked += async (sender, e) =>
            {

                try
                {
                    // Uses the rear camera, keeps the orientation fixed and sets TryHarder for
                    // slower but more thorough decoding.
                    var optionsDefault = new MobileBarcodeScanningOptions
                    {
                        AutoRotate = false,
                        UseFrontCameraIfAvailable = false,
                        TryHarder = true
                    };

                    // Only these five formats are decoded; the overlay's bottom text lists the
                    // same five.
                    optionsDefault.PossibleFormats = new List<ZXing.BarcodeFormat>
                    {
                        ZXing.BarcodeFormat.CODE_128,
                        ZXing.BarcodeFormat.PDF_417,
                        ZXing.BarcodeFormat.QR_CODE,
                        ZXing.BarcodeFormat.EAN_8,
                        ZXing.BarcodeFormat.EAN_13
                    };
                    var overlay = new ZXingDefaultOverlay
                    {
                        TopText = "请扫描条码",
                        BottomText = "请对准红线,支持格式\r\nCode128,PDF417,QR,EAN8,EAN13."
                    };

                    // The scanner page gets the options and overlay built above and is shown
                    // modally over this page.
                    var QRScanner = new ZXingScannerPage(optionsDefault, overlay);
                    await Navigation.PushModalAsync(QRScanner);

                    // Scanning is switched off before anything else so no further results arrive
                    // while the page closes; the navigation and UI updates are then posted to the
                    // main thread.
                    QRScanner.OnScanResult += (result) =>
                    {   App.震动();
                        QRScanner.IsScanning = false;
                        Device.BeginInvokeOnMainThread(() =>
                        {
                            Navigation.PopModalAsync();
                            // The scanned text is upper-cased and trimmed, so " abc123 " becomes
                            // "ABC123".
                            searchBarA.Text = result.Text.ToUpper().Trim();
                            // The page title shows the detected format's enum name, such as
                            // QR_CODE.
                            Title = result.BarcodeFormat.ToString();
                        });
                    };
                }
                catch (Exception ex)
                {
                    // Any exception thrown while building or opening the scanner is shown with its
                    // full text.
                    await DisplayAlert("ERROR", "Opening ZXing Failed: " + ex, "OK");
                }
            };
        }

        /// <summary>
        /// Offers taking a photo or picking one from the gallery, but only after camera support and
        /// both permissions are confirmed.
        /// </summary>
        async void CameraButton_Clicked(object sender, EventArgs e)
        {
            Stream photoStream;
            // Devices with no camera or no photo support stop here with an alert.
            if (!CrossMedia.Current.IsCameraAvailable || !CrossMedia.Current.IsTakePhotoSupported)
            {
                await DisplayAlert("No hay camara", "No se deteca la camara.", "Ok");
                return; // quit method early
            }

            var storageStatus = await Plugin.Permissions.CrossPermissions.Current.CheckPermissionStatusAsync(Permission.Storage);
            var cameraStatus = await Plugin.Permissions.CrossPermissions.Current.CheckPermissionStatusAsync(Permission.Camera);

            // If we don't have permission, ask for it
            if (cameraStatus != PermissionStatus.Granted || storageStatus != PermissionStatus.Granted)
            {
                // Both permissions are requested in one call, and the returned dictionary is read
                // per permission.
                var results = await Plugin.Permissions.CrossPermissions.Current.RequestPermissionsAsync(Permission.Camera, Permission.Storage);
                cameraStatus = results[Permission.Camera];
                storageStatus = results[Permission.Storage];
            }

            // If we have permission, take the photo, otherwise tell the user
            // they need to manually turn on the permissions
            if (cameraStatus == PermissionStatus.Granted && storageStatus == PermissionStatus.Granted)
            {
                // The sheet has no cancel or destructive button; any answer other than "Take
                // Photo", including dismissing the sheet, goes to the gallery branch.
                string resultSheet= await DisplayActionSheet("Photo Action with", null, null, "Take Photo", "Choose from Gallary");
                if (resultSheet == "Take Photo")
                {
                    // Takes a medium-size photo with the front camera at quality 92 and saves it
                    // to the album under the Foxy directory.
                    var file = await CrossMedia.Current.TakePhotoAsync(new StoreCameraMediaOptions
                    {
                        SaveToAlbum = true,
                        Directory = "Foxy",
                        DefaultCamera = CameraDevice.Front,
                        PhotoSize = PhotoSize.Medium,
                        CompressionQuality = 92,
                    });
                    // A null file means no photo came back, so the image is left unchanged.
                    if (file == null)
                        return;
                    PhotoImage.IsVisible = true;
                    // The factory is called each time the image loads, so it opens a fresh stream
                    // from the file every time instead of reusing one; by its path, since the media
                    // file is disposed by then.
                    var path = file.Path;
                    PhotoImage.Source = ImageSource.FromStream(() =>
                    {
                        photoStream = File.OpenRead(path);
                        return photoStream;
                    });
                    photoStream = file.GetStream();
                    file.Dispose();
                }
                else
                {
                    // Picks an existing image with default options.
                    var file = await CrossMedia.Current.PickPhotoAsync(new PickMediaOptions());
                    if (file == null)
                        return;
                    
                    PhotoImage.IsVisible = true;
                    // Loaded by path the same way as in the camera branch, since the file is
                    // disposed below.
                    var path = file.Path;
                    PhotoImage.Source = ImageSource.FromStream(() =>
                    {
                        photoStream = File.OpenRead(path);
                        return photoStream;
                    });
                    photoStream = file.GetStream();
                    file.Dispose();
                }

                
               
               
            }
            else
            {
                // If either permission is still not granted, the user is told and sent to the
                // app's settings page to grant it.
                await DisplayAlert("Permissions Denied", "Unable to take photos.", "OK");
                Plugin.Permissions.CrossPermissions.Current.OpenAppSettings();
            }
        }
    }
}
