// Stand-in for Xamarin.Essentials.Launcher and AppInfo (the served package's netstandard build
// throws): on the desktop host they only write to the console what would open.
using System;
using System.Threading.Tasks;

namespace Xamarin.Essentials
{
    public static class Launcher
    {
        public static Task OpenAsync(Uri uri)
        {
            Console.WriteLine("[Launcher] would open " + uri);
            return Task.CompletedTask;
        }
    }

    public static class AppInfo
    {
        public static void ShowSettingsUI() => Console.WriteLine("[AppInfo] would open this app's page in the system settings");
    }
}
