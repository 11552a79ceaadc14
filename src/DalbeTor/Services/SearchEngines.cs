namespace DalbeTor.Services
{
    /// <summary>A search engine: Template and SuggestUrl hold a {q} placeholder for the escaped query.</summary>
    public record SearchEngine(string Id, string Name, string Template, string SuggestUrl);

    public static class SearchEngines
    {
        public static readonly SearchEngine[] All =
        {
            new("google", "Google", "https://www.google.com/search?q={q}", "https://suggestqueries.google.com/complete/search?client=firefox&q={q}"),
            new("bing", "Bing", "https://www.bing.com/search?q={q}", "https://api.bing.com/osjson.aspx?query={q}"),
            new("duckduckgo", "DuckDuckGo", "https://duckduckgo.com/?q={q}", "https://duckduckgo.com/ac/?q={q}&type=list"),
            new("brave", "Brave Search", "https://search.brave.com/search?q={q}", "https://search.brave.com/api/suggest?q={q}"),
        };

        /// <summary>The search URL for a typed query through a template (Settings.SearchTemplate).</summary>
        public static string SearchUrl(string template, string query) => template.Replace("{q}", Uri.EscapeDataString(query.Trim()));
    }
}
