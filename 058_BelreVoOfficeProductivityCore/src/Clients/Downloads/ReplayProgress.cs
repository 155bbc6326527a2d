using System;
using System.Collections.Generic;

namespace BelreVo.Office.Productivity.Core.Clients.Downloads;

/// <summary>
/// Progress reporter that forwards progress updates to the subscribed recipient, including the latest update if connected after the progress operation has already started.
/// </summary>
public class ReplayProgress<T> : IProgress<T>
{
    /// <summary>
    /// Holds one listener at a time; subscribing again replaces it.
    /// </summary>
    private IProgress<T>? _currentProgress;
    T? _latestUpdate;

    /// <summary>
    /// Subscribes a new progress reporter to the operation, allowing for it to recieve the latest update if available.
    /// </summary>
    public void Subscribe(IProgress<T>? progress)
    {
        _currentProgress = progress;

        // An update equal to default(T) is treated as "none yet" and is not replayed.
        if (!EqualityComparer<T>.Default.Equals(_latestUpdate, default) && _currentProgress != null)
        {
            _currentProgress.Report(_latestUpdate);
        }
    }

    /// <summary>
    /// Reports the latest value back to the subscribed progress reporter.
    /// </summary>
    public void Report(T value)
    {
        _currentProgress?.Report(value);
        // Cached after forwarding so a later subscriber receives this value on Subscribe.
        _latestUpdate = value;
    }

    /// <summary>
    /// Unsubscribes the progress reporter and resets the cached progress update.
    /// </summary>
    public void Unsubscribe()
    {
        _currentProgress = null;
        _latestUpdate = default;
    }
}
