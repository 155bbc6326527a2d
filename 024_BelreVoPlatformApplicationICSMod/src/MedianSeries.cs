/*
 * A horizontal chart line that follows a parent series and is drawn through the chart's regression
 * support. The first constructor builds it from a parent series: it sets fixed attributes for a
 * zero-order, median-based regression and links the parent's default primary data source. The
 * second constructor takes its attributes from the caller instead. After the series is added,
 * SeriesBasedPostAdd points the regression at the parent's X and Y data and refreshes the tooltip,
 * which shows the parent's name.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Text;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.Axis;
using DrawStyle = BelreVo.Interop.WelleDor.DrawStyle;


namespace BelreVo.Platform.Application.ICS.Model
{
    public class MedianSeries : SeriesDrawingSeries
    {
        /// <summary>
        /// Label markup for each band: at index 0 it prints "MED: " followed by median plus index
        /// times the standard deviation, formatted to two decimals; any other index prints that
        /// value with no prefix. For example, index 2 with median 10 and deviation 1.5 shows 13.00.
        /// </summary>
        public static readonly string StandardDeviationLabelsFormula =
            "<FDSIf  COND=\"<FDSMath OP=\"EQ\" L=\"<FDSIndex>\" R=\"0\">\" TRUE=\"MED:  <FDSProperty value=" +
                "\"<FDSMath OP=\"ADD\" L=\"<FDSProperty  NAME=\"FDSMedianY\" DIMENSION=\"0\">\" R=\"<FDSMath " +
                    "OP=\"MUL\" L=\"<FDSProperty  NAME=\"FDSIndex\">\" R=\"<FDSProperty NAME=\"FDSStdDevY\"  "+
                    "DIMENSION=\"0\">\">\">\" type=\"FLOAT\" format=\"#.2F\">\"  FALSE=\"<FDSProperty " +
                    "value=\"<FDSMath OP=\"ADD\" L=\"<FDSProperty  NAME=\"FDSMedianY\" DIMENSION=\"0\">\" R=\"<FDSMath " +
                    "OP=\"MUL\" L=\"<FDSProperty  NAME=\"FDSIndex\">\" R=\"<FDSProperty NAME=\"FDSStdDevY\"  " +
                    "DIMENSION=\"0\">\">\">\" type=\"FLOAT\" format=\"#.2F\">\">";

        private static readonly IcsDrawStyle InternalDrawStyle = new IcsDrawStyle(
            LineDrawStyleCategory.Instance, DrawStyle.FC_DRAW_HORIZONTAL);

        public MedianSeries(ICS_State state, SeriesDrawingData drawingData, ICS_Series parentSeries)
            : base(state, drawingData, parentSeries, InternalDrawStyle)
        {
            DrawingData.Name = Name;

            // Keeps the line out of the legend and makes it unpickable. Regression order 0 with
            // RegressionZeroOrderIsMedian gives a flat line at the median rather than the mean,
            // with three standard-deviation bands around it.
            List<string> daAttrs = new List<string>(new string[]{
                                "InLegend=False",
                                string.Format("DrawStyle={0}", (int)DrawStyle.FC_DRAW_HORIZONTAL),
                                "AdjustAxes=True",
                                "SysPickable=False",
                                "RegressionFormulaInterceptIsMin=True",
                                "RegressionFormulaY=",
                                "RegressionOrder=0",
                                "RegressionZeroOrderIsMedian=True",
                                "RegressionStdDevBands=3",
                                "SeriesEnableAlternateFGPen=True" });

            this.ObjectAttributes.SetUserAttributes(daAttrs);

            ICS_Data parentDefaultDataSource = parentSeries.GetDefaultPrimaryDataSource();
            SetChildForDrawingToolsOnlyBecauseThisIsATerribleHack(2, parentDefaultDataSource);
        }

        /// <summary>
        /// Unlike the first constructor, this one sets no attributes of its own; the supplied
        /// daAttrs are passed to the base unchanged.
        /// </summary>
        public MedianSeries(ICS_State state,
            IDataGroup dataGroup,
            string seriesId,
            string seriesName,
            IList<string> daAttrs,
            string label,
            SeriesDrawingData drawingData,
            IXAxis xAxis)
            : base(state, drawingData, dataGroup, seriesId, seriesName, daAttrs, label, 
                   InternalDrawStyle, xAxis)
        {}

        public override string SingleToolName
        {
            get
            {
                Contract.Ensures(Contract.Result<string>() != null);
                return "Median";
            }
        }

        public override string PluralToolName
        {
            get
            {
                Contract.Ensures(Contract.Result<string>() != null);
                return "Medians";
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
        /// When there is no parent, the tooltip is empty. Otherwise it is markup that shows the
        /// parent's label, followed by a second line holding the regression formula.
        /// </summary>
        protected override string GenerateTooltipText()
        {
            Contract.Ensures(Contract.Result<string>() != null);
            string ret;
            if (ParentSeries == null)
            {
                ret = string.Empty;
            }
            else
            {
                StringBuilder sb = new StringBuilder("(MED)<FDSProperty name=\"FDSLabel\" object=\"");
                sb.Append(this.ParentSeries.Name);
                sb.Append("\">\nAverage: <FDSRegressionFormula>");
                ret = sb.ToString();
            }
            return ret;
        }

        /// <summary>
        /// Fails its contract when there is no parent, because the parent's data supplies the
        /// regression inputs.
        /// </summary>
        protected override void SeriesBasedPostAdd()
        {
            Contract.Requires(ParentSeries != null, "Median Series has no parent series!");

            ICS_Data parentData = ParentSeries.GetDefaultPrimaryDataSource();

            // The children run in this order: an empty first entry, then the parent's X data name,
            // then its Y data name.
            IList<string> regressionChildren = new List<string>(new string[]{
                            string.Empty,
                            parentData.X.Name,
                            parentData.Y.Name });

            _state.GetChart().SetChildren(Name, regressionChildren, ChildFlags.CHILD_NO_FLAGS);

            // Refreshes the tooltip only after the children are set, so the regression formula it
            // refers to is in place.
            UpdateTooltip(false);
        }
    }
}
