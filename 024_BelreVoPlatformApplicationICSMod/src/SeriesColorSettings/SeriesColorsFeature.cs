/*
 * Saves the color settings of a chart's series and their comps as a chart feature and later
 * restores them. ExtractFeature snapshots every series that supports the coloring framework into
 * proxies, keyed by series name and, for comps, by position. PopulateSeriesWithFeature and
 * PopulateCompWithFeature find the feature in a collection by its descriptor identifier and
 * rebuild a setting from the matching proxy. If no proxy matches, the target keeps its current
 * setting.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using JetBrains.Annotations;
using Newtonsoft.Json;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Model.SeriesColorSettings
{
	[JsonObject(MemberSerialization.OptIn)]
	public class SeriesColorsFeature : BelreVo.Platform.Application.ICS.Model.Documents.IChartingFeatureData {

		/// <summary>
		/// Maps each series name to the proxy of that series' own color setting.
		/// </summary>
		[JsonProperty("SeriesColorSettings")]
		private readonly IDictionary<string, SeriesColorSettingSerializationProxy> _seriesColorSettings = new Dictionary<string, SeriesColorSettingSerializationProxy>();
		
		/// <summary>
		/// Maps each series name to an inner map from comp position, as returned by GetComps, to
		/// that comp's proxy.
		/// </summary>
		[JsonProperty("CompColorSettings")]
		private readonly IDictionary<string, IDictionary<int, SeriesColorSettingSerializationProxy>> _compColorSettings = new Dictionary<string, IDictionary<int, SeriesColorSettingSerializationProxy>>();


		/// <summary>
		/// Parameterless constructor used when the feature is deserialized from JSON.
		/// </summary>
		[JsonConstructor]
		private SeriesColorsFeature() {
		}

		private SeriesColorsFeature([NotNull] ICS_Chart chart) {
			Contract.Requires(chart != null);

			_seriesColorSettings = new Dictionary<string, SeriesColorSettingSerializationProxy>();

			_compColorSettings = new Dictionary<string, IDictionary<int, SeriesColorSettingSerializationProxy>>();
			
			// Series that do not support the framework are left out. A later series with the same
			// name overwrites an earlier entry in both maps.
			foreach (var series in chart.SeriesObjects.Where(s => s.SupportsSeriesColoringFramework)) {
				_seriesColorSettings[series.Name] = series.ColorSetting.CreateSerializationProxy();

				_compColorSettings[series.Name] = new Dictionary<int, SeriesColorSettingSerializationProxy>();
				IList<ICS_CompSeries> comps = series.GetComps();

				// Keys follow list order; for example, three comps are stored under 0, 1 and 2, so
				// restoring depends on the comps keeping the same order.
				for (int i = 0; i < comps.Count; ++i) {
					_compColorSettings[series.Name][i] = comps[i].ColorSetting.CreateSerializationProxy();
				}
			}

		}

		public static void ExtractFeature([NotNull] Documents.ChartingFeatureCollection featureCollection, ICS_Chart chart)
		{
			Contract.Requires(null != chart);
			Contract.Requires(null != featureCollection);
			// The snapshot is taken at once and wrapped as a charting feature before it is added
			// to the collection.
			var feature = new BelreVo.Platform.Application.ICS.Model.Documents.ChartingFeature<SeriesColorsFeature>(new SeriesColorsFeature(chart));
			featureCollection.AddFeature(feature);
		}


		private static bool TryGetFeatureData<T>( [NotNull]BelreVo.Platform.Application.ICS.Model.Documents.ChartingFeatureCollection featureCollection, out T featureData ) where T : Documents.IChartingFeatureData 
		{
			Contract.Requires(null != featureCollection);
			featureData = default(T);

			Documents.ChartingFeature < T > feature;
			// The lookup always uses this class's descriptor identifier, whatever T is. When
			// nothing is found, featureData stays at its default and false is returned.
			if (featureCollection.TryGetFeature<T>(Descriptor.FeatureIdentifier, out feature))
			{
				featureData = feature.GetFeature();
				return true;
			}
			return false;

		}

		public static void PopulateCompWithFeature( [NotNull] BelreVo.Platform.Application.ICS.Model.Documents.ChartingFeatureCollection featureCollection, CompInfo compInfo, string seriesName, int compNum  )
		{
			Contract.Requires(null != featureCollection);
			Contract.Requires(null != compInfo);
			Contract.Requires(null != seriesName);

			SeriesColorsFeature seriesColorsFeatureData;
			IDictionary<int, SeriesColorSettingSerializationProxy> compColorSettingForSeries;
			SeriesColorSettingSerializationProxy setting;
			// The three lookups short-circuit, so a missing feature, series name or comp index
			// leaves compInfo unchanged.
			if ( TryGetFeatureData(featureCollection, out seriesColorsFeatureData) && seriesColorsFeatureData._compColorSettings.TryGetValue(seriesName, out compColorSettingForSeries) && compColorSettingForSeries.TryGetValue(compNum, out setting) )
			{
				compInfo.ColorSetting = setting.CreateSettingFromProxy();
			}
		}

		public static void PopulateSeriesWithFeature([NotNull] BelreVo.Platform.Application.ICS.Model.Documents.ChartingFeatureCollection featureCollection, ICS_Series series) {
			Contract.Requires(null != series);
			Contract.Requires(null != featureCollection);

			SeriesColorsFeature seriesColorsFeatureData;
			SeriesColorSettingSerializationProxy setting;
			// Support for the coloring framework is checked again at restore time, so a saved
			// setting is not applied to a series that no longer supports it.
			if (TryGetFeatureData(featureCollection, out seriesColorsFeatureData) && seriesColorsFeatureData._seriesColorSettings.TryGetValue(series.Name, out setting) && series.SupportsSeriesColoringFramework) {
				series.ColorSetting = setting.CreateSettingFromProxy();
			}
		} 

		/// <summary>
		/// Each access builds a new descriptor, and the explicit interface member below forwards to
		/// this one.
		/// </summary>
		public static Documents.ChartingFeatureDescriptor Descriptor => new Documents.ChartingFeatureDescriptor("SeriesColorsFeature", "Series-Level Color Options Support", 2013, 06, "A");
		BelreVo.Platform.Application.ICS.Model.Documents.ChartingFeatureDescriptor BelreVo.Platform.Application.ICS.Model.Documents.IChartingFeatureData.Descriptor => Descriptor;

	}
}
