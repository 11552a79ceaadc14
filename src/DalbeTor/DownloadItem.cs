using System.Windows;
using System.Windows.Media.Effects;
using Microsoft.Web.WebView2.Core;

namespace DalbeTor;

/// <summary>A tracked download with its progress and final state.</summary>
public class DownloadItem : System.ComponentModel.INotifyPropertyChanged
{
    public CoreWebView2DownloadOperation Op { get; }
    public string Name { get; }
    public string FilePath { get; }
    public bool IsDone { get; private set; }
    private double _progress;
    public double Progress
    {
        get => _progress;
        private set { _progress = value; PropertyChanged?.Invoke(this, new(nameof(Progress))); }
    }
    public string State { get; private set; } = "in_progress";
    public event System.ComponentModel.PropertyChangedEventHandler? PropertyChanged;
    public DownloadItem(CoreWebView2DownloadOperation op)
    {
        Op = op;
        // A null result path or a failed file-name lookup both give the name "download".
        try { Name = System.IO.Path.GetFileName(op.ResultFilePath ?? "download"); }
        catch { Name = "download"; }
        FilePath = op.ResultFilePath ?? "";
        Op.StateChanged += (_, _) =>
        {
            // An interrupted download keeps its last progress. IsDone and State are announced here,
            // for an interruption as well as a completion.
            if (Op.State == CoreWebView2DownloadState.Completed) { IsDone = true; State = "completed"; Progress = 100; }
            else if (Op.State == CoreWebView2DownloadState.Interrupted) { IsDone = true; State = "interrupted"; }
            PropertyChanged?.Invoke(this, new(nameof(IsDone)));
            PropertyChanged?.Invoke(this, new(nameof(State)));
        };
    }
    public void RaiseProgress()
    {
        // For example, 512 of 2048 bytes gives 25. With no known total, progress stays unchanged
        // until the download completes.
        if (Op.TotalBytesToReceive is { } total && total > 0)
            Progress = Math.Min(100, Op.BytesReceived * 100.0 / total);
        else if (Op.State == CoreWebView2DownloadState.Completed)
            Progress = 100;
    }
}
