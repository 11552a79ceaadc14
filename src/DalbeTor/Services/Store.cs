/*
 * Persists history, bookmarks and site permissions as three JSON list files under App.DataDir.
 * Each operation reads the whole list, changes it and writes it all back, and the
 * read-modify-write steps hold one static lock so threads in this process don't drop each other's
 * changes. An unreadable or missing file reads as an empty list. Shortcuts are not stored:
 * LoadShortcuts derives them from history on each call. Because history keeps one entry per URL,
 * hosts are ranked by how many distinct URLs they have, not by how often they were visited.
 */
using System.IO;
using System.Text.Json;

namespace DalbeTor.Services
{
    /// <summary>
    /// Visited is UTC. AddHistory fills Title with the URL when none is given.
    /// </summary>
    public class HistoryEntry
    {
        public string Title { get; set; } = "";
        public string Url { get; set; } = "";
        public DateTime Visited { get; set; }
    }

    public class Bookmark
    {
        public string Title { get; set; } = "";
        public string Url { get; set; } = "";
    }

    public class ShortcutItem
    {
        public string Label { get; set; } = "";
        public string Url { get; set; } = "";
    }

    /// <summary>A remembered answer ("allow" / "deny") for one permission kind on one host.</summary>
    public class SitePermission
    {
        /// <summary>
        /// SetPermission stores the host in lowercase, and lookups ignore case anyway.
        /// </summary>
        public string Host { get; set; } = "";
        public string Kind { get; set; } = "";
        /// <summary>
        /// When written by SetPermission, this is only "allow" or "deny".
        /// </summary>
        public string State { get; set; } = "";
        public DateTime Updated { get; set; }
    }

    /// <summary>History, bookmarks and site permissions as JSON files under App.DataDir.</summary>
    public static class Store
    {
        /// <summary>
        /// When an insert pushes the list past this size, the oldest entries at the end are cut
        /// off.
        /// </summary>
        private const int MaxHistory = 5000;
        private static readonly object Lock = new();

        /// <summary>
        /// Internal pages are those UrlHelper.InternalDisplay gives a display form for. They, like
        /// about: pages, are kept out of history.
        /// </summary>
        public static bool IsInternalUrl(string? url) => UrlHelper.InternalDisplay(url) is not null;

        // ---------- history (newest first; one entry per URL) ----------
        public static void AddHistory(string? title, string? url)
        {
            if (string.IsNullOrEmpty(url) || IsInternalUrl(url) || url.StartsWith("about:", StringComparison.OrdinalIgnoreCase)) return;
            lock (Lock)
            {
                var list = Read<HistoryEntry>("history.json");
                // The URL match is exact and case-sensitive. A revisit moves the URL to the front
                // with a fresh title and time instead of duplicating it.
                list.RemoveAll(h => h.Url == url);
                list.Insert(0, new HistoryEntry { Title = string.IsNullOrEmpty(title) ? url : title, Url = url, Visited = DateTime.UtcNow });
                // For example, 5001 entries after the insert remove one, at index 5000, which is
                // the oldest.
                if (list.Count > MaxHistory) list.RemoveRange(MaxHistory, list.Count - MaxHistory);
                Write("history.json", list);
            }
        }

        public static List<HistoryEntry> LoadHistory() => Read<HistoryEntry>("history.json");

        public static void DeleteHistory(string url)
        {
            lock (Lock) { var list = Read<HistoryEntry>("history.json"); list.RemoveAll(h => h.Url == url); Write("history.json", list); }
        }

        /// <summary>
        /// No lock is taken here because Write takes it itself.
        /// </summary>
        public static void ClearHistory() => Write("history.json", new List<HistoryEntry>());

        // ---------- bookmarks ----------
        public static List<Bookmark> LoadBookmarks() => Read<Bookmark>("bookmarks.json");

        public static void AddBookmark(string? title, string url)
        {
            lock (Lock)
            {
                var list = Read<Bookmark>("bookmarks.json");
                // A URL already bookmarked is left as is, and its title is not updated.
                if (list.Any(b => b.Url == url)) return;
                list.Add(new Bookmark { Title = string.IsNullOrEmpty(title) ? url : title, Url = url });
                Write("bookmarks.json", list);
            }
        }

        public static void RemoveBookmark(string url)
        {
            lock (Lock) { var list = Read<Bookmark>("bookmarks.json"); list.RemoveAll(b => b.Url == url); Write("bookmarks.json", list); }
        }

        // ---------- shortcuts: the most visited sites in history ----------
        public static List<ShortcutItem> LoadShortcuts() => LoadHistory()
            .Where(h => h.Url.StartsWith("http", StringComparison.OrdinalIgnoreCase) && Uri.IsWellFormedUriString(h.Url, UriKind.Absolute))
            .GroupBy(h => new Uri(h.Url).Host)
            .OrderByDescending(g => g.Count())
            .Take(8)
            .Select(g => new ShortcutItem { Label = g.Key.StartsWith("www.") ? g.Key[4..] : g.Key, Url = new Uri(g.First().Url).GetLeftPart(UriPartial.Authority) + "/" })
            .ToList();

        // ---------- site permissions ----------
        public static List<SitePermission> LoadPermissions() => Read<SitePermission>("permissions.json");

        /// <summary>"allow" or "deny", or null when the host has no remembered answer for that kind.</summary>
        public static string? GetPermission(string kind, string host) =>
            LoadPermissions().FirstOrDefault(p => p.Kind == kind && string.Equals(p.Host, host, StringComparison.OrdinalIgnoreCase))?.State;

        /// <summary>Remembers "allow" or "deny"; any other state forgets the answer, so the site asks again.</summary>
        public static void SetPermission(string kind, string host, string state)
        {
            // An empty kind or host writes nothing.
            if (string.IsNullOrEmpty(kind) || string.IsNullOrEmpty(host)) return;
            lock (Lock)
            {
                var list = LoadPermissions();
                // Removing before adding keeps at most one answer per kind and host, whatever the
                // case of the host.
                list.RemoveAll(p => p.Kind == kind && string.Equals(p.Host, host, StringComparison.OrdinalIgnoreCase));
                // Any other state, such as "" or "ask", only removes the answer.
                if (state is "allow" or "deny")
                    list.Add(new SitePermission { Host = host.ToLowerInvariant(), Kind = kind, State = state, Updated = DateTime.UtcNow });
                Write("permissions.json", list);
            }
        }

        public static void ClearPermissions() => Write("permissions.json", new List<SitePermission>());

        // ---------- files ----------
        private static List<T> Read<T>(string name)
        {
            // Holding the lock keeps a read from interleaving with a Write from another thread of
            // this process.
            lock (Lock)
            {
                try
                {
                    var path = Path.Combine(App.DataDir, name);
                    // Bad JSON or an IO error falls through to an empty list. A JSON "null" body
                    // gives null, which ?? turns into a list.
                    if (File.Exists(path)) return JsonSerializer.Deserialize<List<T>>(File.ReadAllText(path)) ?? new List<T>();
                }
                catch { }
                return new List<T>();
            }
        }

        private static void Write<T>(string name, List<T> items)
        {
            lock (Lock)
            {
                Directory.CreateDirectory(App.DataDir);
                // Compact JSON that replaces the whole file.
                File.WriteAllText(Path.Combine(App.DataDir, name), JsonSerializer.Serialize(items));
            }
        }
    }
}
