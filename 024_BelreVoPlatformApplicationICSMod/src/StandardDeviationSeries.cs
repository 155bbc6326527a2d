/*
 * Implements the "AVG + STD" series drawing tool: a regression-style series tied to one parent
 * series, drawn with standard-deviation bands. The first constructor builds it from a parent
 * series, setting its chart attributes, data link and axis. The second builds it from a data group
 * and stored attributes. After the series is added, SeriesBasedPostAdd wires the parent's X and Y
 * data in as children and writes the tooltip, whose text names the parent and says whether
 * harmonic averaging is selected.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Platform.Application.ICS.Core.Logging;

using DrawStyle = BelreVo.Interop.WelleDor.DrawStyle;
using ChildFlags = BelreVo.Interop.WelleDorUnicode.ChildFlags;
using ArrayList = System.Collections.ArrayList;

namespace BelreVo.Platform.Application.ICS.Model
{
    public class StandardDeviationSeries : SeriesDrawingSeries
    {
        /// <summary>
        /// InternalDrawStyle is a static readonly field, so it is already initialized when this
        /// constructor passes it to the base constructor.
        /// </summary>
        public StandardDeviationSeries(ICS_State state,
            SeriesDrawingData drawingData, 
            ICS_Series parentSeries)
            : base(state, drawingData, parentSeries, InternalDrawStyle)
        {
            // The drawing data takes the series name, so the two share one identifier.
            DrawingData.Name = Name;
            // The DrawStyle entry is the integer value of FC_DRAW_REGRESSION, matching the draw
            // style given to the base constructor; RegressionStdDevBands=3 and
            // RegressionStdDevMirror=True configure the band lines.
            var attributeList = new List<string> 
                                { "InLegend=False",
                                  "DrawStyle=" + (int)DrawStyle.FC_DRAW_REGRESSION,
                                  "AdjustAxes=True",
                                  "SysPickable=False",
                                  "RegressionFormulaInterceptsMin=True",
                                  "RegressionOrder=0",
                                  "RegressionStdDevMirror=True",
                                  "RegressionFormulaY=",
                                  "RegressionStdDevBands=3",
                                  "SeriesEnableAlternateFGPen=True" };
            ObjectAttributes.SetUserAttributes(attributeList);
            var sourceDataSource = parentSeries.GetDefaultPrimaryDataSource();

            // Links this series to the parent's primary data source before the axis is set.
            SetChildForDrawingToolsOnlyBecauseThisIsATerribleHack(2, sourceDataSource);
            
            // Selection type is copied before the axis itself, and the axis is set without forcing
            // a refresh.
            ChangeAxisSelectionType(parentSeries.GetAxisSelectionType());
            SetAxis(parentSeries.GetAxis(), forceRefresh: false, rawFdsChartValue: true);
        }

        /// <summary>
        /// Used when the series is restored from stored data: no attribute list or parent link is
        /// set here, so these come from daAttrs and later calls.
        /// </summary>
        public StandardDeviationSeries(ICS_State state, IDataGroup dataGroup, string seriesId, string seriesName, IList<string> daAttrs, string label, SeriesDrawingData drawingData, IXAxis xAxis)
            : base(state, (BaseDrawingData)drawingData, dataGroup, seriesId, seriesName, daAttrs, label, InternalDrawStyle, xAxis)
        { }

        public override string SingleToolName
        {
            get
            {
                Contract.Ensures(Contract.Result<string>() != null);
                string toolName = "AVG + STD";
                return toolName;
            }
        }

        public override string PluralToolName
        {
            get
            {
                Contract.Ensures(Contract.Result<string>() != null);
                string toolName = "AVG + STDs";
                return toolName;
            }
        }

        public override bool IsTickerBasedTool()
        {
            return false;
        }

        public override SeriesDrawingToolType SeriesBasedToolType()
        {
            return SeriesDrawingToolType.SingleSeriesTool;
        }

        /// <summary>
        /// Returns empty text when there is no parent series. Otherwise, for parent "S1" with
        /// harmonic averaging on, the result is "(AVG + STD)&lt;FDSProperty name="FDSLabel"
        /// object="S1"&gt;", a newline, then "Harmonic Average: &lt;FDSRegressionFormula&gt;".
        /// </summary>
        protected override string GenerateTooltipText()
        {
            Contract.Ensures(Contract.Result<string>() != null);

            if (ParentSeries == null)
            {
                return string.Empty;
            }

            var sb = new StringBuilder("(AVG + STD)<FDSProperty name=\"FDSLabel\" object=\"")
                     .Append(ParentSeries.Name).Append("\">\n");
            // SingleOrDefault gives null when no option has this Id, and throws if more than one
            // does.
            var harmonicAveragingOption = DrawingData.GetConfigurationOptions()
                                                     .Where(opt => opt.Descriptor.Id == DrawingToolConfigConstants.SupportsHarmonicAverage)
                                                     .SingleOrDefault();
            // Equals(true) is true only for a boxed boolean true; a missing option or any other
            // value leaves out the "Harmonic " prefix.
            if (harmonicAveragingOption != null && harmonicAveragingOption.Value.Equals(true))
            {
                sb.Append("Harmonic ");
            }

            sb.Append("Average: <FDSRegressionFormula>");

            string theResult = sb.ToString();
            return theResult;
        }

        /// <summary>
        /// Runs after the series is added to the chart; it requires a parent series.
        /// </summary>
        protected override void SeriesBasedPostAdd()
        {
            Contract.Requires(ParentSeries != null, "Series has no parent series!");

            var parentSeriesPrimaryDataSource = ParentSeries.GetDefaultPrimaryDataSource();

            // Child order matters: an empty first slot, then the parent's X data name, then its Y
            // data name.
            IList<string> stddevChildren = new List<string> { string.Empty, parentSeriesPrimaryDataSource.X.Name, parentSeriesPrimaryDataSource.Y.Name };
            _state.GetChart().SetChildren(Name, stddevChildren, ChildFlags.CHILD_NO_FLAGS);

            // The tooltip is updated without a chart refresh.
            UpdateTooltip(refreshChart: false);
        }

        /// <summary>
        /// Shared by every instance and by both constructors; it places the series in the line
        /// draw-style category.
        /// </summary>
        private static readonly IcsDrawStyle InternalDrawStyle =
            new IcsDrawStyle(LineDrawStyleCategory.Instance, DrawStyle.FC_DRAW_REGRESSION);
    }
}
