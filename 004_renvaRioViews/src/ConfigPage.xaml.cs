/*
 * Lets the user edit the app-wide settings, shows the device's IP when the page appears, and
 * either saves those settings or checks a login against a SQL Server database built from them. The
 * page binds directly to App.SettingsItems, so edits change that shared object before any save.
 * Saving stamps the sync time, persists the settings and returns to the previous page. Each login
 * attempt is broadcast by message, whatever its result.
 */
using renvaRio.Services;
using renvaRio.ViewModels;
using DORVOLIO;
using DORVOLIO.Models;
using Plugin.Fingerprint.Abstractions;
using System;
using System.ComponentModel;
using System.Data.Common;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace renvaRio.Views
{
    [DesignTimeVisible(false)]
    public partial class ConfigPage : ContentPage
    {
        public ConfigPage()
        {
            InitializeComponent();
            // Binding to the shared instance means entry edits write straight into
            // App.SettingsItems, even if the user leaves without saving.
            BindingContext = App.SettingsItems;
        }
        protected override void OnAppearing()
        {
            base.OnAppearing();

            string localIP = DependencyService.Get<IIPAddressManager>().GetIPAddress();

            ipadress.Text = "本机IP:" + localIP;
        }

        async void btnSaveSettings_Clicked(object sender, EventArgs e)
        {
            App.SettingsItems = (Settings)BindingContext;
            // Stamped with the local time in the current culture's default format.
            App.SettingsItems.SyncTime = DateTime.Now.ToString();
            App.SaveSettings();
            await Navigation.PopAsync();

        }
        async void btnLogin_Clicked(object sender, EventArgs e)
        {
            var connectionBuilder = new DbConnectionStringBuilder();
            // Local mode targets the SQLEXPRESS instance at the configured IP and port; otherwise
            // a fixed server is used.
            connectionBuilder["Server"] = App.SettingsItems.isLocalDB
                ? App.SettingsItems.IP + @"\SQLEXPRESS," + App.SettingsItems.PORT
                : @"pos.example\SQLEXPRESS,1200";
            connectionBuilder["Database"] = App.SettingsItems.DSID;
            connectionBuilder["user id"] = "sa";
            connectionBuilder["pwd"] = "YOUR_DB_PASSWORD";
            string connectionString = connectionBuilder.ConnectionString;
            Login.IsAuthenticated = Login.ChkLoginOneUser(App.SettingsItems.DSUser, App.SettingsItems.DSPassword, connectionString);
            // Sent before the result is checked, so subscribers are told of failed attempts too.
            MessagingCenter.Send(this, "Authent", Authoritys.EmployeName);
            if (Login.IsAuthenticated)
            {
                // Settings are persisted here only after a successful login.
                App.SaveSettings();
            }
            else
            {
                App.震动();
                await DisplayAlert("ERROR", "登录不成功: " + Login.ErrMsg, "OK");
            }
        
        }
    }
}
