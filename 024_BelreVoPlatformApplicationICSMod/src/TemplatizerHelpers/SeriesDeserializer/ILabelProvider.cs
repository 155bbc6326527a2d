using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers.SeriesDeserializer
{
    /// <summary>
    /// Template that, given a serie's information, gives a label to the
    /// series that we will use to display it in the Chart Legend
    /// </summary>
    internal interface ILabelProvider
    {
        /// <summary>
        /// Returns the label that we will use to display a serie in the chart's legend.
        /// </summary>
        /// <param name="rawLabel">Raw label. This label string should end with an "F", followed by
        /// a number that represents the series formula index (0-7)
        /// Note: If the label is non-existent or empty, we'll fall back to using the pretty
        /// formula (usually FQL) for the series</param>
        /// <param name="attributes">List of attributes for this serie</param>
        /// <param name="behavior">Behavior of this series</param>
        /// <returns>Label to display for the series in the chart's legend</returns>
        string GetLabel(string rawLabel, IEnumerable<string> attributes, SeriesBehavior behavior);
    }
}
