/*
 * Builds a case-insensitive set of host names from Data/blocklist.txt on the first EnsureLoaded
 * call. ShouldBlock then matches a URI's host, or any of its parent domains, against that set.
 * Each match increments a shared counter that BlockedCount reads atomically. Until EnsureLoaded
 * has run, the set is empty and nothing is blocked.
 */
using System.IO;
using System.Threading;
using System.Text.RegularExpressions;

namespace DalbeTor.Services
{
    /// Loads the bundled hosts list once and counts blocked requests.
    public static class AdBlocker
    {
        static readonly HashSet<string> Domains = new(StringComparer.OrdinalIgnoreCase);
        private static bool _loaded;
        private static readonly object Lock = new();
        private static long _blocked;

        public static long BlockedCount => Interlocked.Read(ref _blocked);
        public static int RuleCount { get; private set; }

        public static void EnsureLoaded()
        {
            // The unlocked test skips the lock once loading is done. The second test inside the
            // lock stops a thread that waited on it from reading the file again.
            if (_loaded) return;
            lock (Lock)
            {
                if (_loaded) return;
                try
                {
                    var path = Path.Combine(AppContext.BaseDirectory, "Data", "blocklist.txt");
                    if (File.Exists(path))
                    {
                        foreach (var raw in File.ReadLines(path))
                        {
                            var line = raw.Trim();
                            if (line.Length == 0 || line.StartsWith("#")) continue;
                            var parts = Regex.Split(line, @"\s+");
                            var host = parts.Length >= 2 ? parts[^1].Trim() : "";
                            if (host.Length == 0 || host.StartsWith("#")) continue;
                            host = host.TrimEnd('.').ToLowerInvariant();
                            if (host.Length == 0 || host.Contains('*') || host.Contains('/') || host.Contains(':')) continue;
                            Domains.Add(host);
                        }
                    }
                    RuleCount = Domains.Count;
                }
                catch { }
                // This is set even after a swallowed read error, so loading is never retried, and
                // RuleCount then stays 0.
                _loaded = true;
            }
        }

        /// Checks if a URI should be blocked against the loaded hosts list.
        public static bool ShouldBlock(string? uri)
        {
            if (!App.Settings.BlockAds && !App.Settings.BlockTrackers) return false;
            if (string.IsNullOrEmpty(uri)) return false;
            if (!Uri.TryCreate(uri, UriKind.Absolute, out var u)) return false;
            var host = u.Host.TrimEnd('.').ToLowerInvariant();
            if (host.Length == 0) return false;
            // our own pages must never be blocked
            if (host == "telriro.newtab" || host == "telriro.pages") return false;
            if (Domains.Contains(host)) { Blocked(); return true; }
            // host-suffix matching: for a.b.c.d.com, try b.c.d.com, c.d.com, d.com
            var parts = host.Split('.');
            // The loop starts at 1 because the full host was already checked, and it stops before
            // the last label, so for a.b.c.com it tries b.c.com and c.com but never com alone.
            for (int i = 1; i < parts.Length - 1; i++)
            {
                if (Domains.Contains(string.Join('.', parts, i, parts.Length - i))) { Blocked(); return true; }
            }
            return false;
        }

        private static void Blocked() => Interlocked.Increment(ref _blocked);
    }
}
