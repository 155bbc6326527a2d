/*
 * Turns a template series whose name marks it as an annotation into custom annotation metadata
 * that holds the series name, the ids of its chart-data children and its attributes.
 * TryDeserializeCustomAnnotations checks the series, gathers its attributes through
 * SeriesStateGatherer using the variable map and the new-chart and prototype flags, then finds the
 * children through the chart-to-series data map. DeserializeCustomAnnotations wraps that call and
 * throws instead of returning false.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers.SeriesDeserializer;

namespace BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers.CustomAnnotationMetadataDeserializer
{
	internal sealed class AlvatecChartTemplateCustomAnnotationDeserializer : ICustomAnnotationMetadataDeserializer<Series>
	{
		private readonly IDictionary<string, IcsVariable> _variableMap;
		/// <summary>
		/// Used only to find the chart-data children of the series being deserialized.
		/// </summary>
		private readonly FdsChartToIcsSeriesDataMap _alvatecChartToIcsSeriesDataMap;
		private readonly bool _chartIsNew;
		private readonly bool _isPrototypeTemplate;

		public AlvatecChartTemplateCustomAnnotationDeserializer(IDictionary<string, IcsVariable> variableMap,
			FdsChartToIcsSeriesDataMap alvatecChartToIcsSeriesDataMap, bool chartIsNew, bool isPrototypeTemplate)
		{
			_variableMap = variableMap;
			_alvatecChartToIcsSeriesDataMap = alvatecChartToIcsSeriesDataMap;
			_chartIsNew = chartIsNew;
			_isPrototypeTemplate = isPrototypeTemplate;
		}

		/// <summary>
		/// Throws FormatException whenever the Try form fails, including for series that are not
		/// annotations.
		/// </summary>
		public CustomAnnotationMetadata DeserializeCustomAnnotations(Series input)
		{
			// Guard Clause
			return TryDeserializeCustomAnnotations(input, out var output) ? output : throw new FormatException("Could not deserialize custom annotation metadata");
		}

		public bool TryDeserializeCustomAnnotations(Series input, out CustomAnnotationMetadata customAnnotations)
		{
			// Guard Clause
			if (!SanityCheck(input) || !TemplatizerUtils.IsAnnotation(input.Name))
			{
				// Non-annotation series are rejected here.
				return Fail(out customAnnotations);
			}

			var state = new SeriesStateGatherer(input, _variableMap, _chartIsNew, _isPrototypeTemplate);
			// Application attributes come first, then user attributes, and Attrs keeps that order.
			var attributes = state.ApplicationAttributes.Concat(state.UserAttributes);

			var deserializedCustomAnnotations = DeserializeAnnotation(_alvatecChartToIcsSeriesDataMap, input, attributes);
			if (deserializedCustomAnnotations != null)
			{
				customAnnotations = deserializedCustomAnnotations;
				return true;
			}
			// Reached only when the data map has no children entry for the series.
			customAnnotations = null;
			return false;
		}

		public override string ToString()
		{
			var converterToString = "Custom Annotation Metadata Deserializer";
			Contract.Ensures(converterToString != null, "Contract.Result<string>() != null");
			return converterToString;
		}

		private static bool Fail(out CustomAnnotationMetadata customAnnotations)
		{
			customAnnotations = null;
			return false;
		}

		/// <summary>
		/// The same four non-null checks are used by the series deserializer.
		/// </summary>
		private static bool SanityCheck(Series series)
		{
			// Do not allow names or attributes to be null
			return series != null
				&& series.Name != null
				&& series.Attributes != null
				&& series.ChildIds != null;
		}

		private static CustomAnnotationMetadata DeserializeAnnotation(FdsChartToIcsSeriesDataMap alvatecChartToIcsSeriesDataMap, Series series, IEnumerable<string> attributes)
		{
			// A series with no entry in the map yields null, which makes the Try method return
			// false.
			if (alvatecChartToIcsSeriesDataMap.TryGetAllFdsChartDataChildrenFromFdsChartSeries(series, out var chartDatas))
			{
				IList<string> seriesChildrenIds = chartDatas.Select(seriesChild => seriesChild.Id).ToList();
				return new CustomAnnotationMetadata{Name = series.Name, Children = seriesChildrenIds, Attrs = attributes.ToList()};
			}
			return null;
		}
	}
}
