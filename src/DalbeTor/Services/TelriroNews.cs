/*
 * Plain data holders for news feeds: configured sources, fetched items, a snapshot that bundles
 * both with error messages and an update time, and the outcome of adding a source. None of them
 * has behavior beyond property defaults.
 */
using System.Net.Http;
using System.Text.Json;

namespace DalbeTor.Services
{
    public class NewsSource
    {
        public string Name { get; set; } = "";
        public string Lang { get; set; } = "ne";
        public string Feed { get; set; } = "";
        public bool Enabled { get; set; } = true;
        public bool Custom { get; set; }
    }

    public class NewsItem
    {
        public string Source { get; set; } = "";
        public string Lang { get; set; } = "ne";
        public string Title { get; set; } = "";
        public string Link { get; set; } = "";
        public string Excerpt { get; set; } = "";
        public string Image { get; set; } = "";
        public string Date { get; set; } = "";
        public string Feed { get; set; } = "";
    }

    public class NewsSnapshot
    {
        public List<NewsSource> Sources { get; set; } = new();
        public List<NewsItem> Items { get; set; } = new();
        public List<string> Errors { get; set; } = new();
        /// <summary>
        /// This is held as a string, not a date type, like NewsItem.Date.
        /// </summary>
        public string UpdatedAt { get; set; } = "";
    }

    public class AddSourceResult
    {
        public bool Ok { get; set; }
        public string Name { get; set; } = "";
        /// <summary>
        /// This defaults to "en", while NewsSource and NewsItem default Lang to "ne".
        /// </summary>
        public string Lang { get; set; } = "en";
        public string Error { get; set; } = "";
    }
}
