/*
 * Shows one of the Microcharts sample charts in chartView, starting with the third one whenever
 * the page appears and switching as the slider moves.
 */
using Microcharts;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace renvaRio.Views.Functions
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class MicrochartsPage : ContentPage
    {
        Chart[] charts = Microcharts.Samples.Data.CreateXamarinSample();

        public MicrochartsPage()
        {
            InitializeComponent();
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();

            this.chartView.Chart = charts[2];
        }

        private void Slider_ValueChanged(object sender, ValueChangedEventArgs e)
        {
            // The slider value is truncated to an index, and values above the last index fall back
            // to chart 0; with five charts, 2.7 picks charts[2] and 4.5 picks charts[0].
            this.chartView.Chart = charts[(int)(e.NewValue > charts.Length - 1 ? 0 : e.NewValue)];
        }
    }
}
