namespace DalbeTor.Services
{
    /// <summary>
    /// The one place that knows the internal URL forms. The pages are served from the virtual hosts
    /// https://telriro.pages/NAME.html and https://telriro.newtab/index.html (incognito.html for the incognito
    /// start page); niguro.pages / niguro.newtab are older names of the same hosts; telriro:NAME,
    /// telriro://NAME and niguro://NAME/ are the short forms typed or shown in the address box.
    /// </summary>
    public static class UrlHelper
    {
        private static readonly string[] Schemes = { "telriro://", "niguro://", "telriro:", "niguro:" };

        /// <summary>The internal page a URL names ("history", "newtab", "incognito", ...), or null for other URLs.</summary>
        private static string? PageName(string? url)
        {
            if (string.IsNullOrEmpty(url)) return null;
            foreach (var s in Schemes)
                if (url.StartsWith(s, StringComparison.OrdinalIgnoreCase)) return Name(url[s.Length..]);
            if (!Uri.TryCreate(url, UriKind.Absolute, out var u) || u.Scheme != Uri.UriSchemeHttps) return null;
            if (u.Host is "telriro.newtab" or "niguro.newtab")
            {
                var n = Name(u.AbsolutePath);
                return n is "" or "index" ? "newtab" : n;
            }
            return u.Host is "telriro.pages" or "niguro.pages" ? Name(u.AbsolutePath) : null;
        }

        private static string Name(string rest)
        {
            var n = rest.Split('?', '#')[0].Trim('/').ToLowerInvariant();
            return n.EndsWith(".html") ? n[..^5] : n;
        }

        public static bool IsNewTab(string? url) => PageName(url) == "newtab";

        /// <summary>
        /// True for the Telriro pages (https://telriro.pages, https://telriro.newtab, telriro://) and the Telriro
        /// site (the host of TelriroBaseUrl and its www. host); a foreign host such as telriro.other.com is not.
        /// </summary>
        public static bool IsTelriroUrl(string? url)
        {
            if (url is null) return false;
            if (url.StartsWith("telriro://", StringComparison.OrdinalIgnoreCase)) return true;
            if (!Uri.TryCreate(url, UriKind.Absolute, out var u) || u.Scheme != Uri.UriSchemeHttps) return false;
            var site = Uri.TryCreate(App.Settings.TelriroBaseUrl, UriKind.Absolute, out var b) ? b.Host : "";
            return u.Host is "telriro.pages" or "telriro.newtab" || (site != "" && (u.Host == site || u.Host == "www." + site));
        }

        public static bool IsIncognito(string? url) => PageName(url) == "incognito";

        /// <summary>The address shown for an internal page (niguro://settings/), null for any other URL.</summary>
        public static string? InternalDisplay(string? url) => PageName(url) is { } n ? $"niguro://{n}/" : null;

        /// <summary>The URL to load for any internal form (telriro:history → https://telriro.pages/history.html), null for other input.</summary>
        public static string? Resolve(string? input) => PageName(input) switch
        {
            null => null,
            "newtab" or "" => "https://telriro.newtab/index.html",
            "incognito" => "https://telriro.newtab/incognito.html",
            var n => $"https://telriro.pages/{n}.html",
        };
    }
}
