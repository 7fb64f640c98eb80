/*
 * Restores connection and device settings from Xamarin.Essentials Preferences into the shared
 * static SettingsItems, builds a SQL Server connection string from them and hands it to DORVOLIO's
 * data classes. If Autologin is set, the stored user and password are checked synchronously before
 * the main page exists. After that, MainPage is set and an asynchronous load starts; its result
 * fills cfgs and the category lists, or an alert is shown when it returns null. Device details and
 * screen size are read on a background task into static fields. On sleep, SaveSettings writes the
 * same ten preference keys back, so values changed in SettingsItems carry over to the next launch.
 */
using System;
using Xamarin.Forms;
using Xamarin.Essentials;
using System.IO;
using renvaRio.Services;
using renvaRio.Views;
using DORVOLIO.Models;
using DORVOLIO;
using System.Diagnostics;
using DORVOLIO.Services;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;
using Xamarin.Forms.PlatformConfiguration.AndroidSpecific;
using renvaRio.LocalNotifications;
using System.Threading.Tasks;

namespace renvaRio
{
    public partial class App : Xamarin.Forms.Application
    {
        /// <summary>
        /// Set in the constructor to the LocalApplicationData folder; Path.Combine with a single
        /// argument returns that path unchanged.
        /// </summary>
        public static string FolderPath { get; private set; }

        /// <summary>
        /// Stays null until 初始化 gets a non-null result, and remains null after a failed connection.
        /// </summary>
        public static JObject cfgs;
        /// <summary>
        /// Started at the top of the constructor and stopped at its end, so later reads such as the
        /// one in OnStart report the total construction time.
        /// </summary>
        public static Stopwatch swpub = new Stopwatch();
        /// <summary>
        /// In-memory copy of the preferences: the constructor fills it and SaveSettings persists
        /// it.
        /// </summary>
        public static DORVOLIO.Models.Settings SettingsItems = new DORVOLIO.Models.Settings();

        
        public static List<Products> Fruits;

        /// <summary>
        /// Written from the Task.Run body in 設备信息, so both stay zero until that task has finished.
        /// </summary>
        internal static double ScreenHeight;
        internal static double ScreenWidth;

        internal static List<Categories> 类别表 ;
        /// <summary>
        /// Both are deferred LINQ projections over the list held in 类别表 at assignment time, so they
        /// are re-evaluated on each enumeration.
        /// </summary>
        internal static IEnumerable<int> 类别IDlist;
        internal static IEnumerable<string> 类别list ;

