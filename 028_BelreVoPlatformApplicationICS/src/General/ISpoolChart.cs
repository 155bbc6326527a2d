using System.Windows;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// The delegate that you need to provide for the SpoolChartCompleted event
    /// </summary>
    public delegate void SpoolChartCompletedHandler(object sender, SpoolChartCompletedEventArgs e);

    /// <summary>
    /// This interface defines a chart component that is capable of async chart re-rendering. This has been removed from IChartWrapper because not all Charting implememntations support async spool.
    /// </summary>
    public interface ISpoolChart
    {
        /// <summary>
        /// Sets the chart to spool to a metafile (xps) in the background. 
        /// </summary>
        /// <param name="outputSize">The intended output size for the spooled chart.  </param>
        /// <param name="outputResolution">The DPI for the spooled chart.</param>
        void SpoolChartAsync(Size outputSize, int outputResolution);

        /// <summary>
        /// Sets the chart to spool to a metafile (xps) in the background
        /// </summary>
        /// <param name="outputSize">The intended output size for the spooled chart.  </param>
        /// <param name="outputResolution">The DPI for the spooled chart.</param>
        /// <param name="userState"> User state object, which will be returned in the SpoolChartCompleted event</param>
        void SpoolChartAsync(Size outputSize, int outputResolution, object userState);
        /// <summary>
        /// Triggered when a SpoolChartAsync is completed. 
        /// </summary>
        event SpoolChartCompletedHandler SpoolChartCompleted;
    }
}
