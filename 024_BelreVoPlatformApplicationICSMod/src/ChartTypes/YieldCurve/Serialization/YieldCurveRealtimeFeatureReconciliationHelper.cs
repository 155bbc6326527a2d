/*
 * Moves yield-curve series behaviors between a chart and a charting feature collection. On save,
 * it gathers the behavior of every plot-enumerable series across all plots, keyed by series name,
 * and adds the map as a YieldCurveRealtimeFeature. On load, it looks that feature up by its id and
 * writes a SeriesInfo for each stored name into the caller's map. SwapDescriptor turns the two
 * plain yield-curve descriptor strings into their "(2.0)" forms.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.Documents;

namespace BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve.Serialization
{
    public sealed class YieldCurveRealtimeFeatureReconciliationHelper
    {
        public static void HelpWithSerialization(YieldCurveChart chart, ChartingFeatureCollection featureCollection)
        {
            Contract.Requires (chart != null);
            Contract.Requires (featureCollection != null);
            IDictionary<string, SeriesBehavior> seriesBehaviorMap = new Dictionary<string, SeriesBehavior> ();
            foreach (var plot in chart.Plots)
            {
                foreach (var series in plot.Series.Where (s => s.IsPlotEnumerable))
                {
                    // Dictionary.Add throws if two enumerable series anywhere in the chart share a
                    // name, so names must be unique across all plots.
                    seriesBehaviorMap.Add (series.Name, series.SeriesBehavior);
                }
            }
            ChartingFeature<YieldCurveRealtimeFeature> feature =
                new ChartingFeature<YieldCurveRealtimeFeature> (new YieldCurveRealtimeFeature (seriesBehaviorMap));
            featureCollection.AddFeature (feature);
        }

        public static void HelpWithDeserialization(IDictionary<string, SeriesInfo> seriesInfoMap, ChartingFeatureCollection featureCollection)
        {
            Contract.Requires (seriesInfoMap != null);
            Contract.Requires (featureCollection != null);
            string yieldCurveFeatureId = YieldCurveRealtimeFeature.YieldCurveRealtimeFeatureId;
            ChartingFeature<YieldCurveRealtimeFeature> yieldCurveFeature = 
                featureCollection.GetFeature<YieldCurveRealtimeFeature> (yieldCurveFeatureId);
            // A missing feature is replaced by an empty one, so the loop does nothing and the
            // caller's map is left unchanged.
            YieldCurveRealtimeFeature feature = yieldCurveFeature == null ? new YieldCurveRealtimeFeature () :
                yieldCurveFeature.GetFeature ();
            foreach (var behaviorKey in feature.BehaviorKeys ())
            {
                SeriesBehavior seriesBehavior;
                if (feature.TryGetSeriesBehavior (behaviorKey, out seriesBehavior))
                {
                    // The indexer overwrites any existing entry for the same series name instead
                    // of throwing.
                    seriesInfoMap[behaviorKey] = new SeriesInfo (seriesBehavior);
                }
            }
        }

        public static string SwapDescriptor(string descriptor)
        {
            // Any other string, including null, is returned unchanged.
            if (descriptor == "yieldcurve")
                return "yieldcurve(2.0)";
            else if (descriptor == "yieldcurvespread")
                return "yieldcurvespread(2.0)";
            return descriptor;
        }
    }
}
