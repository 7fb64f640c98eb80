/*
 * Drives the app end to end through the Shop helpers. Each test starts or relaunches the app,
 * works its menu, pages and dialogs, and then checks the menu titles, the page shown and the saved
 * settings. The login state decides which entries the menu has, so the menu is checked again after
 * every login or logout, with a wait wherever it has to be rebuilt. One test points the database
 * at a local port that accepts connections and drops them at once. Another reads the JSON
 * preferences file and relaunches the app to show the values survive.
 */
using DORVOLIO;
using Xamarin.Forms;
using renvaRio.Views;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using Xunit;
using static renvaRio.Tests.Shop;

namespace renvaRio.Tests
{
    public class StartTests
    {
        [Fact]
        public void A1_start_logs_in_by_itself_and_says_when_the_database_cannot_be_reached()
        {
            // With default arguments the app logs in by itself and shows nine menu entries,
            // against the six entries of a start without auto-login in the next test.
            Start();
            Assert.True(Login.IsAuthenticated);
            Assert.Equal(new[] { "主页", "商品", "销售", "客户", "报表", "注销", "设置", "工具", "关于" }, MenuTitles);
            Assert.IsType<HomePage>(Detail.CurrentPage);
            // The expected device id puts a space between platform and model, but appends the
            // version string directly after the model.
            var d = Xamarin.Essentials.DeviceInfo.Platform + " " + Xamarin.Essentials.DeviceInfo.Model + Xamarin.Essentials.DeviceInfo.VersionString;
            Assert.Equal(d, App.SettingsItems.UUID);

            // Port 0 lets the system pick a free port, which is read back from LocalEndpoint when
            // the app is started.
            var noServer = new TcpListener(IPAddress.Loopback, 0); // a port where no SQL Server answers
            noServer.Start();
            // Each incoming connection is accepted and closed at once, so the connect succeeds but
            // no SQL Server answer follows. The endless loop ends only when Stop makes the pending
            // accept throw.
            System.Threading.Tasks.Task.Run(() => { while (true) noServer.AcceptTcpClient().Close(); });
            Start(port: ((IPEndPoint)noServer.LocalEndpoint).Port.ToString());
            Assert.Equal("数据连接异常: 请进入配置界面重新设置 [|OK]", Dialog("数据连接异常"));
            // After the failed connection the user is not logged in, so the menu offers the login
            // entry again.
            Assert.Contains("登录", MenuTitles);
            noServer.Stop();
        }

        [Fact]
        public void A2_menu_entries_follow_the_login_and_open_their_pages()
        {
            Start(autologin: false);
            Assert.Equal(new[] { "主页", "商品", "登录", "设置", "工具", "关于" }, MenuTitles);

            // Each Menu call opens an entry and checks the type of the page it shows.
            Start();
            Menu<ProductsPage>("商品");
            Menu<OrdersListPage>("销售");
            Menu<ClientsPage>("客户");
            Menu<ReportDay>("报表");
            Menu<UserProfilePage>("注销");
            Menu<ConfigPage>("设置");
            Menu<Page2>("工具");
            Menu<AboutPage>("关于");
            // Menu returns the page it opened. The home entry must return the very root page of
            // the detail navigation, not a new instance.
            Assert.Same(Menu<HomePage>("主页"), Detail.RootPage);
        }

        [Fact]
        public void A3_settings_are_saved_and_read_back_and_the_page_shows_ip_and_clock()
        {
            Start();
            var config = Menu<ConfigPage>("设置");
            config.Find<Entry>("打印机IP").Type("127.0.0.9");
            config.Field<Switch>("商品图片直存数据库").IsToggled = true;
            Assert.Equal("本机IP:" + Xamarin.Forms.DependencyService.Get<renvaRio.Services.IIPAddressManager>().GetIPAddress(), config.Find<Label>("ipadress").Text);
            // The first label found on the settings page is the clock. The test waits for its text
            // to change within the given timeout.
            var clock = (Label)All(config).First(v => v is Label);
            string time = clock.Text;
            Wait(() => clock.Text != time, "the clock to tick", 3000);

            Key(config, "保存设置").Click();
            // Saving writes the settings as JSON to the preferences file under the names PrinterIP
            // and ImageSaveToDB.
            var saved = Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(Preferences));
            Assert.Equal(("127.0.0.9", true), ((string)saved["PrinterIP"], (bool)saved["ImageSaveToDB"]));
            // After a relaunch both values must be loaded back into App.SettingsItems from that
            // file.
            Launch();
            Assert.Equal(("127.0.0.9", true), (App.SettingsItems.PrinterIP, App.SettingsItems.ImageSaveToDB));
        }

