using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.Documents;
using Newtonsoft.Json;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;

namespace BelreVo.Platform.Application.ICS.Model.Serialization.SeriesBehaviorSerialization.FieldBinStrategyFeatures
{
    /// <summary>
    /// Defines the supporting serialization of a feature for Previous close series in Intraday mode.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class PreviousCloseFeature : IntradayFieldBinStrategyFeatureBase, IChartingFeatureData
    {
        /// <summary>
        /// The name of the previous close field name.
        /// </summary>
        public const string PREV_CLOSE = "PREV_CLOSE";
        /// <summary>
        /// Constant corresponding to the way of repetition for the last value of previous close.
        /// </summary>
        public const BinStrategy RepeatFirstValue = (BinStrategy) 5;

        protected override bool RemoveFeatureIfPresentFromRealTime(RealTimeDataItemDefinition rtDef,
                                                                  out RealTimeDataItemDefinition newRtDef)
        {
            newRtDef = rtDef;
            bool result = false;

            // The bin strategy and the field are checked together, so a definition that has
            // only one of them does not count as having the feature.
            if (rtDef.BinStrategy == RepeatFirstValue && rtDef.RealTimeField == PREV_CLOSE)
            {
                newRtDef = newRtDef.With(binStrategy: BinStrategy.RepeatFirstValue);
                // The field is cleared to an empty string, not null; on loading,
                // ApplyFeatureToRealTimeDefinition sets the field and strategy back together.
                newRtDef = newRtDef.With(realTimeField: string.Empty);
                result = true;
            }

            return result;
        }

        protected override bool RemoveFeatureIfPresentFromTimeSales(TimeSalesDataItemDefinition tsDef, out TimeSalesDataItemDefinition newTsDef)
        {
            newTsDef = tsDef;
            bool result = false;

            // Remove the feature
            if (tsDef.TimeSalesField == PREV_CLOSE)
            {
                newTsDef = newTsDef.With(string.Empty);
                result = true;
            }

            return result;
        }


        protected override RealTimeDataItemDefinition ApplyFeatureToRealTimeDefinition(
            RealTimeDataItemDefinition rtDef)
        {
            // Restores both field and bin strategy, which are only stripped when both
            // were present.
            return rtDef.With(PREV_CLOSE, RepeatFirstValue);
        }

        protected override TimeSalesDataItemDefinition ApplyFeatureToTimeSalesDefinition(TimeSalesDataItemDefinition rtDef)
        {
            return rtDef.With(timeSalesField: PREV_CLOSE);
        }

        /// <summary>
        /// The Descriptor for the feature supported
        /// </summary>
        public static ChartingFeatureDescriptor Descriptor
        {
            get
            {
                // The descriptor values are part of how the feature is identified, so changing
                // them can keep saved data from matching this feature.
                return new ChartingFeatureDescriptor("PreviousCloseSeriesIntradayMode",
                                                     "Intraday support for previous close series",
                                                     2013,
                                                     6,
                                                     "A");
            }
        }

        ChartingFeatureDescriptor IChartingFeatureData.Descriptor
        {
            get { return Descriptor; }
        }
    }
}
