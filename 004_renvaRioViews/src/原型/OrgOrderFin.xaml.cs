/*
 * A Xamarin.Forms page with XAML compiled at build time and no code-behind logic of its own.
 */
using System.Net.Http;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace renvaRio.Views.原型
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class OrgOrderFin : ContentPage
    {
            
        public OrgOrderFin()
        {
            // Loads the controls declared in the page's XAML; without this call the page stays
            // empty.
            InitializeComponent();
        }

    }
}
