/*
 * Keeps the borderless window's size and position sensible across monitors and sessions. WndProc
 * limits maximizing to the current monitor's work area and saves geometry whenever a move or
 * resize ends. At startup, RestoreWindowGeometry reads the saved JSON; if the file is missing or
 * unreadable it falls back to SetDefaultCenteredGeometry. Both paths rely on ClampToWorkArea and
 * GetWorkArea to keep the window on screen, in DIPs. The file also holds static regexes and two
 * small data holders.
 */
using System.IO;
using System.IO.Compression;
using System.Net.Http;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Shell;
using System.Windows.Threading;
using System.Windows.Media.Animation;
using Microsoft.Win32;
using Microsoft.Web.WebView2.Core;
using DalbeTor.Services;

namespace DalbeTor;

public partial class MainWindow : Window
{
    /// <summary>
    /// Hooked into the window's message loop. The return value is always zero; only the handled
    /// flag tells the system whether MINMAXINFO was rewritten.
    /// </summary>
    nint WndProc(nint hwnd, int msg, nint wParam, nint lParam, ref bool handled)
    {
        const int WM_GETMINMAXINFO = 0x0024;
        const int WM_EXITSIZEMOVE = 0x0232;
        if (msg == WM_EXITSIZEMOVE) SaveWindowGeometry();
        if (msg == WM_GETMINMAXINFO)
        {
            var mmi = Marshal.PtrToStructure<MINMAXINFO>(lParam);
            // Flag 2 is MONITOR_DEFAULTTONEAREST, so a window lying across monitors still resolves
            // to one.
            IntPtr hMon = MonitorFromWindow(hwnd, 2u);
            if (hMon != IntPtr.Zero)
            {
                var mi = new MONITORINFO { cbSize = Marshal.SizeOf<MONITORINFO>() };
                if (GetMonitorInfo(hMon, ref mi))
                {
                    // ptMaxPosition is relative to the monitor's origin, so the offset of the work
                    // area inside the monitor is used. The maximized window therefore starts
                    // beside the taskbar rather than under it.
                    mmi.ptMaxPosition.X = Math.Abs(mi.rcWork.Left - mi.rcMonitor.Left);
                    mmi.ptMaxPosition.Y = Math.Abs(mi.rcWork.Top - mi.rcMonitor.Top);
                    mmi.ptMaxSize.X = Math.Abs(mi.rcWork.Right - mi.rcWork.Left);
                    mmi.ptMaxSize.Y = Math.Abs(mi.rcWork.Bottom - mi.rcWork.Top);
                    Marshal.StructureToPtr(mmi, lParam, true);
                    handled = true;
                }
            }
        }
        return IntPtr.Zero;
    }

    /// <summary>
    /// Shared by the save and restore paths.
    /// </summary>
    static string WindowGeometryFile => Path.Combine(App.DataDir, "window.json");

    void RestoreWindowGeometry()
    {
        try
        {
            string f = WindowGeometryFile;
            if (File.Exists(f))
            {
                using var d = System.Text.Json.JsonDocument.Parse(File.ReadAllText(f));
                var r = d.RootElement;
                if (r.TryGetProperty("x", out var x) && r.TryGetProperty("y", out var y) &&
                    r.TryGetProperty("w", out var w) && r.TryGetProperty("h", out var h))
                {
                    // The saved size is raised to at least MinWidth and MinHeight in case the
                    // limits grew since it was written.
                    Width = Math.Max(w.GetDouble(), MinWidth);
                    Height = Math.Max(h.GetDouble(), MinHeight);
                    Left = x.GetDouble();
                    Top = y.GetDouble();
                    if (r.TryGetProperty("max", out var maxProp) && maxProp.GetBoolean())
                        Dispatcher.BeginInvoke(() => WindowState = WindowState.Maximized);
                    else
                        ClampToWorkArea();
                    return;
                }
            }
        }
        catch { }

        // Reached when the file is missing, lacks a key, or parsing throws. Saving right away
        // writes a valid file for next time.
        SetDefaultCenteredGeometry();
        SaveWindowGeometry();
    }

    void SetDefaultCenteredGeometry()
    {
        GetWorkArea(out double waX, out double waY, out double waW, out double waH);
        // Example: a 1920×1040 area gives w = 1382.4, h = 852.8, Left = 268.8. On an 800-wide area
        // the minimum becomes 800, so the window fills the width.
        double w = Math.Clamp(waW * .72, Math.Min(980, waW), waW);
        double h = Math.Clamp(waH * .82, Math.Min(640, waH), waH);
        Width = w;
        Height = h;
        Left = waX + (waW - w) / 2;
        Top = waY + (waH - h) / 2;
        ClampToWorkArea();
    }

