using System.Net.Http;
using System.Text.Json;

namespace DalbeTor.Services
{
    /// <summary>Trending searches shown on the new tab page, from the Telriro site.</summary>
    public static class TelriroTrending
    {
        private static readonly HttpClient Http = new() { Timeout = TimeSpan.FromSeconds(10) };
        private static List<string>? _cache;
        private static DateTime _cachedAt;

        /// <summary>
        /// The list is kept for 30 minutes; a failed fetch gives the last list (or an empty one) so
        /// the new tab page simply shows no trending row.
        /// </summary>
        public static async Task<List<string>> GetTrendingAsync()
        {
            if (_cache is not null && DateTime.UtcNow - _cachedAt < TimeSpan.FromMinutes(30)) return _cache;
            try
            {
                var json = await Http.GetStringAsync(TelriroAccount.BaseUrl.TrimEnd('/') + "/wp-json/dravavia/v1/trending");
                _cache = ParseTrending(json);
                _cachedAt = DateTime.UtcNow;
                return _cache;
            }
            catch
            {
                return _cache ?? new List<string>();
            }
        }

        /// <summary>An array of strings, or of objects with "query"/"term"/"title", at the top or under "items".</summary>
        public static List<string> ParseTrending(string json)
        {
            using var doc = JsonDocument.Parse(json);
            var arr = doc.RootElement;
            if (arr.ValueKind == JsonValueKind.Object && arr.TryGetProperty("items", out var items)) arr = items;
            var list = new List<string>();
            if (arr.ValueKind != JsonValueKind.Array) return list;
            foreach (var el in arr.EnumerateArray())
            {
                string? s = el.ValueKind == JsonValueKind.String ? el.GetString() : null;
                if (el.ValueKind == JsonValueKind.Object)
                    foreach (var n in new[] { "query", "term", "title" })
                        if (el.TryGetProperty(n, out var v) && v.ValueKind == JsonValueKind.String) { s = v.GetString(); break; }
                s = s?.Trim();
                if (!string.IsNullOrEmpty(s) && !list.Contains(s)) list.Add(s);
            }
            return list;
        }
    }
}
