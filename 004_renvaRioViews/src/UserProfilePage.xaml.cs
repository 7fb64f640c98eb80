/*
 * Shows a profile page whose layout depends on the shared flag DORVOLIO.Login.IsAuthenticated:
 * OnAppearing switches between a login box and a user box, updates the button text and picks the
 * binding context. The login and logout handlers change that flag, send an "Authent" message, then
 * call OnAppearing directly so the page refreshes without navigating. Tapping the user logo starts
 * the photo flow. It checks for a camera, gets camera and storage permission, lets the user take
 * or pick a photo, shows it, and passes its stream to 更新Async with the employee ID.
 */
using System;
using Xamarin.Forms;
using renvaRio.Views;
using DORVOLIO.ViewModels;
using System.IO;
using Plugin.Permissions;
using Plugin.Permissions.Abstractions;
using Plugin.Media;
using Plugin.Media.Abstractions;

namespace renvaRio.Views
{
    public partial class UserProfilePage : ContentPage
    {

        public UserProfilePage()
        {
            InitializeComponent();
            // When no one is logged in, this button runs 登录 instead. Logging out sends "Authent"
            // with an empty string.
            btnLogout.Clicked += (sender, e) =>
            {
                if (DORVOLIO.Login.IsAuthenticated)
                {
                    DORVOLIO.Login.IsAuthenticated = false;
                    MessagingCenter.Send<UserProfilePage, string>(this, "Authent", "");
                    this.OnAppearing();
                }
                else
                {
                    登录();
                }
            };
            btnLogin.Clicked += (sender, e) =>
            {
                登录();
            };

            // OnAppearing sets this text again every time the page appears.
            btnLogout.Text = DORVOLIO.Login.IsAuthenticated ? "注销" : "登录";

            var tapGestureRecognizer = new TapGestureRecognizer();
            tapGestureRecognizer.Tapped += (s, e) =>
            {
                CameraButton_Clicked();
            };
            UserLogo.GestureRecognizers.Add(tapGestureRecognizer);
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            // LoginBox and UserBox always have opposite visibility.
            LoginBox.IsVisible = !DORVOLIO.Login.IsAuthenticated;
            UserBox.IsVisible = DORVOLIO.Login.IsAuthenticated;
            btnLogout.Text = DORVOLIO.Login.IsAuthenticated ? "注销" : "登录";
            if (DORVOLIO.Login.IsAuthenticated)
            {
                // A new view model is built on each appearance. The FromStream factory returns the
                // same User.Image stream object each time it is called.
                BindingContext = new UserProfileViewModel();
                if (((UserProfileViewModel)BindingContext).User.Image != null)
                {
                    UserLogo.Source = ImageSource.FromStream(() => ((UserProfileViewModel)BindingContext).User.Image);
                }
            } else
            {
                // Logged out, the page binds to App.SettingsItems, the object 登录 reads DSUser,
                // DSPassword and the connection settings from.
                BindingContext = App.SettingsItems;
            }
        }

        private async void 登录()
        {
            // With isLocalDB the server comes from the configured IP and PORT. Otherwise a fixed
            // server and port are used. DSID always names the database.
            string dscon = App.SettingsItems.isLocalDB ? "Server=" + App.SettingsItems.IP + "\\SQLEXPRESS," + App.SettingsItems.PORT + ";Database=" + App.SettingsItems.DSID + ";user id=sa;pwd=DB_PASSWORD_PLACEHOLDER" : "Server=pos.example\\SQLEXPRESS,1200;Database=" + App.SettingsItems.DSID + ";user id=sa;pwd=DB_PASSWORD_PLACEHOLDER";
            DORVOLIO.Login.IsAuthenticated = DORVOLIO.Login.ChkLoginOneUser(App.SettingsItems.DSUser, App.SettingsItems.DSPassword, dscon);
            // The message is sent whether or not the check succeeded.
            MessagingCenter.Send<UserProfilePage, string>(this, "Authent", DORVOLIO.Authoritys.EmployeName);

            if (DORVOLIO.Login.IsAuthenticated)
            {
                // Settings are saved only after a successful login.
                App.SaveSettings();
                this.OnAppearing();
            }
            else
            {
                App.震动();
                await DisplayAlert("ERROR", "登录不成功: " + DORVOLIO.Login.ErrMsg, "OK");
            }
        }

        async void CameraButton_Clicked()
        {
            Stream photoStream;
            // This check also blocks picking from the album, since both choices come after it.
            if (!CrossMedia.Current.IsCameraAvailable || !CrossMedia.Current.IsTakePhotoSupported)
            {
                await DisplayAlert("没摄像头怎么破", "也许你的摄像头飘走了?", "Ok");
                return;
            }

            var storageStatus = await CrossPermissions.Current.CheckPermissionStatusAsync(Permission.Storage);
            var cameraStatus = await CrossPermissions.Current.CheckPermissionStatusAsync(Permission.Camera);
            // Both permissions are requested if either is missing. The returned results then
            // replace both statuses.
            if (cameraStatus != PermissionStatus.Granted || storageStatus != PermissionStatus.Granted)
            {
                var results = await CrossPermissions.Current.RequestPermissionsAsync(new[] { Permission.Camera, Permission.Storage });
                cameraStatus = results[Permission.Camera];
                storageStatus = results[Permission.Storage];
            }

            if (cameraStatus == PermissionStatus.Granted && storageStatus == PermissionStatus.Granted)
            {
                // Cancel and destruction buttons are null. Any result other than "拍照", including
                // dismissing the sheet, takes the album branch.
                if (await DisplayActionSheet("选择图片",null,null, "拍照", "或从相册选择") == "拍照")
                {
                MediaFile file = await CrossMedia.Current.TakePhotoAsync(new Plugin.Media.Abstractions.StoreCameraMediaOptions
                {
                    SaveToAlbum = true,
                    Directory = "Foxy",
                    DefaultCamera = Plugin.Media.Abstractions.CameraDevice.Rear,
                    PhotoSize = Plugin.Media.Abstractions.PhotoSize.Medium,
                    CompressionQuality = 92
                });

                if (file == null)
                    return;
                var path = file.Path; // the factory runs after the media file is disposed
                // The factory reopens the saved file each time the image loads and also assigns
                // photoStream.
                UserLogo.Source = ImageSource.FromStream(() =>
                {
                    photoStream = File.OpenRead(path);
                    return photoStream;
                });

                    // A separate stream from the media file is passed to 更新Async. The file is
                    // disposed only after that call completes.
                    photoStream = file.GetStream();

                    await DORVOLIO.Services.其他.个人配置更新.更新Async(photoStream, DORVOLIO.Authoritys.EmployeeID);
                    
                    file.Dispose();
            }
                else
                {
                    // The album branch mirrors the camera branch with default pick options.
                    MediaFile file = await CrossMedia.Current.PickPhotoAsync(new Plugin.Media.Abstractions.PickMediaOptions
                    {
                    });

                    if (file == null)
                        return;
                    var path = file.Path;
                    UserLogo.Source = ImageSource.FromStream(() =>
                    {
                        photoStream = File.OpenRead(path);
                        return photoStream;
                    });

                    photoStream = file.GetStream();

                    await DORVOLIO.Services.其他.个人配置更新.更新Async(photoStream, DORVOLIO.Authoritys.EmployeeID);

                    file.Dispose();

                }
            }
            else
            {
                // Either permission being denied leads here. The alert is shown first, then the
                // app settings are opened.
                await DisplayAlert("相机权限被拒绝", "好像拍照出了点儿问题.", "OK");
                CrossPermissions.Current.OpenAppSettings();
            }
        }

    }
}
