/*
 * A Xamarin.Forms page whose layout comes from XAML compiled at build time.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace renvaRio.Views.原型
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class OrgOrderList : ContentPage
    {
        public OrgOrderList()
        {
            // Must run first so the XAML-defined elements exist.
            InitializeComponent();
        }
    }
}