    void GetWorkArea(out double x, out double y, out double w, out double h)
    {
        // Before a handle exists, the primary work area is used with a zero origin.
        x = 0; y = 0;
        w = SystemParameters.WorkArea.Width;
        h = SystemParameters.WorkArea.Height;
        IntPtr hwnd = new WindowInteropHelper(this).Handle;
        if (hwnd != IntPtr.Zero)
        {
            IntPtr hMon = MonitorFromWindow(hwnd, 2u);
            if (hMon != IntPtr.Zero)
            {
                var mi = new MONITORINFO { cbSize = Marshal.SizeOf<MONITORINFO>() };
                if (GetMonitorInfo(hMon, ref mi))
                {
                    // The monitor's work area is in physical pixels; the window's bounds are in DIPs.
                    var dpi = VisualTreeHelper.GetDpi(this);
                    x = mi.rcWork.Left / dpi.DpiScaleX;
                    y = mi.rcWork.Top / dpi.DpiScaleY;
                    w = (mi.rcWork.Right - mi.rcWork.Left) / dpi.DpiScaleX;
                    h = (mi.rcWork.Bottom - mi.rcWork.Top) / dpi.DpiScaleY;
                }
            }
        }
    }

    void ClampToWorkArea()
    {
        // A maximized window's bounds belong to the system, so they are left alone.
        if (WindowState == WindowState.Maximized) return;
        GetWorkArea(out double aX, out double aY, out double aW, out double aH);
        double w = Math.Min(Width, aW);
        double h = Math.Min(Height, aH);
        // Since w never exceeds aW, the Clamp ranges below always stay valid. Example: aW = 1280
        // and Width = 1500 give w = 1280, and Left snaps to aX.
        w = Math.Max(w, Math.Min(MinWidth, aW));
        h = Math.Max(h, Math.Min(MinHeight, aH));
        double left = Math.Clamp(Left, aX, aX + aW - w);
        double top = Math.Clamp(Top, aY, aY + aH - h);
        Width = w; Height = h; Left = left; Top = top;
    }

    void SaveWindowGeometry()
    {
        // Skipped so that a minimized position is never stored.
        if (WindowState == WindowState.Minimized) return;
        try
        {
            // Values are truncated to ints; while maximized, the restore bounds are saved along
            // with the max flag.
            var b = WindowState == WindowState.Maximized ? RestoreBounds : new Rect(Left, Top, Width, Height);
            File.WriteAllText(WindowGeometryFile, System.Text.Json.JsonSerializer.Serialize(new
            {
                x = (int)b.Left, y = (int)b.Top, w = (int)b.Width, h = (int)b.Height,
                max = WindowState == WindowState.Maximized
            }));
        }
        catch { }
    }

    static DateTime _nprRateAt = DateTime.MinValue;

    static readonly Regex _phoneRx = new(@"(?:\+?977[\s-]?)?(9[78]\d{8})\b", RegexOptions.Compiled);
    static readonly Regex _usdRx = new(@"(?:USD|\$)\s*([\d.,]+)", RegexOptions.Compiled | RegexOptions.IgnoreCase);
    static readonly Regex _coordRx = new(@"(-?\d{1,3}(?:\.\d+)?)\s*[,，]\s*(-?\d{1,3}(?:\.\d+)?)", RegexOptions.Compiled);
    static readonly Regex _bsDateRx = new(@"\b(20\d{2})[-/](\d{1,2})[-/](\d{1,2})\b", RegexOptions.Compiled);

    /// <summary>
    /// Holds an origin, a site and the credential fields as strings, all empty by default.
    /// </summary>
    sealed class PendingCapture
    {
        public string Origin = "";
        public string Site = "";
        public string Username = "";
        public string Password = "";
    }

    sealed class PaletteItem
    {
        public Geometry? Icon { get; set; }
        public string Title { get; set; } = "";
        public string Sub { get; set; } = "";
        public string Badge { get; set; } = "";
        /// <summary>
        /// Defaults to a no-op so an item can be invoked without a null check.
        /// </summary>
        public Action Action { get; set; } = () => { };
    }
}
