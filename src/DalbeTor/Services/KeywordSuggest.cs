/*
 * Fetches search suggestions by filling the query into a URL template, downloading the response
 * with one shared HttpClient, and reading it as an OpenSearch suggestion array. Every failure,
 * from blank input or a network error to malformed JSON, ends in an empty list rather than an
 * exception.
 */
using System.Net.Http;
using System.Text.Json;

namespace DalbeTor.Services
{
    /// Keyword autocompletion through OpenSearch suggest endpoints
    public static class KeywordSuggest
    {
        private static readonly HttpClient Client = CreateClient();

        private static HttpClient CreateClient()
        {
            var h = new HttpClient(new HttpClientHandler
            {
                AutomaticDecompression = System.Net.DecompressionMethods.GZip | System.Net.DecompressionMethods.Deflate
            });
            // A request slower than five seconds throws, and GetAsync catches that and returns an
            // empty list.
            h.Timeout = TimeSpan.FromSeconds(5);
            h.DefaultRequestHeaders.UserAgent.ParseAdd("Mozilla/5.0 (Windows NT 10.0; Win64; x64) DalbeTor/0.2");
            return h;
        }

        /// Returns up to 6 suggested queries. <paramref name="suggestUrl"/> has a {q} placeholder.
        public static async Task<List<string>> GetAsync(string? suggestUrl, string query)
        {
            if (string.IsNullOrWhiteSpace(suggestUrl) || string.IsNullOrWhiteSpace(query)) return new List<string>();
            try
            {
                // Every {q} is replaced with the escaped query, so "a b" becomes a%20b; a template
                // without {q} is fetched unchanged.
                var url = suggestUrl.Replace("{q}", Uri.EscapeDataString(query));
                return Parse(await Client.GetStringAsync(url));
            }
            catch { return new List<string>(); }
        }

        /// OpenSearch suggestion format: ["query", ["suggestion", ...], ...]
        public static List<string> Parse(string json)
        {
            var list = new List<string>();
            try
            {
                using var doc = JsonDocument.Parse(json);
                // The suggestions are the second element, so the root must be an array of at least
                // two items.
                if (doc.RootElement.ValueKind != JsonValueKind.Array || doc.RootElement.GetArrayLength() < 2) return list;
                var arr = doc.RootElement[1];
                if (arr.ValueKind != JsonValueKind.Array) return list;
                foreach (var el in arr.EnumerateArray())
                {
                    if (el.ValueKind == JsonValueKind.String)
                    {
                        var s = el.GetString();
                        if (!string.IsNullOrWhiteSpace(s)) list.Add(s!);
                    }
                    // Non-string and blank entries are skipped without counting toward the limit
                    // of six.
                    if (list.Count >= 6) break;
                }
            }
            catch { }
            return list;
        }
    }
}
