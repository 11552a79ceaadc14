using System.Globalization;
using System.Net;
using System.Net.Http;
using System.Text.Json;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Linq;

namespace DalbeTor.Services
{
    /// <summary>
    /// The news page's sources (a built-in list plus the user's own, each with an enabled flag,
    /// saved in news-sources.json under App.DataDir) and their RSS/Atom items.
    /// </summary>
    public static class NewsFeeds
    {
        private static readonly NewsSource[] BuiltIn =
        {
            new() { Name = "Onlinekhabar", Lang = "ne", Feed = "https://www.onlinekhabar.com/feed" },
            new() { Name = "BBC News नेपाली", Lang = "ne", Feed = "https://feeds.bbci.co.uk/nepali/rss.xml" },
            new() { Name = "The Kathmandu Post", Lang = "en", Feed = "https://kathmandupost.com/rss" },
            new() { Name = "Onlinekhabar English", Lang = "en", Feed = "https://english.onlinekhabar.com/feed" },
        };

        private const int MaxItemsPerFeed = 30;
        private static readonly TimeSpan CacheFor = TimeSpan.FromMinutes(15);

        private static readonly HttpClient Http = CreateClient();
        private static readonly object Gate = new();
        private static readonly Dictionary<string, (DateTime At, List<NewsItem> Items)> Cache = new(StringComparer.OrdinalIgnoreCase);
        private static Stored? _stored;

        private sealed class Stored
        {
            public List<NewsSource> Custom { get; set; } = new();
            public List<string> Disabled { get; set; } = new();
        }

        private static HttpClient CreateClient()
        {
            var c = new HttpClient { Timeout = TimeSpan.FromSeconds(15) };
            c.DefaultRequestHeaders.UserAgent.ParseAdd("Mozilla/5.0 (Windows NT 10.0; Win64; x64) Seldetec");
            return c;
        }

        private static string StoreFile => Path.Combine(App.DataDir, "news-sources.json");

        private static Stored Load()
        {
            if (_stored is not null) return _stored;
            try
            {
                if (File.Exists(StoreFile))
                    _stored = JsonSerializer.Deserialize<Stored>(File.ReadAllText(StoreFile));
            }
            catch { }
            return _stored ??= new Stored();
        }

        private static void Save()
        {
            try
            {
                Directory.CreateDirectory(App.DataDir);
                File.WriteAllText(StoreFile, JsonSerializer.Serialize(_stored));
            }
            catch { }
        }

        private static List<NewsSource> Sources()
        {
            lock (Gate)
            {
                var s = Load();
                var list = BuiltIn.Select(b => new NewsSource
                {
                    Name = b.Name, Lang = b.Lang, Feed = b.Feed,
                    Enabled = !s.Disabled.Contains(b.Feed, StringComparer.OrdinalIgnoreCase),
                }).ToList();
                foreach (var c in s.Custom)
                    list.Add(new NewsSource { Name = c.Name, Lang = c.Lang, Feed = c.Feed, Enabled = c.Enabled, Custom = true });
                return list;
            }
        }

        /// <summary>
        /// Items of every enabled source, newest first. A feed fetched less than 15 minutes ago is
        /// taken from the cache unless <paramref name="force"/>; a failing feed adds a line to Errors.
        /// </summary>
        public static async Task<NewsSnapshot> GetSnapshotAsync(bool force)
        {
            var snap = new NewsSnapshot { Sources = Sources() };
            var enabled = snap.Sources.Where(s => s.Enabled).ToList();
            var results = await Task.WhenAll(enabled.Select(async src =>
            {
                lock (Gate)
                    if (!force && Cache.TryGetValue(src.Feed, out var c) && DateTime.UtcNow - c.At < CacheFor)
                        return (src, c.Items, (string?)null);
                try
                {
                    var items = (await FetchAsync(src)).Items;
                    lock (Gate) Cache[src.Feed] = (DateTime.UtcNow, items);
                    return (src, items, (string?)null);
                }
                catch (Exception ex)
                {
                    return (src, new List<NewsItem>(), src.Name + ": " + ex.Message);
                }
            }));
            foreach (var (_, items, error) in results)
            {
                snap.Items.AddRange(items);
                if (error is not null) snap.Errors.Add(error);
            }
            // ISO dates sort as text; items without a date go last.
            snap.Items = snap.Items.OrderByDescending(i => i.Date, StringComparer.Ordinal).ToList();
            snap.UpdatedAt = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture);
            return snap;
        }

