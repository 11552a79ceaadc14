using Microsoft.Web.WebView2.Core;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Runtime.InteropServices;
using System.Text.Json;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Shapes;
using Path = System.Windows.Shapes.Path;
using System.Windows.Threading;
using System.Windows.Shell;
using DalbeTor.Browser;
using DalbeTor.Services;

namespace DalbeTor;

/// <summary>
/// Main UI. Owns a list of tabs; exactly one is active at a time and its WebView
/// fills the content host. Inactive tabs are parked (hidden) to save resources.
/// </summary>
public partial class MainWindow : Window
{
    private Border BuildTabHeader(BrowserTab tab)
    {
        var border = new Border
        {
            Height = 32,
            Margin = new Thickness(2, 8, 2, 0),
            CornerRadius = new CornerRadius(9),
            Background = new SolidColorBrush(Color.FromArgb(34, 255, 255, 255)),
            Cursor = Cursors.Hand,
            Tag = tab
        };
        // Without WindowChrome.IsHitTestVisibleInChrome, WindowChrome counts the
        // whole custom title bar as non-client area: it sends WM_NCHITTEST
        // HTCAPTION for the tab, so a click only selects the tab on mouse UP,
        // and a click-and-release with slight mouse movement counts as a
        // window drag (user sees a hover highlight but no selection).
        // IsHitTestVisibleInChrome opts this row back into normal mouse/HWND
        // hit testing so WindowChrome's title bar hit detection ignores it.
        WindowChrome.SetIsHitTestVisibleInChrome(border, true);

        var grid = new Grid { Margin = new Thickness(8, 0, 4, 0) };
        grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
        // Title gets flex space (no MaxWidth) — its column width is set manually
        // by RebalanceTabs so tabs hold ~170 px each and shrink (to 56 px) as
        // the window gets narrower. Icon + close keep the same size at all times.
        var titleCol = new ColumnDefinition { Width = new GridLength(TabMaxTitle, GridUnitType.Pixel) };
        grid.ColumnDefinitions.Add(titleCol);
        grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });

        var favicon = new Image { Width = 15, Height = 15, Margin = new Thickness(0, 0, 6, 0), VerticalAlignment = VerticalAlignment.Center };
        favicon.SetBinding(Image.SourceProperty, new Binding(nameof(BrowserTab.Favicon)) { Source = tab });
        Grid.SetColumn(favicon, 0);

        // Loading indicator: a thin half-circle arc that rotates while the
        // page is loading, like Chrome's tab spinner. It replaces the
        // favicon while loading (visibility toggled on IsLoading).
        var spinnerArc = new Path
        {
            Data = (Geometry)FindResource("ic_spinner"),
            Stretch = Stretch.Uniform,
            StrokeThickness = 2,
            StrokeStartLineCap = PenLineCap.Round,
            StrokeEndLineCap = PenLineCap.Round,
            Width = 13,
            Height = 13,
            Margin = new Thickness(0, 0, 6, 0),
            VerticalAlignment = VerticalAlignment.Center,
            Visibility = Visibility.Collapsed,
            RenderTransformOrigin = new Point(0.5, 0.5)
        };
        spinnerArc.SetResourceReference(Shape.StrokeProperty, "MutedBrush");
        var rotate = new RotateTransform(0);
        spinnerArc.RenderTransform = rotate;
        var spin = new DoubleAnimation(0, 360, TimeSpan.FromSeconds(0.9))
        {
            RepeatBehavior = RepeatBehavior.Forever
        };
        // This handler subscribes to the tab and is never detached. It keeps the header's elements
        // reachable for as long as the tab exists.
        tab.PropertyChanged += (_, e) =>
        {
            if (e.PropertyName == nameof(BrowserTab.IsLoading))
            {
                bool loading = tab.IsLoading;
                spinnerArc.Visibility = loading ? Visibility.Visible : Visibility.Collapsed;
                favicon.Visibility = loading ? Visibility.Collapsed : Visibility.Visible;
                // Passing null to BeginAnimation removes the running rotation, so a tab that is
                // not loading does no animation work.
                if (loading) rotate.BeginAnimation(RotateTransform.AngleProperty, spin);
                else rotate.BeginAnimation(RotateTransform.AngleProperty, null);
            }
        };
        Grid.SetColumn(spinnerArc, 0);

        var title = new TextBlock
        {
            FontSize = 12.5,
            VerticalAlignment = VerticalAlignment.Center,
            TextTrimming = TextTrimming.CharacterEllipsis,
            // No MaxWidth — title fills its column which is sized by RebalanceTabs.
        };
        title.SetResourceReference(TextBlock.ForegroundProperty, "TextBrush");
        title.SetBinding(TextBlock.TextProperty, new Binding(nameof(BrowserTab.DisplayTitle)) { Source = tab });
        Grid.SetColumn(title, 1);

        var close = new Border
        {
            Width = 22,
            Height = 22,
            CornerRadius = new CornerRadius(11),
            Background = Brushes.Transparent,
            Margin = new Thickness(4, 0, 0, 0),
            Cursor = Cursors.Hand,
            VerticalAlignment = VerticalAlignment.Center,
            ToolTip = "Close tab",
            Child = new Path
            {
                Data = (Geometry)FindResource("ic_x"),
                Stretch = Stretch.Uniform,
                Width = 9,
                Height = 9,
                StrokeThickness = 1.8,
                StrokeStartLineCap = PenLineCap.Round,
                StrokeEndLineCap = PenLineCap.Round,
                VerticalAlignment = VerticalAlignment.Center,
                HorizontalAlignment = HorizontalAlignment.Center
            }
        };
        ((Path)close.Child).SetResourceReference(Shape.StrokeProperty, "MutedBrush");
        close.MouseEnter += (_, _) => close.Background = new SolidColorBrush(Color.FromArgb(42, 0, 0, 0));
        close.MouseLeave += (_, _) => close.Background = Brushes.Transparent;
        close.MouseLeftButtonDown += (_, e) =>
        {
            // Marks the event handled so the press does not bubble up to the header. Otherwise the
            // header would activate the tab and start a drag on a tab that is being closed.
            e.Handled = true;
            tab.RequestClose();
        };
        Grid.SetColumn(close, 2);
        // These three dictionaries are keyed by tab and filled here. CloseTab removes all three
        // entries, and RebalanceTabs skips any tab without an entry.
        _tabCloseButtons[tab] = close;

        var stack = new StackPanel();
        var titleText = new TextBlock { FontWeight = FontWeights.SemiBold, MaxWidth = 340, TextTrimming = TextTrimming.CharacterEllipsis };
        titleText.SetBinding(TextBlock.TextProperty, new Binding(nameof(BrowserTab.DisplayTitle)) { Source = tab });
        var urlText = new TextBlock { FontSize = 11, Opacity = 0.7, MaxWidth = 340, TextTrimming = TextTrimming.CharacterEllipsis };
        urlText.SetBinding(TextBlock.TextProperty, new Binding(nameof(BrowserTab.Url)) { Source = tab });
        stack.Children.Add(titleText);
        stack.Children.Add(urlText);
        border.ToolTip = stack;

        grid.Children.Add(favicon);
        grid.Children.Add(spinnerArc);
        grid.Children.Add(title);
        grid.Children.Add(close);
        border.Child = grid;

        // Real drag interactions — the tab follows the mouse horizontally while
        // it's being dragged, so the user sees the full tab drag behavior the
        // way Chrome does: the tab under the mouse pointer stays pointed at,
        // the order is updated as soon as the drag crosses a neighbor.
        border.MouseLeftButtonDown += (_, e) =>
        {
            // Activation happens on mouse down, not on mouse up. Mouse capture then makes move and
            // up events reach this header even after the pointer leaves it.
            ActivateTab(tab);
            _dragTab = tab;
            _dragStartX = e.GetPosition(TabPanel).X;
            _dragMoved = false;
            border.CaptureMouse();
        };
        border.MouseMove += (_, e) =>
        {
            // Only the header that started the drag reacts. Headers hold mouse capture, so moves
            // seen by other headers are ignored.
            if (_dragTab is null || !ReferenceEquals(_dragTab, tab)) return;
            var pos = e.GetPosition(TabPanel);
            // A 6 px dead zone separates a click from a drag. Once it is crossed, _dragMoved stays
            // true, so small movements later in the drag still reorder.
            if (!_dragMoved && Math.Abs(pos.X - _dragStartX) < 6) return;
            _dragMoved = true;

            // All tab headers from left to right.
            var tabsInOrder = TabPanel.Children.OfType<Border>()
                .Where(b => b.Tag is BrowserTab)
                .ToList();
            if (tabsInOrder.Count < 2) return;

            // This assumes the panel order of headers matches the order of _tabs, which the
            // reorder loop below keeps true.
            int currentIdx = _tabs.IndexOf(tab);
            // Find insertion point by comparing the mouse X to each neighbor's
            // center.
            int newIdx = tabsInOrder.Count - 1;
            for (int i = 0; i < tabsInOrder.Count; i++)
            {
                var child = tabsInOrder[i];
                // Collapsed headers have zero width at position 0, so their computed center is
                // close to the left edge.
                var childPos = child.TranslatePoint(new Point(0, 0), TabPanel);
                double center = childPos.X + child.ActualWidth / 2;
                if (pos.X < center) { newIdx = i; break; }
            }
            if (newIdx == currentIdx) return;

            // Model array reorder.
            _tabs.RemoveAt(currentIdx);
            _tabs.Insert(newIdx, tab);

            // Visual panel order follows the new model order — no animation,
            // the drag is fluid under the cursor.
            for (int i = 0; i < tabsInOrder.Count; i++)
            {
                var child = tabsInOrder[i];
                int desired = _tabs.IndexOf((BrowserTab)child.Tag);
                var panelIdx = TabPanel.Children.IndexOf(child);
                if (panelIdx != desired)
                {
                    TabPanel.Children.Remove(child);
                    TabPanel.Children.Insert(desired, child);
                }
            }
            // + button always last.
            TabPanel.Children.Remove(NewTabButton);
            TabPanel.Children.Add(NewTabButton);

            RebalanceTabs();
        };
        border.MouseLeftButtonUp += (_, _) =>
        {
            // After a plain click with no drag, _dragTab is still set, so this clears it and
            // releases the capture.
            if (_dragTab is null) return;
            _dragTab = null;
            border.ReleaseMouseCapture();
        };
        border.LostMouseCapture += (_, _) =>
        {
            // Capture can be lost without a mouse up, for example when another window takes focus.
            // This clears the drag state so stray moves do nothing.
            if (ReferenceEquals(_dragTab, tab)) _dragTab = null;
        };
        border.MouseRightButtonDown += (_, _) => ActivateTab(tab);

        border.MouseEnter += (_, _) =>
        {
            // Hover: a tinted pill in the accent color on the dark theme,
            // a faint dark wash on the light theme.
            border.Background = IsDarkTheme()
                ? new SolidColorBrush(AccentSurface(0.13, 61))
                : new SolidColorBrush(Color.FromArgb(30, 18, 24, 20));
        };
        // Leaving the header restores the active or resting look instead of one fixed color, so
        // hovering never overwrites the active style.
        border.MouseLeave += (_, _) => UpdateTabHeaderVisual(border, tab);

        // Context menu on the tab
        var menu = new ContextMenu();
        var pinItem = new MenuItem{ Header = "Pin tab" };
        pinItem.Click += TabPin_Click;
        pinItem.Tag = tab;
        var dupItem = new MenuItem{ Header = "Duplicate tab" };
        dupItem.Click += TabDuplicate_Click;
        dupItem.Tag = tab;
        var copyItem = new MenuItem{ Header = "Copy URL" };
        copyItem.Click += TabCopyUrl_Click;
        copyItem.Tag = tab;
        var closeItem = new MenuItem{ Header = "Close tab" };
        closeItem.Click += TabClose_Click;
        closeItem.Tag = tab;
        var othersItem = new MenuItem{ Header = "Close other tabs" };
        othersItem.Click += TabCloseOthers_Click;
        othersItem.Tag = tab;
        menu.Items.Add(pinItem);
        menu.Items.Add(dupItem);
        menu.Items.Add(new Separator());
        menu.Items.Add(copyItem);
        menu.Items.Add(new Separator());
        menu.Items.Add(closeItem);
        menu.Items.Add(othersItem);
        // The menu is built once per header, so the pin label is refreshed each time the menu
        // opens to match the current pin state.
        menu.Opened += (_, _) => pinItem.Header = tab.IsPinned ? "Unpin tab" : "Pin tab";
        border.ContextMenu = menu;
        _tabHeaders[tab] = border;
        _tabTitleCols[tab] = titleCol;
        return border;
    }

    /// <summary>Sets title column widths so the tabs plus the + button fit the
    /// strip; tabs that don't fit go behind the overflow button. Pinned tabs
    /// (always at the left) keep their fixed width — the rest share what's left.</summary>
    private void RebalanceTabs()
    {
        double total = TabStrip.ActualWidth;
        // With no measured width, for example before the first layout pass, or with no tabs at
        // all, nothing is sized. The overflow button is just hidden.
        if (total <= 0 || _tabs.Count == 0)
        {
            UpdateOverflowButton(0);
            return;
        }

        int totalTabs = _tabs.Count;
        int pinnedCount = _tabs.Count(t => t.IsPinned);
        double pinnedReserved = pinnedCount * 44;   // fixed width per pinned tab
        int unpinnedCount = totalTabs - pinnedCount;

        // "+" button always sits right after the last tab.
        double availableForUnpinned = total - NewTabPlusWidth - pinnedReserved;
        double overflowReserve = TabOverflowWidth;

        // An unpinned tab needs ~119px (TabMinTitle + TabExtras). If that no
        // longer fits, the newest unpinned tabs are hidden behind the tabs
        // overflow button at the end of the strip (visible again when reached).
        double minPerTab = TabMinTitle + TabExtras;
        // Overflow is decided at the minimum width per tab, after setting aside room for the
        // overflow button. The same reserve is used in the floor below, so the two calculations
        // agree.
        bool overflowing = unpinnedCount * minPerTab > availableForUnpinned - overflowReserve;
        int visibleUnpinned;
        double titleWidth;
        if (overflowing)
        {
            // Floors the count of unpinned tabs that fit at minimum width once the overflow button
            // is reserved, and keeps at least 1 even when none fits, so the strip never shows only
            // pinned tabs. Example: 600 px available, 40 px reserve and 119 px per tab gives
            // floor(560 / 119) = 4.
            visibleUnpinned = (int)Math.Floor((availableForUnpinned - overflowReserve) / minPerTab);
            if (visibleUnpinned < 1) visibleUnpinned = 1;
            // If all unpinned tabs fit after all, no overflow button is needed —
            // just show all of them at the minimum width.
            if (visibleUnpinned >= unpinnedCount) { overflowing = false; visibleUnpinned = unpinnedCount; }
            titleWidth = TabMinTitle;
        }
        else
        {
            visibleUnpinned = unpinnedCount;
            titleWidth = unpinnedCount > 0
                ? Math.Clamp(availableForUnpinned / unpinnedCount - TabExtras, TabMinTitle, TabMaxTitle)
                : TabMinTitle;
        }

        // The tab you are viewing must always be visible — if it would get
        // hidden in overflow, swap it in for the last visible tab.
        var visibleIdx = new HashSet<int>();
        for (int i = pinnedCount; i < pinnedCount + visibleUnpinned; i++) visibleIdx.Add(i);
        if (_activeTab is not null)
        {
            int activeIdx = _tabs.IndexOf(_activeTab);
            // The swap only happens when the active tab lies past the visible range and at least
            // one unpinned slot exists. It gives up the last visible unpinned slot, so the number
            // of shown tabs stays the same.
            if (activeIdx >= pinnedCount + visibleUnpinned && activeIdx >= 0 && visibleIdx.Count > 0)
            {
                // Removes the highest visible unpinned index so the active tab takes the place of
                // the rightmost visible one.
                visibleIdx.Remove(pinnedCount + visibleUnpinned - 1);
                visibleIdx.Add(activeIdx);
            }
        }

        // Apply widths / visibility.
        for (int i = 0; i < totalTabs; i++)
        {
            var tab = _tabs[i];
            if (!_tabHeaders.TryGetValue(tab, out var border)) continue;
            bool isPinned = tab.IsPinned;
            // Pinned tabs are never collapsed into the overflow list. Their title column drops to
            // 0 and their close button is hidden, which leaves only the icon.
            if (isPinned || visibleIdx.Contains(i))
            {
                border.Visibility = Visibility.Visible;
                if (_tabTitleCols.TryGetValue(tab, out var col))
                    col.Width = new GridLength(isPinned ? 0 : titleWidth, GridUnitType.Pixel);
                if (_tabCloseButtons.TryGetValue(tab, out var closeBtn))
                    closeBtn.Visibility = isPinned ? Visibility.Collapsed : Visibility.Visible;
            }
            else
            {
                border.Visibility = Visibility.Collapsed;
            }
        }
        // The hidden count covers only unpinned tabs. After the active-tab swap it is still
        // unpinnedCount minus visibleUnpinned, because the swap keeps the visible count the same.
        UpdateOverflowButton(overflowing ? (unpinnedCount - visibleUnpinned) : 0);
    }

    /// <summary>Shows the tabs-overflow button with the amount of hidden tabs,
    /// or hides it plus the popup when every tab fits.</summary>
    private void UpdateOverflowButton(int hidden)
    {
        if (hidden > 0)
        {
            TabOverflowCount.Text = hidden.ToString();
            TabOverflowButton.Visibility = Visibility.Visible;
            BuildOverflowList();
        }
        else
        {
            TabOverflowButton.Visibility = Visibility.Collapsed;
            TabOverflowPopup.IsOpen = false;
        }
    }

    /// <summary>Rebuilds the list of hidden tabs (in tab order) for the overflow
    /// popup — favicon + title, one click to switch.</summary>
    private void BuildOverflowList()
    {
        var hidden = _tabs
            .Where(t => _tabHeaders.TryGetValue(t, out var b) && b.Visibility != Visibility.Visible)
            .ToList();
        // Setting ItemsSource to null before the new list forces the popup list to rebind even if
        // the contents look the same.
        TabOverflowList.ItemsSource = null;
        TabOverflowList.ItemsSource = hidden;
    }

    private void TabOverflow_Click(object sender, RoutedEventArgs e)
    {
        BuildOverflowList();
        // Other chrome popups are closed only when this one is about to open.
        if (!TabOverflowPopup.IsOpen) CloseAllChromePopups();
        TabOverflowPopup.IsOpen = !TabOverflowPopup.IsOpen;
    }

    private void OverflowTab_Click(object sender, RoutedEventArgs e)
    {
        if (sender is FrameworkElement fe && fe.Tag is BrowserTab tab)
        {
            ActivateTab(tab);
            TabOverflowPopup.IsOpen = false;
        }
    }

    private void UpdateTabHeaderVisual(Border border, BrowserTab tab)
    {
        bool dark = IsDarkTheme();
        if (tab.IsActive)
        {
            // The active tab gets a lighter surface: on the dark theme an accent
            // tint blended toward white, on the light theme plain white.
            if (dark)
            {
                var tint = BlendToward(AccentSurface(0.16, 255), Colors.White, 0.22);
                border.Background = new SolidColorBrush(Color.FromArgb(234, tint.R, tint.G, tint.B));
            }
            else
            {
                border.Background = Brushes.White;
            }
            border.BorderBrush = Brushes.Transparent;
            border.BorderThickness = new Thickness(0);
        }
        else
        {
            // Resting tabs are a faint flat pill without a border.
            border.Background = dark
                ? new SolidColorBrush(AccentSurface(0.10, 42))
                : new SolidColorBrush(Color.FromArgb(20, 18, 24, 20));
            border.BorderBrush = Brushes.Transparent;
            border.BorderThickness = new Thickness(0);
        }
    }

    // ---------------- Tab / navigation operations ----------------

    /// <summary>Makes a tab active and shows its WebView. Other tabs are parked.</summary>
    public void ActivateTab(BrowserTab tab)
    {
        // Activating the tab that is already active does nothing. This prevents scheduling a
        // suspend timer for the tab that is being shown.
        if (ReferenceEquals(tab, _activeTab)) return;

        if (_activeTab is not null)
        {
            _activeTab.IsActive = false;
            ContentHost.Children.Remove(_activeTab.View);
            // Park memory in the background once a tab sits inactive for long
            // enough (setting: SuspendAfterSeconds). Skipped for Incognito.
            ScheduleSuspend(_activeTab);
        }

        _activeTab = tab;
        tab.IsActive = true;
        // The view's Visibility is set before it is added, so a view that was hidden elsewhere
        // shows up again.
        tab.View.Visibility = Visibility.Visible;
        if (!ContentHost.Children.Contains(tab.View))
        {
            ContentHost.Children.Add(tab.View);
        }
        // Re-apply the rounded window shape to the new view region once it's
        // been added to the visual tree — so switching tabs never renders the
        // page into the (on Windows 11) rounded corners.
        Dispatcher.BeginInvoke(DispatcherPriority.Background,
            (Action)ApplyActiveViewRegion);

        tab.ResumeAsync();
        // Cancels any pending suspend for the newly active tab. The timer tick also checks the
        // active tab, so a suspend never applies to the tab being viewed.
        CancelSuspend(tab);

        // The loading overlay and the stop/reload glyph show the newly active tab's state.
        _loading = tab.IsLoading;
        LoadingOverlay.Visibility = _loading ? Visibility.Visible : Visibility.Collapsed;
        ReloadGlyph.Data = (Geometry)FindResource(_loading ? "ic_stop" : "ic_reload");
        UpdateOmnibox();
        UpdateNavState();
        UpdateBookmarkGlyph();
        StartAudioPolling();
        UpdateMuteGlyph();

        // Every header gets its visual refreshed, which clears the active style from the
        // previously active tab.
        foreach (var b in TabPanel.Children.OfType<Border>())
            if (b.Tag is BrowserTab t) UpdateTabHeaderVisual(b, t);

        RebalanceTabs();
    }

    private void CloseTab(BrowserTab tab)
    {
        int index = _tabs.IndexOf(tab);
        if (index < 0) return;

        var header = TabPanel.Children.OfType<Border>().FirstOrDefault(b => ReferenceEquals(b.Tag, tab));
        if (header is not null) TabPanel.Children.Remove(header);
        _tabHeaders.Remove(tab);
        _tabTitleCols.Remove(tab);
        _tabCloseButtons.Remove(tab);
        _tabs.Remove(tab);
        CancelSuspend(tab);
        if (_tabs.Count == 0) StopAudioPolling();

        if (ReferenceEquals(_activeTab, tab))
        {
            ContentHost.Children.Remove(tab.View);
            // _activeTab is cleared before ActivateTab runs, so the early return for the same tab
            // does not trigger and the closed tab is not scheduled for suspend.
            _activeTab = null;
            // After a close, the tab at the same index is chosen, which is the right-hand
            // neighbor, or the new last tab if the closed one was last.
            var next = _tabs.Count > 0 ? _tabs[Math.Min(index, _tabs.Count - 1)] : null;
            if (next is not null)
            {
                ActivateTab(next);
            }
            else
            {
                // An incognito window closes itself once its last tab goes. A normal window opens
                // a fresh tab instead.
                if (_incognito) { tab.View.Dispose(); Close(); return; }
                NewTab(null, true);
            }
        }

        // The view is disposed after it has been removed from the content host and another tab has
        // been activated.
        tab.View.Dispose();
        if (_tabs.Count == 0 && _incognito) Close();
        RebalanceTabs();
    }
    /// <summary>Re-applies the rounded-corner window shape to the active view —
    /// call this whenever the window size changes so a hidden view's rectangular
    /// engine region doesn't resurface.</summary>
    private void ApplyActiveViewRegion()
    {
        _activeTab?.View.SetRoundedRegion(3);
    }

    private void ScheduleSuspend(BrowserTab tab)
    {
        // Nothing is suspended when memory saver is off or for incognito tabs. A delay shorter
        // than 10 seconds is raised to 10 seconds.
        if (!App.Settings.MemorySaver || tab.IsIncognito) return;
        CancelSuspend(tab);
        var timer = new DispatcherTimer
        {
            Interval = TimeSpan.FromSeconds(Math.Max(10, App.Settings.SuspendAfterSeconds))
        };
        timer.Tick += async (_, _) =>
        {
            timer.Stop();
            _suspendTimers.Remove(tab);
            // The active-tab check runs at the moment the timer fires, so a tab that became active
            // again in the meantime is left alone.
            if (!ReferenceEquals(tab, _activeTab)) await tab.SuspendAsync();
        };
        _suspendTimers[tab] = timer;
        timer.Start();
    }

    private void CancelSuspend(BrowserTab tab)
    {
        if (_suspendTimers.TryGetValue(tab, out var timer))
        {
            timer.Stop();
            _suspendTimers.Remove(tab);
        }
    }

    // ---------------- Omnibox / navigation helpers ----------------

    private void UpdateOmnibox()
    {
        // Keep the pin glyph in sync with whichever page just became active.
        UpdatePinGlyph();

        // Updates to the address text are skipped while suppressed, but the pin glyph above is
        // still updated.
        if (_activeTab is null || _suppressAddressUpdate) return;
        var url = _activeTab.Url;
        // Reflect the start page when the tab has no URL yet and is not
        // suspended.
        if (string.IsNullOrEmpty(url) && !_activeTab.IsSuspended)
            url = "https://niguro.newtab/index.html";
        // Internal pages leave the address box empty, though the security visual is still updated
        // for their URL.
        if (UrlHelper.IsNewTab(url) || UrlHelper.IsIncognito(url)
            || url.StartsWith("https://niguro.pages/apps.html", StringComparison.OrdinalIgnoreCase)
            || url.StartsWith("https://niguro.pages/news.html", StringComparison.OrdinalIgnoreCase))
        {
            AddressBox.Text = "";
            UpdateSecurityVisual(url);
            return;
        }
        AddressBox.Text = UrlHelper.InternalDisplay(url) ?? url;
        UpdateSecurityVisual(url);
    }
}
