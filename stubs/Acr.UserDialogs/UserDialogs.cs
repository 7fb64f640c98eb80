// Stand-in for the Acr.UserDialogs package, which no registry here serves: on the desktop host the
// phone's dialogs are lines on the console, and each completes at once (a prompt answers with the
// value it was opened with).
using System;
using System.Drawing;
using System.Threading.Tasks;

namespace Acr.UserDialogs
{
    public sealed class UserDialogs
    {
        public static UserDialogs Instance { get; } = new UserDialogs();

        UserDialogs()
        {
        }

        public ProgressDialog Progress(string title) => new ProgressDialog("Progress", title);

        public IDisposable Loading(string title) => new ProgressDialog("Loading", title);

        public void Alert(string message) => Console.WriteLine("[Alert] " + message);

        public Task<DateTime> DatePromptAsync(string title, DateTime selectedDate)
        {
            Console.WriteLine($"[DatePrompt] {title}: {selectedDate:yyyy-MM-dd} (answered at once)");
            return Task.FromResult(selectedDate);
        }

        public void Toast(ToastConfig config) =>
            Console.WriteLine($"[Toast] {config.Message} ({config.Duration} ms, background {config.BackgroundColor.Name})");
    }

    public sealed class ProgressDialog : IDisposable
    {
        readonly string kind;
        readonly string title;
        bool closed;

        internal ProgressDialog(string kind, string title)
        {
            this.kind = kind;
            this.title = title;
            Console.WriteLine($"[{kind}] {title}");
        }

        /// <summary>
        /// Only stored in this stub, and printed once when a Progress dialog closes, whereas the
        /// package's progress dialog redraws its bar each time this value is set.
        /// </summary>
        public int PercentComplete { get; set; }

        public void Dispose()
        {
            if (closed)
                return;
            closed = true;
            Console.WriteLine($"[{kind}] {title} closed" + (kind == "Progress" ? $" at {PercentComplete}%" : ""));
        }
    }

    public sealed class ToastConfig
    {
        public ToastConfig(string message)
        {
            Message = message;
        }

        internal string Message { get; }

        internal int Duration { get; private set; }

        internal Color BackgroundColor { get; private set; }

        public void SetDuration(int milliseconds) => Duration = milliseconds;

        public void SetBackgroundColor(Color color) => BackgroundColor = color;
    }
}
