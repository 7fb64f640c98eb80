/*
 * A start page whose one action, the login button, sends a "Login" message through MessagingCenter
 * with this page as the sender.
 */
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace renvaRio.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class HomePage : ContentPage
    {
        public HomePage()
        {
            InitializeComponent();
        }

        /// <summary>Asks the menu to open its login entry.</summary>
        void btnLogin_Clicked(object sender, EventArgs e)
        {
            MessagingCenter.Send(this, "Login");
        }
    }
}
