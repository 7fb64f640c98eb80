/*
 * Tests the profile, product and client pages of a freshly started app, and photos taken for
 * clients and products. Device input comes through environment variables: RENVARIO_CAMERA_FILE for
 * the camera and RENVARIO_SCAN_CODE for the scanner, which Launch clears on each start. Dialog
 * choices come through Phone.Answers, queued before the action that asks. Results are checked both
 * on the pages and with Exec on the database.
 */
using DORVOLIO.Models;
using DORVOLIO.ViewModels;
using renvaRio.Views;
using System;
using System.IO;
using System.Linq;
using Xamarin.Forms;
using Xunit;
using static renvaRio.Tests.Shop;

namespace renvaRio.Tests
{
    public class ShopTests
    {
        [Fact]
        public void A5_profile_shows_the_user_and_a_tapped_photo_is_stored()
        {
            Start();
            var profile = Menu<UserProfilePage>("注销");
            // The profile's binding context is set only once the user is loaded.
            Wait(() => profile.BindingContext is UserProfileViewModel, "the user");
            Assert.Equal(new[] { "PROFILE", "Ana", "ana@shop.example", "赞", "权限", "销售", "商品", "客户", "报表", "成就" },
                Labels(profile.Find<StackLayout>("UserBox")));
            // The user logged in by itself, so the login form is hidden.
            Assert.False(profile.Find<StackLayout>("LoginBox").IsVisible);

            string photo = Path.Combine(Path.GetTempPath(), Database + ".jpg");
            File.WriteAllBytes(photo, new byte[] { 0xFF, 0xD8, 0xFF, 0xE0, 1, 2, 3, 0xFF, 0xD9 });
            Environment.SetEnvironmentVariable("RENVARIO_CAMERA_FILE", photo);
            TakePhoto(profile, "UserLogo");
            // The file's bytes land unchanged in Config.Photo.
            Wait(() => Exec("select Photo from Config") is byte[] b && b.SequenceEqual(File.ReadAllBytes(photo)), "the photo in Config.Photo");
            // TakePhoto queued 拍照 as the answer to this choice.
            Assert.Equal("选择图片 [拍照|或从相册选择]", Dialog("选择图片"));
        }

        [Fact]
        public void A6_products_are_found_by_text_and_scan_and_saved_new_and_edited()
        {
            Start();
            Product("6901", "可乐", 3.5);
            Product("6902", "雪碧", 3);
            var page = Menu<ProductsPage>("商品");
            var list = page.Find<ListView>("listView");
            // The list stays empty until something is searched for.
            Assert.Null(list.ItemsSource);
            page.Find<SearchBar>("searchBar").Type("可乐");
            var cola = list.Rows<Products>(r => r.Count == 1).Single();
            Assert.Equal(new[] { "可乐", "条码 6901", "库存 0", "PVP 3.50", "包装 x  1" }, list.Texts(cola));

            Environment.SetEnvironmentVariable("RENVARIO_SCAN_CODE", " 6902 ");
            page.Click("扫码");
            // The spaces around the scanned code are dropped, since the list then holds the
            // product with 条码 6902.
            Wait(() => list.ItemsSource is System.Collections.Generic.List<Products> l && l.Single().条码 == "6902", "the scanned product");
            // No modal page is left open after the scan.
            Assert.Empty(page.Navigation.ModalStack);
            page.Find<SearchBar>("searchBar").Type("");
            // An empty search sets the list back to null, not to an empty list.
            Wait(() => list.ItemsSource == null, "the list cleared");

            page.Click("+");
            var entry = Shown<ProductEntryPage>();
            Editor(entry, "商品").Type("芬达");
            entry.Find<Editor>("EditorBarcode").Type("6903");
            Editor(entry, "价格").Type("2.5");
            entry.Find<Picker>("pickerCategory").SelectedIndex = 1;
            entry.Find<Picker>("pickerStatus").SelectedItem = "特价";
            entry.Find<Button>("btnSave").Click();
            Shown<ProductsPage>();
            // Reads the new product's name, price, category and status columns as one string.
            Assert.Equal("芬达|2.50|1|5", Exec("select ProductName + '|' + cast(UnitPrice as nvarchar(20)) + '|' + cast(CategoryID as nvarchar(9)) + '|' + cast(MarketingNO as nvarchar(9)) from Products where BarCode = '6903'"));

            page.Find<SearchBar>("searchBar").Type("6903");
            list.Tap(list.Rows<Products>(r => r.Count == 1).Single());
            entry = Shown<ProductEntryPage>();
            Assert.Equal("食品", entry.Find<Picker>("pickerCategory").SelectedItem);
            Editor(entry, "价格").Type("2.8");
            // The toolbar's 保存 saves the edit just as btnSave did for the new product.
            entry.Click("保存");
            Shown<ProductsPage>();
            Assert.Equal(2.8m, Exec("select UnitPrice from Products where BarCode = '6903'"));
        }

