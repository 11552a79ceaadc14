using System.ComponentModel;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using Microsoft.Web.WebView2.Core;
using Microsoft.Web.WebView2.Wpf;

namespace DalbeTor.Browser;

/// <summary>The WebView2 control of a tab; its child window can be clipped to rounded corners.</summary>
public class TabView : WebView2
{
    [DllImport("gdi32.dll")] private static extern IntPtr CreateRoundRectRgn(int x1, int y1, int x2, int y2, int w, int h);
    [DllImport("gdi32.dll")] private static extern IntPtr CreateRectRgn(int x1, int y1, int x2, int y2);
    [DllImport("gdi32.dll")] private static extern int CombineRgn(IntPtr dest, IntPtr src1, IntPtr src2, int mode);
    [DllImport("gdi32.dll")] private static extern bool DeleteObject(IntPtr obj);
    [DllImport("user32.dll")] private static extern int SetWindowRgn(IntPtr hWnd, IntPtr hRgn, bool redraw);

    /// <summary>Clips the view's window so its bottom corners follow the window's, rounded by <paramref name="radius"/>.</summary>
    public void SetRoundedRegion(int radius)
    {
        var hwnd = Handle;
        if (hwnd == IntPtr.Zero || ActualWidth <= 0 || ActualHeight <= 0) return;
        var scale = PresentationSource.FromVisual(this)?.CompositionTarget?.TransformToDevice.M11 ?? 1.0;
        int w = (int)Math.Ceiling(ActualWidth * scale), h = (int)Math.Ceiling(ActualHeight * scale);
        int d = (int)Math.Round(radius * 2 * scale);
        var region = CreateRoundRectRgn(0, 0, w + 1, h + 1, d, d);
        var top = CreateRectRgn(0, 0, w, Math.Max(0, h - d));
        CombineRgn(region, region, top, 2 /* RGN_OR */);
        DeleteObject(top);
        // The system owns the region once SetWindowRgn succeeds.
        if (SetWindowRgn(hwnd, region, true) == 0) DeleteObject(region);
    }
}

/// <summary>One browser tab: a WebView2 view with its page state.</summary>
public class BrowserTab : INotifyPropertyChanged
{
    /// <summary>Hosts of the internal pages, served from the Pages folder beside the exe.</summary>
    public static readonly string[] PageHosts = { "telriro.pages", "telriro.newtab", "niguro.pages", "niguro.newtab" };

    private static int _nextId;
    private static Task<CoreWebView2Environment>? _normalEnv;

    public TabView View { get; }
    public int Id { get; } = Interlocked.Increment(ref _nextId);
    public bool IsIncognito { get; }

    private string _url = "";
    private string _title = "";
    private ImageSource? _favicon;
    private bool _isActive, _isPinned, _isLoading, _isSuspended;
    private string? _failedUrl;
    private string _startedUrl = "";

    public string Url { get => _url; private set => Set(ref _url, value, nameof(Url)); }
    public string Title { get => _title; private set { if (Set(ref _title, value, nameof(Title))) Raise(nameof(DisplayTitle)); } }
    public string DisplayTitle => !string.IsNullOrWhiteSpace(_title) ? _title
        : Uri.TryCreate(_url, UriKind.Absolute, out var u) && !string.IsNullOrEmpty(u.Host) && !Services.Store.IsInternalUrl(_url) ? u.Host : "New tab";
    public ImageSource? Favicon { get => _favicon; private set => Set(ref _favicon, value, nameof(Favicon)); }
    public bool IsActive { get => _isActive; set => Set(ref _isActive, value, nameof(IsActive)); }
    public bool IsPinned { get => _isPinned; set => Set(ref _isPinned, value, nameof(IsPinned)); }
    public bool IsLoading { get => _isLoading; private set => Set(ref _isLoading, value, nameof(IsLoading)); }
    public bool IsSuspended { get => _isSuspended; private set => Set(ref _isSuspended, value, nameof(IsSuspended)); }
    /// <summary>Set when a navigation turns into a download, so its failed navigation shows no error page.</summary>
    public bool SuppressNextErrorPage { get; set; }

    public event PropertyChangedEventHandler? PropertyChanged;
    public event EventHandler? TitleChanged;
    public event EventHandler? Closed;

    private BrowserTab(TabView view, bool incognito)
    {
        View = view;
        IsIncognito = incognito;
    }

    /// <summary>The shared profile of normal windows, under App.DataDir.</summary>
    public static Task<CoreWebView2Environment> NormalEnvironmentAsync()
        => _normalEnv ??= CoreWebView2Environment.CreateAsync(null, Path.Combine(App.DataDir, "WebView2"));

