/*
 * A keypad page that adds each pressed button's text to displayLabel and removes the last
 * character on backspace.
 */
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace renvaRio.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class KeypadPage : ContentPage
    {
        public KeypadPage()
        {
            InitializeComponent();
        }

        void OnKey(object sender, EventArgs e)
        {
            displayLabel.Text += ((Button)sender).Text;
        }

        void OnBackspace(object sender, EventArgs e)
        {
            // Null text counts as empty, so backspace on a fresh label does nothing.
            string 文字 = displayLabel.Text ?? "";
            if (文字.Length > 0) displayLabel.Text = 文字.Substring(0, 文字.Length - 1);
        }
    }
}
