using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Net.Http;
using System.Text.Json;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using Microsoft.Web.WebView2.Core;
using Net.Codecrete.QrCodeGenerator;
using DalbeTor.Browser;
using DalbeTor.Services;
using Path = System.IO.Path;

namespace DalbeTor;

/// <summary>Popups (menu, downloads, bookmarks, suggestions, palette, find), page actions and the selection lookup.</summary>
public partial class MainWindow
{
    /// <summary>State of one selection lookup, shared by its maps and BS-date actions.</summary>
    private sealed class LookupClosure
    {
        public MainWindow window = null!;
        public Match bsMatch = Match.Empty;
        public System.Windows.Point anchor;
    }

    /// <summary>Injected into web pages: reports a login form's user name and password when it is submitted.</summary>
    private const string CaptureJs =
        ";(()=>{if(window.__seldetecCap)return;window.__seldetecCap=true;document.addEventListener('submit',e=>{try{"
        + "const f=e.target;const p=f.querySelector&&f.querySelector('input[type=password]');if(!p||!p.value)return;"
        + "const ins=[...f.querySelectorAll('input')].filter(i=>/^(text|email|tel)$/i.test(i.type)&&i.value);"
        + "const before=ins.filter(i=>i.compareDocumentPosition(p)&Node.DOCUMENT_POSITION_FOLLOWING);"
        + "const u=before.length?before[before.length-1]:ins[0];if(!u)return;"
        + "window.chrome.webview.postMessage({type:'seldetec.capture',origin:location.origin,site:location.hostname,username:u.value,password:p.value});"
        + "}catch(x){}},true);})()";

    private static readonly HttpClient LookupHttp = new() { Timeout = TimeSpan.FromSeconds(8) };
    private static double _nprRate;
    private Popup? _lookupPopup;
    private int _suggestSeq;

    private Geometry Glyph(string key) => (Geometry)FindResource(key);

    private static void SetClipboard(string text)
    {
        try { System.Windows.Clipboard.SetText(text); } catch { /* clipboard held by another program */ }
    }

    private static void OpenExternal(string target)
    {
        try { Process.Start(new ProcessStartInfo(target) { UseShellExecute = true }); } catch { }
    }

    // ---------------- popups and menu ----------------

    private void CloseAllChromePopups()
    {
        DownloadsPopup.IsOpen = false;
        SettingsPopup.IsOpen = false;
        BookmarksPopup.IsOpen = false;
        TabOverflowPopup.IsOpen = false;
        SuggestPopup.IsOpen = false;
        PalettePopup.IsOpen = false;
        if (_lookupPopup is not null) _lookupPopup.IsOpen = false;
    }

    private void ShowMainPopup()
    {
        CloseAllChromePopups();
        SettingsPopup.IsOpen = true;
    }

    private void MenuButton_Click(object sender, RoutedEventArgs e)
    {
        if (SettingsPopup.IsOpen) SettingsPopup.IsOpen = false; else ShowMainPopup();
    }

    private void Menu_Click(object sender, RoutedEventArgs e)
    {
        CloseAllChromePopups();
        var tag = (sender as FrameworkElement)?.Tag as string ?? "";
        switch (tag)
        {
            case "newtab": NewTab(); break;
            case "incognito": Incognito_Click(sender, e); break;
            case "find": OpenFindBar(); break;
            case "print": PrintPage(); break;
            case "palette": TogglePalette(); break;
            case "settings": new SettingsWindow(this) { Owner = this }.ShowDialog(); break;
            case "settingspage": NavigateInternal(UrlHelper.Resolve("telriro:settings")!); break;
            default: if (UrlHelper.Resolve("telriro:" + tag) is { } page) NavigateInternal(page); break;
        }
    }

    // ---------------- downloads ----------------

    private void TrackDownload(CoreWebView2DownloadOperation op)
    {
        var item = new DownloadItem(op);
        _downloads.Insert(0, item);
        op.BytesReceivedChanged += (_, _) => item.RaiseProgress();
        // DownloadItem's own handler runs first, so IsDone and State are already set here.
        op.StateChanged += (_, _) => Dispatcher.BeginInvoke(UpdateDownloadsUi);
        UpdateDownloadsUi();
        ShowDownloadPopup();
    }

    private void UpdateDownloadsUi()
    {
        DownloadsList.ItemsSource ??= _downloads;
        DownloadsBadge.Visibility = _downloads.Any(d => !d.IsDone) ? Visibility.Visible : Visibility.Collapsed;
        BroadcastToPages(DownloadsJson());
    }

    private void RefreshDownloadPopup()
    {
        DownloadsList.ItemsSource = null;
        UpdateDownloadsUi();
    }

    private void ShowDownloadPopup()
    {
        CloseAllChromePopups();
        RefreshDownloadPopup();
        DownloadsPopup.IsOpen = true;
    }

