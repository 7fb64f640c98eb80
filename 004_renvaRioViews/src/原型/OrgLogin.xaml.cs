/*
 * Xamarin.Forms page code-behind with no logic of its own; its layout comes from compiled XAML.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace renvaRio.Views.原型
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class OrgLogin : ContentPage
    {
        public OrgLogin()
        {
            InitializeComponent();
        }
    }
}
