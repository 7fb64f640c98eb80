/*
 * Code-behind for a Xamarin.Forms page that does nothing at runtime beyond building its
 * XAML-defined content, compiled ahead of time.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

#region Microchart
using Microcharts;
using SkiaSharp;
using Entry = Microcharts.ChartEntry;
#endregion

namespace renvaRio.Views.Functions
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class AboutGraphicPage : ContentPage
    {
        public AboutGraphicPage()
        {
            InitializeComponent();
        }
    }
}
