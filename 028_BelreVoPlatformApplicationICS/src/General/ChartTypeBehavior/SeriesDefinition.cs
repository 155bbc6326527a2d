/*
 * Pairs a series' own behavior with a list of behaviors for its comparison series. It provides
 * Pure, which has a default SeriesBehavior and no comparison options, and which PlotDefinition
 * uses as its fallback.
 */
using Newtonsoft.Json;

using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.General.ChartTypeBehavior
{
    [JsonObject(MemberSerialization.OptIn)]
    [Serializable]
    public class SeriesDefinition
    {
        [JsonProperty("ChartTypeOptions")]
        private readonly SeriesBehavior _chartTypeBehavior;

        [JsonProperty("ComparisonSeriesOptions")]
        private readonly IList<SeriesBehavior> _comparisonSeriesOptions;

        public SeriesBehavior ChartTypeBehavior => _chartTypeBehavior;
        public IList<SeriesBehavior> ComparisonSeriesOptions => _comparisonSeriesOptions;

        /// <summary>
        /// Does nothing, so fields absent from the JSON stay null.
        /// </summary>
        [JsonConstructor]
        private SeriesDefinition()
        {
        }

        public SeriesDefinition(
            SeriesBehavior chartTypeBehavior,
            IList<SeriesBehavior> comparisonSeriesOptions)
        {
            Contract.Requires(null != chartTypeBehavior);
            Contract.Requires(null != comparisonSeriesOptions);

            _chartTypeBehavior = chartTypeBehavior;
            // The list is stored as given, not copied, so changes the caller makes to it show
            // through ComparisonSeriesOptions.
            _comparisonSeriesOptions = comparisonSeriesOptions;
        }

        public static readonly SeriesDefinition Pure = new SeriesDefinition(new SeriesBehavior(), new List<SeriesBehavior>());
    }
}
