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
        // MessagingCenter holds its subscribers weakly, so the dialogs' subscriber is kept here.
        static readonly object receiver = new object();

        static Looper looper;

        /// <summary>Readies the phone's part; called again before each new App, as for a new process.</summary>
        public static void Start()
        {
            SynchronizationContext.SetSynchronizationContext(looper = new Looper());
            if (started) return;
            started = true;
            Device.PlatformServices = new PlatformServices();
            Device.Info = new PhoneInfo();
            DependencyService.Register<ISystemResourcesProvider, SystemResources>();
            DependencyService.Register<INotificationManager, NotificationManager>();
            DependencyService.Register<IIPAddressManager, IPAddressManager>();
            AnswerDialogs();
        }

        /// <summary>Subscribes the answers to the pages' dialogs (again after MessagingCenter was cleared).</summary>
        public static void AnswerDialogs()
        {
            MessagingCenter.Unsubscribe<Page, AlertArguments>(receiver, Page.AlertSignalName);
            MessagingCenter.Unsubscribe<Page, ActionSheetArguments>(receiver, Page.ActionSheetSignalName);
            MessagingCenter.Unsubscribe<Page, PromptArguments>(receiver, Page.PromptSignalName);
            MessagingCenter.Subscribe<Page, AlertArguments>(receiver, Page.AlertSignalName, (page, a) =>
                a.SetResult(Answer($"{a.Title}: {a.Message} [{a.Accept}|{a.Cancel}]", a.Cancel) == a.Accept));
            MessagingCenter.Subscribe<Page, ActionSheetArguments>(receiver, Page.ActionSheetSignalName, (page, a) =>
                a.SetResult(Answer($"{a.Title} [{string.Join("|", a.Buttons)}]", a.Cancel)));
            MessagingCenter.Subscribe<Page, PromptArguments>(receiver, Page.PromptSignalName, (page, a) =>
                a.SetResult(Answer($"{a.Title}: {a.Message} ({a.InitialValue})", null)));
        }

        /// <summary>
        /// The part of Android's LoadApplication and page renderers in the pages' lifecycle: a push or
        /// pop takes its transition (50 ms); the page a menu choice, push, pop or modal shows appears
        /// 50 ms after it is shown, if it is still shown then; the page it covers or removes
        /// disappears at once.
        /// </summary>
        public static void LoadApplication(Application app)
        {
            looper.Release();
            app.ModalPushed += (s, e) => { Hide(Shown(app, Modals(app).Count - 2)); Appear(app, e.Modal); };
            app.ModalPopped += (s, e) => { ((IPageController)e.Modal).SendDisappearing(); Appear(app, Shown(app, Modals(app).Count - 1)); };
            Watch(app, app.MainPage);
            Appear(app, app.MainPage);
        }

        /// <summary>Waits for the condition, checking every 20 ms; false when it is still unmet after the timeout.</summary>
        public static bool WaitFor(Func<bool> condition, int timeoutMs = 10000)
        {
            for (var clock = System.Diagnostics.Stopwatch.StartNew(); clock.ElapsedMilliseconds < timeoutMs; Thread.Sleep(20))
                if (condition()) return true;
            return condition();
        }

        static IReadOnlyList<Page> Modals(Application app) => app.MainPage.Navigation.ModalStack;

        static Page Shown(Application app, int modal) => modal >= 0 ? Modals(app)[modal] : app.MainPage;

        static void Watch(Application app, Page page)
        {
            if (page is MasterDetailPage md)
            {
                md.PropertyChanging += (s, e) => { if (e.PropertyName == "Detail") Hide(md.Detail); };
                md.PropertyChanged += (s, e) => { if (e.PropertyName == "Detail") { Watch(app, md.Detail); Appear(app, md.Detail); } };
                Watch(app, md.Detail);
            }
            else if (page is NavigationPage nav)
            {
                // A push or pop takes its transition; the page leaves the stack when it is over.
                ((INavigationPageController)nav).PushRequested += (s, e) => e.Task = Task.Delay(50).ContinueWith(_ => true);
                ((INavigationPageController)nav).PopRequested += (s, e) => e.Task = Task.Delay(50).ContinueWith(_ => true);
                nav.Pushed += (s, e) => { Hide(nav.Navigation.NavigationStack.Reverse().Skip(1).FirstOrDefault()); Appear(app, e.Page); };
                nav.Popped += (s, e) => { Hide(e.Page); Appear(app, nav.CurrentPage); };
            }
        }

        static void Hide(Page page)
        {
            if (page is MasterDetailPage md) { Hide(md.Master); Hide(md.Detail); }
            if (page is NavigationPage nav) Hide(nav.CurrentPage);
            if (page != null) ((IPageController)page).SendDisappearing();
        }

        static void Appear(Application app, Page page) => ThreadPool.QueueUserWorkItem(_ =>
        {
            Thread.Sleep(50);
            if (IsShown(app, page)) Show(page);
        });

        static void Show(Page page)
        {
            // Shown by a renderer: its alerts, sheets and prompts go out (those asked before wait till now).
            typeof(VisualElement).GetProperty("IsPlatformEnabled", BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic).SetValue(page, true);
            ((IPageController)page).SendAppearing();
            if (page is MasterDetailPage md) { Show(md.Master); Show(md.Detail); }
            if (page is NavigationPage nav) Show(nav.CurrentPage);
        }

        static bool IsShown(Application app, Page page) => page.Parent switch
        {
            NavigationPage nav => nav.CurrentPage == page && IsShown(app, nav),
            MasterDetailPage md => (md.Detail == page || md.Master == page) && IsShown(app, md),
            Application _ => Modals(app).LastOrDefault() == page || (page == app.MainPage && Modals(app).Count == 0),
            _ => false
        };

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
            public IIsolatedStorageFile GetUserStoreForApplication() => new AppStorage();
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

        /// <summary>
        /// The main thread's looper: what the app's constructor starts and posts back (the
        /// continuations of its awaits) runs once the app is loaded, as on the phone; later posts
        /// run at once on a pool thread.
        /// </summary>
        class Looper : SynchronizationContext
        {
            List<(SendOrPostCallback, object)> held = new List<(SendOrPostCallback, object)>();

            public override void Post(SendOrPostCallback d, object state)
            {
                lock (this)
                    if (held != null) { held.Add((d, state)); return; }
                ThreadPool.QueueUserWorkItem(_ => d(state));
            }

            public void Release()
            {
                List<(SendOrPostCallback, object)> posted;
                lock (this) { posted = held; held = null; }
                foreach (var (d, state) in posted) ThreadPool.QueueUserWorkItem(_ => d(state));
            }
        }

        /// <summary>The app's own storage (the image cache): a folder in this machine's temp folder.</summary>
        class AppStorage : IIsolatedStorageFile
        {
            static readonly string root = Path.Combine(Path.GetTempPath(), "renvaRio-storage");
            static string Full(string path) => Path.Combine(root, path);
            public Task CreateDirectoryAsync(string path) => Task.FromResult(Directory.CreateDirectory(Full(path)));
            public Task<bool> GetDirectoryExistsAsync(string path) => Task.FromResult(Directory.Exists(Full(path)));
            public Task<bool> GetFileExistsAsync(string path) => Task.FromResult(File.Exists(Full(path)));
            public Task<DateTimeOffset> GetLastWriteTimeAsync(string path) => Task.FromResult(new DateTimeOffset(File.GetLastWriteTimeUtc(Full(path))));
            public Task<Stream> OpenFileAsync(string path, FileMode mode, FileAccess access) => OpenFileAsync(path, mode, access, FileShare.Read);
            public Task<Stream> OpenFileAsync(string path, FileMode mode, FileAccess access, FileShare share) =>
                Task.FromResult<Stream>(new FileStream(Full(path), mode, access, share));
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
