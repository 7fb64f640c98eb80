// Stand-in for Xamarin.Essentials.Preferences (the served package's netstandard build throws):
// the app's settings are kept in a JSON file, at the path in RENVARIO_PREFERENCES (read at each
// call) or else at <local app data>/renvaRio/preferences.json. Only string and bool values are
// used by the app.
using System;
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Xamarin.Essentials
{
    public static class Preferences
    {
        static readonly object gate = new object();

        public static string Get(string key, string defaultValue)
        {
            var token = Load()[key];
            return token != null && token.Type == JTokenType.String ? (string)token : defaultValue;
        }

        public static bool Get(string key, bool defaultValue)
        {
            var token = Load()[key];
            return token != null && token.Type == JTokenType.Boolean ? (bool)token : defaultValue;
        }

        // A null value removes the key, so a later Get answers its default.
        public static void Set(string key, string value) => Store(key, value == null ? null : new JValue(value));

        public static void Set(string key, bool value) => Store(key, new JValue(value));

        static string FilePath()
        {
            var given = Environment.GetEnvironmentVariable("RENVARIO_PREFERENCES");
            if (!string.IsNullOrEmpty(given))
                return given;
            var folder = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
            if (string.IsNullOrEmpty(folder))
                folder = Path.GetTempPath();
            return Path.Combine(folder, "renvaRio", "preferences.json");
        }

        static JObject Load()
        {
            lock (gate)
            {
                var path = FilePath();
                if (!File.Exists(path))
                    return new JObject();
                var text = File.ReadAllText(path);
                return string.IsNullOrWhiteSpace(text) ? new JObject() : JObject.Parse(text);
            }
        }

        static void Store(string key, JValue value)
        {
            lock (gate)
            {
                var all = Load();
                if (value == null)
                    all.Remove(key);
                else
                    all[key] = value;
                var path = FilePath();
                var folder = Path.GetDirectoryName(Path.GetFullPath(path));
                Directory.CreateDirectory(folder);
                File.WriteAllText(path, all.ToString(Formatting.Indented));
            }
        }
    }
}
