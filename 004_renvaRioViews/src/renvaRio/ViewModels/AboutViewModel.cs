/*
 * Sets the About page title and exposes two commands: one opens a fixed web address in the
 * browser, and the other opens this app's page in the system settings.
 */
using System;
using System.Windows.Input;
using Xamarin.Essentials;
using Xamarin.Forms;

namespace renvaRio.ViewModels
{
    public class AboutViewModel : BaseViewModel
    {
        public ICommand OpenWebCommand { get; }
        public ICommand ShowSettingsUI { get; }

        public AboutViewModel()
        {
            Title = "关于";
            OpenWebCommand = new Command(() => Launcher.OpenAsync(new Uri("https://author-site.example")));
            ShowSettingsUI = new Command(() => AppInfo.ShowSettingsUI());
        }
    }
}
