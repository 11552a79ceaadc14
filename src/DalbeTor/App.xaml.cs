/*
 * Starts the WPF app by creating a per-user data folder under roaming application data, loading
 * settings and the ad blocker, logging unhandled dispatcher exceptions there, sweeping old temp
 * folders in the background, then showing the main window.
 */
using System;
using System.IO;

namespace DalbeTor;

public partial class App : System.Windows.Application
{
    public static readonly string DataDir = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "DalbeTor");

    public static DalbeTor.Services.Settings Settings = new();

    protected override void OnStartup(System.Windows.StartupEventArgs e)
    {
        Directory.CreateDirectory(DataDir);
        Settings = DalbeTor.Services.SettingsStore.Load();
        Services.AdBlocker.EnsureLoaded();

        DispatcherUnhandledException += (_, args) =>
        {
            // Logging failures are swallowed, and Handled stays unset, so the exception still
            // counts as unhandled.
            try { File.AppendAllText(Path.Combine(DataDir, "error.log"), $"[{DateTime.Now:u}] {args.Exception}\n\n"); }
            catch { }
        };

        // Not awaited, so startup does not wait for the sweep.
        _ = System.Threading.Tasks.Task.Run(CleanupStaleIncognitoDirs);

        base.OnStartup(e);
        new MainWindow(false).Show();
    }

    private static void CleanupStaleIncognitoDirs()
    {
        try
        {
            var tempDir = Path.GetTempPath();
            var cutoff = DateTime.UtcNow.AddHours(-24);
            foreach (var dir in Directory.GetDirectories(tempDir, "seldetec-incognito-*"))
            {
                try
                {
                    var info = new DirectoryInfo(dir);
                    // A folder last written 30 hours ago is deleted recursively; per-folder
                    // failures are ignored, so one locked folder does not stop the rest.
                    if (info.LastWriteTimeUtc < cutoff)
                        Directory.Delete(dir, true);
                }
                catch { }
            }
        }
        catch { }
    }
}
