using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.Documents;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.Serialization
{
    /// <summary>
    /// Track whether user alters series "hide" state. This feature can only be serialized to a chart, not overlaid on top of an existing chart. 
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class UserHasHiddenSeriesFeature : IChartingFeatureData
    {
        /// <summary>
        /// Keyed by series name, so two series with the same name across plots keep only the last
        /// one's state.
        /// </summary>
        [JsonProperty("SeriesHideState")]
        readonly IDictionary<string, bool> _seriesHideState = new Dictionary<string, bool>();

        // Used for Json Parsing 
        [JsonConstructor]                        
        private UserHasHiddenSeriesFeature()
        {
		}

        /// <summary>
        /// Instantiate with a chart. 
        /// </summary>
        /// <param name="chart">The chart to track user alterations. </param>
        private UserHasHiddenSeriesFeature(ICS_Chart chart)
        {
            foreach (var plot in chart.Plots)
            {
                foreach (var series in plot.Series)
                {
                    // Later plots overwrite earlier entries that share a series name.
                    _seriesHideState[series.Name] = series.UserHasHiddenSeries;
                }
            }
        }

        /// <summary>
        /// Store all the feature data in a ChartingFeature object given a ICS_Chart
        /// </summary>
        /// <param name="featureCollection">The feature collection to add the feature to. </param>
        /// <param name="chart">The current chart to copy features. </param>
        public static void ExtractFeature(ChartingFeatureCollection featureCollection, ICS_Chart chart)
        {
            Contract.Requires(featureCollection!=null);
            Contract.Requires(chart!=null);
            var feature = new UserHasHiddenSeriesFeature(chart);
            var chartingFeature = new ChartingFeature<UserHasHiddenSeriesFeature>(feature);
            featureCollection.AddFeature(chartingFeature);
        }

        /// <summary>
        /// Takes the feature data and applies it to an ICS_Chart.
        /// </summary>
        /// <param name="featureCollection">The serialized feature collection. </param>
        /// <param name="chart">The chart on which to set the features. </param>
        public static void PopulateChartWithFeature(ChartingFeatureCollection featureCollection, ICS_Chart chart)
        {
            Contract.Requires(featureCollection != null);
            Contract.Requires(chart != null);
            UserHasHiddenSeriesFeature feature;
            if (TryGetFeatureData(featureCollection, out feature))
            {
                foreach (var kvp in feature._seriesHideState)
                {
                    // Saved names with no matching series on the loaded chart are skipped quietly.
                    var series = chart.GetSeries(kvp.Key);
                    if (series != null)
                    {
                        series.UserHasHiddenSeries = kvp.Value;
                    }
                }
            }
        }

        private static bool TryGetFeatureData(ChartingFeatureCollection featureCollection, out UserHasHiddenSeriesFeature featureData)
        {
            Contract.Requires(featureCollection != null);
            featureData = null;
            // If a feature exists, then it was serialized onto the chart. 
            ChartingFeature<UserHasHiddenSeriesFeature> userHasHiddenFeature;
            if (featureCollection.TryGetFeature(UserHasHiddenSeriesFeature.Descriptor.FeatureIdentifier, out userHasHiddenFeature))
            {
                featureData = userHasHiddenFeature.GetFeature();
                return true;
            }
            return false;
        }        

        /// <summary>
        /// The identifier must stay equal to the "UserHasHiddenSeriesFeature" tag that the feature
        /// converter switches on.
        /// </summary>
        public static ChartingFeatureDescriptor Descriptor => new ChartingFeatureDescriptor(
                "UserHasHiddenSeriesFeature",
                "Hidden series tracking",
                2013,
                5,
                "A");

		ChartingFeatureDescriptor IChartingFeatureData.Descriptor => Descriptor;
    }
}
