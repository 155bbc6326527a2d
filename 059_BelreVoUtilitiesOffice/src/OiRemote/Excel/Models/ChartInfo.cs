/*
 * Builds a JSON-serialisable snapshot of an Excel chart from a late-bound chart object, so callers
 * can describe a chart without holding the interop object. The constructor reads each chart
 * property through ChartStyleReader.TryRead, passing a getter lambda and a setter lambda that
 * stores the result on this object. The ChartDetailLevel decides the scope: Summary reads the
 * style, identity, name, type, title, position and series. Full also reads the legend, plotting
 * options, chart and plot areas, axes and chart groups. Properties that are never read stay null.
 */
using System;
using System.Collections.Generic;
using Microsoft.Office.Interop.Excel;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using BelreVo.Utilities.Office.OiRemote.Charting;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
	public partial class ChartInfo : IWorkbookObject
	{
		/// <summary>
		/// Fixed discriminator written under "type"; it has no setter, so deserialisation cannot
		/// change it.
		/// </summary>
		[JsonProperty("type")]
		public string Type => "Chart";

		[JsonProperty("id")]
		public int? Id { get; set; }

		[JsonProperty("index")]
		public int? Index { get; set; }

		[JsonProperty("sheetRef")]
		public SheetRef SheetRef { get; set; }

		[JsonProperty("slideId")]
		public string SlideId { get; set; }

		[JsonProperty("position")]
		public ShapePosition Position { get; set; }

		[JsonProperty("name")]
		public string Name { get; set; }

		/// <summary>
		/// This nullable form is what goes to JSON, with StringEnumConverter writing the enum name;
		/// the explicit JsonProperty attribute lets Newtonsoft serialise it even though it is
		/// internal.
		/// </summary>
		[JsonProperty("chartType")]
		[JsonConverter(typeof(StringEnumConverter))]
		internal ExtendedXlChartType? ChartTypeNullable { get; set; }
		/// <summary>
		/// Non-null view for code: when nothing was read, the getter returns
		/// default(ExtendedXlChartType), the enum member whose value is 0.
		/// </summary>
		[JsonIgnore]
		public ExtendedXlChartType ChartType
		{
			get { return ChartTypeNullable.GetValueOrDefault(); }
			set { ChartTypeNullable = value; }
		}

		[JsonProperty("chartStyle")]
		public int? ChartStyle { get; set; }

		[JsonProperty("chartColorIndex")]
		public int? ChartColorIndex { get; set; }

		[JsonProperty("title")]
		public ChartTitleInfo Title { get; set; }

		[JsonProperty("legend")]
		public ChartLegendInfo Legend { get; set; }

		[JsonProperty("plotBy")]
		[JsonConverter(typeof(StringEnumConverter))]
		public XlRowCol? PlotBy { get; set; }

		[JsonProperty("displayBlanksAs")]
		[JsonConverter(typeof(StringEnumConverter))]
		public XlDisplayBlanksAs? DisplayBlanksAs { get; set; }

		[JsonProperty("plotVisibleOnly")]
		public bool? PlotVisibleOnly { get; set; }

		[JsonProperty("hasDataTable")]
		public bool? HasDataTable { get; set; }

		[JsonProperty("categoryLabelLevel")]
		public int? CategoryLabelLevel { get; set; }

		[JsonProperty("seriesNameLevel")]
		public int? SeriesNameLevel { get; set; }

		[JsonProperty("showAllFieldButtons")]
		public bool? ShowAllFieldButtons { get; set; }

		[JsonProperty("showAxisFieldButtons")]
		public bool? ShowAxisFieldButtons { get; set; }

		[JsonProperty("showDataLabelsOverMaximum")]
		public bool? ShowDataLabelsOverMaximum { get; set; }

		[JsonProperty("showLegendFieldButtons")]
		public bool? ShowLegendFieldButtons { get; set; }

		[JsonProperty("showReportFilterFieldButtons")]
		public bool? ShowReportFilterFieldButtons { get; set; }

		[JsonProperty("showValueFieldButtons")]
		public bool? ShowValueFieldButtons { get; set; }

		[JsonProperty("chartArea")]
		public ChartAreaInfo ChartArea { get; set; }

		[JsonProperty("plotArea")]
		public PlotAreaInfo PlotArea { get; set; }

		[JsonProperty("axes")]
		public List<ChartAxisInfo> Axes { get; set; }

		[JsonProperty("series")]
		public List<ChartSeriesInfo> Series { get; set; }

		[JsonProperty("chartGroups")]
		public List<ChartGroupInfo> ChartGroups { get; set; }

		public ChartInfo()
		{

		}

		/// <summary>
		/// The chart is dynamic, so member access is bound at run time. The sheetRef is stored
		/// unchanged, and detail picks Summary or Full scope.
		/// </summary>
		public ChartInfo(dynamic chart, SheetRef sheetRef = null, ChartDetailLevel detail = ChartDetailLevel.Summary)
		{
			bool isFull = (detail == ChartDetailLevel.Full);
			bool isExcel = false;

			ChartStyleReader.TryRead(() => chart.ChartStyle, v => ChartStyle = v);

			// Id and Index are filled only when the chart sits in a ChartObject; otherwise both
			// stay null.
			if (chart.Parent is ChartObject)
			{
				ChartObject chartObject = chart.Parent;
				Id = chartObject.ShapeRange.ID;
				// Excel's ChartObject.Index is 1-based and is stored here 0-based, so an Excel
				// index of 3 becomes 2.
				Index = chartObject.Index - 1;
			}

			Name = chart.Name;
			// The chart type returned by the interop library is mapped into the extended enum
			// before it is stored.
			ChartType = ExtendedXlChartTypeExtensions.FromPia(chart.ChartType);

			SheetRef = sheetRef;

			// The title is read at both detail levels, before the Full-only block.
			ChartStyleReader.TryRead<ChartTitleInfo>(() => chart.ChartTitle, v => Title = v);
			if (isFull)
			{
				// The chart's ChartColor value is stored as ChartColorIndex.
				ChartStyleReader.TryRead<int>(() => chart.ChartColor, v => ChartColorIndex = v);
				ChartStyleReader.TryRead<ChartLegendInfo>(() => chart.Legend, v => Legend = v);
				ChartStyleReader.TryRead<XlRowCol>(() => chart.PlotBy, v => PlotBy = v);
				ChartStyleReader.TryRead<XlDisplayBlanksAs>(() => chart.DisplayBlanksAs, v => DisplayBlanksAs = v);
				ChartStyleReader.TryRead(() => chart.PlotVisibleOnly, v => PlotVisibleOnly = v);
				ChartStyleReader.TryRead(() => chart.HasDataTable, v => HasDataTable = v);
				ChartStyleReader.TryRead<int>(() => chart.CategoryLabelLevel, v => CategoryLabelLevel = v);
				ChartStyleReader.TryRead<int>(() => chart.SeriesNameLevel, v => SeriesNameLevel = v);
				ChartStyleReader.TryRead(() => chart.ShowAllFieldButtons, v => ShowAllFieldButtons = v);
				ChartStyleReader.TryRead<bool>(() => chart.ShowAxisFieldButtons, v => ShowAxisFieldButtons = v);
			}

			if (isFull)
			{
				// Chart and plot area formatting are Full-only and are read through the same
				// getter and setter pattern.
				ChartStyleReader.TryRead<ChartAreaInfo>(() => chart.ChartArea, v => ChartArea = v);
				ChartStyleReader.TryRead<PlotAreaInfo>(() => chart.PlotArea, v => PlotArea = v);
			}

			ChartStyleReader.TryRead<ShapePosition>(() => chart.Position, v => Position = v);

			// Any exception while collecting series replaces the whole list with an empty one, so
			// Series is never null once the constructor returns.
			try
			{
				List<ChartSeriesInfo> ss = new List<ChartSeriesInfo>();
				// Called with no arguments; the type test below covers the case where a single
				// Series object comes back instead of an enumerable collection.
				dynamic seriesCollection = chart.SeriesCollection();
				int ordinal = 0;
				if (seriesCollection is Microsoft.Office.Interop.Excel.Series)
				{
					// A lone series gets ordinal 0, just like the first item of a collection.
					ss.Add(new ChartSeriesInfo(seriesCollection, ordinal, detail));
				}
				else
				{
					foreach (var series in seriesCollection)
					{
						// Ordinals count up from 0 in enumeration order, so three series get 0, 1
						// and 2.
						ss.Add(new ChartSeriesInfo(series, ordinal++, detail));
					}
				}

				Series = ss;
			}
			catch (Exception)
			{
				Series = new List<ChartSeriesInfo>();
			}

			// Summary construction ends here, leaving Axes and ChartGroups null.
			if (!isFull)
				return;


			List<ChartAxisInfo> axes = new List<ChartAxisInfo>();
			// Tries every pairing of three axis types with two axis groups, which is six lookups.
			// Any pairing whose lookup or reading throws is skipped by the catch below, so Axes
			// holds between 0 and 6 entries.
			foreach (var axisType in new[]{ XlAxisType.xlCategory, XlAxisType.xlValue, XlAxisType.xlSeriesAxis})
			{
				foreach (var axisGroup in new[] { XlAxisGroup.xlPrimary, XlAxisGroup.xlSecondary})
				{
					try
					{
						// The dynamic result is cast to the interop Axis, so the property reads
						// that follow are statically typed.
						Axis axis = (Axis)chart.Axes(axisType, axisGroup);
						ChartAxisInfo axisInfo = new ChartAxisInfo { AxisType = axisType, AxisGroup = axisGroup };
						ChartStyleReader.TryRead(() => axis.HasMajorGridlines, v => axisInfo.HasMajorGridlines = v);
						ChartStyleReader.TryRead(() => axis.HasMinorGridlines, v => { });
						ChartStyleReader.TryRead(() => axis.HasTitle, v => axisInfo.HasTitle = v);
						ChartStyleReader.TryRead(() => axis.MajorTickMark, v => axisInfo.MajorTickMark = v);
						ChartStyleReader.TryRead(() => axis.MinorTickMark, v => axisInfo.MinorTickMark = v);
						ChartStyleReader.TryRead(() => axis.MajorUnit, v => axisInfo.MajorUnit = v);
						ChartStyleReader.TryRead(() => axis.MinorUnit, v => axisInfo.MinorUnit = v);
						ChartStyleReader.TryRead(() => axis.MinimumScale, v => axisInfo.MinimumScale = v);
						ChartStyleReader.TryRead(() => axis.MaximumScale, v => axisInfo.MaximumScale = v);
						ChartStyleReader.TryRead(() => axis.ReversePlotOrder, v => axisInfo.ReversePlotOrder = v);
						ChartStyleReader.TryRead(() => axis.HasMajorGridlines, v => axisInfo.HasMajorGridlines = v);
						ChartStyleReader.TryRead(() => axis.HasMinorGridlines, v => axisInfo.HasMinorGridlines = v);
						ChartStyleReader.TryRead(() => axis.MajorTickMark, v => axisInfo.MajorTickMark = v);
						ChartStyleReader.TryRead(() => axis.MinorTickMark, v => axisInfo.MinorTickMark = v);
						ChartStyleReader.TryRead(() => axis.TickLabelPosition, v => axisInfo.TickLabelPosition = v);
						ChartStyleReader.TryRead(() => axis.Crosses, v => axisInfo.Crosses = v);
						ChartStyleReader.TryRead(() => axis.CrossesAt, v => axisInfo.CrossesAt = v);
						// Scale type and display-unit settings are read only for value axes.
						if (axisType == XlAxisType.xlValue)
						{
							ChartStyleReader.TryRead(() => axis.ScaleType, v => axisInfo.ScaleType = v);
							ChartStyleReader.TryRead(() => axis.DisplayUnit, v => axisInfo.DisplayUnit = v);
							ChartStyleReader.TryRead(() => axis.HasDisplayUnitLabel, v => axisInfo.HasDisplayUnitLabel = v);
						}
						// Category type, label and tick spacing, and base unit are read only for
						// category axes.
						if (axisType == XlAxisType.xlCategory)
						{
							ChartStyleReader.TryRead(() => axis.CategoryType, v => axisInfo.CategoryType = v);
							ChartStyleReader.TryRead(() => axis.TickLabelSpacing, v => axisInfo.TickLabelSpacing = v);
							ChartStyleReader.TryRead(() => axis.TickMarkSpacing, v => axisInfo.TickMarkSpacing = v);
							ChartStyleReader.TryRead(() => axis.BaseUnit, v => axisInfo.BaseUnit = v);
							ChartStyleReader.TryRead(() => axis.HasMajorGridlines, v => axisInfo.HasMajorGridlines = v);
						}

						if (isFull)
						{
							// Casting the dynamic sub-objects to object makes the ReadFont and
							// ReadLine calls bind at compile time instead of being dispatched
							// dynamically.
							ChartStyleReader.TryRead(() => ChartStyleReader.ReadFont((object)axis.TickLabels.Font), v =>  axisInfo.TickLabelFont = v);
							ChartStyleReader.TryRead(() => ChartStyleReader.ReadLine((object)axis.Border), v =>  axisInfo.AxisLine = v);
							ChartStyleReader.TryRead(() => ChartStyleReader.ReadLine((object)axis.MajorGridlines.Border), v =>  axisInfo.MajorGridLine = v);
							ChartStyleReader.TryRead(() => ChartStyleReader.ReadLine((object)axis.MinorGridlines.Border), v =>  axisInfo.MinorGridLine = v);
						}

						// An axis is added only once every read above has been attempted without
						// an exception escaping to the catch.
						axes.Add(axisInfo);
					}
					catch (Exception)
					{
						//skip this axis
					}
				}
			}

			Axes = axes;

			if (isFull)
			{
				List<ChartGroupInfo> groupsList = new List<ChartGroupInfo>();
				// Enumerating the chart groups is wrapped as a TryRead getter whose bool result is
				// thrown away. The list is filled as a side effect, so any groups added before a
				// failure stay in it.
				ChartStyleReader.TryRead<bool>(() =>
				{
					foreach (var group in chart.ChartGroups())
					{
						groupsList.Add(new ChartGroupInfo(group));
					}
					return true;
				}, v => { });
				// ChartGroups stays null rather than empty when no group was collected.
				if (groupsList.Count > 0)
				{
					ChartGroups = groupsList;
				}
			}
		}
	}
}
