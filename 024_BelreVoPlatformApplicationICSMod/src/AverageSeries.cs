using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Text;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects;
using BelreVo.Interop.WelleDor;

namespace BelreVo.Platform.Application.ICS.Model
{
	/// <summary>
	/// Represents a <see cref="SeriesDrawingSeries">series drawing</see> that calculates the average line for a given parent series and has confidence bands
	/// associated with it.
	/// </summary>
	public class AverageSeries : SeriesDrawingSeries
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="AverageSeries"/> class.
		/// </summary>
		/// <param name="state">The state.</param>
		/// <param name="drawingData">The drawing data.</param>
		/// <param name="parentSeries">The parent series.</param>
		public AverageSeries(ICS_State state, SeriesDrawingData drawingData, ICS_Series parentSeries)
			: base(state, drawingData, parentSeries, InternalDrawStyle)
		{
			// The drawing data carries this series' name so later lookups by name, such as
			// SetChildren in SeriesBasedPostAdd, resolve to this object.
			DrawingData.Name = Name;

			// Turn off data labels and some other irrelevant properties
			var stats = new List<string>
			{
				"InLegend=False",
				string.Format("DrawStyle={0}", InternalDrawStyle.GetFdsChartDrawStyleCastedToIntToString()),
				"AdjustAxes=True",
				"SysPickable=False",
				"RegressionOrder=0",
				"RegressionFormulaInterceptsMin=True",
				"RegressionFormulaY=",
				"RegressionStdDevBands=3",
				"SeriesEnableAlternateFGPen=True"
			};
			// These attributes are applied once at construction. RegressionOrder=0 gives a flat
			// line at the mean, and RegressionStdDevBands=3 asks for three deviation bands around
			// it.
			ObjectAttributes.SetUserAttributes(stats);

			var parentSeriesDataSource = parentSeries.GetDefaultPrimaryDataSource();
			// The method name stays as declared; the value 2 is passed through unchanged and the
			// parent's default primary data source becomes that child.
			SetChildForDrawingToolsOnlyBecauseThisIsATerribleHack(2, parentSeriesDataSource);
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="AverageSeries"/> class.
		/// </summary>
		/// <param name="state">The state of the ICS.</param>
		/// <param name="dataGroup">The data to draw.</param>
		/// <param name="seriesId">The series id.</param>
		/// <param name="seriesName">The series name or display name.</param>
		/// <param name="daAttrs">The data attributes.</param>
		/// <param name="label">The series label.</param>
		/// <param name="drawingData">The drawing data.</param>
		/// <param name="xAxis">The x axis.</param>
		public AverageSeries(
			ICS_State state,
			IDataGroup dataGroup,
			string seriesId,
			string seriesName,
			IList<string> daAttrs,
			string label,
			SeriesDrawingData drawingData,
			IXAxis xAxis)
			: base(state, drawingData, dataGroup, seriesId, seriesName, daAttrs, label, InternalDrawStyle, xAxis)
		{ }

		/// <summary>
		/// The single name of the drawing. <see cref="SingleToolName"/>
		/// </summary>
		public override string SingleToolName
		{
			get
			{
				// The name is a constant, so the non-null contract always holds.
				Contract.Ensures(Contract.Result<string>() != null);

				const string toolString = "Average";

				return toolString;
			}
		}

		/// <summary>
		/// The name of the drawing. <see cref="PluralToolName"/>
		/// </summary>
		public override string PluralToolName
		{
			get
			{
				// The name is a constant, so the non-null contract always holds.
				Contract.Ensures(Contract.Result<string>() != null);

				const string toolString = "Averages";

				return toolString;
			}
		}

		/// <summary>
		/// Gets a value indicating whether this instance is a ticker based tool.
		/// </summary>
		/// <value>
		///   <c>true</c> if this instance is a ticker based tool; otherwise, <c>false</c>.
		/// </value>
		public override bool IsTickerBasedTool() { return false; }

		/// <summary>
		/// Gets the type of the drawing. <see cref="SeriesDrawingToolType"/>
		/// </summary>
		/// <returns>The Drawing Type</returns>
		public override SeriesDrawingToolType SeriesBasedToolType() { return SeriesDrawingToolType.SingleSeriesTool; }

		/// <summary>
		/// Called after a tool has been added.
		/// </summary>
		protected override void SeriesBasedPostAdd()
		{
			// SeriesBasedPostAdd reads the parent's data sources, so it must run only after a
			// parent series has been set.
			Contract.Requires(ParentSeries != null, "Average Series has no parent series!");

			var parentSeriesDataSource = ParentSeries.GetDefaultPrimaryDataSource();

			// The attribute order is fixed: an empty scope entry meaning the whole series, then
			// the X source name, then the Y source name.
			IList<string> attributes = new List<string>
			{
				//Applies to the entire series
				string.Empty,
				//X data source:
				parentSeriesDataSource.X.Name,
				//Y data source:
				parentSeriesDataSource.Y.Name
			};

			//Set the child to refrence the x and y data from the chart.
			_state.GetChart().SetChildren(Name, attributes, 0);

			// The tooltip is refreshed only after the children are linked, so it can refer to the
			// parent's data.
			UpdateTooltip(false);
		}

		/// <summary>
		/// Generates the tooltip text.
		/// </summary>
		/// <returns>The tool tip text</returns>
		protected override string GenerateTooltipText()
		{
			Contract.Ensures(Contract.Result<string>() != null);

			string tooltipText;
			// With no parent series there is nothing to label, so the tooltip is empty rather than
			// null, as the contract requires.
			if (ParentSeries == null)
				tooltipText = string.Empty;
			else
			{
				var tooltipBuilder = new StringBuilder("(");
				// SingleOrDefault throws if more than one option has this id. When none is found,
				// the plain average text is used.
				var hraOption =
				   DrawingData.GetConfigurationOptions().Where(
					  opt => opt.Descriptor.Id == DrawingToolConfigConstants.SupportsHarmonicAverage).SingleOrDefault();
				// The value is compared boxed with Equals(true), so only a boolean true selects
				// the harmonic text. Null, false or any other type falls back to the plain
				// average.
				if (hraOption != null && hraOption.Value.Equals(true))
				{
					// The prefix and the opening of the FDSLabel tag are written in one append.
					// The parent name is placed inside the object attribute, and the next append
					// closes it.
					tooltipBuilder.Append("HAVG)<FDSProperty name=\"FDSLabel\" object=\"");
					tooltipBuilder.Append(ParentSeries.Name);
					tooltipBuilder.Append("\">\nHarmonic Average: <FDSRegressionFormula>");
				}
				else
				{
					tooltipBuilder.Append("AVG)<FDSProperty name=\"FDSLabel\" object=\"");
					tooltipBuilder.Append(ParentSeries.Name);
					tooltipBuilder.Append("\">\nAverage: <FDSRegressionFormula>");
				}
				tooltipText = tooltipBuilder.ToString();
			}

			return tooltipText;
		}

		/// <summary>
		/// The internal draw style.
		/// </summary>
		private static readonly IcsDrawStyle InternalDrawStyle = new IcsDrawStyle(
		   LineDrawStyleCategory.Instance,
		   DrawStyle.FC_DRAW_LINE);

		/// <summary>
		/// Used for standard deviation bands <see cref="Option.TEXT"/>
		/// </summary>
		public static readonly string StandardDeviationLabelsFormula = "<FDSIf  COND=\"<FDSMath OP=\"EQ\" L=\"<FDSIndex>\" R=\"0\">\" " +
			"TRUE=\"AVG:  <FDSProperty value=\"<FDSMath OP=\"ADD\" L=\"<FDSProperty  NAME=\"FDSAverageY\" DIMENSION=\"0\">\" " +
			"R=\"<FDSMath OP=\"MUL\" L=\"<FDSProperty  NAME=\"FDSIndex\">\" R=\"<FDSProperty NAME=\"FDSStdDevY\"  DIMENSION=\"0\">\">\">\" " +
			"type=\"FLOAT\" format=\"#.2F\">\" " +
			" FALSE=\"<FDSProperty value=\"<FDSMath OP=\"ADD\" L=\"<FDSProperty  NAME=\"FDSAverageY\" DIMENSION=\"0\">\" " +
			"R=\"<FDSMath OP=\"MUL\" L=\"<FDSProperty  NAME=\"FDSIndex\">\" " +
			"R=\"<FDSProperty NAME=\"FDSStdDevY\"  DIMENSION=\"0\">\">\">\" " +
			"type=\"FLOAT\" format=\"#.2F\">\">";

		/// <summary>
		/// Used for standard deviation bands <see cref="Option.TEXT"/>
		/// </summary>
		public static readonly string HarmonicAverageLabelsFormula = "<FDSIf COND=\"<FDSMath OP=\"EQ\" L=\"<FDSIndex>\" R=\"0\">\" TRUE=\"H AVG:  <FDSRegressionFormula>\" " +
					"FALSE=\"<FDSProperty TYPE=\"FLOAT\" FORMAT=\"#.2F\" " +
					"VALUE=\"<FDSMath OP=\"ADD\" L=\"<FDSRegressionFormula>\" R=\"<FDSMath OP=\"MUL\" L=\"<FDSIndex>\" R=\"<FDSProperty " +
					"NAME=\"FDSStdDevFromTrend\" DIMENSION=\"0\">\">\">\">\">";
	}
}
