using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Interop.WelleDor;

using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// The quadrant lines tool, drawn over the data of its parent series.
    /// </summary>
    public class QuadrantLinesSeries : MovableSeriesDrawingSeries
    {
        private static readonly IcsDrawStyle InternalDrawStyle = new IcsDrawStyle(LineDrawStyleCategory.Instance, DrawStyle.FC_DRAW_QUADRANTLINES);

        #region constructors

        /// <summary>
        /// New tool placed on a parent series; the deserializing constructor below instead leaves
        /// children to the loader.
        /// </summary>
        public QuadrantLinesSeries(ICS_State state, MovableSeriesDrawingData drawingData, ICS_Series parentSeries)
            : base(state, drawingData, parentSeries, InternalDrawStyle) //dont use our own active drawstyle because there is an extra step to create this from within the state
        {
            var defaultSeriesAttrs = new List<string>
            {
                "InLegend=False",
                $"DrawStyle={(int)InternalDrawStyle.FdsChartDrawStyle}",
                "AdjustAxes=True",
                "SysPickable=False",
                "SeriesFGStyle=0",
                "SeriesLabel1FontFormat=#.2F",
                "SeriesLabel1ColorFollowsSeriesColor=False",
                "BaseLineFGStyle=1",
                "InteractivityMode=-1",
                "InteractionHandleRasterMode=5",
                "InteractionHandleFGWidth=5",
                "SeriesQuickLabel=False"
            };

            // Attributes are applied before the parent's data source is made the child, so the
            // child takes on the set styling.
            ObjectAttributes.SetUserAttributes(defaultSeriesAttrs);

            var parentPrimaryDataSource = parentSeries.GetDefaultPrimaryDataSource();
            // The tool draws over the parent's own data, so its primary data source becomes the
            // child in slot 2 and no data of its own is fetched.
            SetChildForDrawingToolsOnlyBecauseThisIsATerribleHack(2, parentPrimaryDataSource);
        }

        /// <summary>
        /// Call this when you are deserializing a quadrant lines tool.
        /// </summary>
        /// <param name="state"></param>
        /// <param name="dataGroup"></param>
        /// <param name="seriesId"></param>
        /// <param name="seriesName"></param>
        /// <param name="daAttrs"></param>
        /// <param name="label"></param>
        /// <param name="drawingData"></param>
        /// <param name="xAxis"></param>
        /// <remarks>You should not be creating the children yourself.</remarks>
        public QuadrantLinesSeries(ICS_State state, IDataGroup dataGroup, string seriesId, string seriesName, IList<string> daAttrs, string label, MovableSeriesDrawingData drawingData, IXAxis xAxis)
            : base(state, drawingData, dataGroup, seriesId, seriesName, daAttrs, label, InternalDrawStyle, xAxis) //dont use our own active drawstyle because there is an extra step to create this from within the state
        {
        }
        #endregion

        #region properties and methods
        public override string SingleToolName => "Quadrant Lines";
        public override string PluralToolName => "Quadrant Lines";

        /// <summary>
        /// No request or processing is done because all points come from the parent series.
        /// </summary>
        public override void RequestUpdate(bool updateChildren, DataRequestGroup fqlRequests)
        {   //nothing to do; has no data
        }

        public override void ProcessUpdate(bool updateChildren, DataRequestGroup fqlRequests)
        {   //nothing to do; has no data
        }

        public override bool IsTickerBasedTool()
        {
            return true;
        }

        public override SeriesDrawingToolType SeriesBasedToolType()
        {
            // Counts as a multi-series tool, unlike the regression, which is single-series.
            return SeriesDrawingToolType.MultiSeriesTool;
        }

        protected override string GenerateTooltipText()
        {
            return this.SingleToolName;
        }
        #endregion
    }
}
