// Stand-in for Xamarin.Essentials.DeviceInfo and DeviceDisplay (the served package's netstandard
// build throws): they answer about the desktop the host runs on. The display size comes from
// RENVARIO_DISPLAY ("WIDTHxHEIGHT" in pixels), else a plain portrait phone size of 1080x1920.
using System;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;

namespace Xamarin.Essentials
{
    public static class DeviceInfo
    {
        // Linux names the machine's maker and model in its DMI files; elsewhere they are unknown.
        public static string Model => ReadDmi("product_name") ?? "unknown";

        public static string Manufacturer => ReadDmi("sys_vendor") ?? "unknown";

        public static string Name => Environment.MachineName;

        public static string VersionString => Environment.OSVersion.Version.ToString();

        public static DevicePlatform Platform => new DevicePlatform(
            RuntimeInformation.IsOSPlatform(OSPlatform.Windows) ? "Windows"
            : RuntimeInformation.IsOSPlatform(OSPlatform.OSX) ? "macOS"
            : RuntimeInformation.IsOSPlatform(OSPlatform.Linux) ? "Linux"
            : Environment.OSVersion.Platform.ToString());

        public static DeviceIdiom Idiom => new DeviceIdiom("Desktop");

        /// <summary>
        /// DeviceType is always Physical here, even on a virtual machine, while Xamarin.Essentials
        /// reports Virtual on an emulator.
        /// </summary>
        public static DeviceType DeviceType => DeviceType.Physical;

        static string ReadDmi(string name)
        {
            try
            {
                var path = Path.Combine("/sys/class/dmi/id", name);
                var text = File.Exists(path) ? File.ReadAllText(path).Trim() : null;
                return string.IsNullOrEmpty(text) ? null : text;
            }
            catch (Exception)
            {
                return null;
            }
        }
    }

    public readonly struct DevicePlatform
    {
        readonly string name;
        internal DevicePlatform(string name) { this.name = name; }
        public override string ToString() => name ?? string.Empty;
    }

    public readonly struct DeviceIdiom
    {
        readonly string name;
        internal DeviceIdiom(string name) { this.name = name; }
        public override string ToString() => name ?? string.Empty;
    }

    public enum DeviceType
    {
        Physical,
    }

    public static class DeviceDisplay
    {
        public static DisplayInfo MainDisplayInfo
        {
            get
            {
                var given = Environment.GetEnvironmentVariable("RENVARIO_DISPLAY");
                if (string.IsNullOrWhiteSpace(given))
                    return new DisplayInfo(1080, 1920);
                var parts = given.ToLowerInvariant().Split('x');
                // A malformed RENVARIO_DISPLAY, such as "1080" or "a x 1920", throws
                // FormatException here, unlike Xamarin.Essentials, which reads the real screen.
                if (parts.Length != 2
                    || !double.TryParse(parts[0].Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out var width)
                    || !double.TryParse(parts[1].Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out var height))
                    throw new FormatException("RENVARIO_DISPLAY must be WIDTHxHEIGHT, e.g. 1080x1920; got: " + given);
                return new DisplayInfo(width, height);
            }
        }
    }

    /// <summary>
    /// Carries only Width and Height, unlike Xamarin.Essentials, whose DisplayInfo also has
    /// density, orientation and rotation.
    /// </summary>
    public readonly struct DisplayInfo
    {
        internal DisplayInfo(double width, double height)
        {
            Width = width;
            Height = height;
        }

        public double Width { get; }

        public double Height { get; }
    }
}