        [Fact]
        public void A7_clients_are_found_saved_new_and_edited_and_chosen_for_an_open_order()
        {
            Start();
            Client("Bar Roma", "0612");
            var page = Menu<ClientsPage>("客户");
            var list = page.Find<ListView>("listView");
            page.Find<SearchBar>("searchBar").Type("roma");
            var roma = list.Rows<Clients>(r => r.Count == 1).Single();
            list.Tap(roma);
            var entry = Shown<ClientEntryPage>();
            Editor(entry, "电话").Type("0700");
            entry.Find<Button>("btnSave").Click();
            Shown<ClientsPage>();
            Assert.Equal("0700", Exec("select Phone from Customers where CompanyName = 'Bar Roma'"));

            page.Click("新客户");
            entry = Shown<ClientEntryPage>();
            Editor(entry, "客户名称").Type("Bodega Sur");
            Environment.SetEnvironmentVariable("RENVARIO_SCAN_CODE", "v77 ");
            entry.Click("扫码");
            // The scanned code is trimmed and upper-cased, so v77 becomes V77.
            Wait(() => Editor(entry, "VIP卡号").Text == "V77", "the scanned VIP card");
            entry.Click("保存");
            Shown<ClientsPage>();
            Assert.Equal("V77", Exec("select VIPID from Customers where CompanyName = 'Bodega Sur'"));

            // This first order is left without a client. The check further down shows that
            // choosing a client touches only the order in hand.
            Menu<OrdersListPage>("销售").Click("新单");
            int closed = ((Order)Shown<OrderPage>().BindingContext).OrderID;
            Top.Navigation.PopAsync();
            Shown<OrdersListPage>().Click("新单");
            var order = Shown<OrderPage>();
            order.Find<Button>("btnClient").Click();
            var choose = Shown<ClientsPage>();
            choose.Find<SearchBar>("searchBar").Type("Bodega");
            list = choose.Find<ListView>("listView");
            list.Tap(list.Rows<Clients>(r => r.Count == 1).Single());
            // btnSelect takes the client for the order and returns to that same order page.
            Shown<ClientEntryPage>().Find<Button>("btnSelect").Click();
            Assert.Same(order, Shown<OrderPage>());
            int bodega = Convert.ToInt32(Exec("select CustomerID from Customers where CompanyName = 'Bodega Sur'"));
            Wait(() => Exec("select CustomerID from Orders where OrderID = @o", ("@o", ((Order)order.BindingContext).OrderID)) is int c && c == bodega, "the order's client");
            // Exec turns the NULL into null, so the first order has no client.
            Assert.Null(Exec("select CustomerID from Orders where OrderID = @o", ("@o", closed)));
            order.Find<Button>("btnClient").Click();
            list = Shown<ClientsPage>().Find<ListView>("listView");
            // Opened from the order, the clients page shows only the order's client.
            Assert.Equal("Bodega Sur", list.Rows<Clients>(r => r.Count > 0).Single().客户名称);
            page = Menu<ClientsPage>("客户");
            page.Find<SearchBar>("searchBar").Type("roma");
            // The menu's clients page is not limited that way. The condition skips rows still
            // showing Bodega Sur before the search takes effect.
            Assert.Equal("Bar Roma", page.Find<ListView>("listView").Rows<Clients>(r => r.Count > 0 && r[0].客户名称 != "Bodega Sur").Single().客户名称);
        }

        /// <summary>
        /// Queues 拍照 for the choice dialog, then taps the image through its first gesture
        /// recognizer, which must be a tap recognizer for the cast to hold.
        /// </summary>
        static void TakePhoto(Page page, string image)
        {
            renvaRio.Host.Phone.Answers.Enqueue("拍照");
            var view = page.Find<View>(image);
            ((TapGestureRecognizer)view.GestureRecognizers[0]).SendTapped(view);
        }

        [Fact]
        public void New_clients_and_products_keep_the_photo_taken()
        {
            Start();
            string photo = Path.Combine(Path.GetTempPath(), Database + ".jpg");
            File.WriteAllBytes(photo, new byte[] { 0xFF, 0xD8, 7, 0xFF, 0xD9 });
            Environment.SetEnvironmentVariable("RENVARIO_CAMERA_FILE", photo);
            Menu<ClientsPage>("客户").Click("新客户");
            var client = Shown<ClientEntryPage>();
            Editor(client, "客户名称").Type("Bodega Sur");
            TakePhoto(client, "UserLogo");
            // UpdateImage on the client turns true once the photo is taken, before anything is
            // saved.
            Wait(() => ((Clients)client.BindingContext).UpdateImage, "the client's photo");
            client.Click("保存");
            // Length 5 matches the five bytes written to the photo file.
            Wait(() => Exec("select Picture from Customers") is byte[] b && b.Length == 5, "the client's photo stored");

            // The product photo is checked in Products.Image after this setting is switched on.
            Menu<ConfigPage>("设置").Field<Switch>("商品图片直存数据库").IsToggled = true;
            Menu<ProductsPage>("商品").Click("+");
            var product = Shown<ProductEntryPage>();
            Editor(product, "商品").Type("芬达");
            TakePhoto(product, "PhotoImage");
            Wait(() => ((Products)product.BindingContext).UpdateImage, "the product's photo");
            product.Click("保存");
            Wait(() => Exec("select Image from Products") is byte[] b && b.Length == 5, "the product's photo stored");
        }

        /// <summary>
        /// Finds an editor by its placeholder. Single throws when none or several match.
        /// </summary>
        static Editor Editor(Page page, string placeholder) => All(page).OfType<Editor>().Single(e => e.Placeholder == placeholder);
    }
}
