/*
 * Saves chart, series and comparison frequencies into an IntradayFrequencyFeature inside a
 * ChartingFeatureCollection, and reads them back. The serialization helper captures a snapshot of
 * the chart's current frequencies. Each deserialization overload copies one stored value onto a
 * chart, a series or a comp. If the collection has no such feature, the target keeps its present
 * frequency.
 */
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.Documents;

namespace BelreVo.Platform.Application.ICS.Model.Perquency
{
    public static class IntradayFrequencyFeatureReconciliationHelper
    {
        public static void IntradayFrequencySerializationHelper( ChartingFeatureCollection featureCollection, ICS_Chart chart )
        {
            Contract.Requires( chart != null );
            Contract.Requires( featureCollection != null );

            // Create the feature data for the series frequency
            IntradayFrequencyFeature featureData = new IntradayFrequencyFeature(chart.Frequency);
            // Series are keyed by name, so a later series with the same name overwrites the
            // earlier entry.
            foreach ( ICS_Series series in chart.SeriesObjects )
            {
                featureData.AddSeriesFrequency(series);
            }

            // The feature data is wrapped so the collection can store it under the feature's
            // descriptor.
            ChartingFeature<IntradayFrequencyFeature> feature = new ChartingFeature<IntradayFrequencyFeature>( featureData );

            featureCollection.AddFeature( feature );
        }

        /// <summary>
        /// Looks the feature up by its descriptor identifier. Returns false, with featureData null,
        /// when the collection has none.
        /// </summary>
        private static bool TryGetFeatureData(ChartingFeatureCollection featureCollection, out IntradayFrequencyFeature featureData)
        {
            Contract.Requires(featureCollection != null);

            ChartingFeature<IntradayFrequencyFeature> feature;
            // The out parameter must be assigned on every path, including the miss path.
            featureData = null;
            if (featureCollection.TryGetFeature<IntradayFrequencyFeature>(IntradayFrequencyFeature.Descriptor.FeatureIdentifier, out feature))
            {
                featureData = feature.GetFeature();
                return true;
            }

            return false;
        }

        public static void IntradayFrequencyDeserializationHelper(ChartingFeatureCollection featureCollection, ICS_Chart chart)
        {
            Contract.Requires(featureCollection != null);
            Contract.Requires(chart != null);

            IntradayFrequencyFeature featureData;
            if (TryGetFeatureData(featureCollection, out featureData))
            {
                // Only the chart's own frequency is restored here. Series and comps are restored
                // through the other overloads.
                chart.Frequency = featureData.ChartFrequency;
            }
        }

        public static void IntradayFrequencyDeserializationHelper(ChartingFeatureCollection featureCollection, ICS_Series series)
        {
            Contract.Requires(featureCollection != null);
            Contract.Requires(series != null);

            IntradayFrequencyFeature featureData;
            if (TryGetFeatureData(featureCollection, out featureData))
            {
                // If the feature exists but this series name was never stored, GetSeriesFrequency
                // throws ArgumentException instead of leaving the frequency unchanged.
                series.Frequency = featureData.GetSeriesFrequency(series.Name);
            }
        }

        public static void IntradayFrequencyDeserializationHelper(ChartingFeatureCollection featureCollection, CompInfo compInfo, string parentSeriesName, int compNum)
        {
            Contract.Requires(featureCollection != null);
            Contract.Requires(compInfo != null);

            IntradayFrequencyFeature featureData;
            if (TryGetFeatureData(featureCollection, out featureData))
            {
                // compNum must match the position the comp had in GetAllCompInfo when it was
                // saved. An unknown parent name or comp number throws ArgumentException.
                compInfo.Frequency = featureData.GetCompSeriesFrequency(parentSeriesName, compNum);
            }
        }
    }
}