        /// <summary>The feed's name when <paramref name="url"/> is a readable RSS/Atom feed, else null.</summary>
        public static async Task<string?> DiscoverAsync(string url)
        {
            try
            {
                var feed = await FetchAsync(new NewsSource { Feed = url.Trim() });
                return feed.Title.Length > 0 ? feed.Title : new Uri(url.Trim()).Host;
            }
            catch { return null; }
        }

        /// <summary>Reads the feed, then adds it under its own name; lang falls back to the feed's language, then "en".</summary>
        public static async Task<AddSourceResult> AddSourceAsync(string url, string lang)
        {
            url = (url ?? "").Trim();
            if (!Uri.TryCreate(url, UriKind.Absolute, out var u) || (u.Scheme != "http" && u.Scheme != "https"))
                return new AddSourceResult { Error = "Not a web address: " + url };
            try
            {
                var feed = await FetchAsync(new NewsSource { Feed = url });
                var name = feed.Title.Length > 0 ? feed.Title : u.Host;
                var l = !string.IsNullOrWhiteSpace(lang) ? lang.Trim() : feed.Lang.Length > 0 ? feed.Lang : "en";
                Add(url, name, l);
                return new AddSourceResult { Ok = true, Name = name, Lang = l };
            }
            catch (Exception ex)
            {
                return new AddSourceResult { Error = ex.Message };
            }
        }

        /// <summary>Adds an own source (or renames and re-enables one already added).</summary>
        public static void Add(string url, string name, string lang)
        {
            url = url.Trim();
            if (url.Length == 0) return;
            lock (Gate)
            {
                var s = Load();
                var l = string.IsNullOrWhiteSpace(lang) ? "en" : lang.Trim();
                var existing = s.Custom.FirstOrDefault(c => string.Equals(c.Feed, url, StringComparison.OrdinalIgnoreCase));
                if (existing is not null) { existing.Name = name; existing.Lang = l; existing.Enabled = true; }
                else if (BuiltIn.Any(b => string.Equals(b.Feed, url, StringComparison.OrdinalIgnoreCase)))
                    s.Disabled.RemoveAll(d => string.Equals(d, url, StringComparison.OrdinalIgnoreCase));
                else s.Custom.Add(new NewsSource { Name = name, Lang = l, Feed = url, Enabled = true, Custom = true });
                Save();
            }
        }

        /// <summary>Removes an own source; built-in ones can only be switched off.</summary>
        public static void Remove(string feed)
        {
            lock (Gate)
            {
                if (Load().Custom.RemoveAll(c => string.Equals(c.Feed, feed, StringComparison.OrdinalIgnoreCase)) > 0)
                {
                    Cache.Remove(feed);
                    Save();
                }
            }
        }

        public static void SetEnabled(string feed, bool on)
        {
            lock (Gate)
            {
                var s = Load();
                var custom = s.Custom.FirstOrDefault(c => string.Equals(c.Feed, feed, StringComparison.OrdinalIgnoreCase));
                if (custom is not null) custom.Enabled = on;
                else if (BuiltIn.Any(b => string.Equals(b.Feed, feed, StringComparison.OrdinalIgnoreCase)))
                {
                    s.Disabled.RemoveAll(d => string.Equals(d, feed, StringComparison.OrdinalIgnoreCase));
                    if (!on) s.Disabled.Add(feed);
                }
                else return;
                Save();
            }
        }

        private static async Task<(string Title, string Lang, List<NewsItem> Items)> FetchAsync(NewsSource src)
        {
            var xml = await Http.GetStringAsync(src.Feed);
            return ParseFeed(xml, src);
        }

