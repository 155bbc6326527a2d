using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using Newtonsoft.Json;
using BelreVo.Platform.Application.ICS.Model.Documents;

namespace BelreVo.Platform.Application.ICS.Model.HorizontalZoom
{
    /// <summary>
    /// This is the zoom state persisted with the chart document. Only fields marked with
    /// JsonProperty are serialized.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class ZoomPlotChartingFeature : IChartingFeatureData
    {
        /// <summary>
        /// Reports whether or not the zoom plot is enabled.
        /// </summary>
        [JsonProperty("ZoomPlotEnabled")]
        private readonly bool _zoomPlotEnabled;

        /// <summary>
        /// The value for the beginning position for the zoom 
        /// cropping.
        /// </summary>
        [JsonProperty("ZoomStart")]
        private readonly DataPointComponent _zoomStart;

        /// <summary>
        /// The value for the ending position for the zoom cropping.
        /// </summary>
        [JsonProperty("ZoomEnd")]
        private readonly DataPointComponent _zoomEnd;

        /// <summary>
        /// Flag for whether or not the beginning zoom extent should be 'stuck' to the beginning of the chart.
        /// </summary>
        [JsonProperty("IsStartStuck")]
        private readonly bool _isStartStuck;

        /// <summary>
        /// Flag for whether or not the ending zoom extent should be 'stuck' to the end of the chart.
        /// </summary>
        [JsonProperty("IsEndStuck")]
        private readonly bool _isEndStuck;

        public bool ZoomPlotEnabled { get { return _zoomPlotEnabled; } }
        public DataPointComponent ZoomStart { get { return _zoomStart; } }
        public DataPointComponent ZoomEnd { get { return _zoomEnd; } }
        public bool IsStartStuck { get { return _isStartStuck; } }
        public bool IsEndStuck { get { return _isEndStuck; } }

        [JsonConstructor]
        private ZoomPlotChartingFeature()
        {
            // The JSON constructor seeds Nill so that a document without ZoomStart or ZoomEnd
            // still yields non-null positions.
            _zoomStart = DataPointComponent.Nill;
            _zoomEnd = DataPointComponent.Nill;
        }

        public ZoomPlotChartingFeature(ICS_Chart chart)
        {
            Contract.Requires(chart != null, "null != chart");
            _zoomPlotEnabled = chart.ZoomPlotEnabled;

            // When the zoom plot is disabled, the positions are stored as Nill and both stuck
            // flags stay false.
            if (_zoomPlotEnabled)
            {
                var zoomExtents = chart.ZoomPlot.ZoomExtents;
                _zoomStart = zoomExtents.ZoomExtentBegin.Position;
                _isStartStuck = zoomExtents.ZoomExtentBegin.IsStuck;

                _zoomEnd = zoomExtents.ZoomExtentEnd.Position;
                _isEndStuck = zoomExtents.ZoomExtentEnd.IsStuck;
            }
            else
            {
                _zoomStart = DataPointComponent.Nill;
                _zoomEnd = DataPointComponent.Nill;
            }
        }

        /// <summary>
        /// Descriptor which can retrieve metadata about the <see cref="ZoomPlotChartingFeature"/>.
        /// </summary>
        public static ChartingFeatureDescriptor Descriptor
        {
            get
            {
                // The identifier string must stay stable, because TryGetFeature looks the feature
                // up by it in saved documents.
                return new ChartingFeatureDescriptor(
                    "ZoomPlotChartingFeature",
                    "Zoom Plot Feature",
                    2013,
                    5,
                    "A");
            }
        }

        /// <summary>
        /// Descriptor which can retrieve metadata about the <see cref="ZoomPlotChartingFeature"/>.
        /// </summary>
        ChartingFeatureDescriptor IChartingFeatureData.Descriptor
        {
            get { return Descriptor; }
        }

        /// <summary>
        /// Creates an instance of <see cref="ZoomPlotChartingFeature"/> to serialize information regarding a zoom plot.
        /// </summary>
        /// <param name="featureCollection">Serialization target to write chart information to</param>
        /// <param name="chart">The chart whose state we want to serialize</param>
        public static void SerializeZoomPlotFeature(
            ChartingFeatureCollection featureCollection,
            ICS_Chart chart)
        {
            Contract.Requires(chart != null, "null != chart");
            Contract.Requires(featureCollection != null, "null != featureCollection");

            var chartingFeature = new ChartingFeature<ZoomPlotChartingFeature>(new ZoomPlotChartingFeature(chart));
            featureCollection.AddFeature(chartingFeature);
        }

        /// <summary>
        /// Whenever a chart is going to be built from an ICS document,
        /// this method should be called to retrieve foreign charting info.
        /// </summary>
        /// <param name="featureCollection">The serialization result</param>
        /// <param name="chart">The chart to apply the foreign object data on</param>
        public static void ZoomPlotChartingFeatureDeserializationHelper(ChartingFeatureCollection featureCollection, ICS_Chart chart)
        {
            Contract.Requires(chart != null, "null != chart");
            Contract.Requires(featureCollection != null, "null != featureCollection");

            ZoomPlotChartingFeature zoomPlotFeature;
            if (TryGetFeatureData(featureCollection, out zoomPlotFeature))
            {
                // A saved disabled state leaves the chart untouched; it does not turn the zoom
                // plot off.
                if (!zoomPlotFeature.ZoomPlotEnabled)
                    return;

                // The zoom plot must be enabled first so that chart.ZoomPlot exists before its
                // extents are assigned. The stuck flags are restored as saved rather than
                // recomputed from the data.
                chart.EnableZoomPlot();
                chart.ZoomPlot.ZoomExtents = new ZoomExtents(new BeginZoomExtent(zoomPlotFeature.ZoomStart,
                    zoomPlotFeature.IsStartStuck), new EndZoomExtent(zoomPlotFeature.ZoomEnd,
                    zoomPlotFeature.IsEndStuck));
            }
        }

        private static bool TryGetFeatureData(ChartingFeatureCollection featureCollection,
            out ZoomPlotChartingFeature featureData)
        {
            Contract.Requires(featureCollection != null, "null != featureCollection");

            // featureData is null whenever this returns false.
            featureData = null;

            // Try to retrieve the charting information
            ChartingFeature<ZoomPlotChartingFeature> chartingFeature;
            if (featureCollection.TryGetFeature(Descriptor.FeatureIdentifier, out chartingFeature))
            {
                featureData = chartingFeature.GetFeature();
                return true;
            }

            return false;
        }
    }
}