    private void DownloadsButton_Click(object sender, RoutedEventArgs e)
    {
        if (DownloadsPopup.IsOpen) DownloadsPopup.IsOpen = false; else ShowDownloadPopup();
    }

    private void DownloadOpen_Click(object sender, RoutedEventArgs e)
    {
        if ((sender as FrameworkElement)?.Tag is string p && p.Length > 0) OpenDownloadPath(p);
    }

    private void DownloadFolder_Click(object sender, RoutedEventArgs e)
    {
        if ((sender as FrameworkElement)?.Tag is string p && p.Length > 0) OpenFolder(p);
    }

    private static void OpenDownloadPath(string path)
    {
        if (File.Exists(path)) OpenExternal(path);
    }

    /// <summary>Shows a file selected in its folder, or opens a folder.</summary>
    private static void OpenFolder(string path)
    {
        try
        {
            if (File.Exists(path)) Process.Start("explorer.exe", $"/select,\"{path}\"");
            else if (Directory.Exists(path)) OpenExternal(path);
            else if (Path.GetDirectoryName(path) is { } dir && Directory.Exists(dir)) OpenExternal(dir);
        }
        catch { }
    }

    // ---------------- bookmarks ----------------

    private void RefreshBookmarks()
    {
        BookmarksList.ItemsSource = Store.LoadBookmarks();
        UpdateBookmarkGlyph();
    }

    private void BookmarksButton_Click(object sender, RoutedEventArgs e)
    {
        if (BookmarksPopup.IsOpen) { BookmarksPopup.IsOpen = false; return; }
        CloseAllChromePopups();
        RefreshBookmarks();
        BookmarksPopup.IsOpen = true;
    }

    private void BookmarkOpen_Click(object sender, RoutedEventArgs e)
    {
        if ((sender as FrameworkElement)?.Tag is not Bookmark b) return;
        BookmarksPopup.IsOpen = false;
        NavigateTo(b.Url);
    }

    private void BookmarkRemove_Click(object sender, RoutedEventArgs e)
    {
        if ((sender as FrameworkElement)?.Tag is not Bookmark b) return;
        Store.RemoveBookmark(b.Url);
        RefreshBookmarks();
    }

    // ---------------- omnibox suggestions ----------------

    /// <summary>Lists history, bookmarks, shortcuts and open tabs matching the typed text, then the engine's suggestions.</summary>
    public void ShowSuggestions(string text)
    {
        var query = text.Trim();
        var seq = ++_suggestSeq;
        if (query.Length == 0) { SuggestPopup.IsOpen = false; return; }
        var c = new SuggestClosure
        {
            seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase),
            items = new List<SuggestItem>(),
            ql = query.ToLowerInvariant(),
            window = this
        };
        c.historyFilter = c.MatchesHistory;
        c.bookmarkFilter = c.MatchesBookmark;
        c.shortcutFilter = c.MatchesShortcut;

        var target = ToUrl(query);
        bool isSearch = target == SearchEngines.SearchUrl(SearchTemplate, query);
        c.items.Add(new SuggestItem
        {
            Icon = Glyph(isSearch ? "ic_search" : "ic_page"), Title = query, Sub = isSearch ? "Search" : target,
            Fill = query, Action = () => Navigate(query)
        });
        foreach (var h in Store.LoadHistory().Where(c.historyFilter).Take(6))
        {
            var hc = new HistorySuggestClosure { url = h.Url, parent = c };
            int before = c.items.Count;
            c.Add(Glyph("ic_history"), h.Title, h.Url, hc.Navigate);
            if (c.items.Count > before) { c.items[^1].IsHistory = true; c.items[^1].DeleteAction = hc.Delete; }
        }
        foreach (var b in Store.LoadBookmarks().Where(c.bookmarkFilter).Take(4))
            c.Add(Glyph("ic_star"), b.Title, b.Url, new BookmarkSuggestClosure { b = b, parent = c }.Navigate);
        foreach (var s in Store.LoadShortcuts().Where(c.shortcutFilter).Take(3))
            c.Add(Glyph("ic_page"), s.Label, s.Url, new ShortcutSuggestClosure { s = s, parent = c }.Navigate);
        foreach (var t in _tabs.Where(c.MatchesTab).Take(3))
            c.Add(Glyph("ic_tab"), "Switch to: " + t.DisplayTitle, t.Url, new TabSuggestClosure { open = t, parent = c }.Activate);
        ShowSuggestList(c.items);