        // ---------- parsing ----------

        private static readonly XNamespace Media = "http://search.yahoo.com/mrss/";

        /// <summary>
        /// Parses an RSS 2.0, RSS 1.0 (RDF) or Atom document: the feed's title and language and its
        /// items (title, link, excerpt, image, date as UTC ISO 8601). Throws XmlException for text
        /// that is not XML and FormatException for XML that is no feed.
        /// </summary>
        public static (string Title, string Lang, List<NewsItem> Items) ParseFeed(string xml, NewsSource src)
        {
            XDocument doc;
            using (var reader = XmlReader.Create(new StringReader(xml.TrimStart('\uFEFF', ' ', '\r', '\n', '\t')),
                       new XmlReaderSettings { DtdProcessing = DtdProcessing.Ignore, XmlResolver = null }))
                doc = XDocument.Load(reader);
            var root = doc.Root!;
            var kind = root.Name.LocalName;
            bool atom = kind == "feed";
            if (!atom && kind != "rss" && kind != "RDF")
                throw new FormatException("not an RSS or Atom feed");

            var head = atom ? root : Child(root, "channel") ?? root;
            var title = Text(Child(head, "title"));
            var lang = atom ? (string?)root.Attribute(XNamespace.Xml + "lang") ?? "" : Text(Child(head, "language"));
            if (lang.Length == 0) lang = src.Lang;
            // "en-us" -> "en"
            lang = lang.Split('-', '_')[0].ToLowerInvariant();
            var sourceName = src.Name.Length > 0 ? src.Name : title;

            var entries = atom
                ? root.Elements().Where(e => e.Name.LocalName == "entry")
                : root.Descendants().Where(e => e.Name.LocalName == "item");
            var items = new List<NewsItem>();
            foreach (var e in entries.Take(MaxItemsPerFeed))
            {
                string link, body, date;
                if (atom)
                {
                    var l = e.Elements().FirstOrDefault(x => x.Name.LocalName == "link"
                                && ((string?)x.Attribute("rel") ?? "alternate") == "alternate");
                    link = (string?)l?.Attribute("href") ?? "";
                    body = Text(Child(e, "summary"));
                    if (body.Length == 0) body = Text(Child(e, "content"));
                    date = Text(Child(e, "published"));
                    if (date.Length == 0) date = Text(Child(e, "updated"));
                }
                else
                {
                    link = Text(Child(e, "link"));
                    var guid = Child(e, "guid");
                    if (link.Length == 0 && guid is not null && Text(guid).StartsWith("http", StringComparison.OrdinalIgnoreCase))
                        link = Text(guid);
                    body = Text(Child(e, "description"));
                    if (body.Length == 0) body = Text(Child(e, "encoded"));
                    date = Text(Child(e, "pubDate"));
                    if (date.Length == 0) date = Text(Child(e, "date"));
                }
                var itemTitle = Plain(Text(Child(e, "title")));
                if (itemTitle.Length == 0 && link.Length == 0) continue;
                items.Add(new NewsItem
                {
                    Source = sourceName,
                    Lang = lang,
                    Title = itemTitle,
                    Link = Absolute(src.Feed, link),
                    Excerpt = Excerpt(body),
                    Image = Absolute(src.Feed, ImageOf(e, body)),
                    Date = ParseDate(date),
                    Feed = src.Feed,
                });
            }
            return (Plain(title), lang, items);
        }

        private static XElement? Child(XElement e, string localName)
            => e.Elements().FirstOrDefault(x => x.Name.LocalName == localName);

        private static string Text(XElement? e) => e is null ? "" : e.Value.Trim();

