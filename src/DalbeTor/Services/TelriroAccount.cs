/*
 * Asks the site's API which account the browser's session cookies belong to, and keeps the answer
 * in the static Current. FromCookieAsync sends the SSO token both as a cookie and as a bearer
 * header, along with any login cookies, and lets ParseAccount read the reply. A 401 or 403 clears
 * Current, a success replaces it, and other failures throw with Current unchanged. LogoutAsync
 * clears Current before it contacts the site.
 */
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text.Json;

namespace DalbeTor.Services
{
    /// <summary>The signed-in Telriro account as the site's API reports it.</summary>
    public class TelriroAccountInfo
    {
        /// <summary>
        /// Never empty in objects from ParseAccount, which returns null when there is no email.
        /// </summary>
        public string Email { get; set; } = "";
        public string Name { get; set; } = "";
        public string Nicename { get; set; } = "";
        public string Avatar { get; set; } = "";
        /// <summary>
        /// The site address without its trailing slash at the time of the lookup.
        /// </summary>
        public string BaseUrl { get; set; } = "";
    }

    /// <summary>
    /// Resolves the Telriro account from the site's SSO cookie (dravavia_sso_token) and the
    /// WordPress login cookies by asking the site's API who they belong to.
    /// </summary>
    public static class TelriroAccount
    {
        /// <summary>Site address, from the settings.</summary>
        public static string BaseUrl => App.Settings.TelriroBaseUrl;

        /// <summary>
        /// Null means signed out or not yet resolved. Only FromCookieAsync and LogoutAsync set it.
        /// </summary>
        public static TelriroAccountInfo? Current { get; private set; }

        /// <summary>
        /// One client is shared by all calls. When the 15-second timeout runs out, SendAsync
        /// throws.
        /// </summary>
        private static readonly HttpClient Http = new() { Timeout = TimeSpan.FromSeconds(15) };

        public static async Task<TelriroAccountInfo?> FromCookieAsync(string? token, List<(string name, string value)>? wpCookies)
        {
            // With neither token nor cookies, the user counts as signed out and no request is
            // sent.
            if (string.IsNullOrEmpty(token) && (wpCookies is null || wpCookies.Count == 0))
            {
                Current = null;
                return null;
            }
            // Trimming keeps the path join from producing "//".
            var baseUrl = BaseUrl.TrimEnd('/');
            using var req = new HttpRequestMessage(HttpMethod.Get, baseUrl + "/wp-json/dravavia/v1/sso/me");
            req.Headers.Add("Cookie", CookieHeader(token, wpCookies));
            // The token also goes as a bearer header, so either form of authentication reaches the
            // API.
            if (!string.IsNullOrEmpty(token)) req.Headers.Authorization = new AuthenticationHeaderValue("Bearer", token);
            using var resp = await Http.SendAsync(req);
            // A rejected session means signed out; other failures (server down) throw and leave
            // Current as it was.
            if (resp.StatusCode is System.Net.HttpStatusCode.Unauthorized or System.Net.HttpStatusCode.Forbidden)
            {
                Current = null;
                return null;
            }
            // Any other non-success status throws HttpRequestException, leaving Current as it was.
            resp.EnsureSuccessStatusCode();
            // A success can still yield null (no email or "loggedIn": false), and malformed JSON
            // throws from ParseAccount.
            Current = ParseAccount(await resp.Content.ReadAsStringAsync(), baseUrl);
            return Current;
        }

        public static async Task LogoutAsync(string? token)
        {
            // Cleared first, so the browser shows signed out even if the request below fails.
            Current = null;
            if (string.IsNullOrEmpty(token)) return;
            using var req = new HttpRequestMessage(HttpMethod.Post, BaseUrl.TrimEnd('/') + "/wp-json/dravavia/v1/sso/logout");
            req.Headers.Authorization = new AuthenticationHeaderValue("Bearer", token);
            // Only the token cookie is sent; login cookies are not passed.
            req.Headers.Add("Cookie", CookieHeader(token, null));
            // The status is not read, so only transport errors and timeouts reach the caller.
            using var resp = await Http.SendAsync(req);
        }

        /// <summary>
        /// Builds name=value pairs joined by "; ", with the token cookie first. No token and no
        /// pairs give an empty string. Values are not escaped.
        /// </summary>
        private static string CookieHeader(string? token, List<(string name, string value)>? wpCookies)
        {
            var parts = new List<string>();
            if (!string.IsNullOrEmpty(token)) parts.Add("dravavia_sso_token=" + token);
            if (wpCookies is not null) parts.AddRange(wpCookies.Select(c => c.name + "=" + c.value));
            return string.Join("; ", parts);
        }

        /// <summary>
        /// Reads the API answer: the user object itself or wrapped in "user"/"data"; a user without
        /// an email (or a "loggedIn": false answer) is no account.
        /// </summary>
        public static TelriroAccountInfo? ParseAccount(string json, string baseUrl)
        {
            // Malformed JSON throws JsonException to the caller.
            using var doc = JsonDocument.Parse(json);
            var u = doc.RootElement;
            if (u.ValueKind != JsonValueKind.Object) return null;
            // Only a literal false stops here; a missing or true value goes on.
            if (u.TryGetProperty("loggedIn", out var li) && li.ValueKind == JsonValueKind.False) return null;
            // "user" is tried before "data", and only one level is unwrapped.
            foreach (var wrap in new[] { "user", "data" })
                if (u.TryGetProperty(wrap, out var inner) && inner.ValueKind == JsonValueKind.Object) { u = inner; break; }

            var email = Str(u, "email", "user_email");
            if (email.Length == 0) return null;
            var avatar = Str(u, "avatar", "avatar_url");
            // A key that isn't a number ranks as 0, and a non-string value gives an empty avatar.
            if (avatar.Length == 0 && u.TryGetProperty("avatar_urls", out var au) && au.ValueKind == JsonValueKind.Object)
                // WordPress gives avatar_urls keyed by size ("24", "48", "96"): take the largest.
                avatar = au.EnumerateObject()
                    .OrderByDescending(p => int.TryParse(p.Name, out var n) ? n : 0)
                    .Select(p => p.Value.ValueKind == JsonValueKind.String ? p.Value.GetString() ?? "" : "")
                    .FirstOrDefault() ?? "";
            return new TelriroAccountInfo
            {
                Email = email,
                Name = Str(u, "name", "display_name"),
                Nicename = Str(u, "nicename", "user_nicename", "slug"),
                Avatar = avatar,
                BaseUrl = baseUrl,
            };
        }

        /// <summary>
        /// Returns the first listed property that holds a non-empty string. For example, an empty
        /// "name" with "display_name" set to "X" gives "X".
        /// </summary>
        private static string Str(JsonElement o, params string[] names)
        {
            foreach (var n in names)
                if (o.TryGetProperty(n, out var v) && v.ValueKind == JsonValueKind.String && !string.IsNullOrEmpty(v.GetString()))
                    return v.GetString()!;
            return "";
        }
    }
}
