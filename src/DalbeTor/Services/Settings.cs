/*
 * Defines the values the settings page edits (SettingsSnapshot) and the full set the browser keeps
 * (Settings, which adds its own state), and stores the full set as indented JSON in settings.json.
 * Snapshot and ApplySnapshot copy only the properties declared on SettingsSnapshot, so the page
 * can neither read nor overwrite the extra Settings fields. Loading falls back to defaults when
 * the file is missing or unreadable.
 */
using System.IO;
using System.Text.Json;

namespace DalbeTor.Services
{
    /// <summary>What the settings page shows and edits (its JSON: settings.data / settings.set).</summary>
    public class SettingsSnapshot
    {
        public string Theme { get; set; } = "System";
        public string Accent { get; set; } = "#2F6FEB";
        public string Homepage { get; set; } = "https://telriro.newtab/index.html";
        public bool StartOnHomepage { get; set; }
        /// <summary>
        /// The default search is the first engine's template, which still holds its {q}
        /// placeholder.
        /// </summary>
        public string SearchTemplate { get; set; } = SearchEngines.All[0].Template;
        public bool MemorySaver { get; set; }
        public int SuspendAfterSeconds { get; set; } = 60;
        public bool IncognitoClearsOnClose { get; set; } = true;
        public bool ShowShortcuts { get; set; } = true;
        public bool BlockAds { get; set; } = true;
        public bool BlockTrackers { get; set; } = true;
        public bool SpellCheck { get; set; } = true;
    }

    /// <summary>All settings: the page's ones plus the state the browser keeps for itself.</summary>
    public class Settings : SettingsSnapshot
    {
        public bool FirstRunDone { get; set; }
        public bool UpdateAutoCheck { get; set; } = true;
        public string UpdateLastChecked { get; set; } = "";
        /// <summary>The Telriro site (account, trending) and the update manifest.</summary>
        public string TelriroBaseUrl { get; set; } = "https://telriro.example";
        public string UpdateManifestUrl { get; set; } = "https://telriro.example/seldetec/update.json";

        /// <summary>
        /// Only page-visible values are copied; FirstRunDone, the update state and the URLs stay
        /// out.
        /// </summary>
        public SettingsSnapshot Snapshot() { var s = new SettingsSnapshot(); Copy(this, s); return s; }

        public void ApplySnapshot(SettingsSnapshot s) => Copy(s, this);

        private static void Copy(SettingsSnapshot from, SettingsSnapshot to)
        {
            // Reflection over SettingsSnapshot's public properties means a property added there is
            // copied with no extra code. One added only to Settings is not copied.
            foreach (var p in typeof(SettingsSnapshot).GetProperties()) p.SetValue(to, p.GetValue(from));
        }
    }

    /// <summary>settings.json under App.DataDir.</summary>
    public static class SettingsStore
    {
        private static string FilePath => Path.Combine(App.DataDir, "settings.json");

        /// <summary>A missing or unreadable file gives the defaults.</summary>
        public static Settings Load()
        {
            try
            {
                // A property absent from the JSON keeps its initializer value, so older files pick
                // up defaults for newer settings. JSON "null" gives defaults through ??.
                if (File.Exists(FilePath)) return JsonSerializer.Deserialize<Settings>(File.ReadAllText(FilePath)) ?? new Settings();
            }
            catch { }
            return new Settings();
        }

        public static void Save(Settings s)
        {
            Directory.CreateDirectory(App.DataDir);
            // Overwrites the whole file; the directory is created first so the first save works.
            File.WriteAllText(FilePath, JsonSerializer.Serialize(s, new JsonSerializerOptions { WriteIndented = true }));
        }
    }
}