        private static string ImageOf(XElement e, string body)
        {
            foreach (var m in e.Elements(Media + "content").Concat(e.Elements(Media + "group").Elements(Media + "content")))
            {
                var type = (string?)m.Attribute("type") ?? "";
                var medium = (string?)m.Attribute("medium") ?? "";
                if (medium == "image" || type.StartsWith("image/") || (type.Length == 0 && medium.Length == 0))
                    if ((string?)m.Attribute("url") is { Length: > 0 } u) return u;
            }
            if ((string?)e.Descendants(Media + "thumbnail").FirstOrDefault()?.Attribute("url") is { Length: > 0 } t) return t;
            foreach (var enc in e.Elements().Where(x => x.Name.LocalName is "enclosure" or "link"))
            {
                var isEnclosure = enc.Name.LocalName == "enclosure" || (string?)enc.Attribute("rel") == "enclosure";
                if (isEnclosure && ((string?)enc.Attribute("type") ?? "").StartsWith("image/"))
                    if (((string?)enc.Attribute("url") ?? (string?)enc.Attribute("href")) is { Length: > 0 } u) return u;
            }
            var encoded = Text(Child(e, "encoded"));
            foreach (var html in new[] { body, encoded, Text(Child(e, "content")) })
            {
                var m = ImgRx.Match(html);
                if (m.Success) return WebUtility.HtmlDecode(m.Groups[1].Value);
            }
            return "";
        }

        private static readonly Regex ImgRx = new(@"<img\b[^>]*?\bsrc\s*=\s*[""']([^""']+)[""']", RegexOptions.IgnoreCase);
        private static readonly Regex TagRx = new(@"<[^>]*>");
        private static readonly Regex SpaceRx = new(@"\s+");

        private static string Plain(string html)
            => SpaceRx.Replace(WebUtility.HtmlDecode(TagRx.Replace(html, " ")), " ").Trim();

        private static string Excerpt(string html)
        {
            var s = Plain(html);
            return s.Length <= 240 ? s : s[..240].TrimEnd() + "…";
        }

        private static string Absolute(string feedUrl, string url)
        {
            // "/a/1" counts as an absolute file path on Unix, so a leading slash is always relative here.
            if (url.Length == 0 || (!url.StartsWith("/") && Uri.TryCreate(url, UriKind.Absolute, out _))) return url;
            return Uri.TryCreate(feedUrl, UriKind.Absolute, out var b) && Uri.TryCreate(b, url, out var r) ? r.ToString() : url;
        }

        private static readonly string[] Rfc822 =
        {
            "ddd, d MMM yyyy HH:mm:ss zzz", "d MMM yyyy HH:mm:ss zzz", "ddd, d MMM yyyy HH:mm zzz", "d MMM yyyy HH:mm zzz",
        };

        /// <summary>RFC 822 (RSS) or ISO 8601 (Atom, Dublin Core) to "yyyy-MM-ddTHH:mm:ssZ"; "" if unreadable.</summary>
        private static string ParseDate(string s)
        {
            s = s.Trim();
            if (s.Length == 0) return "";
            var inv = CultureInfo.InvariantCulture;
            bool ok = DateTimeOffset.TryParse(s, inv, DateTimeStyles.AssumeUniversal, out var d);
            if (!ok)
            {
                // RFC 822 zones: "GMT"/"UT"/US names, or "+0545" without the colon.
                var z = Regex.Replace(s, @"\s(GMT|UTC|UT|Z)$", " +00:00");
                z = Regex.Replace(z, @"\s(EST|EDT|CST|CDT|MST|MDT|PST|PDT)$", m => " " + m.Groups[1].Value switch
                {
                    "EST" => "-05:00", "EDT" => "-04:00", "CST" => "-06:00", "CDT" => "-05:00",
                    "MST" => "-07:00", "MDT" => "-06:00", "PST" => "-08:00", _ => "-07:00",
                });
                z = Regex.Replace(z, @"([+-]\d{2})(\d{2})$", "$1:$2");
                ok = DateTimeOffset.TryParseExact(z, Rfc822, inv, DateTimeStyles.AllowWhiteSpaces, out d);
            }
            return ok ? d.UtcDateTime.ToString("yyyy-MM-ddTHH:mm:ssZ", inv) : "";
        }
    }
}
