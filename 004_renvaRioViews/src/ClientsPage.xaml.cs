using DORVOLIO.Models;
using DORVOLIO.Services;
using System;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace renvaRio.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ClientsPage : ContentPage
    {
        public ClientsPage()
        {
            InitializeComponent();
            // Leaving the search bar reruns the query with the current term.
            this.searchBar.Unfocused += (sender, e) => { 初始化(); };
            this.btnSearch.Clicked += (sender, e) => {
                this.searchBar.IsVisible = !this.searchBar.IsVisible;
                if (this.searchBar.IsVisible) this.searchBar.Focus();
            };
            this.btnNew.Clicked += async (sender, e) => {
                await Navigation.PushAsync(new ClientEntryPage() { BindingContext = new Clients() });
            };
            this.listView.ItemSelected += async (sender, e) => {
                if(e.SelectedItem != null)
                    await Navigation.PushAsync(new ClientEntryPage() { BindingContext = e.SelectedItem as DORVOLIO.Models.Clients });
            };
            MessagingCenter.Subscribe<ClientEntryPage, int>(this, "SelectClient", async (sender, arg) => {
                if (!System.Linq.Enumerable.Contains(sender.Navigation.NavigationStack, this)) return; // chosen in another section, or this page is closed
                // The page's own BindingContext holds the returned id; popping back fires
                // OnAppearing, which runs the search with it.
                this.BindingContext = arg;
                await Navigation.PopAsync();
            });
            // Adding customers is allowed only with the Sale_Product_Customer permission.
            this.btnNew.IsEnabled = DORVOLIO.Authoritys.Sale_Product_Customer;
        }

        async void 初始化()
        {
            // A non-empty BindingContext (the id sent by "SelectClient", or the order's client) always
            // wins over the typed text: the client with that id is listed, so once an id arrives the
            // search bar text is ignored. An empty term clears the list instead of querying.
            var id = this.BindingContext?.ToString() ?? "";
            var str = id != "" ? id : searchBar.Text ?? "";
            if (str == "")
            {
                this.listView.ItemsSource = null;
                return;
            }
            
            this.listView.ItemsSource = await 客户.查询Async(id != "" ? "" : str, id);
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            初始化();
        }
    }
}