        var engine = SearchEngines.All.FirstOrDefault(en => en.Template == SearchTemplate);
        if (engine is not null) _ = AddKeywordSuggestionsAsync(engine.SuggestUrl, query, c.items, seq);
    }

    private async Task AddKeywordSuggestionsAsync(string suggestUrl, string query, List<SuggestItem> items, int seq)
    {
        var words = await KeywordSuggest.GetAsync(suggestUrl, query);
        // A newer keystroke has started another list.
        if (seq != _suggestSeq || words.Count == 0) return;
        foreach (var w in words.Where(w => !string.Equals(w, query, StringComparison.OrdinalIgnoreCase)))
            items.Add(new SuggestItem { Icon = Glyph("ic_search"), Title = w, Sub = "Search", Fill = w, Action = () => Navigate(w) });
        ShowSuggestList(items);
    }

    private void ShowSuggestList(List<SuggestItem> items)
    {
        SuggestList.ItemsSource = null;
        SuggestList.ItemsSource = items;
        SuggestList.SelectedIndex = -1;
        SuggestPopup.IsOpen = items.Count > 0 && AddressBox.IsKeyboardFocusWithin;
    }

    private void AddressBox_TextChanged(object sender, TextChangedEventArgs e)
    {
        // Only the user's typing opens suggestions; text set by navigation arrives without focus.
        if (!AddressBox.IsKeyboardFocusWithin) return;
        _suppressAddressUpdate = true;
        ShowSuggestions(AddressBox.Text);
    }

    private void AddressBox_PreviewKeyDown(object sender, KeyEventArgs e)
    {
        switch (e.Key)
        {
            case Key.Enter:
                e.Handled = true;
                if (SuggestPopup.IsOpen && SuggestList.SelectedItem is SuggestItem chosen) chosen.Action?.Invoke();
                else Navigate(AddressBox.Text);
                SuggestPopup.IsOpen = false;
                break;
            case Key.Down or Key.Up when SuggestPopup.IsOpen && SuggestList.Items.Count > 0:
                e.Handled = true;
                int n = SuggestList.Items.Count, i = SuggestList.SelectedIndex + (e.Key == Key.Down ? 1 : -1);
                SuggestList.SelectedIndex = (i + n) % n;
                break;
            case Key.Delete when (Keyboard.Modifiers & ModifierKeys.Shift) != 0
                                 && SuggestList.SelectedItem is SuggestItem { IsHistory: true } del:
                e.Handled = true;
                del.DeleteAction?.Invoke();
                break;
            case Key.Escape:
                e.Handled = true;
                SuggestPopup.IsOpen = false;
                _suppressAddressUpdate = false;
                UpdateOmnibox();
                _activeTab?.View.Focus();
                break;
        }
    }

    private void AddressBox_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e) =>
        Dispatcher.BeginInvoke(DispatcherPriority.Input, (Action)AddressBox.SelectAll);

    private void AddressBox_LostKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
    {
        // Focus moving into the suggestion list keeps the typed text in place.
        if (e.NewFocus is DependencyObject d && SuggestList.IsAncestorOf(d)) return;
        _suppressAddressUpdate = false;
    }

    private void SuggestList_PreviewMouseLeftButtonUp(object sender, MouseButtonEventArgs e)
    {
        if (e.OriginalSource is DependencyObject d && FindParent<Button>(d) is not null) return; // the delete button
        if ((e.OriginalSource as FrameworkElement)?.DataContext is SuggestItem item)
        {
            SuggestPopup.IsOpen = false;
            item.Action?.Invoke();
        }
    }

    private void SuggestDelete_Click(object sender, RoutedEventArgs e) =>
        ((sender as FrameworkElement)?.Tag as SuggestItem)?.DeleteAction?.Invoke();

    private static T? FindParent<T>(DependencyObject d) where T : DependencyObject
    {
        for (var p = d; p is not null; p = VisualTreeHelper.GetParent(p) is { } v ? v : LogicalTreeHelper.GetParent(p))
            if (p is T t) return t;
        return null;
    }

    // ---------------- command palette ----------------

    public void TogglePalette()
    {
        if (PalettePopup.IsOpen) { PalettePopup.IsOpen = false; _activeTab?.View.Focus(); return; }
        CloseAllChromePopups();
        PaletteBox.Text = "";
        BuildPalette("");
        PalettePopup.IsOpen = true;
        Dispatcher.BeginInvoke(DispatcherPriority.Input, () => PaletteBox.Focus());
    }

    private void BuildPalette(string query)
    {
        var pc = new PaletteClosure { window = this, items = new List<PaletteItem>(), q = query.Trim().ToLowerInvariant() };
        pc.Add("New tab", "Ctrl+T", "ic_plus", pc.OpenNewTab);
        pc.Add("New incognito window", "Ctrl+Shift+N", "ic_tab", pc.OpenIncognito);
        pc.Add("Find in page", "Ctrl+F", "ic_search", pc.OpenFind);
        pc.Add("History", "Ctrl+H", "ic_history", pc.OpenHistory);
        pc.Add("Apps", "", "ic_page", pc.OpenApps);
        pc.Add("Downloads", "", "ic_download", pc.OpenDownloads);
        pc.Add("Settings", "", "ic_menu", pc.OpenSettings);
        pc.Add("Site permissions", "", "ic_lock", pc.OpenPermissions);
        pc.Add("Print", "Ctrl+P", "ic_page", pc.Print);
        pc.Add("Screenshot of the page", "", "ic_page", pc.Screenshot);
        pc.Add("View page source", "Ctrl+U", "ic_page", pc.ShowSource);
        pc.Add("Reader mode", "", "ic_page", pc.Reader);
        pc.Add("Zoom in", "Ctrl++", "ic_plus", pc.ZoomIn);
        pc.Add("Zoom out", "Ctrl+-", "ic_min", pc.ZoomOut);
        pc.Add("Reset zoom", "Ctrl+0", "ic_search", pc.ZoomReset);
        pc.Add("Developer tools", "F12", "ic_page", pc.DevTools);
        pc.Add("Mute or unmute tab", "", "ic_volume", pc.ToggleMute);
        pc.Add("Copy URL", "", "ic_page", pc.CopyUrl);
        pc.Add("Copy title and URL", "", "ic_page", pc.CopyTitleUrl);
        pc.Add("Copy as Markdown link", "", "ic_page", pc.CopyMarkdown);
        pc.Add("QR code of this page", "", "ic_page", pc.ShowQr);
        pc.Add("Bookmark this page", "Ctrl+D", "ic_star", pc.AddBookmark);
        foreach (var t in _tabs)
            pc.Add(t.DisplayTitle, t.Url, "ic_tab", new PaletteTabClosure { t = t, parent = pc }.Activate, "tab");
        foreach (var b in Store.LoadBookmarks())
            pc.Add(b.Title, b.Url, "ic_star", new PaletteBookmarkClosure { b = b, parent = pc }.Navigate, "bookmark");
        foreach (var h in Store.LoadHistory().Take(50))
            pc.Add(h.Title, h.Url, "ic_history", new PaletteHistoryClosure { h = h, parent = pc }.Navigate, "history");
        var shown = pc.items.Where(pc.Matches).Take(60).ToList();
        PaletteList.ItemsSource = shown;
        PaletteList.SelectedIndex = shown.Count > 0 ? 0 : -1;
    }

    private void PaletteBox_TextChanged(object sender, TextChangedEventArgs e) => BuildPalette(PaletteBox.Text);

    private void PaletteBox_PreviewKeyDown(object sender, KeyEventArgs e)
    {
        int n = PaletteList.Items.Count;
        switch (e.Key)
        {
            case Key.Down or Key.Up when n > 0:
                e.Handled = true;
                PaletteList.SelectedIndex = (PaletteList.SelectedIndex + (e.Key == Key.Down ? 1 : -1) + n) % n;
                PaletteList.ScrollIntoView(PaletteList.SelectedItem);
                break;
            case Key.Enter:
                e.Handled = true;
                (PaletteList.SelectedItem as PaletteItem)?.Action();
                break;
            case Key.Escape:
                e.Handled = true;
                TogglePalette();
                break;
        }
    }

    private void PaletteList_PreviewMouseLeftButtonUp(object sender, MouseButtonEventArgs e)
    {
        if ((e.OriginalSource as FrameworkElement)?.DataContext is PaletteItem item) item.Action();
    }

    // ---------------- find in page ----------------

    private void OpenFindBar()
    {
        if (_activeTab is null) return;
        CloseAllChromePopups();
        FindPopup.HorizontalOffset = Math.Max(0, ContentHost.ActualWidth - 360);
        FindPopup.VerticalOffset = 8;
        FindPopup.IsOpen = true;
        Dispatcher.BeginInvoke(DispatcherPriority.Input, () => { FindBox.Focus(); FindBox.SelectAll(); });
    }

    private void FindStep(bool backwards)
    {
        if (_activeTab is null || FindBox.Text.Length == 0) return;
        _ = _activeTab.View.CoreWebView2.ExecuteScriptAsync(
            $"window.find({JsonSerializer.Serialize(FindBox.Text)},false,{(backwards ? "true" : "false")},true,false,false,false)");
    }

    private void FindBox_PreviewKeyDown(object sender, KeyEventArgs e)
    {
        if (e.Key == Key.Enter) { e.Handled = true; FindStep((Keyboard.Modifiers & ModifierKeys.Shift) != 0); }
        else if (e.Key == Key.Escape) { e.Handled = true; FindClose_Click(sender, e); }
    }

    private void FindStep_Click(object sender, RoutedEventArgs e) => FindStep((sender as FrameworkElement)?.Tag as string == "prev");

    private void FindClose_Click(object sender, RoutedEventArgs e)
    {
        FindPopup.IsOpen = false;
        if (_activeTab is null) return;
        _ = _activeTab.View.CoreWebView2.ExecuteScriptAsync("window.getSelection().removeAllRanges()");
        _activeTab.View.Focus();
    }

    // ---------------- page actions ----------------

    private void PrintPage() => _activeTab?.View.CoreWebView2.ShowPrintUI(CoreWebView2PrintDialogKind.Browser);

    /// <summary>Saves the visible page as a PNG in Pictures\Screenshots and shows it in its folder.</summary>
    private async void ScreenshotPage()
    {
        var tab = _activeTab;
        if (tab is null) return;
        try
        {
            var dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyPictures), "Screenshots");
            Directory.CreateDirectory(dir);
            var file = Path.Combine(dir, $"Seldetec {DateTime.Now:yyyy-MM-dd HHmmss}.png");
            await using (var fs = File.Create(file))
                await tab.View.CoreWebView2.CapturePreviewAsync(CoreWebView2CapturePreviewImageFormat.Png, fs);
            OpenFolder(file);
        }
        catch (Exception ex) { LogDiag("screenshot: " + ex.Message); }
    }

    /// <summary>Reads the page's HTML and opens the source page, which fetches it with source.get.</summary>
    private async void ViewSource()
    {
        var tab = _activeTab;
        if (tab is null || IsInternalUrl(tab.Url)) return;
        try
        {
            var json = await tab.View.CoreWebView2.ExecuteScriptAsync("document.documentElement.outerHTML");
            _pendingSourceUrl = tab.Url;
            _pendingSourceHtml = JsonSerializer.Deserialize<string>(json) ?? "";
            NewTabDirect("telriro:source");
        }
        catch (Exception ex) { LogDiag("source: " + ex.Message); }
    }

    /// <summary>Reads the page's HTML and opens the reader page, which fetches it with reader.get and keeps the readable part.</summary>
    private async void ReaderMode()
    {
        var tab = _activeTab;
        if (tab is null || IsInternalUrl(tab.Url)) return;
        try
        {
            var json = await tab.View.CoreWebView2.ExecuteScriptAsync("document.documentElement.outerHTML");
            _pendingReaderUrl = tab.Url;
            _pendingReaderHtml = JsonSerializer.Deserialize<string>(json) ?? "";
            NewTabDirect("telriro:reader");
        }
        catch (Exception ex) { LogDiag("reader: " + ex.Message); }
    }

    /// <summary>Multiplies the active page's zoom by <paramref name="factor"/>, or sets it when <paramref name="set"/>.</summary>
    private void Zoom(double factor, bool set = false)
    {
        if (_activeTab is null) return;
        var v = _activeTab.View;
        v.ZoomFactor = Math.Clamp(set ? factor : v.ZoomFactor * factor, 0.25, 5.0);
    }

    private void OpenDevTools() => _activeTab?.View.CoreWebView2.OpenDevToolsWindow();

    private void CopyUrl() { if (_activeTab is { } t) SetClipboard(t.Url); }

    private void CopyTitleUrl() { if (_activeTab is { } t) SetClipboard(t.DisplayTitle + "\n" + t.Url); }

    private void CopyMarkdown()
    {
        if (_activeTab is not { } t) return;
        var title = t.DisplayTitle.Replace("[", "\\[").Replace("]", "\\]");
        SetClipboard($"[{title}]({t.Url.Replace(")", "%29")})");
    }

    /// <summary>Shows a QR code of the page's address under the address bar.</summary>
    private void ShowQr()
    {
        if (_activeTab is not { } t || string.IsNullOrEmpty(t.Url)) return;
        var qr = QrCode.EncodeText(t.Url, QrCode.Ecc.Medium);
        var geo = new StreamGeometry();
        using (var g = geo.Open())
            for (int y = 0; y < qr.Size; y++)
                for (int x = 0; x < qr.Size; x++)
                    if (qr.GetModule(x, y))
                    {
                        g.BeginFigure(new System.Windows.Point(x, y), true, true);
                        g.PolyLineTo(new[] { new System.Windows.Point(x + 1, y), new System.Windows.Point(x + 1, y + 1), new System.Windows.Point(x, y + 1) }, false, false);
                    }
        geo.Freeze();
        var panel = new StackPanel();
        panel.Children.Add(new System.Windows.Shapes.Path { Data = geo, Fill = Brushes.Black, Width = 220, Height = 220, Stretch = Stretch.Uniform });
        panel.Children.Add(new TextBlock { Text = t.Url, Foreground = Brushes.Black, MaxWidth = 220, TextTrimming = TextTrimming.CharacterEllipsis, Margin = new Thickness(0, 10, 0, 0) });
        CloseAllChromePopups();
        _lookupPopup = new Popup
        {
            PlacementTarget = AddressBar, Placement = PlacementMode.Bottom, StaysOpen = false, AllowsTransparency = true,
            Child = new Border { Background = Brushes.White, CornerRadius = new CornerRadius(10), Padding = new Thickness(18), Child = panel },
            IsOpen = true
        };
    }

    // ---------------- page context menu ----------------

    private async Task ShowWebContextMenuAsync(System.Windows.Point pos, string link, string image)
    {
        var tab = _activeTab;
        if (tab is null) return;
        var cwv = tab.View.CoreWebView2;
        var selection = "";
        try { selection = (JsonSerializer.Deserialize<string>(await cwv.ExecuteScriptAsync("window.getSelection().toString()")) ?? "").Trim(); }
        catch { }
        var menu = new ContextMenu { Placement = PlacementMode.AbsolutePoint, HorizontalOffset = pos.X, VerticalOffset = pos.Y };
        void Item(string header, Action act, bool enabled = true)
        {
            var mi = new MenuItem { Header = header, IsEnabled = enabled };
            mi.Click += (_, _) => act();
            menu.Items.Add(mi);
        }
        if (link.Length > 0)
        {
            Item("Open link in new tab", () => NewTab(link, false));
            Item("Copy link address", () => SetClipboard(link));
            menu.Items.Add(new Separator());
        }
        if (image.Length > 0)
        {
            Item("Open image in new tab", () => NewTab(image, false));
            Item("Copy image address", () => SetClipboard(image));
            menu.Items.Add(new Separator());
        }
        if (selection.Length > 0)
        {
            var shortSel = selection.Length > 24 ? selection[..24] + "…" : selection;
            Item("Copy", () => SetClipboard(selection));
            Item($"Search for “{shortSel}”", () => NewTab(SearchEngines.SearchUrl(SearchTemplate, selection)));
            menu.Items.Add(new Separator());
        }
        Item("Back", cwv.GoBack, cwv.CanGoBack);
        Item("Forward", cwv.GoForward, cwv.CanGoForward);
        Item("Reload", cwv.Reload);
        menu.Items.Add(new Separator());
        Item("Print…", PrintPage);
        Item("Screenshot", ScreenshotPage);
        Item("View page source", ViewSource, !IsInternalUrl(tab.Url));
        Item("Inspect", OpenDevTools);
        menu.IsOpen = true;
    }

    // ---------------- selection lookup ----------------

    /// <summary>
    /// Offers quick actions for a selected phone number, USD amount, coordinate pair or BS date, in a small
    /// popup at the selection (page coordinates from the injected script).
    /// </summary>
    private async Task LookupSelectionAsync(string text, double pageX, double pageY)
    {
        var tab = _activeTab;
        if (tab is null) return;
        double sx = 0, sy = 0;
        try
        {
            var xy = JsonSerializer.Deserialize<double[]>(await tab.View.CoreWebView2.ExecuteScriptAsync("[window.scrollX,window.scrollY]"));
            if (xy is { Length: 2 }) { sx = xy[0]; sy = xy[1]; }
        }
        catch { }
        var z = tab.View.ZoomFactor;
        var state = new LookupClosure { window = this, anchor = new System.Windows.Point((pageX - sx) * z, (pageY - sy) * z) };
        var chips = new List<(string Label, Action? Act)>();

        var phone = _phoneRx.Match(text);
        if (phone.Success)
        {
            var num = phone.Groups[1].Value;
            chips.Add(($"Call +977 {num}", () => OpenExternal("tel:+977" + num)));
        }
        var usd = _usdRx.Match(text);
        if (usd.Success && double.TryParse(usd.Groups[1].Value.Replace(",", "").TrimEnd('.'), NumberStyles.Float, CultureInfo.InvariantCulture, out var amount))
        {
            var rate = await GetNprRateAsync();
            if (rate > 0) chips.Add(($"USD {amount:N2} ≈ NPR {amount * rate:N2}", null));
        }
        var coord = _coordRx.Match(text);
        if (coord.Success
            && double.TryParse(coord.Groups[1].Value, NumberStyles.Float, CultureInfo.InvariantCulture, out var lat) && Math.Abs(lat) <= 90
            && double.TryParse(coord.Groups[2].Value, NumberStyles.Float, CultureInfo.InvariantCulture, out var lng) && Math.Abs(lng) <= 180)
        {
            var maps = new MapsLinkClosure { lat = coord.Groups[1].Value, lng = coord.Groups[2].Value, parent = state };
            chips.Add(("Open in Maps", maps.OpenMaps));
        }
        var bs = _bsDateRx.Match(text);
        if (bs.Success && int.TryParse(bs.Groups[1].Value, out var by) && int.TryParse(bs.Groups[2].Value, out var bm)
            && int.TryParse(bs.Groups[3].Value, out var bd) && NepaliDate.InRange(by) && bm is >= 1 and <= 12 && bd is >= 1 and <= 32)
        {
            var ad = NepaliDate.BsToAd(by, bm, bd);
            state.bsMatch = bs;
            var conv = new BsConvertClosure { adStr = $"{ad.Year:D4}-{ad.Month:D2}-{ad.Day:D2}", parent = state };
            chips.Add(($"BS {bs.Value} → AD", conv.Convert));
        }
        if (chips.Count > 0 && tab == _activeTab) ShowLookupPopup(chips, state.anchor);
    }

    /// <summary>Shows a BS date with its AD date and a copy action.</summary>
    private void ConvertBsWithPopup(string bs, string ad, System.Windows.Point anchor) =>
        ShowLookupPopup(new List<(string, Action?)> { ($"{bs} BS = {ad} AD", null), ("Copy AD date", () => SetClipboard(ad)) }, anchor);

    private void ShowLookupPopup(List<(string Label, Action? Act)> chips, System.Windows.Point anchor)
    {
        if (_lookupPopup is not null) _lookupPopup.IsOpen = false;
        var row = new StackPanel { Orientation = Orientation.Horizontal };
        foreach (var (label, act) in chips)
        {
            if (act is null) { row.Children.Add(new TextBlock { Text = label, Margin = new Thickness(8, 0, 8, 0), VerticalAlignment = VerticalAlignment.Center }); continue; }
            var b = new Button { Content = label, Style = (Style)FindResource("MenuButton") };
            b.Click += (_, _) => { if (_lookupPopup is not null) _lookupPopup.IsOpen = false; act(); };
            row.Children.Add(b);
        }
        var popup = new Popup
        {
            PlacementTarget = ContentHost, Placement = PlacementMode.Relative, AllowsTransparency = true, StaysOpen = false,
            HorizontalOffset = anchor.X, VerticalOffset = anchor.Y >= 44 ? anchor.Y - 44 : anchor.Y + 24,
            Child = new Border { Style = (Style)FindResource("PopupBorder"), Child = row }
        };
        _lookupPopup = popup;
        popup.IsOpen = true;
        // Clicks inside the page never reach WPF, so the popup also goes by itself.
        var timer = new DispatcherTimer { Interval = TimeSpan.FromSeconds(8) };
        timer.Tick += (_, _) => { timer.Stop(); popup.IsOpen = false; };
        timer.Start();
    }

    /// <summary>NPR for one USD (Nepal Rastra Bank's published selling rate), fetched at most every 6 hours.</summary>
    private static async Task<double> GetNprRateAsync()
    {
        if (_nprRate > 0 && DateTime.UtcNow - _nprRateAt < TimeSpan.FromHours(6)) return _nprRate;
        try
        {
            var to = DateTime.UtcNow.AddMinutes(345).Date; // Nepal time
            var json = await LookupHttp.GetStringAsync(
                $"https://www.nrb.org.np/api/forex/v1/rates?page=1&per_page=10&from={to.AddDays(-7):yyyy-MM-dd}&to={to:yyyy-MM-dd}");
            var rate = ParseNprRate(json);
            if (rate > 0) { _nprRate = rate; _nprRateAt = DateTime.UtcNow; }
        }
        catch { }
        return _nprRate;
    }

    /// <summary>The newest USD selling rate per unit in the bank's answer: data.payload[].{date, rates[].{currency.{iso3,unit}, sell}}.</summary>
    private static double ParseNprRate(string json)
    {
        static double Num(JsonElement e) => e.ValueKind == JsonValueKind.Number ? e.GetDouble()
            : double.TryParse(e.GetString(), NumberStyles.Float, CultureInfo.InvariantCulture, out var v) ? v : 0;
        using var doc = JsonDocument.Parse(json);
        var days = doc.RootElement.GetProperty("data").GetProperty("payload").EnumerateArray()
            .OrderByDescending(d => d.GetProperty("date").GetString(), StringComparer.Ordinal);
        foreach (var day in days)
            foreach (var r in day.GetProperty("rates").EnumerateArray())
            {
                var cur = r.GetProperty("currency");
                if (cur.GetProperty("iso3").GetString() != "USD") continue;
                var unit = Num(cur.GetProperty("unit"));
                var sell = Num(r.GetProperty("sell"));
                if (unit > 0 && sell > 0) return sell / unit;
            }
        return 0;
    }

    // ---------------- clearing data ----------------

    /// <summary>Clears history, the download list and the site data of this window's profile.</summary>
    private void ClearBrowsingData()
    {
        Store.ClearHistory();
        _downloads.Clear();
        UpdateDownloadsUi();
        _certIssues.Clear();
        if (_tabs.FirstOrDefault()?.View.CoreWebView2?.Profile is { } profile) _ = profile.ClearBrowsingDataAsync();
    }

    /// <summary>
    /// clear.browsing from the settings page: range ("hour", "day", "week", else all time) and the
    /// kinds history, downloads, cookies, cache (true to clear). Answers cleardata.done.
    /// </summary>
    private async void ClearBrowsingScoped(BrowserTab tab, JsonElement root)
    {
        // Read everything now: the message's JSON document is gone after the first await.
        DateTime? since = Str(root, "range") switch
        {
            "hour" => DateTime.Now.AddHours(-1),
            "day" => DateTime.Now.AddDays(-1),
            "week" => DateTime.Now.AddDays(-7),
            _ => null
        };
        bool history = BoolOrNull(root, "history") == true, downloads = BoolOrNull(root, "downloads") == true;
        var kinds = (CoreWebView2BrowsingDataKinds)0;
        if (BoolOrNull(root, "cookies") == true) kinds |= CoreWebView2BrowsingDataKinds.Cookies | CoreWebView2BrowsingDataKinds.AllDomStorage;
        if (BoolOrNull(root, "cache") == true) kinds |= CoreWebView2BrowsingDataKinds.DiskCache | CoreWebView2BrowsingDataKinds.CacheStorage;

        if (history)
        {
            if (since is null) Store.ClearHistory();
            else foreach (var h in Store.LoadHistory().Where(h => h.Visited >= since.Value.ToUniversalTime())) Store.DeleteHistory(h.Url);
        }
        if (downloads) { _downloads.Clear(); UpdateDownloadsUi(); }
        try
        {
            var profile = tab.View.CoreWebView2.Profile;
            if (kinds != 0)
            {
                if (since is { } s) await profile.ClearBrowsingDataAsync(kinds, s, DateTime.Now);
                else await profile.ClearBrowsingDataAsync(kinds);
            }
        }
        catch (Exception ex) { LogDiag("clear.browsing: " + ex.Message); }
        PostToTab(tab, JsonSerializer.Serialize(new { type = "cleardata.done" }));
    }

    // ---------------- Telriro services for the pages ----------------

    private async Task SendTrendingAsync(BrowserTab tab)
    {
        var items = await TelriroTrending.GetTrendingAsync();
        try { await Dispatcher.InvokeAsync(() => PostToTab(tab, JsonSerializer.Serialize(new { type = "trending.data", data = items }))); }
        catch { }
    }

    private async Task SendNewsAsync(BrowserTab tab, bool force)
    {
        var snap = await NewsFeeds.GetSnapshotAsync(force);
        try { await Dispatcher.InvokeAsync(() => PostToTab(tab, JsonSerializer.Serialize(new { type = "news.data", data = snap }))); }
        catch { }
    }

    /// <summary>Checks the update manifest, records when, and tells the pages (and <paramref name="tab"/>) the result.</summary>
    private async Task CheckForUpdatesAsync(BrowserTab? tab)
    {
        var info = await UpdateChecker.CheckAsync();
        App.Settings.UpdateLastChecked = DateTime.UtcNow.ToString("o");
        SettingsStore.Save(App.Settings);
        _updateAvailable = info;
        try
        {
            await Dispatcher.InvokeAsync(() =>
            {
                BroadcastUpdateAvailable();
                // Telriro pages already had the broadcast.
                if (tab is not null && !IsTelriroPage(tab))
                    PostToTab(tab, UpdateStatusJson());
            });
        }
        catch { }
    }

    private string UpdateStatusJson() => JsonSerializer.Serialize(new
    {
        type = "update.available", pending = UpdateStatusPayload(), current = UpdateChecker.CurrentVersion,
        autoCheck = App.Settings.UpdateAutoCheck, lastChecked = App.Settings.UpdateLastChecked
    });

    /// <summary>The pending update for the pages (version and notes), or null when there is none.</summary>
    private object? UpdateStatusPayload() =>
        _updateAvailable is { } u ? new { version = u.Version, notes = u.Notes } : null;

    private void BroadcastUpdateAvailable()
    {
        UpdateDot.Visibility = _updateAvailable is null ? Visibility.Collapsed : Visibility.Visible;
        MenuButton.ToolTip = _updateAvailable is { } u ? $"Menu — update {u.Version} available" : "Menu";
        BroadcastToPages(UpdateStatusJson());
    }

    /// <summary>Downloads and starts the installer; on success every window closes so it can replace the files.</summary>
    private async Task ApplyUpdateAsync()
    {
        bool ok = await UpdateChecker.DownloadAndInstallAsync(_updateAvailable);
        await Dispatcher.InvokeAsync(() =>
        {
            if (!ok) { BroadcastToPages(JsonSerializer.Serialize(new { type = "update.failed" })); return; }
            foreach (var w in System.Windows.Application.Current.Windows.OfType<Window>().ToList()) w.Close();
            Environment.Exit(0);
        });
    }
}