    /// <summary>A fresh throw-away profile for one incognito window, in a temp folder App cleans up.</summary>
    public static Task<CoreWebView2Environment> IncognitoEnvironmentAsync(out string folder)
    {
        folder = Path.Combine(Path.GetTempPath(), "seldetec-incognito-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(folder);
        return CoreWebView2Environment.CreateAsync(null, folder);
    }

    /// <summary>Creates a tab whose view is initialised in <paramref name="env"/>; the caller places the view.</summary>
    public static async Task<BrowserTab> CreateAsync(CoreWebView2Environment env, bool incognito, Panel host)
    {
        var view = new TabView { Visibility = Visibility.Hidden };
        var tab = new BrowserTab(view, incognito);
        // The control only creates its browser once it is in a visual tree.
        host.Children.Add(view);
        try { await view.EnsureCoreWebView2Async(env); }
        finally { host.Children.Remove(view); }
        tab.Hook();
        return tab;
    }

    private void Hook()
    {
        var cwv = View.CoreWebView2;
        var pages = Path.Combine(AppContext.BaseDirectory, "Pages");
        foreach (var host in PageHosts)
            cwv.SetVirtualHostNameToFolderMapping(host, pages, CoreWebView2HostResourceAccessKind.Allow);
        cwv.Settings.IsStatusBarEnabled = true;
        cwv.Settings.IsPasswordAutosaveEnabled = false;   // our own vault offers to save
        cwv.Settings.IsGeneralAutofillEnabled = !IsIncognito;

        cwv.NavigationStarting += (_, e) =>
        {
            IsLoading = true;
            // The error page itself loads as about:blank / data:, and keeps the failed address.
            if (!e.Uri.StartsWith("data:", StringComparison.OrdinalIgnoreCase) && e.Uri != "about:blank") { _failedUrl = null; _startedUrl = e.Uri; }
        };
        cwv.NavigationCompleted += (_, e) =>
        {
            IsLoading = false;
            if (e.IsSuccess || e.WebErrorStatus == CoreWebView2WebErrorStatus.OperationCanceled || _failedUrl is not null) return;
            if (SuppressNextErrorPage) { SuppressNextErrorPage = false; return; }
            ShowErrorPage(_startedUrl.Length > 0 ? _startedUrl : Url, e.WebErrorStatus);
        };
        cwv.SourceChanged += (_, _) =>
        {
            var src = cwv.Source ?? "";
            // The error page is shown from a string; the address keeps the page that failed.
            Url = _failedUrl is not null && (src == "about:blank" || src.StartsWith("data:")) ? _failedUrl : src;
            Raise(nameof(DisplayTitle));
        };
        cwv.DocumentTitleChanged += (_, _) =>
        {
            Title = _failedUrl is not null ? "" : cwv.DocumentTitle ?? "";
            TitleChanged?.Invoke(this, EventArgs.Empty);
        };
        cwv.FaviconChanged += async (_, _) => await LoadFaviconAsync();
        cwv.WindowCloseRequested += (_, _) => RequestClose();
    }

    private async Task LoadFaviconAsync()
    {
        try
        {
            using var stream = await View.CoreWebView2.GetFaviconAsync(CoreWebView2FaviconImageFormat.Png);
            if (stream is null || stream.Length == 0) { Favicon = null; return; }
            var img = new BitmapImage();
            img.BeginInit();
            img.CacheOption = BitmapCacheOption.OnLoad;
            img.StreamSource = stream;
            img.EndInit();
            img.Freeze();
            Favicon = img;
        }
        catch { Favicon = null; }
    }

    private void ShowErrorPage(string url, CoreWebView2WebErrorStatus status)
    {
        _failedUrl = url;
        var safe = System.Net.WebUtility.HtmlEncode(url);
        var js = System.Text.Json.JsonSerializer.Serialize(url);
        View.CoreWebView2.NavigateToString(
            "<!doctype html><meta charset=utf-8><title>" + safe + "</title>"
            + "<body style=\"font:15px system-ui,sans-serif;margin:12vh auto;max-width:560px;color:#444\">"
            + "<h2>This page can't be reached</h2><p>" + safe + "</p><p style=\"opacity:.7\">" + status + "</p>"
            + "<button onclick='location.href=" + System.Net.WebUtility.HtmlEncode(js) + "'>Try again</button></body>");
    }

    public void Navigate(string url)
    {
        if (IsSuspended) _ = ResumeAsync();
        try { View.CoreWebView2.Navigate(url); }
        catch (ArgumentException) { /* not a URL the engine accepts: the tab stays where it is */ }
    }

    /// <summary>Asks the window to close this tab.</summary>
    public void RequestClose() => Closed?.Invoke(this, EventArgs.Empty);

    /// <summary>Parks the hidden tab's renderer to save memory.</summary>
    public async Task SuspendAsync()
    {
        if (IsSuspended || IsActive || IsIncognito) return;
        try
        {
            View.Visibility = Visibility.Collapsed;
            IsSuspended = await View.CoreWebView2.TrySuspendAsync();
        }
        catch { IsSuspended = false; }
    }

    public Task ResumeAsync()
    {
        if (IsSuspended)
        {
            try { View.CoreWebView2.Resume(); } catch { }
            IsSuspended = false;
        }
        return Task.CompletedTask;
    }

    private bool Set<T>(ref T field, T value, string name)
    {
        if (EqualityComparer<T>.Default.Equals(field, value)) return false;
        field = value;
        Raise(name);
        return true;
    }

    private void Raise(string name) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
}
