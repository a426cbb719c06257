using System.Diagnostics;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using System.Windows.Threading;
using Caliburn.Micro;
using P1Infrastructure.DataEvents;

namespace P1WindowsFoundation.UiResourceMonitor;

/// <summary>
/// A small monitor of the machine: processor load, memory in use and the free space of the drives
/// on its warning list (shown in warning colour below <see cref="LowDiskSpaceFraction"/>).
/// Its close button clears the visibility setting it was given.
/// </summary>
public class ResourceMonitorViewModel : PropertyChangedBase
{
    /// <summary>A watched drive with less free space than this fraction is flagged.</summary>
    public const double LowDiskSpaceFraction = 0.1;

    private readonly DataEvent<bool> _visibility;
    private readonly List<string> _drives = new();
    private readonly PerformanceCounter _cpuCounter;
    private readonly DispatcherTimer _timer;
    private string _cpuText = "";
    private string _memoryText = "";
    private string _diskText = "";
    private bool _isDiskWarning;

    public ResourceMonitorViewModel(DataEvent<bool> visibility, bool isDebugMode)
    {
        _visibility = visibility;
        IsDebugMode = isDebugMode;
        try
        {
            _cpuCounter = new PerformanceCounter("Processor", "% Processor Time", "_Total");
            _cpuCounter.NextValue();
        }
        catch (Exception)
        {
            // Missing or damaged performance counters: the rest still works.
            FailedToStart = true;
        }
        _timer = new DispatcherTimer(DispatcherPriority.Background, Application.Current?.Dispatcher ?? Dispatcher.CurrentDispatcher)
        {
            Interval = TimeSpan.FromSeconds(1),
        };
        _timer.Tick += (_, _) => Refresh();
        _timer.Start();
    }

    public bool FailedToStart { get; }

    public bool IsDebugMode { get; }

    public string CpuText { get => _cpuText; private set => Set(ref _cpuText, value); }

    public string MemoryText { get => _memoryText; private set => Set(ref _memoryText, value); }

    public string DiskText { get => _diskText; private set => Set(ref _diskText, value); }

    public bool IsDiskWarning { get => _isDiskWarning; private set => Set(ref _isDiskWarning, value); }

    /// <summary>Watches a drive by its letter (e.g. "C").</summary>
    public void AddDriveToWarningList(string drive)
    {
        var letter = Letter(drive);
        lock (_drives)
        {
            if (letter != null && !_drives.Contains(letter))
                _drives.Add(letter);
        }
    }

    public void RemoveDriveFromWarningList(string drive)
    {
        var letter = Letter(drive);
        lock (_drives)
            _drives.Remove(letter);
    }

    public void StopMonitoring()
    {
        _timer.Stop();
        _cpuCounter?.Dispose();
    }

    public void Close()
    {
        if (_visibility != null)
            _visibility.Data = false;
    }

    private static string Letter(string drive) =>
        string.IsNullOrWhiteSpace(drive) ? null : drive.Trim().Substring(0, 1).ToUpperInvariant();

    private void Refresh()
    {
        try
        {
            if (_cpuCounter != null)
                CpuText = $"CPU {_cpuCounter.NextValue():0}%";
            var memory = GC.GetGCMemoryInfo();
            var text = memory.TotalAvailableMemoryBytes > 0
                ? $"Memory {100.0 * memory.MemoryLoadBytes / memory.TotalAvailableMemoryBytes:0}%"
                : "";
            if (IsDebugMode)
                text += $" (process {Process.GetCurrentProcess().WorkingSet64 / (1024 * 1024)} MB)";
            MemoryText = text;

            var parts = new List<string>();
            var warning = false;
            List<string> drives;
            lock (_drives)
                drives = _drives.ToList();
            foreach (var letter in drives)
            {
                var info = new System.IO.DriveInfo(letter);
                if (!info.IsReady || info.TotalSize <= 0)
                    continue;
                var free = (double)info.AvailableFreeSpace / info.TotalSize;
                warning |= free < LowDiskSpaceFraction;
                parts.Add($"{letter}: {info.AvailableFreeSpace / (1024.0 * 1024 * 1024):0.0} GB free");
            }
            DiskText = string.Join("  ", parts);
            IsDiskWarning = warning;
        }
        catch (Exception)
        {
            // A drive that went away or a counter that fails skips one refresh.
        }
    }
}

/// <summary>The view of a <see cref="ResourceMonitorViewModel"/>.</summary>
public class ResourceMonitorView : UserControl
{
    public ResourceMonitorView()
    {
        var panel = new StackPanel { Orientation = Orientation.Horizontal };
        foreach (var path in new[] { nameof(ResourceMonitorViewModel.CpuText), nameof(ResourceMonitorViewModel.MemoryText), nameof(ResourceMonitorViewModel.DiskText) })
        {
            var text = new TextBlock { Margin = new Thickness(6, 0, 6, 0), VerticalAlignment = VerticalAlignment.Center };
            text.SetBinding(TextBlock.TextProperty, new Binding(path));
            if (path == nameof(ResourceMonitorViewModel.DiskText))
            {
                var warn = new DataTrigger { Binding = new Binding(nameof(ResourceMonitorViewModel.IsDiskWarning)), Value = true };
                warn.Setters.Add(new Setter(TextBlock.ForegroundProperty, Brushes.OrangeRed));
                text.Style = new Style(typeof(TextBlock)) { Triggers = { warn } };
            }
            panel.Children.Add(text);
        }
        var close = new Button { Content = "\u2715", Margin = new Thickness(4, 0, 0, 0), Focusable = false };
        close.Click += (_, _) => (DataContext as ResourceMonitorViewModel)?.Close();
        panel.Children.Add(close);
        Content = panel;
    }
}
