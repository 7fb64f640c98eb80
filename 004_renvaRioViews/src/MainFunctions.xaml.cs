/*
 * Opens pages that testViewModel asks for and links a scroll view to its buttons. A "Hi" message
 * carries a page Type, which is created and pushed; scrolling writes the offset into a button
 * label, and two buttons scroll back to the top.
 */
using renvaRio.ViewModels;
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace renvaRio.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class MainFunctions : ContentPage
    {
        public MainFunctions()
        {
            InitializeComponent();

           
            MessagingCenter.Subscribe<testViewModel, Type>(this, "Hi", async (sender, arg) =>
            {
                // The Type must be a Page with a public parameterless constructor, otherwise this
                // line throws.
                Page page = (Page)Activator.CreateInstance(arg);
                await this.Navigation.PushAsync(page);
            });

            scrollView.Scrolled += (sender, e) =>
            {
                
                button.Text = "回到顶部(" + e.ScrollX + "," + e.ScrollY + ")";

            };
            button.Clicked += (sender, e) =>
            {
                scrollView.ScrollToAsync(0, 0, true);
            };
            searchBtnOrder.Clicked += (sender, e) =>
            {
                scrollView.ScrollToAsync(0, 0, true);
            };
            
        }


        private async void PressMeButton_Pressed(object sender, EventArgs e)
        {
            (sender as Button).Text = "pressed!";
            // Turns 180 degrees from the current angle over 100 ms, so each press adds a
            // half-turn.
            await (sender as Button).RelRotateTo(180, 100);
        }
        private void PressMeButton_Clicked(object sender, EventArgs e)
        {
            (sender as Button).Text = "+";
        }
    }
}
