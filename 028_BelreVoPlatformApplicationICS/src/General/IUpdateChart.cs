using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.General;
namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    ///  Legacy charts call the ALVATECChart4 control using a completely different updateChart signature because legacy handles notifying callers via a call back rather 
    ///  than via an event pattern. This delegate provides the ability to encapsulate both update chart signatures. The new charts will internally call back to legacy charts using
    ///  an adapter that uses the callback with legacy charts and the event based pattern (which also has legacy support) for the other types of charts.
    ///  </summary>
    public delegate void UpdateChartCompletedHandler(object sender, UpdateChartCompletedEventArgs e);
    /// <summary>
    /// Charts that can reload from a file report completion through UpdateChartCompleted rather
    /// than through a callback.
    /// </summary>
    public interface IUpdateChart
    {
        /// <summary>
        /// Returns before the update has finished. Listen to UpdateChartCompleted for the result.
        /// </summary>
        void UpdateChartAsync(FilePathInfo chartFilePath, string ticker);
        event UpdateChartCompletedHandler UpdateChartCompleted;
    }
}
