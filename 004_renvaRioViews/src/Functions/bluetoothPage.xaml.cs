/*
 * Code-behind for a page that only builds its compiled XAML content.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace renvaRio.Views.Functions
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class bluetoothPage : ContentPage
    {
        public bluetoothPage()
        {
            InitializeComponent();
        }
    }
}