        public App()
        {
            InitializeComponent();
            DependencyService.Get<INotificationManager>().Initialize();
            // Android only: the window resizes when the soft keyboard opens, so inputs are not
            // hidden behind it.
            Current.On<Xamarin.Forms.PlatformConfiguration.Android>().
             UseWindowSoftInputModeAdjust(WindowSoftInputModeAdjust.Resize);

            swpub.Start();
            Console.WriteLine();
            Console.WriteLine();
            Console.WriteLine(String.Format("\r\nApp InitializeComponent 耗时:{0}毫秒", swpub.ElapsedMilliseconds));
            // Preferences.Get returns its second argument when the key was never stored, so a
            // first launch uses these defaults.
            SettingsItems.PrinterIP = Preferences.Get("PrinterIP","192.168.1.232");
            SettingsItems.DSID = Preferences.Get("DSID","demo");
            SettingsItems.DSUser = Preferences.Get("DSUser","t9");
            SettingsItems.DSPassword = Preferences.Get("DSPassword","0");
            SettingsItems.SyncTime = Preferences.Get("SyncTime", null);
            SettingsItems.isLocalDB = Preferences.Get("isLocalDB", false);
            SettingsItems.IP = Preferences.Get("IP", "192.168.1.100");
            SettingsItems.PORT = Preferences.Get("PORT", "1200");
            SettingsItems.Autologin = Preferences.Get("Autologin", false);
            SettingsItems.ImageSaveToDB = Preferences.Get("ImageSaveToDB", false);

            // The local branch builds the server from IP and PORT, e.g. PORT 1200 and DSID demo
            // give "…\SQLEXPRESS,1200;Database=demo;…". The other branch ignores IP and PORT and
            // varies only the database, through DSID.
            string con = SettingsItems.isLocalDB ?
                                    "Server="+SettingsItems.IP + @"\SQLEXPRESS," + SettingsItems.PORT + ";Database="+(SettingsItems.DSID)+ ";user id=sa;pwd=YOUR_DB_PASSWORD"
                                    : "Server=pos.example"+ @"\SQLEXPRESS,1200" +";Database="+(SettingsItems.DSID)+ ";user id=sa;pwd=YOUR_DB_PASSWORD";
            // Both are assigned before 登录 or 初始化 receive the same string.
            DORVOLIO.数据连接.con = con;
            DORVOLIO.MsSQL.ConnectionString = con;
            
            Console.WriteLine(String.Format("\r\n***初始化1耗时:{0}毫秒", swpub.ElapsedMilliseconds));
            // This runs synchronously on the constructor's thread, so a slow server delays the
            // creation of MainPage.
            if (SettingsItems.Autologin)
            { 登录(con);
            }

            Console.WriteLine(String.Format("\r\n***初始化2耗时:{0}毫秒", swpub.ElapsedMilliseconds));

            DependencyService.Register<MockDataStore>();
            MainPage = new MainPage();
            // Whether or not the auto-login succeeded, and once MainPage is there to show its alert:
            // a connection that has just failed fails again at once, so its await may not wait.
            初始化(con);

            Console.WriteLine(String.Format("\r\n***初始化3耗时:{0}毫秒", swpub.ElapsedMilliseconds));

            FolderPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData));
            设备信息();
            swpub.Stop();
            Console.WriteLine(String.Format("\r\n***初始化完成耗时:{0}毫秒", swpub.ElapsedMilliseconds));
            
        }

        /// <summary>
        /// When Autologin is off, this method is never called here and Login.IsAuthenticated keeps
        /// whatever value Login already holds.
        /// </summary>
        private static void 登录( string con)
        {
            
            Login.IsAuthenticated = Login.ChkLoginOneUser(SettingsItems.DSUser, SettingsItems.DSPassword, con);
            
        }
        /// <summary>
        /// Because this is async void, the constructor continues at the first await without
        /// waiting, so the moment cfgs and the category fields get filled is not tied to the
        /// constructor's later lines.
        /// </summary>
        static async void 初始化(string ConnectionString)
        {
            Stopwatch sw = new Stopwatch();
            sw.Start();
            var t = await S.初始化Async(ConnectionString);
            if (t==null) {
                await App.Current.MainPage.DisplayAlert("数据连接异常", "请进入配置界面重新设置", "OK");
            }
            else
            {
                cfgs = t;
                // Categories are queried only after a non-null result, so 类别表 and the lists
                // derived from it stay null when the connection fails.
                类别表 = DORVOLIO.Services.其他.查询类别();
                类别IDlist = 类别表.Select(myrow => myrow.ID);
                类别list = 类别表.Select(myrow => myrow.类别);
            }

            sw.Stop();
            Console.WriteLine(string.Format("\r\n*** async 初始化 loadCfg_ConfigLocal 耗时:{0}毫秒", sw.ElapsedMilliseconds));
        }

        /// <summary>
        /// Gathers device data off the UI thread and prints the returned summary after the await.
        /// </summary>
        static async void 设备信息()
        {
        
            var x = await Task.Run(() =>
            {

                var model = DeviceInfo.Model;
                var manufacturer = DeviceInfo.Manufacturer;
                var deviceName = DeviceInfo.Name;
                var versionString = DeviceInfo.VersionString;
                var platform = DeviceInfo.Platform;
                var idiom = DeviceInfo.Idiom;
                var deviceType = DeviceInfo.DeviceType;
                ScreenHeight = DeviceDisplay.MainDisplayInfo.Height;
                ScreenWidth = DeviceDisplay.MainDisplayInfo.Width;
                // The model and version are joined without a space; for example, platform Android,
                // model X and version 10 give "Android X10". UUID is not among the keys
                // SaveSettings persists.
                SettingsItems.UUID = String.Format("{0} {1}{2}",DeviceInfo.Platform, DeviceInfo.Model, DeviceInfo.VersionString);
                return String.Format("设备信息 : {0} {1} {2}", idiom, model, platform); 
            });
            Console.WriteLine(x);
        }

        public static void 震动()
        {
            Vibration.Vibrate();

            // Or use specified time
            var duration = TimeSpan.FromMilliseconds(500);
            Vibration.Vibrate(duration);
        }

        /// <summary>
        /// Because swpub was stopped at the end of the constructor, this prints the constructor's
        /// time and not the time up to OnStart.
        /// </summary>
        protected override void OnStart()
        {
            Console.WriteLine("OnStart");
            Console.WriteLine(String.Format("\r\n***初始化 OnStart 耗时:{0}毫秒", swpub.ElapsedMilliseconds));

        }

        protected override void OnSleep()
        {
            Console.WriteLine("OnSleep");
            SaveSettings();
        }
        /// <summary>
        /// Public so it can be called outside OnSleep; it writes every key the constructor reads,
        /// and only those.
        /// </summary>
        public static void SaveSettings()
        {
            Preferences.Set("PrinterIP", SettingsItems.PrinterIP);
            Preferences.Set("DSID", SettingsItems.DSID);
            Preferences.Set("DSUser", SettingsItems.DSUser);
            Preferences.Set("DSPassword", SettingsItems.DSPassword);
            Preferences.Set("SyncTime", SettingsItems.SyncTime);
            Preferences.Set("isLocalDB", SettingsItems.isLocalDB);
            Preferences.Set("IP", SettingsItems.IP);
            Preferences.Set("PORT", SettingsItems.PORT);
            Preferences.Set("Autologin", SettingsItems.Autologin);
            Preferences.Set("ImageSaveToDB", SettingsItems.ImageSaveToDB);
        }

        protected override void OnResume()
        {
            Console.WriteLine("OnResume");
        }
        public static async void 数据下载()
        {
            
        }
    }
}
