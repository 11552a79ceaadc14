/*
 * Holder classes for MainWindow that each keep a few captured values, such as the window, a tab, a
 * query or an entry, beside parameterless methods that fit Action and can be handed out as
 * callbacks for suggestion rows, palette commands or replies to page messages. Many reach the
 * window through chains of parent references, for example NewsResultClosure going
 * parent.parent.parent to the PageMessageClosure holding window and tab, so each parent must be
 * filled before its method runs. The async members await a service call, hop to the UI thread with
 * Dispatcher.InvokeAsync, then post a JSON object whose action field names the reply to the tab.
 * Win32 layout structs and the SuggestItem row model follow.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Text.Json;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using DalbeTor.Browser;
using DalbeTor.Services;

namespace DalbeTor;

public partial class MainWindow : Window
{
    /// <summary>
    /// Holds a coordinate pair from a lookup; OpenMaps joins them as "lat,lng" into a map search
    /// query and opens it in a new tab, e.g. lat "48.1" and lng "11.5" give q=48.1,11.5.
    /// </summary>
    private sealed class MapsLinkClosure
    {
        public string lat;

        public string lng;

        public LookupClosure parent;

        internal void OpenMaps()
        {
            parent.window.NewTab("https://maps.google.com/?q=" + lat + "," + lng);
        }
    }

    /// <summary>
    /// Convert passes the parent's bsMatch text, this adStr and the parent's anchor to
    /// ConvertBsWithPopup, so parent must already carry bsMatch and anchor.
    /// </summary>
    private sealed class BsConvertClosure
    {
        public string adStr;

        public LookupClosure parent;

        internal void Convert()
        {
            parent.window.ConvertBsWithPopup(parent.bsMatch.Value, adStr, parent.anchor);
        }
    }

    /// <summary>
    /// Shared state for building one address-bar suggestion list: ql is the query, seen the URLs
    /// already listed, items the rows produced; MatchesHistory, MatchesBookmark and MatchesShortcut
    /// fit the three filter delegate fields.
    /// </summary>
    private sealed class SuggestClosure
    {
        /// <summary>
        /// Add relies on HashSet.Add returning false for a repeat, so a URL found first in history
        /// and again among bookmarks yields only its first row.
        /// </summary>
        public HashSet<string> seen;

        public List<SuggestItem> items;

        /// <summary>
        /// Matches and MatchesTab look for this inside text lowered with ToLowerInvariant.
        /// </summary>
        public string ql;

        public MainWindow window;

        public Func<HistoryEntry, bool> historyFilter;

        public Func<Bookmark, bool> bookmarkFilter;

        public Func<ShortcutItem, bool> shortcutFilter;

        /// <summary>
        /// Rejects empty URLs, then internal pages, then repeats; seen.Add comes last in the
        /// condition, so a URL rejected earlier is never recorded in seen. The URL becomes both the
        /// shown subtitle and the Fill text.
        /// </summary>
        internal void Add(Geometry icon, string title, string url, Action act)
        {
            if (!string.IsNullOrEmpty(url) && !Store.IsInternalUrl(url) && seen.Add(url))
            {
                items.Add(new SuggestItem
                {
                    Icon = icon,
                    Title = title,
                    Sub = url,
                    Fill = url,
                    Action = act
                });
            }
        }

        /// <summary>
        /// An empty query accepts any text, null included; otherwise null becomes "" and a
        /// substring test runs, e.g. ql "news" matches "Daily News" once lowered.
        /// </summary>
        internal bool Matches(string hay)
        {
            return ql.Length == 0 || (hay ?? "").ToLowerInvariant().Contains(ql);
        }

        /// <summary>
        /// Accepts an entry when either its title or its URL contains the query.
        /// </summary>
        internal bool MatchesHistory(HistoryEntry h)
        {
            return Matches(h.Title) || Matches(h.Url);
        }

        internal bool MatchesBookmark(Bookmark b)
        {
            return Matches(b.Title) || Matches(b.Url);
        }

        internal bool MatchesShortcut(ShortcutItem s)
        {
            return Matches(s.Label) || Matches(s.Url);
        }

        /// <summary>
        /// Tabs on internal URLs are always rejected; for others the URL is tested first and the
        /// display title only when the URL misses. With an empty ql every non-internal tab matches,
        /// since "" is contained in any string.
        /// </summary>
        internal bool MatchesTab(BrowserTab t)
        {
            if (!Store.IsInternalUrl(t.Url ?? ""))
            {
                if (!(t.Url ?? "").ToLowerInvariant().Contains(ql))
                {
                    return (t.DisplayTitle ?? "").ToLowerInvariant().Contains(ql);
                }

                return true;
            }

            return false;
        }
    }

    /// <summary>
    /// Delete removes the entry from the store and, if the address box still holds text, rebuilds
    /// the suggestions from that text so the removed row disappears; with an empty box the list is
    /// left untouched.
    /// </summary>
    private sealed class HistorySuggestClosure
    {
        public string url;

        public SuggestClosure parent;

        internal void Navigate()
        {
            parent.window.NavigateTo(url);
        }

        internal void Delete()
        {
            Store.DeleteHistory(url);
            if (!string.IsNullOrEmpty(parent.window.AddressBox.Text))
            {
                parent.window.ShowSuggestions(parent.window.AddressBox.Text);
            }
        }
    }

    /// <summary>
    /// Navigate opens the bookmark's URL in the current flow through NavigateTo.
    /// </summary>
    private sealed class BookmarkSuggestClosure
    {
        public Bookmark b;

        public SuggestClosure parent;

        internal void Navigate()
        {
            parent.window.NavigateTo(b.Url);
        }
    }

    private sealed class ShortcutSuggestClosure
    {
        public ShortcutItem s;

        public SuggestClosure parent;

        internal void Navigate()
        {
            parent.window.NavigateTo(s.Url);
        }
    }

    /// <summary>
    /// Activate switches to an already open tab instead of loading its URL again.
    /// </summary>
    private sealed class TabSuggestClosure
    {
        public BrowserTab open;

        public SuggestClosure parent;

        internal void Activate()
        {
            parent.window.ActivateTab(open);
        }
    }

    /// <summary>
    /// State for one command palette build: Add appends rows, and most command methods first call
    /// TogglePalette and then act. ZoomIn, ZoomOut, ZoomReset and ToggleMute skip TogglePalette, so
    /// the palette stays open while they run.
    /// </summary>
    private sealed class PaletteClosure
    {
        public MainWindow window;

        public List<PaletteItem> items;

        public string q;

        /// <summary>
        /// FindResource throws when the key is absent and the cast fails when the resource is not a
        /// Geometry, so every iconKey given to Add must name a Geometry resource.
        /// </summary>
        internal Geometry Icon(string key)
        {
            return (Geometry)window.FindResource(key);
        }

        /// <summary>
        /// badge defaults to an empty string, which Matches relies on since it calls Badge.Contains
        /// with no null check.
        /// </summary>
        internal void Add(string title, string sub, string iconKey, Action a, string badge = "")
        {
            items.Add(new PaletteItem
            {
                Icon = Icon(iconKey),
                Title = title,
                Sub = sub,
                Badge = badge,
                Action = a
            });
        }

        internal void OpenNewTab()
        {
            window.TogglePalette();
            window.NewTab();
        }

        internal void OpenIncognito()
        {
            window.TogglePalette();
            // Reuses the incognito button's click handler, with the window as sender and fresh
            // event args.
            window.Incognito_Click(window, new RoutedEventArgs());
        }

        internal void OpenFind()
        {
            window.TogglePalette();
            window.OpenFindBar();
        }

        internal void OpenHistory()
        {
            window.TogglePalette();
            // Internal pages open through NavigateInternal, not NavigateTo.
            window.NavigateInternal("https://telriro.pages/history.html");
        }

        internal void OpenApps()
        {
            window.TogglePalette();
            window.NavigateInternal("https://telriro.pages/apps.html");
        }

        internal void OpenDownloads()
        {
            window.TogglePalette();
            window.NavigateInternal("https://telriro.pages/downloads.html");
        }

        internal void OpenSettings()
        {
            window.TogglePalette();
            window.NavigateInternal("https://telriro.pages/settings.html");
        }

        internal void OpenPermissions()
        {
            window.TogglePalette();
            window.NavigateInternal("https://telriro.pages/permissions.html");
        }

        internal void Print()
        {
            window.TogglePalette();
            window.PrintPage();
        }

        internal void Screenshot()
        {
            window.TogglePalette();
            window.ScreenshotPage();
        }

        internal void ShowSource()
        {
            window.TogglePalette();
            window.ViewSource();
        }

        internal void Reader()
        {
            window.TogglePalette();
            window.ReaderMode();
        }

        /// <summary>
        /// The factors 1.1 and 10/11 multiply to exactly 1, so one step in followed by one step out
        /// cancels, e.g. 1.0 × 1.1 × 10/11 = 1.0 up to rounding.
        /// </summary>
        internal void ZoomIn()
        {
            window.Zoom(1.1);
        }

        internal void ZoomOut()
        {
            window.Zoom(10.0 / 11.0);
        }

        internal void ZoomReset()
        {
            // Passes set: true with 1.0, unlike the two stepping commands.
            window.Zoom(1.0, set: true);
        }

        internal void DevTools()
        {
            window.TogglePalette();
            window.OpenDevTools();
        }

        internal void ToggleMute()
        {
            // Reuses the mute button's click handler with the window as sender.
            window.Mute_Click(window, new RoutedEventArgs());
        }

        internal void CopyUrl()
        {
            window.TogglePalette();
            window.CopyUrl();
        }

        internal void CopyTitleUrl()
        {
            window.TogglePalette();
            window.CopyTitleUrl();
        }

        internal void CopyMarkdown()
        {
            window.TogglePalette();
            window.CopyMarkdown();
        }

        internal void ShowQr()
        {
            window.TogglePalette();
            window.ShowQr();
        }

        internal void AddBookmark()
        {
            window.TogglePalette();
            window.Bookmark_Click(window, new RoutedEventArgs());
        }

        /// <summary>
        /// Accepts an item when q occurs in its title, subtitle or badge; Title and Sub must not be
        /// null.
        /// </summary>
        internal bool Matches(PaletteItem i)
        {
            return i.Title.ToLowerInvariant().Contains(q) || i.Sub.ToLowerInvariant().Contains(q) || i.Badge.Contains(q);
        }
    }

    /// <summary>
    /// Palette row for an open tab: closes the palette, then switches to that tab.
    /// </summary>
    private sealed class PaletteTabClosure
    {
        public BrowserTab t;

        public PaletteClosure parent;

        internal void Activate()
        {
            parent.window.TogglePalette();
            parent.window.ActivateTab(t);
        }
    }

    private sealed class PaletteBookmarkClosure
    {
        public Bookmark b;

        public PaletteClosure parent;

        internal void Navigate()
        {
            parent.window.TogglePalette();
            parent.window.NavigateTo(b.Url);
        }
    }

    private sealed class PaletteHistoryClosure
    {
        public HistoryEntry h;

        public PaletteClosure parent;

        internal void Navigate()
        {
            parent.window.TogglePalette();
            parent.window.NavigateTo(h.Url);
        }
    }

    /// <summary>
    /// Context for answering one message from a page: tab is the page that receives replies, window
    /// the owner whose UI and update state are used.
    /// </summary>
    private sealed class PageMessageClosure
    {
        public MainWindow window;

        public BrowserTab tab;

        public Action postUpdate;

        internal void ResetDownloads()
        {
            window.DownloadsList.ItemsSource = null;
            window.UpdateDownloadsUi();
        }

        /// <summary>
        /// Closes the downloads, settings, bookmarks and tab overflow popups unconditionally and
        /// the suggestion popup only when it is open.
        /// </summary>
        internal void ClosePopups()
        {
            window.DownloadsPopup.IsOpen = false;
            window.SettingsPopup.IsOpen = false;
            window.BookmarksPopup.IsOpen = false;
            window.TabOverflowPopup.IsOpen = false;
            if (window.SuggestPopup.IsOpen)
            {
                window.SuggestPopup.IsOpen = false;
            }
        }

        internal void OpenNewTabPage()
        {
            // Uses NavigateTo, while OpenStartPage sends the same address through
            // NavigateInternal.
            window.NavigateTo("https://telriro.newtab/index.html");
        }

        internal void OpenDownloads()
        {
            window.NavigateInternal("https://telriro.pages/downloads.html");
        }

        internal void OpenHistory()
        {
            window.NavigateInternal("https://telriro.pages/history.html");
        }

        internal void OpenNews()
        {
            window.NavigateInternal("https://telriro.pages/news.html");
        }

        internal void OpenWhatsNew()
        {
            window.NavigateInternal("https://telriro.pages/whatsnew.html");
        }

        internal void OpenStartPage()
        {
            window.NavigateInternal("https://telriro.newtab/index.html");
        }

        /// <summary>
        /// Order: awaits the check, stamps UpdateLastChecked as UTC in round-trip ("o") format and
        /// saves settings, stores the result on the window, then on the UI thread broadcasts and
        /// posts the status to this tab. The catch only covers the dispatcher step; an exception
        /// from CheckAsync propagates to the caller.
        /// </summary>
        internal async Task CheckForUpdateAsync()
        {
            UpdateInfo info = await UpdateChecker.CheckAsync();
            App.Settings.UpdateLastChecked = DateTime.UtcNow.ToString("o");
            SettingsStore.Save(App.Settings);
            window._updateAvailable = info;
            try
            {
                await window.Dispatcher.InvokeAsync(delegate
                {
                    window.BroadcastUpdateAvailable();
                    // lastChecked here is the timestamp just saved above.
                    string payload = JsonSerializer.Serialize(new
                    {
                        action = "update.available",
                        data = window.UpdateStatusPayload(),
                        version = UpdateChecker.CurrentVersion,
                        autoCheck = App.Settings.UpdateAutoCheck,
                        lastChecked = App.Settings.UpdateLastChecked
                    });
                    window.PostToTab(tab, payload);
                });
            }
            catch
            {
            }
        }

        /// <summary>
        /// Sends the same broadcast and payload as the end of CheckForUpdateAsync without a new
        /// check, on whatever thread calls it, with no Dispatcher hop.
        /// </summary>
        internal void PostUpdateStatus()
        {
            window.BroadcastUpdateAvailable();
            string payload = JsonSerializer.Serialize(new
            {
                action = "update.available",
                data = window.UpdateStatusPayload(),
                version = UpdateChecker.CurrentVersion,
                autoCheck = App.Settings.UpdateAutoCheck,
                lastChecked = App.Settings.UpdateLastChecked
            });
            window.PostToTab(tab, payload);
        }

        /// <summary>
        /// Installs the update stored by the last CheckForUpdateAsync. On failure only this tab
        /// hears "update.failed"; on success every open window is closed and the process exits with
        /// code 0.
        /// </summary>
        internal async Task InstallUpdateAsync()
        {
            bool ok = await UpdateChecker.DownloadAndInstallAsync(window._updateAvailable);
            await window.Dispatcher.InvokeAsync(delegate
            {
                if (!ok)
                {
                    window.PostToTab(tab, JsonSerializer.Serialize(new
                    {
                        action = "update.failed"
                    }));
                    return;
                }

                // ToList takes a snapshot first, because closing a window changes
                // Application.Current.Windows during the loop.
                foreach (Window item in Application.Current.Windows.OfType<Window>().ToList())
                {
                    item.Close();
                }

                Environment.Exit(0);
            });
        }

        /// <summary>
        /// Fetches trending items off the UI thread, then posts them as "trending.data"; dispatcher
        /// failures are swallowed.
        /// </summary>
        internal async Task LoadTrendingAsync()
        {
            List<string> items = await TelriroTrending.GetTrendingAsync();
            try
            {
                await window.Dispatcher.InvokeAsync(delegate
                {
                    window.PostToTab(tab, JsonSerializer.Serialize(new
                    {
                        action = "trending.data",
                        data = items
                    }));
                });
            }
            catch
            {
            }
        }
    }

    /// <summary>
    /// IsCaptureOrigin compares a name with cap.Origin by ordinal rules ignoring case, so "ABC"
    /// equals "abc"; a null n equals only a null Origin.
    /// </summary>
    private sealed class CaptureClosure
    {
        public PendingCapture cap;

        public PageMessageClosure parent;

        internal bool IsCaptureOrigin(string n)
        {
            return string.Equals(n, cap.Origin, StringComparison.OrdinalIgnoreCase);
        }
    }

    /// <summary>
    /// PostTrending sends the same "trending.data" payload as LoadTrendingAsync, for items already
    /// in hand.
    /// </summary>
    private sealed class TrendingClosure
    {
        public List<string> items;

        public PageMessageClosure parent;

        internal void PostTrending()
        {
            parent.window.PostToTab(parent.tab, JsonSerializer.Serialize(new
            {
                action = "trending.data",
                data = items
            }));
        }
    }

    /// <summary>
    /// force is passed straight to NewsFeeds.GetSnapshotAsync; window and tab sit two parents up,
    /// through CaptureClosure to PageMessageClosure.
    /// </summary>
    private sealed class NewsClosure
    {
        public bool force;

        public CaptureClosure parent;

        internal async Task LoadNewsAsync()
        {
            NewsSnapshot snap = await NewsFeeds.GetSnapshotAsync(force);
            try
            {
                await parent.parent.window.Dispatcher.InvokeAsync(delegate
                {
                    parent.parent.window.PostToTab(parent.parent.tab, JsonSerializer.Serialize(new
                    {
                        action = "news.data",
                        data = snap
                    }));
                });
            }
            catch
            {
            }
        }
    }

    /// <summary>
    /// Reaches window and tab three parents up: NewsClosure, CaptureClosure, then
    /// PageMessageClosure.
    /// </summary>
    private sealed class NewsResultClosure
    {
        public NewsSnapshot snap;

        public NewsClosure parent;

        internal void PostNews()
        {
            parent.parent.parent.window.PostToTab(parent.parent.parent.tab, JsonSerializer.Serialize(new
            {
                action = "news.data",
                data = snap
            }));
        }
    }

    /// <summary>
    /// Passes addUrl and addLang to NewsFeeds and replies with "news.added" carrying the result's
    /// Ok, Name, Lang and Error fields.
    /// </summary>
    private sealed class AddSourceClosure
    {
        public string addUrl;

        public string addLang;

        public CaptureClosure parent;

        internal async Task AddSourceAsync()
        {
            AddSourceResult r = await NewsFeeds.AddSourceAsync(addUrl, addLang);
            try
            {
                await parent.parent.window.Dispatcher.InvokeAsync(delegate
                {
                    parent.parent.window.PostToTab(parent.parent.tab, JsonSerializer.Serialize(new
                    {
                        action = "news.added",
                        ok = r.Ok,
                        name = r.Name,
                        lang = r.Lang,
                        error = r.Error
                    }));
                });
            }
            catch
            {
            }
        }
    }

    /// <summary>
    /// PostResult sends the same "news.added" shape as AddSourceAsync for a result already in hand.
    /// </summary>
    private sealed class AddSourceResultClosure
    {
        public AddSourceResult r;

        public AddSourceClosure parent;

        internal void PostResult()
        {
            parent.parent.parent.window.PostToTab(parent.parent.parent.tab, JsonSerializer.Serialize(new
            {
                action = "news.added",
                ok = r.Ok,
                name = r.Name,
                lang = r.Lang,
                error = r.Error
            }));
        }
    }

    /// <summary>
    /// Finish repeats the UI-thread end of InstallUpdateAsync: on failure it posts "update.failed",
    /// on success it closes a snapshot of all windows and exits with code 0.
    /// </summary>
    private sealed class InstallResultClosure
    {
        public bool ok;

        public PageMessageClosure parent;

        internal void Finish()
        {
            if (!ok)
            {
                parent.window.PostToTab(parent.tab, JsonSerializer.Serialize(new
                {
                    action = "update.failed"
                }));
                return;
            }

            foreach (Window item in Application.Current.Windows.OfType<Window>().ToList())
            {
                item.Close();
            }

            Environment.Exit(0);
        }
    }

    /// <summary>
    /// Navigate loads nu through the window two parents up.
    /// </summary>
    private sealed class NavigateClosure
    {
        public string nu;

        public CaptureClosure parent;

        internal void Navigate()
        {
            parent.parent.window.NavigateTo(nu);
        }
    }

    /// <summary>
    /// C# structs default to sequential layout, so declaration order is memory order and must match
    /// the Win32 MINMAXINFO structure: five POINTs of two 32-bit ints each.
    /// </summary>
    private struct MINMAXINFO
    {
        public POINT ptReserved;

        public POINT ptMaxSize;

        public POINT ptMaxPosition;

        public POINT ptMinTrackSize;

        public POINT ptMaxTrackSize;
    }

    /// <summary>
    /// cbSize must hold the structure size before GetMonitorInfo fills it: 4 + 16 + 16 + 4 = 40
    /// bytes. rcWork is the monitor area minus taskbars, while rcMonitor is the full area.
    /// </summary>
    private struct MONITORINFO
    {
        public int cbSize;

        public RECT rcMonitor;

        public RECT rcWork;

        public uint dwFlags;
    }

    private struct POINT
    {
        public int X;

        public int Y;
    }

    /// <summary>
    /// Right and Bottom are edges, not sizes, so width is Right - Left, e.g. Left 0 and Right 1920
    /// give 1920.
    /// </summary>
    private struct RECT
    {
        public int Left;

        public int Top;

        public int Right;

        public int Bottom;
    }
}

/// <summary>
/// One row in the address-bar suggestion list; SuggestClosure.Add sets Sub and Fill to the same URL
/// and leaves IsHistory and DeleteAction unset. The string properties start as "" so they hold no
/// null unless assigned.
/// </summary>
public class SuggestItem
{
    public Geometry Icon { get; set; }

    public string Title { get; set; } = "";


    public string Sub { get; set; } = "";


    public string Fill { get; set; } = "";


    public Action Action { get; set; }

    public bool IsHistory { get; set; }

    public Action DeleteAction { get; set; }
}
