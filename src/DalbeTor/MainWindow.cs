/*
 * Handles messages from web pages in browser tabs and builds the JSON replies sent back to them. A
 * captured login submission is checked against the vault prefs, the tab's actual origin, a
 * secure-scheme rule and the never-save list. It then either updates a stored entry or is parked
 * in _pendingCaptures for that tab, while injected script shows a save bar whose buttons post a
 * decision message back. Account requests read the SSO and WordPress login cookies through any
 * open tab's cookie manager, resolve or end the session, and reply on the dispatcher thread. The
 * remaining helpers read typed values out of JsonElement payloads tolerantly and serialize vault,
 * download, bookmark, history and permission data into typed "*.data" messages.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;
using System.Windows;
using DalbeTor.Services;

namespace DalbeTor;

public partial class MainWindow
{
    // Password offer bar: after a submit, ask to save, never save, or dismiss.
    private void HandleCapture(Browser.BrowserTab tab, JsonElement root)
    {
        // Offering to save is switched off → ignore entirely.
        if (!PasswordVault.Prefs().OfferSave) return;
        // Str returns "" for missing or non-string fields and trims the value, so a
        // whitespace-only field fails the emptiness check just as an absent one does. Site is not
        // checked and may be empty; it only labels the bar.
        var origin = Str(root, "origin");
        var site = Str(root, "site");
        var user = Str(root, "username");
        var pass = Str(root, "password");
        if (string.IsNullOrEmpty(origin) || string.IsNullOrEmpty(user) || string.IsNullOrEmpty(pass)) return;
        // The reported origin must be the origin of the page the tab is actually showing.
        if (!string.Equals(OriginOf(tab.Url), origin.TrimEnd('/'), StringComparison.OrdinalIgnoreCase)) return;
        // Only store secrets for secure origins (or localhost).
        if (!origin.StartsWith("https://", StringComparison.OrdinalIgnoreCase)
            && !origin.StartsWith("http://localhost", StringComparison.OrdinalIgnoreCase)) return;
        // The never-save list is checked before the vault lookup, so for a blocked origin nothing
        // is offered and an existing entry is not updated either.
        if (PasswordVault.IsNeverSave(origin)) return;

        // A match on origin plus username short-circuits the offer, so the same login submitted
        // again never shows the bar twice.
        var existing = PasswordVault.Find(origin, user);
        if (existing != null)
        {
            // Already saved — if the password changed (a change-password form), update silently.
            if (existing.Password != pass) PasswordVault.Update(existing.Id, null, user, pass);
            return;
        }
        // Keyed by tab, so a second submit in the same tab before any decision replaces the
        // earlier pending entry. The decision message from the bar carries only an action, so the
        // credentials have to be held here until it arrives.
        _pendingCaptures[tab] = new PendingCapture { Origin = origin, Site = site, Username = user, Password = pass };
        // "System" follows the Windows app theme read by IsDarkMode; any other setting value, such
        // as "Light", gives the light palette.
        var dark = App.Settings.Theme == "Dark"
                   || (App.Settings.Theme == "System" && IsDarkMode());
        var js = SaveBarJs(site, App.Settings.Accent, dark);
        // The returned task is discarded, so a failure while running the script is not observed
        // here.
        _ = tab.View.CoreWebView2.ExecuteScriptAsync(js);   // bottom-centre "Save password for …" bar
    }

    /// <summary>
    /// Builds a self-invoking script. The window.__seldetecBar flag makes any repeat injection on
    /// the same page a no-op, and removing the bar does not reset the flag. The whole body sits in
    /// try/catch, so page errors never surface to the host.
    /// </summary>
    private static string SaveBarJs(string site, string accent, bool dark)
    {
        var bg = dark ? "#1b1f27" : "#ffffff";
        var fg = dark ? "#f2f4f7" : "#16181d";
        var border = dark ? "rgba(255,255,255,.14)" : "rgba(0,0,0,.12)";
        // Backslashes are escaped before quotes so the site text stays inside the single-quoted JS
        // literal; it's becomes it\'s. Escaping quotes first would double the backslash just
        // added.
        var host = site.Replace("\\", "\\\\").Replace("'", "\\'");
        // Each button posts {type:'seldetec.saveDecision', action} with action taken from data-a
        // (save, never or dismiss), then removes the bar whether or not the post worked.
        return "(function(){try{if(window.__seldetecBar)return;window.__seldetecBar=true;"
             + "var b=document.createElement('div');"
             + "b.setAttribute('style','position:fixed;left:50%;bottom:18px;transform:translateX(-50%);z-index:2147483646;"
             + "display:flex;align-items:center;gap:10px;background:" + bg + ";color:" + fg + ";"
             + "border:1px solid " + border + ";border-radius:12px;box-shadow:0 10px 30px rgba(0,0,0,.28);"
             + "padding:10px 14px;font:13px/1.35 system-ui,-apple-system,sans-serif;max-width:min(92vw,560px);box-sizing:border-box;');"
             + "b.innerHTML='<span style=\"font-weight:600;white-space:nowrap;overflow:hidden;text-overflow:ellipsis\">Save password for <b style=\"color:" + accent + "\">" + host + "</b>?</span>'"
             + "+'<button data-a=\"save\" style=\"border:0;cursor:pointer;background:" + accent + ";color:#fff;font-weight:600;padding:7px 14px;border-radius:8px;font-size:12.5px\">Save password</button>'"
             + "+'<button data-a=\"never\" style=\"border:1px solid " + border + ";cursor:pointer;background:transparent;color:" + fg + ";padding:7px 12px;border-radius:8px;font-size:12.5px\">Never</button>'"
             + "+'<button data-a=\"dismiss\" style=\"border:0;cursor:pointer;background:transparent;color:" + fg + ";padding:4px 6px;border-radius:6px;font-size:14px;opacity:.7\" title=\"Not now\">✕</button>';"
             + "document.body.appendChild(b);"
             + "b.querySelectorAll('button').forEach(function(x){x.addEventListener('click',function(){"
             + "try{window.chrome.webview&&window.chrome.webview.postMessage({type:'seldetec.saveDecision',action:x.getAttribute('data-a')});}catch(e){}"
             + "b.remove();});});}catch(e){}})()";
    }

    private static string OriginOf(string? url)
        => Uri.TryCreate(url ?? "", UriKind.Absolute, out var u) ? u.GetLeftPart(UriPartial.Authority) : "";

    /// <summary>
    /// Reads the per-user AppsUseLightTheme value, where 0 means apps use the dark theme. A missing
    /// key, a non-int value or any exception falls back to false, meaning light.
    /// </summary>
    private static bool IsDarkMode()
    {
        try
        {
            using var key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(
                @"Software\Microsoft\Windows\CurrentVersion\Themes\Personalize");
            var v = key?.GetValue("AppsUseLightTheme");
            if (v is int i) return i == 0;
        }
        catch { }
        return false;
    }

    private static string Str(JsonElement obj, string name)
        => obj.ValueKind == JsonValueKind.Object && obj.TryGetProperty(name, out var p) && p.ValueKind == JsonValueKind.String
            ? (p.GetString() ?? "").Trim() : "";

    /// <summary>
    /// Tri-state result: null when the payload is not an object, the field is absent, or it is not
    /// a JSON boolean, so callers can tell "not sent" from false. A string such as "true" counts as
    /// not sent.
    /// </summary>
    private static bool? BoolOrNull(JsonElement obj, string name)
    {
        if (obj.ValueKind == JsonValueKind.Object && obj.TryGetProperty(name, out var p))
        {
            if (p.ValueKind == JsonValueKind.True) return true;
            if (p.ValueKind == JsonValueKind.False) return false;
        }
        return null;
    }

    /// <summary>
    /// Null only when the field is missing or not an array; an empty array gives an empty list.
    /// Non-string elements are skipped, so ["a",1,"b"] gives ["a","b"].
    /// </summary>
    private static List<string>? StrListOrNull(JsonElement obj, string name)
    {
        if (obj.ValueKind == JsonValueKind.Object && obj.TryGetProperty(name, out var p) && p.ValueKind == JsonValueKind.Array)
        {
            var list = new List<string>();
            foreach (var el in p.EnumerateArray())
                if (el.ValueKind == JsonValueKind.String) list.Add(el.GetString() ?? "");
            return list;
        }
        return null;
    }

    // ---------- Password manager ----------
    private static string PasswordsJson()
    {
        // The projection has no password field, so stored passwords are never part of this page
        // message; only metadata and the four prefs go out.
        var list = PasswordVault.List().Select(e => new { id = e.Id, origin = e.Origin, site = e.Site, username = e.Username, updated = e.Updated }).ToArray();
        var prefs = PasswordVault.Prefs();
        return JsonSerializer.Serialize(new { type = "passwords.data", list, opts = new { autofill = prefs.Autofill, offerSave = prefs.OfferSave, neverSave = prefs.NeverSave, neverAutofill = prefs.NeverAutofill } });
    }

    /// <summary>
    /// Any exception from posting is appended to error.log instead of propagating to the message
    /// handler, and a failing log write is ignored too.
    /// </summary>
    private void PostToTab(Browser.BrowserTab tab, string json)
    {
        try { tab.View.CoreWebView2.PostWebMessageAsJson(json); }
        catch (Exception ex)
        {
            try { System.IO.File.AppendAllText(System.IO.Path.Combine(App.DataDir, "error.log"), $"[{DateTime.Now:u}] post-to-tab: {ex.Message}\n"); } catch { }
        }
    }

    private static bool IsTelriroPage(Browser.BrowserTab tab) => UrlHelper.IsTelriroUrl(tab.Url);

    // ---------- Telriro account (SSO cookie read/clear) ----------
    // Logs whether the dravavia_sso_token cookie can be read via CookieManager. Changes nothing.
    private async Task ProbeAccountAsync()
    {
        string? token = null;
        try { token = await ReadSsoTokenAsync(); }
        catch (Exception ex) { LogDiag("probe.read: " + ex.Message); }
        // Only the presence of the cookie is logged, never the token value.
        try { LogDiag(token == null ? "probe: no telriro cookie" : "probe: telriro cookie present"); } catch { }
    }

    // account_get reads the dravavia_sso_token HttpOnly cookie and the WordPress login cookies via
    // CookieManager, resolves the account from them, and posts account.data back to the asking tab.
    private async Task HandleAccountGetAsync(Browser.BrowserTab tab)
    {
        string? token = null;
        List<(string name, string value)>? wpCookies = null;
        // The two reads fail independently; a failure leaves its value null and the lookup below
        // still runs with whatever was found.
        try { token = await ReadSsoTokenAsync(); } catch (Exception ex) { LogDiag("account.read: " + ex.Message); }
        try { wpCookies = await ReadWpCookiesAsync(); } catch { }

        TelriroAccountInfo? acc = null;
        // The lookup runs on the thread pool and its result is only logged here. The reply is
        // built from TelriroAccount.Current rather than from acc.
        try { acc = await Task.Run(() => TelriroAccount.FromCookieAsync(token, wpCookies)); }
        catch (Exception ex) { LogDiag("account.verify: " + ex.Message); }
        try { LogDiag(acc == null ? "account: no session" : "account: " + acc.Email); } catch { }

        // Posting goes through the Dispatcher because WebView2 objects must be used on the UI
        // thread that created them, and these awaits may resume elsewhere.
        try { await Dispatcher.InvokeAsync(() => PostToTab(tab, AccountDataJson())); } catch { }
    }

    // account_logout ends the account session and clears the local SSO cookie, then
    // broadcasts account.changed so the site drops its persona.
    private async Task HandleAccountLogoutAsync(Browser.BrowserTab tab)
    {
        string? token = null;
        // The token is read before the cookie is cleared so the logout call can use it. Each step
        // swallows its own errors, so the cookie is still cleared even if the remote logout fails.
        try { token = await ReadSsoTokenAsync(); } catch { }
        try { await Task.Run(() => TelriroAccount.LogoutAsync(token)); } catch { }
        try { await ClearSsoCookieAsync(); } catch { }
        // The asking tab gets account.data, and every Telriro page, including that tab, gets
        // account.changed.
        try { await Dispatcher.InvokeAsync(() => { PostToTab(tab, AccountDataJson()); BroadcastToPages(AccountChangedJson()); }); } catch { }
    }

    // Finds whichever open tab holds the (HttpOnly) dravavia_sso_token cookie and returns its value.
    private async Task<string?> ReadSsoTokenAsync()
    {
        // Both host forms are queried in every tab in _tabs order, and the first non-empty match
        // wins. Per-host errors are swallowed so one broken view does not stop the search.
        var hosts = new[] { "https://www.telriro.example", "https://telriro.example" };
        foreach (var t in _tabs)
        {
            var cwv = t.View?.CoreWebView2; if (cwv == null) continue;
            foreach (var host in hosts)
            {
                try
                {
                    var cookies = await cwv.CookieManager.GetCookiesAsync(host);
                    foreach (var c in cookies)
                        if (c.Name == "dravavia_sso_token" && !string.IsNullOrEmpty(c.Value)) return c.Value;
                }
                catch { }
            }
        }
        return null;
    }

    // Reads WordPress's wordpress_logged_in_<hash> cookies from any open Telriro tab —
    // the <hash> can't be assumed, so enumerate cookies.
    private async Task<List<(string name, string value)>?> ReadWpCookiesAsync()
    {
        var hosts = new[] { "https://www.telriro.example", "https://telriro.example" };
        var found = new List<(string, string)>();
        foreach (var t in _tabs)
        {
            var cwv = t.View?.CoreWebView2; if (cwv == null) continue;
            foreach (var host in hosts)
            {
                try
                {
                    var cookies = await cwv.CookieManager.GetCookiesAsync(host);
                    foreach (var c in cookies)
                        if (c.Name.StartsWith("wordpress_logged_in_", StringComparison.OrdinalIgnoreCase) && !string.IsNullOrEmpty(c.Value))
                            found.Add((c.Name, c.Value));
                }
                catch { }
            }
            // Stops at the first tab that yields any match, but that tab's cookies from both hosts
            // are kept. An empty result becomes null rather than an empty list.
            if (found.Count > 0) break;
        }
        return found.Count > 0 ? found : null;
    }

    // Deletes the dravavia_sso_token cookie on the Telriro host(s) so the local session ends.
    private async Task ClearSsoCookieAsync()
    {
        var hosts = new[] { "https://www.telriro.example", "https://telriro.example" };
        foreach (var t in _tabs)
        {
            var cwv = t.View?.CoreWebView2; if (cwv == null) continue;
            foreach (var host in hosts)
            {
                try
                {
                    // Unlike the readers, this does not stop at the first hit: every tab and both
                    // hosts are visited so no copy is left behind.
                    var cookies = await cwv.CookieManager.GetCookiesAsync(host);
                    foreach (var c in cookies)
                        if (c.Name == "dravavia_sso_token") cwv.CookieManager.DeleteCookie(c);
                }
                catch { }
            }
        }
    }

    // Silent diagnostic breadcrumb (no UI) — appended to the app error log.
    private void LogDiag(string msg)
    {
        // Shares error.log with PostToTab, tagged [diag] so diagnostics can be told apart from
        // post failures.
        try { System.IO.File.AppendAllText(System.IO.Path.Combine(App.DataDir, "error.log"), $"[{DateTime.Now:u}] [diag] {msg}\n"); } catch { }
    }

    private static string AccountDataJson()
        => JsonSerializer.Serialize(new { type = "account.data", account = AccountPublic() });

    private static string AccountChangedJson()
        => JsonSerializer.Serialize(new { type = "account.changed", account = AccountPublic() });

    /// <summary>
    /// Null when there is no account or it has no email, so pages receive account:null as the
    /// signed-out state.
    /// </summary>
    private static object? AccountPublic()
    {
        var a = TelriroAccount.Current;
        return (a == null || string.IsNullOrEmpty(a.Email)) ? null : new { email = a.Email, name = a.Name, nicename = a.Nicename, avatar = a.Avatar, siteUrl = a.BaseUrl };
    }

    /// <summary>
    /// Only tabs whose URL is a Telriro page receive the broadcast; other sites never see account
    /// data.
    /// </summary>
    private void BroadcastToPages(string json)
    {
        foreach (var t in _tabs)
            if (IsTelriroPage(t))
                PostToTab(t, json);
    }

    private string DownloadsJson()
    {
        // A snapshot of _downloads at call time; later progress needs another downloads.data
        // message.
        var items = _downloads.Select(d => new { name = d.Name, path = d.FilePath, progress = d.Progress, done = d.IsDone, state = d.State }).ToList();
        return JsonSerializer.Serialize(new { type = "downloads.data", items });
    }

    private string BookmarksJson()
    {
        var items = Store.LoadBookmarks().Select(b => new { title = b.Title, url = b.Url }).ToList();
        return JsonSerializer.Serialize(new { type = "bookmarks.data", items });
    }

    private string HistoryJson()
    {
        var items = Store.LoadHistory().Select(h => new { title = h.Title, url = h.Url, when = h.Visited }).ToList();
        return JsonSerializer.Serialize(new { type = "history.data", items });
    }

    private string PermissionsJson()
    {
        // Groups the flat permission records by host. For example, Camera and Location records for
        // a.example plus one record for b.example become two sites entries holding 2 and 1 perms.
        var items = Store.LoadPermissions().GroupBy(p => p.Host)
            .Select(g => new { host = g.Key, perms = g.Select(p => new { kind = p.Kind, state = p.State, when = p.Updated }).ToList() })
            .ToList();
        return JsonSerializer.Serialize(new { type = "permissions.data", sites = items });
    }

    /// <summary>
    /// Maps WebView2 permission kinds to display labels; any kind not listed falls back to its enum
    /// member name.
    /// </summary>
    private static string PermissionKindName(Microsoft.Web.WebView2.Core.CoreWebView2PermissionKind kind) => kind switch
    {
        Microsoft.Web.WebView2.Core.CoreWebView2PermissionKind.ClipboardRead => "Clipboard read",
        Microsoft.Web.WebView2.Core.CoreWebView2PermissionKind.Geolocation => "Location",
        Microsoft.Web.WebView2.Core.CoreWebView2PermissionKind.Microphone => "Microphone",
        Microsoft.Web.WebView2.Core.CoreWebView2PermissionKind.Camera => "Camera",
        Microsoft.Web.WebView2.Core.CoreWebView2PermissionKind.Notifications => "Notifications",
        Microsoft.Web.WebView2.Core.CoreWebView2PermissionKind.OtherSensors => "Sensors",
        Microsoft.Web.WebView2.Core.CoreWebView2PermissionKind.MultipleAutomaticDownloads => "Automatic downloads",
        Microsoft.Web.WebView2.Core.CoreWebView2PermissionKind.FileReadWrite => "File system",
        Microsoft.Web.WebView2.Core.CoreWebView2PermissionKind.Autoplay => "Autoplay",
        Microsoft.Web.WebView2.Core.CoreWebView2PermissionKind.LocalFonts => "Fonts",
        Microsoft.Web.WebView2.Core.CoreWebView2PermissionKind.WindowManagement => "Window management",
        Microsoft.Web.WebView2.Core.CoreWebView2PermissionKind.MidiSystemExclusiveMessages => "MIDI",
        _ => kind.ToString(),
    };
}
