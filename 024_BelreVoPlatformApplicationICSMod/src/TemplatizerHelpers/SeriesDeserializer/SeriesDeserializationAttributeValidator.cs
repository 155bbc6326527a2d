using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using log4net;

namespace BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers.SeriesDeserializer
{
	/// <summary>
	/// Performs a series of checks to determine whether or not a series should be deserialized.
	/// This class specifically contains logic to fail chart deserialization if either a ticker 
	/// or an expression is missing from the series definition.
	/// 
	/// There are various time series that we do not want to deserialize if they do not have a ticker expression.
	/// Other series such as REGULAR data are nonstandard and thus do not contain a ticker (that being a risk probability model)
	/// </summary>
	internal static class SeriesDeserializationAttributeValidator
	{
		private static readonly ILog Log = LogManager.GetLogger(typeof(SeriesDeserializationAttributeValidator));

		/// <summary>
		/// Returns true if the attributes collection is valid for deserialization.
		///
		/// Five cases exist:
		/// All data sources with common names (the standard ones like actual data, preliminary, revised, etc, have tickers)
		/// A few nonstandard data sources (regular data classes) do not have tickers, but they have VariableMappings
		/// The classic data source offenders - incomplete:, cumulative: will not have an expression AND will not have a children array
		/// Yield Curve data sources will not have a children array
		/// Old series types did not have significant children, but manufactured children in the CreatePlot function
		/// </summary>
		public static bool AreAttributesValid(BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Series series,
											  IEnumerable<string> attributes, ICS_Chart chart)
		{
			Contract.Requires(series != null);
			Contract.Requires(attributes != null);
			Contract.Requires(chart != null);

			// Only non-annotation series with no children are checked; any series with children
			// always passes.
			if (!series.ChildIds.Any() && !TemplatizerUtils.IsAnnotation(series.Name))
            {
                // This matches the attribute whose string starts with "AnnotationMode", so an
                // attribute carrying a value is found as well.
                var annotationMode = attributes.Where(attribute => attribute != null && attribute.StartsWith("AnnotationMode", StringComparison.Ordinal)).FirstOrDefault();
                // With no AnnotationMode attribute the childless series is rejected; it is kept
                // only when the attribute exists with a value other than "0".
                bool isAnnotationMode = true;

                if (annotationMode != null)
                {
                    string name, value;
                    General.Globals.SplitAttribute(annotationMode, out name, out value);
                    isAnnotationMode = value == null || value.Equals("0", StringComparison.Ordinal);
                }

                if (isAnnotationMode)
                {
                    Log.WarnFormat("Chart {0} contains a Series {1} that does not have any children.",
                        chart.ChartDocumentInfo.GuiFilePathInfo, series.Name);
                    return false;
                }
			}
			return true;
		}
	}
}
