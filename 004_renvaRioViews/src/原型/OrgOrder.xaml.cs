/*
 * Xamarin.Forms page whose whole layout comes from compiled XAML.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace renvaRio.Views.原型
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class OrgOrder : ContentPage
    {
        public OrgOrder()
        {
            // Builds the XAML-declared controls; named elements stay null until this runs.
            InitializeComponent();
        }
    }
}
