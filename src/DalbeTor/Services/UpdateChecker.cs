using System.Diagnostics;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text.Json;

namespace DalbeTor.Services
{
    /// <summary>A newer version offered by the update manifest.</summary>
    public class UpdateInfo
    {
        public string Version { get; set; } = "";
        public string Url { get; set; } = "";
        public string Sha256 { get; set; } = "";
        public string Notes { get; set; } = "";
    }

    /// <summary>
    /// Reads the JSON update manifest ({"version","url","sha256","notes"}), and downloads,
    /// verifies and starts the installer it names.
    /// </summary>
    public static class UpdateChecker
    {
        /// <summary>Manifest address, from the settings.</summary>
        public static string ManifestUrl => App.Settings.UpdateManifestUrl;

        private static readonly HttpClient Http = new() { Timeout = TimeSpan.FromMinutes(10) };

        public static string CurrentVersion
        {
            get
            {
                var v = typeof(UpdateChecker).Assembly.GetName().Version ?? new Version(1, 0, 0);
                return $"{v.Major}.{v.Minor}.{Math.Max(0, v.Build)}";
            }
        }

        /// <summary>The offered update, or null when the manifest has nothing newer or can't be read.</summary>
        public static async Task<UpdateInfo?> CheckAsync()
        {
            try
            {
                using var cts = new CancellationTokenSource(TimeSpan.FromSeconds(20));
                var json = await Http.GetStringAsync(ManifestUrl, cts.Token);
                return ParseManifest(json, CurrentVersion);
            }
            catch { return null; }
        }

        /// <summary>The manifest's entry when its version is newer than <paramref name="current"/>, else null.</summary>
        public static UpdateInfo? ParseManifest(string json, string current)
        {
            using var doc = JsonDocument.Parse(json);
            var r = doc.RootElement;
            string S(string n) => r.TryGetProperty(n, out var v) && v.ValueKind == JsonValueKind.String ? v.GetString() ?? "" : "";
            var info = new UpdateInfo { Version = S("version"), Url = S("url"), Sha256 = S("sha256"), Notes = S("notes") };
            if (info.Url.Length == 0 || !Version.TryParse(info.Version.TrimStart('v', 'V'), out var offered)) return null;
            if (!Version.TryParse(current, out var have)) return info;
            return Normalize(offered) > Normalize(have) ? info : null;
        }

        // 1.2 and 1.2.0 must compare equal: Version treats a missing part as -1.
        private static Version Normalize(Version v) => new(v.Major, v.Minor, Math.Max(0, v.Build), Math.Max(0, v.Revision));

        /// <summary>
        /// Downloads the installer to the temp folder, refuses it unless its SHA-256 matches the
        /// manifest, and starts it. True once the installer is running.
        /// </summary>
        public static async Task<bool> DownloadAndInstallAsync(UpdateInfo? info)
        {
            if (info is null || info.Url.Length == 0 || info.Sha256.Length == 0) return false;
            try
            {
                var name = Path.GetFileName(new Uri(info.Url).LocalPath);
                if (string.IsNullOrEmpty(name)) name = "seldetec-setup.exe";
                var file = Path.Combine(Path.GetTempPath(), "seldetec-update-" + info.Version + "-" + name);
                using (var resp = await Http.GetAsync(info.Url, HttpCompletionOption.ResponseHeadersRead))
                {
                    resp.EnsureSuccessStatusCode();
                    await using var fs = File.Create(file);
                    await resp.Content.CopyToAsync(fs);
                }
                if (!HashMatches(file, info.Sha256))
                {
                    File.Delete(file);
                    return false;
                }
                Process.Start(new ProcessStartInfo(file) { UseShellExecute = true });
                return true;
            }
            catch { return false; }
        }

        private static bool HashMatches(string file, string expectedHex)
        {
            using var fs = File.OpenRead(file);
            var hex = Convert.ToHexString(SHA256.HashData(fs));
            return string.Equals(hex, expectedHex.Trim(), StringComparison.OrdinalIgnoreCase);
        }
    }
}
