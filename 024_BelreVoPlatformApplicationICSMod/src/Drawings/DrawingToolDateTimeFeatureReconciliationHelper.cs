/*
 * Copies the dates of date-aware drawing tools into a charting feature when saving, and writes
 * them back onto matching tools after loading. Both public methods take drawing lists keyed by
 * primary series name, and the feature stores its entries under the same keys. On load, a stored
 * entry is applied only when its name matches the drawing's and every stored date equals the
 * tool's current date for that field.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
	public static class DrawingToolDateTimeFeatureReconciliationHelper
	{
		public static void DrawingToolDateTimeSerializationHelper(ChartingFeatureCollection chartingFeatureCollection, IDictionary<string, IList<BaseDrawingData>> drawingDataByIdentifer)
		{
			Contract.Requires(chartingFeatureCollection != null);
			Contract.Requires(drawingDataByIdentifer != null);

			// An empty dictionary leaves the feature collection untouched.
			if (!drawingDataByIdentifer.Keys.Any())
			{
				return;
			}

			// The feature is created or updated only when at least one drawing implements
			// IDateTimeAwareTool.
			if (drawingDataByIdentifer.Values.SelectMany(d => d).OfType<IDateTimeAwareTool>().Any())
			{
				
				var hasExisting = true;
				// An existing feature is reused, so new dates are added to what it already holds;
				// hasExisting later picks between replacing and adding.
				var feature = chartingFeatureCollection.GetFeature<DrawingToolDateTimeFeature>(DrawingToolDateTimeFeature.Descriptor.FeatureIdentifier);
				DrawingToolDateTimeFeature drawingToolsDateTimeFeature;
				if (feature == null)
				{
					hasExisting = false;
					drawingToolsDateTimeFeature = new DrawingToolDateTimeFeature();
				}
				else
				{
					drawingToolsDateTimeFeature = feature.GetFeature();
				}
				
				foreach (var primarySeriesName in drawingDataByIdentifer.Keys)
				{
					foreach (var drawingData in drawingDataByIdentifer[primarySeriesName])
					{
						var dateTimeAwareTool = drawingData as IDateTimeAwareTool;
						if (dateTimeAwareTool != null)
						{
							var dateTimePairs = dateTimeAwareTool.GetDateDataPointMapping().Select(dim => new DrawingToolDateFieldPair(dim.Key, dim.Value.Get()));
							// The drawing's Name is stored as the entry's series name, and the
							// load path uses it as its lookup key.
							var dateTimeInfo = new DrawingToolDateTimeInfo(drawingData.Name, dateTimeAwareTool.GetDateDataType(), dateTimePairs);
							drawingToolsDateTimeFeature.AddDrawingToolDates(primarySeriesName, dateTimeInfo);
						}
					}
				}
				
				// ReplaceFeature gets the fetched wrapper, whose inner feature was changed above;
				// a newly built feature is wrapped and added instead.
				if (hasExisting)
				{
					chartingFeatureCollection.ReplaceFeature(feature);
				}
				else
				{
					feature = new ChartingFeature<DrawingToolDateTimeFeature>(drawingToolsDateTimeFeature);
					chartingFeatureCollection.AddFeature(feature);
				}

			}
		}

		public static void DrawingToolDateTimeDeserializationHelper(ChartingFeatureCollection chartingFeatureCollection, IDictionary<string, IList<BaseDrawingData>> drawingDataByIdentifer)
		{
			Contract.Requires(chartingFeatureCollection != null);
			Contract.Requires(drawingDataByIdentifer != null);
			var feature = chartingFeatureCollection.GetFeature<DrawingToolDateTimeFeature>(DrawingToolDateTimeFeature.Descriptor.FeatureIdentifier);
			if (feature == null)
			{
				return;
			}
			var featureData = feature.GetFeature();
			foreach (var primarySeriesName in drawingDataByIdentifer.Keys)
			{
				// only deserialize if everything is there
				var dateMapping = featureData.GetDrawingToolDates(primarySeriesName);
				if ( dateMapping == null )
				{
					continue;
				}
				// Entries are grouped by drawing name, since several drawings can share one name.
				var mapping = new MultiDictionary<string, DrawingToolDateTimeInfo>();
				foreach (var dateTimeInfo in dateMapping)
				{
					mapping.Add(dateTimeInfo.SeriesName, dateTimeInfo);
				}

				foreach (var drawingData in drawingDataByIdentifer[primarySeriesName])
				{
					var dateTimeAwareTool = drawingData as IDateTimeAwareTool;
					if (dateTimeAwareTool != null)
					{
						foreach (var dt in mapping[drawingData.Name])
						{
							// Example: an entry holding Start and End matches only a tool whose
							// Start and End wrappers already hold those exact values.
							if (IsDateTimeAwareToolAssociatedWithDrawingToolDateTimeInfo(dateTimeAwareTool, dt))
							{
								dateTimeAwareTool.SetDateDataType(dt.DateDataType);
								var dateMappings = dt.GetDateTimes().ToDictionary(
									dt2 => dt2.DateTimeFieldName,
									dt2 => dt2.DateTimeValue);
								foreach (var dimMapping in dateTimeAwareTool.GetDateDataPointMapping())
								{
										// Set updates both the tool and the wrapper's cached
										// value; each field the tool exposes is looked up in the
										// stored entry, and a field the entry lacks makes the
										// indexer throw KeyNotFoundException.
										dimMapping.Value.Set(dateMappings[dimMapping.Key]);
									}
								}
							}
						}
					}
				}
		}

		/// <summary>
		/// Returns true only if every stored field exists in the tool's mapping with an equal
		/// DateTime; an entry with no dates matches any tool, and fields the tool has but the entry
		/// lacks are ignored.
		/// </summary>
		private static bool IsDateTimeAwareToolAssociatedWithDrawingToolDateTimeInfo(IDateTimeAwareTool dateTimeAwareTool, DrawingToolDateTimeInfo targetDateTimeInfo)
		{
			Contract.Requires(dateTimeAwareTool != null);
			Contract.Requires(targetDateTimeInfo != null);

			var fieldNameToDateTimeMapping = dateTimeAwareTool.GetDateDataPointMapping().ToDictionary(kvp => kvp.Key, kvp => kvp.Value.Get());

			foreach (var entry in targetDateTimeInfo.GetDateTimes())
			{
				var fieldName = entry.DateTimeFieldName;
				var comparisonDateTime = entry.DateTimeValue;

				DateTime value;
				if (!fieldNameToDateTimeMapping.TryGetValue(fieldName, out value))
				{
					return false;
				}

				if (value != comparisonDateTime)
				{
					return false;
				}
			}

			return true;
		}
	}
}
