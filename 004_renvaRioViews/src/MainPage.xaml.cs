/*
 * Hosts the app's master-detail shell and swaps its detail pane when a menu entry is chosen. Each
 * menu id maps to one NavigationPage, built on first request and kept in MenuPages, so returning
 * to an entry shows the same page with whatever navigation stack it had. The constructor seeds
 * that cache with the XAML-declared detail page under the Home id. NavigateFromMenu, called from
 * the menu's selection handler, looks up or builds the page, installs it as Detail and then closes
 * the master pane.
 */
using DORVOLIO.Models;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace renvaRio.Views

{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    [DesignTimeVisible(false)]
    public partial class MainPage : MasterDetailPage
    {
        /// <summary>
        /// Keyed by the int value of MenuItemType; entries are only added, never removed, so every
        /// page built stays alive as long as this MainPage does.
        /// </summary>
        Dictionary<int, NavigationPage> MenuPages = new Dictionary<int, NavigationPage>();
        public MainPage()
        {
            InitializeComponent();

            // In landscape the menu and the detail are shown side by side; otherwise the menu
            // slides over the detail.
            MasterBehavior = MasterBehavior.SplitOnLandscape;

            MenuPages.Add((int)MenuItemType.Home, (NavigationPage)Detail);
        }

        public async Task NavigateFromMenu(int id)
        {
            if (!MenuPages.ContainsKey(id))
            {
                switch (id)
                {
                    case (int)MenuItemType.Home:
                        MenuPages.Add(id, new NavigationPage(new MainFunctions()));
                        break;
                    case (int)MenuItemType.Search:
                        MenuPages.Add(id, new NavigationPage(new SearchPage()));
                        break;
                    case (int)MenuItemType.Orders:
                        MenuPages.Add(id, new NavigationPage(new OrdersListPage()));
                        break;
                    case (int)MenuItemType.Products:
                        MenuPages.Add(id, new NavigationPage(new ProductsPage()));
                        break;
                    case (int)MenuItemType.Clients:
                        MenuPages.Add(id, new NavigationPage(new ClientsPage()));
                        break;
                    case (int)MenuItemType.Report:
                        MenuPages.Add(id, new NavigationPage(new ReportDay()));
                        break;
                    case (int)MenuItemType.Config:
                        MenuPages.Add(id, new NavigationPage(new ConfigPage()));
                        break;
                    case (int)MenuItemType.Profile:
                        MenuPages.Add(id, new NavigationPage(new UserProfilePage()));
                        break;
                    case (int)MenuItemType.Testa:
                        MenuPages.Add(id, new NavigationPage(new AboutPage()));
                        break;
                    case (int)MenuItemType.Testb:
                        MenuPages.Add(id, new NavigationPage(new Page2()));
                        break;
                    // An id with no case adds nothing, so the lookup below throws
                    // KeyNotFoundException for it.
                    default:
                        break;
                }
            }

            var newPage = MenuPages[id];

            // Choosing the entry that is already shown changes nothing, and the master pane is
            // left as it is.
            if (newPage != null && Detail != newPage)
            {
                Detail = newPage;

                // On Android only, the master pane stays open for 100 ms after the new detail is
                // set, before it is hidden.
                if (Device.RuntimePlatform == Device.Android)
                    await Task.Delay(100);

                IsPresented = false;
            }
        }
    }
}
