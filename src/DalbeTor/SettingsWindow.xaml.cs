/*
 * Loads App.Settings into the dialog's controls and previews the accent colour as it is typed.
 * Save writes the control values back into the same settings object, stores them with
 * SettingsStore.Save, asks the main window to reapply its theme and closes with a true result;
 * Cancel closes with false and changes nothing.
 */
using System.Windows;
using System.Windows.Media;
using DalbeTor.Services;

namespace DalbeTor;

public partial class SettingsWindow : Window
{
    private readonly MainWindow _main;

    public SettingsWindow(MainWindow main)
    {
        InitializeComponent();
        _main = main;
        var s = App.Settings;
        // Any theme other than "Light" or "Dark" selects index 0, which Save writes back as
        // "System".
        ThemeCombo.SelectedIndex = s.Theme switch { "Light" => 1, "Dark" => 2, _ => 0 };
        AccentBox.Text = s.Accent;
        UpdateSwatch();
        AccentBox.TextChanged += (_, _) => UpdateSwatch();
        StartNewTab.IsChecked = !s.StartOnHomepage;
        StartHomepage.IsChecked = s.StartOnHomepage;
        HomepageBox.Text = s.Homepage;
        SearchBox.Text = s.SearchTemplate;
        SearchBox.IsEnabled = false; // engine is chosen on niguro://settings/
        SearchBox.ToolTip = "Choose the search engine on the full settings page (niguro://settings/)";
        MemorySaverCheck.IsChecked = s.MemorySaver;
        SuspendBox.Text = s.SuspendAfterSeconds.ToString();
        IncogClearCheck.IsChecked = s.IncognitoClearsOnClose;
        ShortcutsCheck.IsChecked = s.ShowShortcuts;
    }

    private void UpdateSwatch()
    {
        // Unparseable text throws and leaves the previous swatch colour showing.
        try { AccentSwatch.Fill = new SolidColorBrush((Color)ColorConverter.ConvertFromString(AccentBox.Text)); }
        catch { /* ignore invalid typing until valid hex */ }
    }

    private void Cancel_Click(object sender, RoutedEventArgs e) => DialogResult = false;

    private void Save_Click(object sender, RoutedEventArgs e)
    {
        var s = App.Settings;
        s.Theme = ThemeCombo.SelectedIndex switch { 1 => "Light", 2 => "Dark", _ => "System" };
        var accent = AccentBox.Text.Trim();
        // An accent that fails to parse leaves the stored accent unchanged.
        try { _ = (Color)ColorConverter.ConvertFromString(accent); s.Accent = accent; } catch { /* keep old accent */ }
        s.StartOnHomepage = StartHomepage.IsChecked == true;
        s.Homepage = HomepageBox.Text.Trim();
        s.MemorySaver = MemorySaverCheck.IsChecked == true;
        // Text such as "30" gives 30; "0", "-5" or "abc" give 60.
        s.SuspendAfterSeconds = int.TryParse(SuspendBox.Text, out var sec) && sec > 0 ? sec : 60;
        s.IncognitoClearsOnClose = IncogClearCheck.IsChecked == true;
        s.ShowShortcuts = ShortcutsCheck.IsChecked == true;
        SettingsStore.Save(s);
        _main.ApplyTheme();
        DialogResult = true;
    }
}