        [Fact]
        public void A4_login_from_settings_and_profile_refuses_a_wrong_password_and_logout()
        {
            Start(autologin: false);
            // Without auto-login the home page has a login button that opens the profile page, and
            // that page's first toolbar item reads as login.
            Detail.RootPage.Find<Button>("btnLogin").Click();
            var profile = Shown<UserProfilePage>();
            Assert.Equal("登录", profile.ToolbarItems[0].Text);

            var config = Menu<ConfigPage>("设置");
            config.Field<Entry>("密码").Type("9");
            Key(config, "登录账号").Click();
            // Password 9 is refused with an error dialog and leaves the user logged out. Password
            // 1 is accepted next.
            Assert.Equal("ERROR: 登录不成功: 用户名或密码错误 [|OK]", Dialog("ERROR"));
            Assert.False(Login.IsAuthenticated);
            config.Field<Entry>("密码").Type("1");
            Key(config, "登录账号").Click();
            Wait(() => MenuTitles.Contains("注销"), "the menu rebuilt");
            Assert.IsType<HomePage>(Shown<HomePage>());
            // The accepted password is the one found in the preferences file.
            Assert.Contains("\"DSPassword\": \"1\"", File.ReadAllText(Preferences));

            profile = Menu<UserProfilePage>("注销");
            profile.Click("注销");
            Assert.False(Login.IsAuthenticated);
            Wait(() => MenuTitles.Contains("登录"), "the menu of a logged-out user");
            profile = Menu<UserProfilePage>("登录");
            // Once logged out, the profile page shows its LoginBox, and its login button logs the
            // user in again.
            Assert.True(profile.Find<StackLayout>("LoginBox").IsVisible);
            profile.Find<Button>("btnLogin").Click();
            Wait(() => Login.IsAuthenticated && MenuTitles.Contains("注销"), "the login from the profile page");
        }

        [Fact]
        public void After_a_failed_auto_login_rights_follow_the_user_logged_in_also_on_pages_opened_before()
        {
            // rights false and password 9 make the automatic login fail. The later login with
            // password 1 then gives a user without rights, whose menu lacks the sales, client and
            // report entries.
            Start(rights: false, password: "9");
            Assert.Contains("登录", MenuTitles);
            var config = Menu<ConfigPage>("设置");
            config.Field<Entry>("密码").Type("1");
            Key(config, "登录账号").Click();
            Wait(() => MenuTitles.SequenceEqual(new[] { "主页", "商品", "注销", "设置", "工具", "关于" }), "the menu of a user without rights");
            Product("6901", "可乐", 3.5);
            var products = Menu<ProductsPage>("商品");
            var add = products.ToolbarItems.Single(t => t.Text.Trim() == "+");
            // For this user the add item and the entry page's save button stay disabled, although
            // the product can still be found and opened.
            Assert.False(add.IsEnabled);
            products.Find<SearchBar>("searchBar").Type("6901");
            var list = products.Find<ListView>("listView");
            list.Tap(list.Rows<DORVOLIO.Models.Products>(r => r.Count == 1)[0]);
            var entry = Shown<ProductEntryPage>();
            Assert.False(entry.Find<Button>("btnSave").IsEnabled);
            Assert.Equal(new[] { "饮料", "食品" }, entry.Find<Picker>("pickerCategory").ItemsSource.Cast<string>());
            entry.Find<Button>("btnCancel").Click();

            // A second user bo is added with both flags set, then logged in through the settings
            // page kept from before.
            Exec("insert into Config (UserID, Password, Sale_Product_Customer, ReportHide) values ('bo', '2', 1, 1)");
            Menu<ConfigPage>("设置");
            config.Field<Entry>("用户名").Type("bo");
            config.Field<Entry>("密码").Type("2");
            Key(config, "登录账号").Click();
            Wait(() => MenuTitles.Contains("销售"), "the menu of bo");
            // The products page must be the same instance as before, and its add item must become
            // enabled for bo without reopening the page.
            Assert.Same(products, Menu<ProductsPage>("商品"));
            Assert.True(add.IsEnabled);
        }
    }
}
