using System;
using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Perquency;
using Newtonsoft.Json;


namespace BelreVo.Platform.Application.ICS.Model.Serialization
{
    /// <summary>
    /// Packages up a boolean to indicate whether an embedded TimeSpan should be applied to the ICS_Chart start and end date. 
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class FixedTimeFeature : IChartingFeatureData
    {
        /// <summary>
        /// The JSON names are part of the saved format and must stay stable; the fields are private
        /// and readonly, so only the converter fills them.
        /// </summary>
        [JsonProperty("StartDateSetting")]
        private readonly FixedTimeSetting _startDateSetting;
        [JsonProperty("EndDateSetting")]
        private readonly FixedTimeSetting _endDateSetting;

        /// <summary>
        /// Private parameterless constructor used only by Json.NET, which then sets the opt-in
        /// fields.
        /// </summary>
        [JsonConstructor]
        private FixedTimeFeature()
        {
        }

        /// <summary>
        /// Captures whether each chart end date has a fixed time and what that time is.
        /// </summary>
        public FixedTimeFeature(ICS_Chart chart)
        {
            _startDateSetting = new FixedTimeSetting(chart.StartDate);
            _endDateSetting = new FixedTimeSetting(chart.EndDate);
        }
        /// <summary>
        /// Gets descriptor
        /// </summary>
        public static ChartingFeatureDescriptor Descriptor => new ChartingFeatureDescriptor(
                "FixedTimeFeature",
                "Fixed Time Feature Serialization Support",
                2013,
                5,
                "A");

        private FixedTimeSetting StartDateSetting => _startDateSetting;

        private FixedTimeSetting EndDateSetting => _endDateSetting;

        ChartingFeatureDescriptor IChartingFeatureData.Descriptor => Descriptor;

        /// <summary>
        /// Handles setting up the charting feature instance from the chart for serialization.
        /// </summary>
        /// <param name="featureCollection">The feature object containing all serialized features collection on serialization. </param>
        /// <param name="chart">The current chart. </param>
        public static void FixedTimeFeatureSerializationHelper(ChartingFeatureCollection featureCollection, ICS_Chart chart)
        {
            // Adds this feature to the collection every time a chart is saved, whether or not
            // either date is fixed.
            Contract.Requires(chart != null);
            Contract.Requires(featureCollection != null);

            var fixedTimeFeature = new FixedTimeFeature(chart);
            var chartingFeature = new ChartingFeature<FixedTimeFeature>(fixedTimeFeature);

            featureCollection.AddFeature(chartingFeature);
        }

        private static bool TryGetFeatureData(ChartingFeatureCollection featureCollection, out FixedTimeFeature featureData)
        {
            Contract.Requires(featureCollection != null);
            featureData = null;
            ChartingFeature<FixedTimeFeature> chartingFeature;
            // The lookup key is the descriptor's identifier, so it must match the name used when
            // the feature was added.
            if (featureCollection.TryGetFeature(FixedTimeFeature.Descriptor.FeatureIdentifier, out chartingFeature))
            {
                featureData = chartingFeature.GetFeature();
                return true;
            }
            return false;
        }

        /// <summary>
        /// Checks to see if both start and end dates are fixed. If so, extract the embedded timespans from the CRD, and set them on the chart. 
        /// </summary>
        /// <param name="featureCollection">The serialized feature collection.</param>
        /// <param name="chart">The chart on which to set the features. </param>
        /// <param name="dateResolution">The date resolution service. </param>
        public static void FixedTimeFeatureDeserializationHelper(ChartingFeatureCollection featureCollection, ICS_Chart chart, IDateResolutionService dateResolution)
        {
            Contract.Requires(chart != null);
            Contract.Requires(featureCollection != null);

            FixedTimeFeature fixedTimeFeature;
            if (FixedTimeFeature.TryGetFeatureData(featureCollection, out fixedTimeFeature))
            {
                // Default to just setting the CRDs from the serialized string. If the serialized feature data says there is a fixed time
                // in the source string that contradicts the serialized string, favor the serialized feature value. 
                var startDate = chart.StartDate;
                // Each end keeps the chart's current date unless the saved setting marks it as
                // fixed.
                var endDate = chart.EndDate;

                if (fixedTimeFeature.StartDateSetting.IsFixedTime)
                {
                    // Rebuilds the date from its query-language string plus the saved time, so the
                    // saved time overrides any time in the string.
                    startDate =
                        new ContextRelativeDate(startDate.GetFqlCompliantString(),
                            fixedTimeFeature.StartDateSetting.Time);
                }
                if (fixedTimeFeature.EndDateSetting.IsFixedTime)
                {
                    endDate = new ContextRelativeDate(endDate.GetFqlCompliantString(),
                        fixedTimeFeature.EndDateSetting.Time);
                }

                // We want to make sure that the new start and end dates, when converted to dates are at least 2 days apart. This is because EOD charts don't deal with fixed time
                // and fixed time is exactly one day apart. Setting these dates would render a malformed EOD chart. 
                if (!PeriodManager.DateSpanNeedsToRemoveFixedTime(dateResolution, startDate, endDate))
                {
                    chart.SetStartDate(startDate);
                    chart.SetEndDate(endDate);
                }
            }
        }

        /// <summary>
        /// Embedded class to packages up the TimeSpanValue and whether it is a fixed time.
        /// </summary>
        [JsonObject(MemberSerialization.OptIn)]
        private class FixedTimeSetting
        {
            [JsonProperty("IsFixedTime")]
            private readonly bool _isFixedTime;
            [JsonProperty("Time")]
            private readonly TimeSpan _time;

            public bool IsFixedTime => _isFixedTime;

            public TimeSpan Time => _time;

            [JsonConstructor]
            private FixedTimeSetting()
            {
            }

            public FixedTimeSetting(ContextRelativeDate crd)
            {
                _isFixedTime = crd.IsFixedTime;
                // A date with no time portion is stored as TimeSpan.Zero.
                _time = crd.GetTimePortion() ?? TimeSpan.Zero;
            }
        }
    }
}
