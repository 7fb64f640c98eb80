/*
 * Builds the side menu and passes each selection to the main page's NavigateFromMenu. 初始化 fills
 * menuItems from the login state and the Authoritys flags and binds the list to ListViewMenu. It
 * runs once at construction and again through 登录后 whenever a ConfigPage or UserProfilePage sends
 * "Authent". The selection handler is attached after that first call, so later selection changes,
 * including those made in code, cause navigation.
 */
using DORVOLIO;
using DORVOLIO.Models;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace renvaRio.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    [DesignTimeVisible(false)]
    public partial class MenuPage : ContentPage
    {
        List<HomeMenuItem> menuItems;
        MainPage RootPage => Application.Current.MainPage as MainPage;
        public MenuPage()
        {
            InitializeComponent();

            MessagingCenter.Subscribe<ConfigPage, string>(this, "Authent", (sender, arg) =>
            {
                登录后();
            });
            MessagingCenter.Subscribe<UserProfilePage, string>(this, "Authent", (sender, arg) =>
            {
                登录后();
            });
            MessagingCenter.Subscribe<HomePage>(this, "Login", (sender) =>
            {
                // Picks the fourth item from the end, which is the Profile entry in both lists:
                // index 5 of 9 when authenticated with both flags set, index 2 of 6 when logged
                // out.
                ListViewMenu.SelectedItem = menuItems[menuItems.Count - 4];
            });

            初始化();
            ListViewMenu.ItemSelected += async (sender, e) =>
            {
                // A null selection has no item to navigate to, so it is ignored.
                if (e.SelectedItem == null)
                    return;

                var id = (int)((HomeMenuItem)e.SelectedItem).Id;
                await RootPage.NavigateFromMenu(id);
            };
        }
        void 登录后()
        {
            初始化();
            // Selecting the rebuilt list's first item, Home, fires the attached handler and
            // navigates there.
            ListViewMenu.SelectedItem = menuItems[0];
        }
        void 初始化()
        {
            // Orders and Clients appear only with Sale_Product_Customer and Report only with
            // ReportHide; the fixed tail of Profile, Config, Testb and Testa must keep this order
            // for the "Login" handler to land on Profile.
            if (Login.IsAuthenticated)
            {
                menuItems = new List<HomeMenuItem>
                {
                    new HomeMenuItem {Id = MenuItemType.Home, Title="主页" },
                    new HomeMenuItem {Id = MenuItemType.Products, Title="商品" },
                };
                if (Authoritys.Sale_Product_Customer)
                {
                    menuItems.Add(new HomeMenuItem { Id = MenuItemType.Orders, Title = "销售" });
                }

                if (Authoritys.Sale_Product_Customer)
                {
                    menuItems.Add(new HomeMenuItem { Id = MenuItemType.Clients, Title = "客户" });
                }

                if (Authoritys.ReportHide)
                {
                    menuItems.Add(new HomeMenuItem { Id = MenuItemType.Report, Title = "报表" });
                }

                menuItems.Add(new HomeMenuItem { Id = MenuItemType.Profile, Title = "注销" });

                menuItems.Add(new HomeMenuItem { Id = MenuItemType.Config, Title = "设置" });

                menuItems.Add(new HomeMenuItem { Id = MenuItemType.Testb, Title = "工具" });
                
                menuItems.Add(new HomeMenuItem { Id = MenuItemType.Testa, Title = "关于" });
            }
            else
            {
                menuItems = new List<HomeMenuItem>
                {
                    new HomeMenuItem {Id = MenuItemType.Home, Title="主页" },
                    new HomeMenuItem {Id = MenuItemType.Products, Title="商品" },
                    new HomeMenuItem {Id = MenuItemType.Profile, Title="登录"},
                    new HomeMenuItem {Id = MenuItemType.Config, Title="设置" },
                    new HomeMenuItem {Id = MenuItemType.Testb, Title="工具" },
                    new HomeMenuItem {Id = MenuItemType.Testa, Title="关于" },
                };
            }
            
            ListViewMenu.ItemsSource = menuItems;
            // On the first call, from the constructor, the selection handler is not attached yet
            // (it is attached once, after it), so this only highlights Home without navigating.
            ListViewMenu.SelectedItem = menuItems[0];
        }
    }
}
