/*
 * Two buttons send "Hi" through MessagingCenter, one with no argument and one with the name
 * entry's text. MessagingCenter matches subscribers by argument type, so each message reaches
 * different subscribers.
 */
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace renvaRio.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class SearchPage : ContentPage
    {
        public SearchPage()
        {
            InitializeComponent();
        }

        void SayHi_Clicked(object sender, EventArgs e)
        {
            MessagingCenter.Send(this, "Hi");
        }

        void SayHiName_Clicked(object sender, EventArgs e)
        {
            MessagingCenter.Send(this, "Hi", name.Text);
        }
    }
}
