/*
 * Code-behind for a page whose button runs a timed chain of Acr.UserDialogs popups: progress bar,
 * loading spinner, alert, toast and date prompt. Awaits and delays keep the popups one after
 * another rather than overlapping.
 */
using System;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using System.Collections.ObjectModel;

using Acr.UserDialogs;

namespace renvaRio.Views.Functions
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class AsyncBatchImagesPage : ContentPage
    {
        object lockobj;
        ObservableCollection<Uri> images;
        public AsyncBatchImagesPage()
        {
            InitializeComponent();
            images = new ObservableCollection<Uri>();
        }

        private async void Button_OnClicked(object sender, EventArgs e)
        {
            using (var prog = UserDialogs.Instance.Progress("Progress"))
            {
                // Counts from 0 to 99 percent over about six seconds (100 × 60 ms); leaving the
                // using block closes the dialog.
                for (var i = 0; i < 100; i++)
                {
                    prog.PercentComplete = i;
                    await Task.Delay(60);
                }
            }
            using (UserDialogs.Instance.Loading("Loading"))
            {
                await Task.Delay(5000);
            }
            UserDialogs.Instance.Alert("ShowError (Obselete)");
            await Task.Delay(4000);
            Toast();
            await Task.Delay(5000);
            await UserDialogs.Instance.DatePromptAsync("DatePrompt", DateTime.Now);
        }

        static void Toast()
        {
            // Builds a toast shown for three seconds on a dim grey background.
            var config = new ToastConfig("Toast");
            config.SetDuration(3000);
            config.SetBackgroundColor(System.Drawing.Color.DimGray);
            UserDialogs.Instance.Toast(config);
        }
    }
}
