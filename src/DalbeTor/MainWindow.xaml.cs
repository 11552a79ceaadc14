/*
 * Connects each browser tab's WebView2 events to the window and routes the JSON messages that
 * pages post to the browser's services. WireTab subscribes handlers for request blocking, loading
 * state, context menus, history, certificate errors, new windows, downloads, site permissions,
 * fullscreen, injected scripts and page messages. It reads tab.View.CoreWebView2 right away, so it
 * can only run after the tab's WebView2 has been initialized. Most handlers move onto the UI
 * thread through Dispatcher and compare the tab with _activeTab, so only the foreground tab drives
 * the window's chrome. OnWebMessageReceived reads each message's type and drops everything except
 * the injected-script types when they come from ordinary web pages. It then dispatches to
 * settings, news, account, passwords, downloads, bookmarks, history, permissions, update and
 * navigation helpers, usually answering through PostToTab.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Media.Effects;
using Microsoft.Web.WebView2.Core;
using DalbeTor.Browser;
using DalbeTor.Services;

namespace DalbeTor;

public partial class MainWindow : Window
{
    /// <summary>
    /// Each call adds another copy of every handler below, because C# events accumulate
    /// subscriptions. Wiring the same tab twice would therefore show duplicate menus, record
    /// duplicate history entries and inject the scripts twice.
    /// </summary>
    private void WireTab(BrowserTab tab)
    {
        // Every lambda below captures this instance. If CoreWebView2 were still null, the filter
        // call would fail inside its try, but the first subscription outside the try would throw.
        var cwv = tab.View.CoreWebView2;

        try
        {
            // The "*" pattern with context All sends every request of every resource type through
            // the handler. This lets blocking see scripts, images and frames, not only top-level
            // documents.
            cwv.AddWebResourceRequestedFilter("*", CoreWebView2WebResourceContext.All);
            cwv.WebResourceRequested += (_, e) =>
            {
                // Settings are read again for each request, so toggling ad or tracker blocking
                // takes effect on the next request without rewiring the tab.
                var s = App.Settings;
                // AdBlocker is consulted only when at least one blocking option is on. A match
                // receives a synthetic 403 response with an empty body instead of going to the
                // network.
                if ((s.BlockAds || s.BlockTrackers) && AdBlocker.ShouldBlock(e.Request.Uri))
                    e.Response = cwv.Environment.CreateWebResourceResponse(null, 403, "Blocked by Seldetec", "");
            };
        }
        catch { }

        // The loading overlay and the stop/reload glyph follow the active tab only.
        cwv.NavigationStarting += (_, _) => Dispatcher.Invoke(() =>
        {
            // Background tabs still load normally but leave the overlay and the glyph alone.
            if (tab != _activeTab) return;
            _loading = true;
            LoadingOverlay.Visibility = Visibility.Visible;
            // The stop icon stays in place until the matching NavigationCompleted handler below
            // swaps the reload icon back in.
            ReloadGlyph.Data = (Geometry)FindResource("ic_stop");
        });

        cwv.ContextMenuRequested += (_, e) =>
        {
            // Marking the event handled stops WebView2 from showing its own menu.
            e.Handled = true; // our branded menu replaces the Chromium one
            // The cursor position is captured synchronously, before the asynchronous menu opens,
            // so the menu appears where the click happened.
            var pos = GetCursorScreenPoint();
            var link = "";
            var image = "";
            // If reading the target throws, link and image stay empty and a plain menu is still
            // shown.
            try
            {
                var t = e.ContextMenuTarget;
                if (t is not null)
                {
                    if (t.HasLinkUri && !string.IsNullOrEmpty(t.LinkUri)) link = t.LinkUri;
                    if (t.Kind == CoreWebView2ContextMenuTargetKind.Image && t.HasSourceUri && !string.IsNullOrEmpty(t.SourceUri))
                        image = t.SourceUri; // only actual <img> elements — not CSS backgrounds
                }
            }
            catch { }
            // The call is not awaited, so any failure inside the menu code does not reach this
            // handler.
            _ = ShowWebContextMenuAsync(pos, link, image);
        };

        // Two NavigationCompleted handlers are attached to each tab. This one updates the UI,
        // certificate state and history; the second, further down, injects the page scripts.
        cwv.NavigationCompleted += async (_, e) =>
        {
            await Dispatcher.InvokeAsync(() =>
            {
                // For a background tab only UpdateNavState runs; the overlay and glyph stay as the
                // active tab set them.
                if (tab == _activeTab)
                {
                    _loading = false;
                    LoadingOverlay.Visibility = Visibility.Collapsed;
                    ReloadGlyph.Data = (Geometry)FindResource("ic_reload");
                }
                // Nav state is refreshed whether or not the load succeeded.
                UpdateNavState();
                if (e.IsSuccess)
                {
                    try { _certIssues.Remove(new Uri(cwv.Source ?? "").Host); } catch { }
                    if (tab == _activeTab) UpdateOmnibox();
                    // Only successful loads in non-incognito tabs reach history.
                    if (!tab.IsIncognito) Store.AddHistory(tab.Title, tab.Url);
                }
            });
        };

        // SourceChanged keeps the omnibox and the back/forward state in step with the address,
        // even when no full load completes.
        cwv.SourceChanged += (_, _) => Dispatcher.Invoke(() =>
        {
            if (tab == _activeTab) UpdateOmnibox();
            UpdateNavState();
            // Internal pages leave the window title as it was.
            if (!Store.IsInternalUrl(cwv.Source ?? "")) Title = tab.DisplayTitle + " — Seldetec";
        });

        cwv.ServerCertificateErrorDetected += (_, e) =>
        {
            // The host stays in _certIssues until a later successful navigation removes it. An
            // unparsable RequestUri is ignored.
            try { _certIssues.Add(new Uri(e.RequestUri).Host); } catch { }
        };

        cwv.NewWindowRequested += (_, e) =>
        {
            // Handling the request keeps WebView2 from opening its own popup window; the target
            // URL becomes a tab in this window instead.
            e.Handled = true;
            Dispatcher.Invoke(() => NewTab(e.Uri, true));
        };

        cwv.DownloadStarting += (_, e) =>
        {
            // The default download UI is suppressed, and the tab's SuppressNextErrorPage flag is
            // raised before the file is routed.
            e.Handled = true; tab.SuppressNextErrorPage = true;
            try
            {
                // Only the file name WebView2 proposed is kept, and it is placed in the Downloads
                // folder under the user profile. For example, a proposed path ending in report.pdf
                // becomes <profile>\Downloads\report.pdf, and a null path becomes "download". If
                // any step throws, WebView2's own path stands.
                var dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads");
                Directory.CreateDirectory(dir);
                e.ResultFilePath = Path.Combine(dir, Path.GetFileName(e.ResultFilePath ?? "download"));
            }
            catch { }
            // TrackDownload runs on the UI thread so the download list can be updated from it.
            Dispatcher.Invoke(() => TrackDownload(e.DownloadOperation));
        };

        // Per-site permission memory for camera/mic/location/notifications:
        // remembered answers apply silently; the first time, ask the user and
        // remember the answer so it won't ask again. A page without a host is
        // left to WebView2, which asks the user itself.
        cwv.PermissionRequested += (_, e) =>
        {
            // The host comes from the page's current Source. An about:blank page or an unparsable
            // address leaves it empty, which falls through to Default.
            var host = "";
            try { host = new Uri(cwv.Source ?? "").Host; } catch { }
            // An empty kind name means the permission type is not one that is remembered per site,
            // so that request also goes to Default.
            var kind = PermissionKindName(e.PermissionKind);
            if (!string.IsNullOrEmpty(host) && !string.IsNullOrEmpty(kind))
            {
                var saved = Store.GetPermission(kind, host);
                // Only the exact strings "allow" and "deny" skip the prompt; any other stored
                // value is treated as unanswered.
                if (saved == "allow") { e.State = CoreWebView2PermissionState.Allow; return; }
                if (saved == "deny")  { e.State = CoreWebView2PermissionState.Deny;  return; }
                // The deferral keeps the request open while the dialog runs asynchronously through
                // BeginInvoke. Complete must come after State is set, or the page never receives
                // an answer.
                var deferral = e.GetDeferral();
                Dispatcher.BeginInvoke(() =>
                {
                    var allow = MessageBox.Show(this, $"Allow {host} to use: {kind}?", "Seldetec",
                        MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes;
                    e.State = allow ? CoreWebView2PermissionState.Allow : CoreWebView2PermissionState.Deny;
                    // Saving the answer lets the next request of the same kind from the same host
                    // take the silent path above.
                    Store.SetPermission(kind, host, allow ? "allow" : "deny");
                    deferral.Complete();
                });
            }
            else e.State = CoreWebView2PermissionState.Default;
        };

        // Window fullscreen follows the page entering or leaving a fullscreen element, such as a
        // video player.
        cwv.ContainsFullScreenElementChanged += (_, _) => Dispatcher.Invoke(() =>
            SetFullscreen(cwv.ContainsFullScreenElement));

        cwv.NavigationCompleted += (_, e) =>
        {
            // Failed loads and internal pages get no injected script, so the selection and capture
            // hooks exist only on ordinary web pages.
            if (!e.IsSuccess || IsInternalUrl(cwv.Source ?? "")) return;
            // A new page load resets the pending login-form buffer.
            _pendingCaptures.Remove(tab);
            // The script first sets the document's spellcheck attribute from the settings. It then
            // adds a mouseup listener that waits 10 ms and posts a "selection" message with the
            // text and its page coordinates. The text is posted only if it is non-empty, differs
            // from the last text sent, arrives at least 900 ms after it, is at most 120 characters
            // long and contains no run of two or more whitespace characters. CaptureJs is appended
            // only for non-incognito tabs.
            string seldetec = $"document.documentElement.setAttribute('spellcheck','{(App.Settings.SpellCheck ? "true" : "false")}');" +
                          "(()=>{let last='',lastT=0;document.addEventListener('mouseup',()=>{setTimeout(()=>{const s=window.getSelection();const t=s?s.toString().trim():'';const now=Date.now();if(t&&t!==last&&now-lastT>900&&t.length<=120&&!/\\s{2,}/.test(t)){last=t;lastT=now;window.chrome.webview&&window.chrome.webview.postMessage({type:'selection',text:t,pageX:(s.getRangeAt(0).getBoundingClientRect().left+window.scrollX),pageY:(s.getRangeAt(0).getBoundingClientRect().top+window.scrollY)});}},10);},false);})()"
                          + (tab.IsIncognito ? "" : CaptureJs);
            // The script runs without being awaited; its result is not used.
            _ = cwv.ExecuteScriptAsync(seldetec);
        };

        // The raw JSON string is passed along together with the tab that received it.
        cwv.WebMessageReceived += (_, e) => OnWebMessageReceived(tab, e.WebMessageAsJson);

        tab.TitleChanged += (_, _) => Dispatcher.Invoke(() =>
        {
            // The window title follows the active tab's page title, except on internal pages.
            if (tab == _activeTab && !Store.IsInternalUrl(tab.Url)) Title = tab.DisplayTitle + " — Seldetec";
        });

        // Closing is done on the UI thread because CloseTab changes window state.
        tab.Closed += (_, _) => Dispatcher.Invoke(() => CloseTab(tab));
    }

    /// <summary>
    /// Parses one page message and acts on its type. The whole body sits in a try block, so
    /// malformed JSON, or GetString or GetDouble on a value of the wrong kind, ends the message
    /// silently. Some cases run on the calling thread, while others move work to the UI thread or
    /// the thread pool.
    /// </summary>
    private void OnWebMessageReceived(BrowserTab tab, string json)
    {
        try
        {
            using var doc = JsonDocument.Parse(json);
            var root = doc.RootElement;
            // A message without a type property is ignored.
            if (!root.TryGetProperty("type", out var typeEl)) return;
            var type = typeEl.GetString() ?? "";

            // Ordinary web pages only get the messages posted by the scripts
            // we inject into them; everything else belongs to our own pages.
            if (type is not ("selection" or "seldetec.capture" or "seldetec.saveDecision" or "log")
                && !IsInternalUrl(tab.Url ?? "")) return;

            // An unknown type matches no case and does nothing.
            switch (type)
            {
                // ---------- generic: settings ----------
                case "settings.get":
                    // The reply carries the current settings snapshot and the full list of search
                    // engines with their query and suggestion templates.
                    PostToTab(tab, JsonSerializer.Serialize(new { type = "settings.data", data = App.Settings.Snapshot(),
                        engines = SearchEngines.All.Select(e => new { id = e.Id, name = e.Name, template = e.Template, suggestUrl = e.SuggestUrl }).ToArray() }));
                    break;

                // ---------- new tab: trending ----------
                case "trending.get":
                    // Fetching runs on the thread pool so the message handler returns at once.
                    _ = Task.Run(() => SendTrendingAsync(tab));
                    break;

                // ---------- telriro: news ----------
                case "news.get":
                    {
                        // Only a JSON true forces a refresh; "true" as a string or the number 1
                        // count as no refresh.
                        bool force = root.TryGetProperty("refresh", out var r) && r.ValueKind == JsonValueKind.True;
                        _ = Task.Run(() => SendNewsAsync(tab, force));
                        break;
                    }
                case "news.setEnabled":
                {
                    // The feed-editing cases act only for IsTelriroPage tabs; other senders are
                    // ignored without a reply.
                    if (!IsTelriroPage(tab)) break;
                    if (!root.TryGetProperty("feed", out var fe) || !root.TryGetProperty("on", out var onEl)) break;
                    NewsFeeds.SetEnabled(fe.GetString() ?? "", onEl.ValueKind == JsonValueKind.True);
                    PostToTab(tab, JsonSerializer.Serialize(new { type = "news.saved" }));
                    break;
                }
                case "news.remove":
                {
                    if (!IsTelriroPage(tab)) break;
                    if (!root.TryGetProperty("feed", out var fe)) break;
                    NewsFeeds.Remove(fe.GetString() ?? "");
                    PostToTab(tab, JsonSerializer.Serialize(new { type = "news.saved" }));
                    break;
                }
                case "news.add":
                {
                    if (!IsTelriroPage(tab)) break;
                    if (!root.TryGetProperty("url", out var addU)) break;
                    var addUrl = addU.GetString() ?? "";
                    var addLang = root.TryGetProperty("lang", out var addL) ? addL.GetString() ?? "" : "";
                    // Feed discovery runs on the thread pool. A null name means the URL was not
                    // accepted and produces news.addResult with ok false; a found name adds the
                    // feed and replies news.saved. Both replies go through Dispatcher because this
                    // code runs off the UI thread.
                    _ = Task.Run(async () =>
                    {
                        var name = await NewsFeeds.DiscoverAsync(addUrl);
                        if (name is not null)
                        {
                            NewsFeeds.Add(addUrl, name, addLang);
                            Dispatcher.Invoke(() => PostToTab(tab, JsonSerializer.Serialize(new { type = "news.saved" })));
                        }
                        else
                            Dispatcher.Invoke(() => PostToTab(tab, JsonSerializer.Serialize(new { type = "news.addResult", ok = false })));
                    });
                    break;
                }

                // ---------- telriro: account ----------
                case "account.get":
                    if (!IsTelriroPage(tab)) break;
                    // The account handlers are started without being awaited and reply on their
                    // own.
                    _ = HandleAccountGetAsync(tab);
                    break;
                case "account.logout":
                    if (!IsTelriroPage(tab)) break;
                    _ = HandleAccountLogoutAsync(tab);
                    break;

                // ---------- telriro: passwords ----------
                case "passwords.list":
                    if (!IsTelriroPage(tab)) break;
                    PostToTab(tab, PasswordsJson());
                    break;
                case "passwords.reveal":
                {
                    if (!IsTelriroPage(tab)) break;
                    if (!root.TryGetProperty("id", out var revId)) break;
                    // When Reveal finds nothing, the reply has a null id, an empty password and ok
                    // set to false.
                    var revealed = PasswordVault.Reveal(revId.GetString() ?? "");
                    PostToTab(tab, JsonSerializer.Serialize(new
                    {
                        type = "passwords.reveal",
                        id = revealed?.Id,
                        password = revealed?.Password ?? "",
                        ok = revealed is not null
                    }));
                    break;
                }
                case "passwords.delete":
                    if (!IsTelriroPage(tab)) break;
                    if (!root.TryGetProperty("id", out var delId)) break;
                    PasswordVault.Delete(delId.GetString() ?? "");
                    PostToTab(tab, PasswordsJson());
                    break;
                case "passwords.save":
                {
                    if (!IsTelriroPage(tab)) break;
                    // The entry must be a JSON object; an array or a string is ignored.
                    if (!root.TryGetProperty("entry", out var entry) || entry.ValueKind != JsonValueKind.Object) break;
                    var origin = Str(entry, "origin");
                    var site = Str(entry, "site");
                    var user = Str(entry, "username");
                    var pass = Str(entry, "password");
                    // Origin, username and password are required, while site may be empty.
                    if (string.IsNullOrEmpty(origin) || string.IsNullOrEmpty(user) || string.IsNullOrEmpty(pass)) break;
                    // Entries are matched by origin and username. A match has its site, username
                    // and password overwritten; otherwise a new entry is added.
                    var existing = PasswordVault.Find(origin, user);
                    if (existing is not null)
                        PasswordVault.Update(existing.Id, site, user, pass);
                    else
                        PasswordVault.Add(origin, site, user, pass);
                    PostToTab(tab, PasswordsJson());
                    break;
                }
                case "passwords.setPref":
                {
                    if (!IsTelriroPage(tab)) break;
                    if (!root.TryGetProperty("prefs", out var p) || p.ValueKind != JsonValueKind.Object) break;
                    // Each of the four preferences is read on its own, so a payload may carry any
                    // subset of them.
                    PasswordVault.SetPrefs(
                        BoolOrNull(p, "autofill"), BoolOrNull(p, "offerSave"),
                        StrListOrNull(p, "neverSave"), StrListOrNull(p, "neverAutofill"));
                    PostToTab(tab, PasswordsJson());
                    break;
                }

                case "seldetec.capture":
                {
                    // Captures are ignored in incognito tabs; the capture script is not injected
                    // there either.
                    if (tab.IsIncognito) break;
                    if (IsInternalUrl(tab.Url ?? "")) break; // never on our own pages
                    HandleCapture(tab, root);
                    break;
                }

                case "seldetec.saveDecision":
                {
                    if (tab.IsIncognito) break;
                    // A decision needs a pending capture for this tab. If a new page load has
                    // already cleared it, the message is dropped.
                    if (!root.TryGetProperty("action", out var actEl) || !_pendingCaptures.TryGetValue(tab, out var cap)) break;
                    var act = actEl.GetString() ?? "";
                    // "save" stores the captured credentials, "never" adds the origin to NeverSave
                    // once, and any other action only discards the pending capture.
                    if (act == "save")
                        PasswordVault.Add(cap.Origin, cap.Site, cap.Username, cap.Password);
                    else if (act == "never")
                    {
                        var np = PasswordVault.Prefs();
                        if (!np.NeverSave.Any(n => n == cap.Origin))
                        { np.NeverSave.Add(cap.Origin); PasswordVault.SetPrefs(null, null, np.NeverSave, null); }
                    }
                    _pendingCaptures.Remove(tab);
                    break;
                }

                case "settings.set":
                    // The data property must be a JSON object.
                    if (!root.TryGetProperty("data", out var data) || data.ValueKind != JsonValueKind.Object) break;
                    try
                    {
                        // The current snapshot is turned into a JSON object, and each incoming
                        // property replaces the key of the same name. The result is then read back
                        // as a SettingsSnapshot. A payload with a single key therefore changes
                        // that one setting and keeps all others; keys that match no snapshot
                        // property are ignored during deserialization.
                        var dict = System.Text.Json.Nodes.JsonNode.Parse(
                            JsonSerializer.Serialize(App.Settings.Snapshot()))?.AsObject();
                        if (dict != null)
                        {
                            foreach (var prop in data.EnumerateObject())
                                dict[prop.Name] = System.Text.Json.Nodes.JsonNode.Parse(prop.Value.GetRawText());
                            var snap = dict.ToJsonString();
                            var incoming = JsonSerializer.Deserialize<SettingsSnapshot>(snap);
                            if (incoming != null)
                            {
                                // The new settings are applied, saved, themed on the UI thread and
                                // then broadcast, so every open page sees the new values.
                                App.Settings.ApplySnapshot(incoming);
                                SettingsStore.Save(App.Settings);
                                Dispatcher.Invoke(ApplyTheme);
                                BroadcastToPages(JsonSerializer.Serialize(new { type = "settings.changed", data = App.Settings.Snapshot() }));
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Don't let a bad payload crash the process via the UI
                        // thread — log it and keep running.
                        try { File.AppendAllText(Path.Combine(App.DataDir, "error.log"), $"[{DateTime.Now:u}] settings.set: {ex}\n"); } catch { }
                    }
                    break;

                case "settings.reset":
                    // Reset replaces the whole Settings object with defaults. Every page gets the
                    // reset broadcast, and the sender also gets a fresh settings.data reply.
                    App.Settings = new Settings();
                    SettingsStore.Save(App.Settings);
                    Dispatcher.Invoke(ApplyTheme);
                    BroadcastToPages(JsonSerializer.Serialize(new { type = "settings.reset", data = App.Settings.Snapshot(),
                        engines = SearchEngines.All.Select(e => new { id = e.Id, name = e.Name, template = e.Template, suggestUrl = e.SuggestUrl }).ToArray() }));
                    PostToTab(tab, JsonSerializer.Serialize(new { type = "settings.data", data = App.Settings.Snapshot(),
                        engines = SearchEngines.All.Select(e => new { id = e.Id, name = e.Name, template = e.Template, suggestUrl = e.SuggestUrl }).ToArray() }));
                    break;

                case "log":
                {
                    // "log" is one of the types accepted from ordinary web pages too. Empty
                    // messages are skipped, and others are appended to error.log with a [page]
                    // prefix.
                    if (!root.TryGetProperty("msg", out var msgEl)) break;
                    var msg = msgEl.GetString();
                    if (string.IsNullOrEmpty(msg)) break;
                    try { File.AppendAllText(Path.Combine(App.DataDir, "error.log"), $"[{DateTime.Now:u}] [page] {msg}\n"); } catch { }
                    break;
                }

                // ---------- downloads ----------
                case "downloads.get":
                    PostToTab(tab, DownloadsJson());
                    break;
                case "downloads.clear":
                    // The in-memory download list is emptied and the popup redrawn on the UI
                    // thread before the page gets the empty list.
                    _downloads.Clear(); Dispatcher.Invoke(RefreshDownloadPopup);
                    PostToTab(tab, DownloadsJson());
                    break;
                case "downloads.open":
                {
                    if (!root.TryGetProperty("path", out var pEl)) break;
                    // The path arrives from the page as written; an empty value is ignored.
                    var p = pEl.GetString(); if (string.IsNullOrEmpty(p)) break;
                    OpenDownloadPath(p);
                    break;
                }
                case "downloads.openfolder":
                {
                    if (!root.TryGetProperty("path", out var pEl)) break;
                    var p = pEl.GetString(); if (string.IsNullOrEmpty(p)) break;
                    OpenFolder(p);
                    break;
                }

                // ---------- bookmarks / history ----------
                case "bookmarks.get":
                    PostToTab(tab, BookmarksJson());
                    break;
                case "bookmark.remove":
                {
                    if (!root.TryGetProperty("url", out var u)) break;
                    var url = u.GetString();
                    // RefreshBookmarks and the reply happen even when no URL was given.
                    if (!string.IsNullOrEmpty(url)) Store.RemoveBookmark(url);
                    RefreshBookmarks();
                    PostToTab(tab, BookmarksJson());
                    break;
                }
                case "history.get":
                    PostToTab(tab, HistoryJson());
                    break;
                case "history.clear":
                    Store.ClearHistory();
                    PostToTab(tab, HistoryJson());
                    break;
                case "history.delete":
                    // A missing url property is ignored, and a null string is passed on as "".
                    if (!root.TryGetProperty("url", out var hurl)) break;
                    Store.DeleteHistory(hurl.GetString() ?? "");
                    PostToTab(tab, HistoryJson());
                    break;

                // ---------- chrome hooks ----------
                case "ui.menu.open":
                    Dispatcher.Invoke(ShowMainPopup);
                    break;

                case "cleardata":
                    // The reply is sent only after ClearBrowsingData has returned.
                    ClearBrowsingData();
                    PostToTab(tab, JsonSerializer.Serialize(new { type = "cleardata.done" }));
                    break;

                case "adblock.stats":
                    PostToTab(tab, JsonSerializer.Serialize(
                        new { type = "adblock.stats", blocked = AdBlocker.BlockedCount, rules = AdBlocker.RuleCount }));
                    break;

                case "browser.theme":
                    // An incognito window always reports the Dark theme, whatever the saved
                    // setting is.
                    PostToTab(tab, JsonSerializer.Serialize(new {
                        type = "theme", theme = _incognito ? "Dark" : App.Settings.Theme,
                        accent = App.Settings.Accent, isDark = IsDarkTheme(), incognito = _incognito }));
                    break;

                // ---------- first run ----------
                case "firstrun.done":
                    if (!IsTelriroPage(tab)) break;
                    // The first-run flag is saved before the tab that sent the message is closed.
                    App.Settings.FirstRunDone = true;
                    SettingsStore.Save(App.Settings);
                    Dispatcher.Invoke(() => CloseTabById(tab.Id));
                    break;

                // ---------- browser navigation from telriro pages ----------
                case "nav.downloads":
                    Dispatcher.Invoke(ShowDownloadPopup);
                    break;
                case "nav.history":
                    // Internal pages open in a new tab through NewTabDirect.
                    Dispatcher.Invoke(() => { NewTabDirect("telriro:history"); });
                    break;
                case "nav.news":
                    Dispatcher.Invoke(() => { NewTabDirect("telriro:news"); });
                    break;
                case "nav.whatsnew":
                    Dispatcher.Invoke(() => { NewTabDirect("telriro:whatsnew"); });
                    break;
                case "nav.newtab":
                    // The new blank tab opens first, and then the sender is closed, so the window
                    // is not left without a tab in between.
                    Dispatcher.Invoke(() => { NewTab(""); CloseTabById(tab.Id); });
                    break;

                // ---------- updates ----------
                case "update.status":
                    // The reply combines any pending update with the current version, the
                    // auto-check setting and the last check time.
                    PostToTab(tab, JsonSerializer.Serialize(new { type = "update.available", pending = UpdateStatusPayload(), current = UpdateChecker.CurrentVersion, autoCheck = App.Settings.UpdateAutoCheck, lastChecked = App.Settings.UpdateLastChecked }));
                    break;
                case "update.check":
                    _ = Task.Run(() => CheckForUpdatesAsync(tab));
                    break;
                case "update.apply":
                    // An update can be applied only after a check has set _updateAvailable;
                    // otherwise the message is ignored.
                    if (_updateAvailable is null) break;
                    _ = Task.Run(ApplyUpdateAsync);
                    break;
                case "update.set":
                    if (!root.TryGetProperty("autoCheck", out var au)) break;
                    // Only a JSON true turns auto-check on; any other value turns it off.
                    App.Settings.UpdateAutoCheck = au.ValueKind == JsonValueKind.True;
                    SettingsStore.Save(App.Settings);
                    break;

                case "clear.browsing":
                    ClearBrowsingScoped(tab, root);
                    break;
                case "nav.defaultapps":
                    // The Windows default-apps settings page opens through the shell; any failure
                    // is swallowed.
                    try { System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo("ms-settings:defaultapps") { UseShellExecute = true }); } catch { }
                    break;
                case "nav.url":
                {
                    if (!root.TryGetProperty("url", out var uEl)) break;
                    var nu = uEl.GetString();
                    if (string.IsNullOrEmpty(nu)) break;
                    // Navigate runs on the UI thread with the URL exactly as the page sent it.
                    Dispatcher.Invoke(() => Navigate(nu));
                    break;
                }

                // ---------- permissions ----------
                case "permissions.get":
                    PostToTab(tab, PermissionsJson());
                    break;
                case "permissions.set":
                    // All three fields are required and are stored as given. A state other than
                    // "allow" or "deny" makes the next matching request prompt again.
                    if (!root.TryGetProperty("kind", out var pk) || !root.TryGetProperty("host", out var ph) || !root.TryGetProperty("state", out var ps)) break;
                    Store.SetPermission(pk.GetString() ?? "", ph.GetString() ?? "", ps.GetString() ?? "");
                    PostToTab(tab, PermissionsJson());
                    break;
                case "permissions.clear":
                    Store.ClearPermissions();
                    PostToTab(tab, PermissionsJson());
                    break;
                case "source.get":
                    // The buffered page source can be read only once: it is sent and then cleared,
                    // so a second request receives empty strings.
                    PostToTab(tab, JsonSerializer.Serialize(new { type = "source.data", url = _pendingSourceUrl ?? "", html = _pendingSourceHtml ?? "" }));
                    _pendingSourceHtml = null; _pendingSourceUrl = null;
                    break;
                case "reader.get":
                    // The reader buffer is consumed the same way as the source buffer.
                    PostToTab(tab, JsonSerializer.Serialize(new { type = "reader.data", url = _pendingReaderUrl ?? "", html = _pendingReaderHtml ?? "" }));
                    _pendingReaderHtml = null; _pendingReaderUrl = null;
                    break;

                case "selection":
                    if (root.TryGetProperty("text", out var selText))
                    {
                        var text = selText.GetString();
                        // Missing coordinates default to 0, and whitespace-only text starts no
                        // lookup.
                        double selX = 0, selY = 0;
                        if (root.TryGetProperty("pageX", out var selPx)) selX = selPx.GetDouble();
                        if (root.TryGetProperty("pageY", out var selPy)) selY = selPy.GetDouble();
                        if (!string.IsNullOrWhiteSpace(text))
                            _ = LookupSelectionAsync(text, selX, selY);
                    }
                    // The lookup is started without waiting for it, so the handler returns at
                    // once.
                    break;
            }
        }
        catch { }
    }
}
