// Stand-in for the Plugin.NFC package, which no registry here serves: the desktop host has no NFC
// reader, so the tag is the text the person running the host gives in RENVARIO_NFC_TAG (read at
// each call). With it, NFC is available and enabled, and StartListening reports the tag at once:
// OnTagDiscovered, then OnMessageReceived, with that text as the tag's one record. With none given
// NFC is not available and StartListening reports nothing. The other events are there for the
// app's handlers; nothing on a desktop raises them.
using System;

namespace Plugin.NFC
{
    public delegate void TagMessageHandler(TagInfo tagInfo);

    public sealed class CrossNFC
    {
        public static CrossNFC Current { get; } = new CrossNFC();

        CrossNFC()
        {
        }

#pragma warning disable CS0067 // never raised on a desktop, see above
        public event EventHandler OnTagConnected;

        public event EventHandler OnTagDisconnected;

        public event TagMessageHandler OnMessagePublished;

        public event EventHandler OniOSReadingSessionCancelled;
#pragma warning restore CS0067

        public event EventHandler<TagInfo> OnTagDiscovered;

        public event TagMessageHandler OnMessageReceived;

        public bool IsAvailable => Given() != null;

        public bool IsEnabled => Given() != null;

        public void StartListening()
        {
            var text = Given();
            if (text == null)
            {
                Console.WriteLine("[NFC] not available (no RENVARIO_NFC_TAG given)");
                return;
            }
            var tag = new TagInfo(new[] { new TagRecord(text) });
            OnTagDiscovered?.Invoke(this, tag);
            OnMessageReceived?.Invoke(tag);
        }

        // Nothing is held while listening, so there is nothing to release.
        public void StopListening()
        {
        }

        static string Given()
        {
            var text = Environment.GetEnvironmentVariable("RENVARIO_NFC_TAG");
            return string.IsNullOrEmpty(text) ? null : text;
        }
    }

    public class TagInfo
    {
        internal TagInfo(TagRecord[] records)
        {
            Records = records;
        }

        public TagRecord[] Records { get; }

        // A given tag has no serial number.
        public string SerialNumber => null;

        public override string ToString() => "NFC tag: " + string.Join(" | ", Array.ConvertAll(Records, r => r.Message));
    }

    public class TagRecord
    {
        internal TagRecord(string message)
        {
            Message = message;
        }

        public string Message { get; }
    }
}
