// Stand-in for Xamarin.Essentials.Vibration (the served package's netstandard build throws): a
// desktop has no vibration motor, so a call only writes a line to the console saying so.
using System;

namespace Xamarin.Essentials
{
    public static class Vibration
    {
        public static void Vibrate() => Vibrate(TimeSpan.FromMilliseconds(500));

        public static void Vibrate(TimeSpan duration) =>
            Console.WriteLine($"[Vibration] {duration.TotalMilliseconds} ms asked; this desktop has no vibration motor, nothing vibrates.");
    }
}
