/*
 * Keeps a chart's per-key decimal precision settings as an optional feature stored in a template.
 * Populate reads the feature from a feature collection onto a chart, and Extract writes the
 * chart's map back as a new feature. The two are meant to run as a pair around saving and loading.
 * An empty map is never stored, and a missing feature loads as an empty map, so an empty map
 * survives a round trip unchanged.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.Documents;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.ChartReport
{
	/// <summary>
	/// Represents the Chart Report data that maybe stored in template
	/// </summary>
	[JsonObject(MemberSerialization.OptIn)]
	internal class ChartReportFeature : IChartingFeatureData
	{
		static public ChartingFeatureDescriptor Descriptor
		{
			get
			{
				// A new descriptor is built on every call; its identifier string is the key that
				// Populate looks the feature up by.
				return new ChartingFeatureDescriptor(
					featureIdentifier: "ReportViewFeature",
					description: "stores the decimal data of chart's report view",
					releasedMajorVersion: 2013, releasedMinorVersion: 6, releasedLetterVersion: "A");
			}
		}

		ChartingFeatureDescriptor IChartingFeatureData.Descriptor
		{
			get { return Descriptor; }
		}

		[JsonProperty("DecimalPrecision")]
		public IDictionary<string, int> DecimalPrecision
		{
			get;
			set;
		}

		static public void Populate(ICS_Chart chart, ChartingFeatureCollection features)
		{
			Contract.Requires(chart != null);
			Contract.Requires(features != null);

			// A template without this feature gives null here, and the chart then gets an empty
			// map rather than null.
			var chartReportFeature = features.GetFeature<ChartReportFeature>(Descriptor.FeatureIdentifier);
			if ( chartReportFeature == null )
			{
				chart.DecimalPrecision = new Dictionary<string, int>();
			}
			else
			{
				// The feature's dictionary is assigned to the chart as is, with no copy made here.
				chart.DecimalPrecision = chartReportFeature.GetFeature().DecimalPrecision;
			}
		}

		static public void Extract(ICS_Chart chart, ChartingFeatureCollection features)
		{
			Contract.Requires(chart != null);
			Contract.Requires(features != null);

			// The null-conditional check skips both a null map and an empty one, so no feature is
			// added for either.
			if ( chart.DecimalPrecision?.Any() == true )
			{
				var chartReportFeature = new ChartReportFeature
				{
					DecimalPrecision = chart.DecimalPrecision
				};
				features.AddFeature(new ChartingFeature<ChartReportFeature>(chartReportFeature));
			}
		}
	}
}
