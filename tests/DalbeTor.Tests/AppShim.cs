// Test-only stand-in for the WPF App class (src/DalbeTor/App.xaml.cs): the services read App.DataDir and App.Settings.
namespace DalbeTor;

public static class App
{
    public static readonly string DataDir = Path.Combine(Path.GetTempPath(), "dalbetor-tests-" + Guid.NewGuid().ToString("N"));
    public static Services.Settings Settings = new();
}
