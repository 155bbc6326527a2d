using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Interop.WelleDorUnicode;

using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using DrawStyle = BelreVo.Interop.WelleDor.DrawStyle;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// It's a linear regression drawing tool.
    /// </summary>
    public class RegressionSeries : SeriesDrawingSeries
    {
        private static readonly IcsDrawStyle InternalDrawStyle = new IcsDrawStyle(LineDrawStyleCategory.Instance, DrawStyle.FC_DRAW_RAFFREGRESSION);

        #region constructors

        public RegressionSeries(ICS_State state, SeriesDrawingData drawingData, ICS_Series parentSeries)
            : base(state, drawingData, parentSeries, InternalDrawStyle) //dont use our own active drawstyle because there is an extra step to create this from within the state
        {
            //someone downstream is using this property to descern whether or not is a regression series......
            DrawingData.Name = Name;
            // SeriesQuickLabelText uses the same <FDSRegressionFormula> token as the tooltip so
            // both show the fitted formula.
            var defaultSeriesAttrs = new List<string>
            {
                "InLegend=False",
                $"DrawStyle={(int)InternalDrawStyle.FdsChartDrawStyle}",
                "AdjustAxes=True",
                "SysPickable=False",
                "RegressionFormulaInterceptIsMin=True",
                "SeriesQuickLabelText=<FDSRegressionFormula>",
                "RegressionStdDevBands=3",
                "SeriesEnableAlternateFGPen=True",
                "SeriesQuickLabelFontWidthHint=150"
            };

            ObjectAttributes.SetUserAttributes(defaultSeriesAttrs);

            var parentPrimaryDataSource = parentSeries.GetDefaultPrimaryDataSource();
            // The parent's data source is put in slot 2 so the regression is fitted to the
            // parent's points.
            SetChildForDrawingToolsOnlyBecauseThisIsATerribleHack(2, parentPrimaryDataSource);
        }

        /// <summary>
        /// This happens when the series drawing is deserialized... don't create any children within this!
        /// </summary>
        /// <param name="state"></param>
        /// <param name="dataGroup"></param>
        /// <param name="seriesId"></param>
        /// <param name="seriesName"></param>
        /// <param name="daAttrs"></param>
        /// <param name="label"></param>
        /// <param name="drawingData"></param>
        /// <param name="xAxis"></param>
        /// <remarks>If you create children you will have major problems in DrawingSeries.SetChildren</remarks>
        public RegressionSeries(ICS_State state, IDataGroup dataGroup, string seriesId, string seriesName, IList<string> daAttrs, string label, SeriesDrawingData drawingData, IXAxis xAxis)
            : base(state, drawingData, dataGroup, seriesId, seriesName, daAttrs, label, InternalDrawStyle, xAxis) //dont use our own active drawstyle because there is an extra step to create this from within the state
        {
        }
        #endregion

        #region properties and methods
        public override string SingleToolName => "Regression";
        public override string PluralToolName => "Regressions";

        public override bool IsTickerBasedTool()
        {
            // Not ticker based: the line depends on the parent series' data, not on a stored date
            // or value.
            return false;
        }

        public override SeriesDrawingToolType SeriesBasedToolType()
        {
            return SeriesDrawingToolType.SingleSeriesTool;
        }

        override protected string GenerateTooltipText()
        {
            // The token is left in the text so the chart can fill in the formula when the tooltip
            // is shown.
            return "Linear Regression\n<FDSRegressionFormula>";
        }

        /// <summary>
        /// After the series is added to a chart, links it to the data of its parent series and updates the tooltip.
        /// </summary>
        protected override void SeriesBasedPostAdd()
        {
            Contract.Requires(ParentSeries != null, "Regression Series has no parent series!");

            //we have to get a reference to the parents data source so that we can set the parent as our child and draw the tool where it is.
            ICS_Data parentDataSource = ParentSeries.GetDefaultPrimaryDataSource();
            // The first entry is empty and the parent's X and Y names follow, so the regression
            // draws from the parent's own data.
            var children = new List<string> { string.Empty, parentDataSource.X.Name, parentDataSource.Y.Name };
            var chart = _state.GetChart();
            chart.SetChildren(Name, children, ChildFlags.CHILD_NO_FLAGS);

            // Client requests are off because the parent data is already there and nothing has to
            // be fetched.
            UpdateTooltip(refreshChart: false);
        }
        #endregion
    }
}
