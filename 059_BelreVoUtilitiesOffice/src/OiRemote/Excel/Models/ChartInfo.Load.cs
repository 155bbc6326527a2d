using BelreVo.Utilities.Office.OiRemote.Excel.Serialization;
using BelreVo.Utilities.Office.OiRemote.Excel.Styles;
using Newtonsoft.Json;
using System.Runtime.Serialization;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
	/// <inheritdoc cref="IWorkbookObject"/>
	[DataContract]
	public partial class ChartInfo : IWorkbookObject
	{
		/// <inheritdoc/>
		[DataMember]
		[JsonProperty(DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate)]
		public string Name { get; set; }

		/// <inheritdoc/>
		[DataMember]
		public int? ObjectId { get; set; }

		/// <inheritdoc/>
		[DataMember]
		public RectangleInfo Bounds { get; set; }

		/// <summary>
		/// Gets information of the area of the chart.
		/// </summary>
		[DataMember]
		public ChartAreaInfo ChartArea { get; set; }

		/// <summary>
		/// Gets information of the area of the chart which contains the data.
		/// </summary>
		[DataMember]
		public PlotAreaInfo PlotArea { get; set; }

		/// <summary>
		/// Category label level of the chart.
		/// </summary>
		[DataMember]
		public int? CategoryLabelLevel { get; set; }

		/// <summary>
		/// Series name level of the chart.
		/// </summary>
		[DataMember]
		public int? SeriesNameLevel { get; set; }

		/// <summary>
		/// Indicates whether all field buttons are shown on the chart.
		/// </summary>
		[DataMember]
		public bool? ShowAllFieldButtons { get; set; }

		/// <summary>
		/// Indicates whether data labels are shown when the value is over the axis maximum.
		/// </summary>
		[DataMember]
		public bool? ShowDataLabelsOverMaximum { get; set; }

		/// <summary>
		/// Reads the chart settings from a spreadsheet chart object.
		/// </summary>
		internal void Load(dynamic chart)
		{
			// Each setting is read on its own through TryRead, so a value the chart cannot supply
			// leaves only that property unset (null) and the others still load.
			ChartStyleReader.TryRead(() => (int)chart.CategoryLabelLevel, v => CategoryLabelLevel = v);
			ChartStyleReader.TryRead(() => (int)chart.SeriesNameLevel, v => SeriesNameLevel = v);
			// Read as dynamic rather than cast to bool, so the value is converted only on
			// assignment to the nullable property.
			ChartStyleReader.TryRead<dynamic>(() => chart.ShowAllFieldButtons, v => ShowAllFieldButtons = v);
			ChartStyleReader.TryRead(() => (bool)chart.ShowDataLabelsOverMaximum, v => ShowDataLabelsOverMaximum = v);
			// The whole plot area is built inside one TryRead, so a failure reading its fill or
			// line leaves PlotArea unset instead of half filled.
			ChartStyleReader.TryRead(() =>
			{
				var plotArea = new PlotAreaInfo
				{
					Fill = ChartStyleReader.ReadFill(chart.PlotArea.Format.Fill),
					Line = ChartStyleReader.ReadLine(chart.PlotArea.Format.Line),
				};
				// Each inner bound is read separately, so one unreadable bound stays unset without
				// discarding the fill, line or other bounds.
				ChartStyleReader.TryRead<dynamic>(() => chart.PlotArea.InsideLeft, v => plotArea.InsideLeft = v);
				ChartStyleReader.TryRead<dynamic>(() => chart.PlotArea.InsideTop, v => plotArea.InsideTop = v);
				ChartStyleReader.TryRead<dynamic>(() => chart.PlotArea.InsideWidth, v => plotArea.InsideWidth = v);
				ChartStyleReader.TryRead<dynamic>(() => chart.PlotArea.InsideHeight, v => plotArea.InsideHeight = v);
				return plotArea;
			}, v => PlotArea = v);
		}
	}
}
