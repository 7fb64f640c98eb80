using renvaRio.LocalNotifications;
using renvaRio.Services;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.Internals;

namespace renvaRio.Host
{
    /// <summary>
    /// The phone's part of renvaRio on this machine: the platform services Xamarin.Forms needs, the
    /// classes the Android project hands in, and the answers to the pages' alerts, action sheets
    /// and prompts (taken from Answers in order; with none queued, an alert or sheet is
    /// cancelled and a prompt left empty). Every dialog is printed and kept in Dialogs.
    /// </summary>
    public static class Phone
    {
        public static readonly ConcurrentQueue<string> Answers = new ConcurrentQueue<string>();
        public static readonly List<string> Dialogs = new List<string>();
        static bool started;

        public static void Start()
        {
            if (started) return;
            started = true;
            Device.PlatformServices = new PlatformServices();
            Device.Info = new PhoneInfo();
            DependencyService.Register<ISystemResourcesProvider, SystemResources>();
            DependencyService.Register<INotificationManager, NotificationManager>();
            DependencyService.Register<IIPAddressManager, IPAddressManager>();
            var receiver = new object();
            MessagingCenter.Subscribe<Page, AlertArguments>(receiver, Page.AlertSignalName, (page, a) =>
                a.SetResult(Answer($"{a.Title}: {a.Message} [{a.Accept}|{a.Cancel}]", a.Cancel) == a.Accept));
            MessagingCenter.Subscribe<Page, ActionSheetArguments>(receiver, Page.ActionSheetSignalName, (page, a) =>
                a.SetResult(Answer($"{a.Title} [{string.Join("|", a.Buttons)}]", a.Cancel)));
            MessagingCenter.Subscribe<Page, PromptArguments>(receiver, Page.PromptSignalName, (page, a) =>
                a.SetResult(Answer($"{a.Title}: {a.Message} ({a.InitialValue})", null)));
        }

        static string Answer(string shown, string cancel)
        {
            lock (Dialogs) Dialogs.Add(shown);
            string answer = Answers.TryDequeue(out string queued) ? queued : cancel;
            Console.WriteLine($"[dialog] {shown} -> {answer}");
            return answer;
        }

        class PlatformServices : IPlatformServices
        {
            public bool IsInvokeRequired => false;
            public string RuntimePlatform => Device.Android;
            public OSAppTheme RequestedTheme => OSAppTheme.Light;
            public void BeginInvokeOnMainThread(Action action) => action();
            public Ticker CreateTicker() => new TimerTicker();
            public Assembly[] GetAssemblies() => AppDomain.CurrentDomain.GetAssemblies();
            public string GetHash(string input) => GetMD5Hash(input);
            public string GetMD5Hash(string input) =>
                string.Concat(MD5.HashData(Encoding.UTF8.GetBytes(input)).Select(b => b.ToString("x2")));
            public double GetNamedSize(NamedSize size, Type targetElementType, bool useOldSizes) => size switch
            {
                NamedSize.Micro => 10, NamedSize.Small or NamedSize.Caption => 12, NamedSize.Medium => 17,
                NamedSize.Large => 22, NamedSize.Title => 24, NamedSize.Subtitle => 18, NamedSize.Header => 26,
                _ => 14
            };
            public Color GetNamedColor(string name) => Color.Default;
            public Task<Stream> GetStreamAsync(Uri uri, CancellationToken cancellationToken) => new System.Net.Http.HttpClient().GetStreamAsync(uri);
            public IIsolatedStorageFile GetUserStoreForApplication() => null;
            public void OpenUriAction(Uri uri) => Console.WriteLine("[open] " + uri);
            public void QuitApplication() => Console.WriteLine("[quit]");
            public SizeRequest GetNativeSize(VisualElement view, double widthConstraint, double heightConstraint) => new SizeRequest(new Size(100, 40));

            public void StartTimer(TimeSpan interval, Func<bool> callback)
            {
                Timer timer = null;
                timer = new Timer(_ =>
                {
                    if (!callback()) timer.Dispose();
                }, null, interval, interval);
            }
        }

        class TimerTicker : Ticker
        {
            Timer timer;
            protected override void EnableTimer() => timer = new Timer(_ => SendSignals(), null, 16, 16);
            protected override void DisableTimer() => timer?.Dispose();
        }

        class PhoneInfo : DeviceInfo
        {
            public override Size PixelScreenSize => new Size(Xamarin.Essentials.DeviceDisplay.MainDisplayInfo.Width, Xamarin.Essentials.DeviceDisplay.MainDisplayInfo.Height);
            public override Size ScaledScreenSize => PixelScreenSize;
            public override double ScalingFactor => 1;
        }

        class SystemResources : ISystemResourcesProvider
        {
            public IResourceDictionary GetSystemResources() => new ResourceDictionary();
        }

        class NotificationManager : INotificationManager
        {
            public void Initialize() => Console.WriteLine("[notifications] ready");
        }

        /// <summary>This machine's IPv4 address on its network (127.0.0.1 when it has none).</summary>
        class IPAddressManager : IIPAddressManager
        {
            public string GetIPAddress() =>
                (Dns.GetHostAddresses(Dns.GetHostName()).FirstOrDefault(a => a.AddressFamily == AddressFamily.InterNetwork && !IPAddress.IsLoopback(a))
                 ?? IPAddress.Loopback).ToString();
        }
    }
}
