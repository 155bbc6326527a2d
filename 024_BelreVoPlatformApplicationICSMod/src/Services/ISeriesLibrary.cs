using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.Sliders;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;

namespace BelreVo.Platform.Application.ICS.Model.Services
{
    public interface ISeriesLibrary
    {
        /// <summary>
        /// Gets a copy of the "default" series behavior (the normal default Series drawn when a user adds a Series)
        /// </summary>
        SeriesBehavior DefaultSeriesBehavior { get; }

        /// <summary>
        /// Gets the Dictionary 
        /// </summary>
        IDictionary<string, string> StateKeyDictionary { get; }

        /// <summary>
        /// Looks up the Series Behavior that is defined by the given Series ID. That ID is specified in the Series Library.
        /// </summary>
        bool TryGetSeries(string seriesId, out SeriesBehavior seriesBehavior);

        /// <summary>
        /// Returns the SeriesBehaviorGroup defined the by the given SeriesGroupId.
        /// </summary>
        bool TryGetSeriesGroup(string seriesGroupId, out SeriesBehaviorGroup seriesBehaviorGroup);

        /// <summary>
        /// Builds a series behavior for a date/value formula. By default X is Date and Y is Motion,
        /// and the attribute maps may be null.
        /// </summary>
        SeriesBehavior CreateDateValueSeries(
            string id,
            string description,
            string formula,
            string rtField,
            bool needsTicker,
            bool supportsFiscalFrequencies,
            DataType type = DataType.Float,
            DataType xType = DataType.Date,
            IDictionary<string, string> xAttrs = null,
            IDictionary<string, string> yAttrs = null);

        /// <summary>
        /// Returns false when the library defines no date source.
        /// </summary>
        bool TryGetDateSource(out IcsSeriesXmlParser.DataSourceDimension dataSource);
    }
}
