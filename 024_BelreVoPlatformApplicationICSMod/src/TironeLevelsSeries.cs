/*
 * Adds a chart drawing tool named "Tirone Levels" that is attached to an existing series. The
 * first constructor builds a new tool from a parent series. It sets a fixed list of user
 * attributes and links the parent's default primary data source. The second constructor passes
 * stored series details straight to the base class. The tool requests and processes no data
 * updates of its own. It reports itself as ticker based and as a multi-series tool.
 */
namespace BelreVo.Platform.Application.ICS.Model
{
    using System.Collections.Generic;
    using BelreVo.Interop;
    using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
    using BelreVo.Platform.Application.ICS.Model.Axis;
    using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
    using BelreVo.Interop.WelleDor;

    public class TironeLevelsSeries : MovableSeriesDrawingSeries
    {
        /// <summary>
        /// The base receives this vertical-line style, while the attribute list below names the
        /// Tirone levels style.
        /// </summary>
        private static readonly IcsDrawStyle InternalDrawStyle = new IcsDrawStyle(
            LineDrawStyleCategory.Instance, BelreVo.Interop.WelleDor.DrawStyle.FC_DRAW_VERTICAL);

        /// <summary>
        /// Builds the tool from a parent series and then configures it from that parent.
        /// </summary>
        public TironeLevelsSeries(
            ICS_State state,
            MovableSeriesDrawingData drawingData,
            ICS_Series parentSeries)
            : base(state, drawingData, parentSeries, InternalDrawStyle)
        {
            List<string> daAttrs = new List<string>
            {
                "InLegend=False",
                $"DrawStyle={BelreVo.Interop.WelleDor.DrawStyle.FC_DRAW_TIRONELEVELS}",
                "AdjustAxes=True",
                "SysPickable=False",
                "SeriesFGStyle=0",
                "SeriesLabel1FontFormat=#.2F",
                "SeriesLabel1ColorFollowsSeriesColor=False",
                "InteractivityMode=-1",
                "InteractionHandleRasterMode=5",
                "InteractionHandleFGWidth=5",
                "SeriesQuickLabel=False"
            };
            // Applies the attributes once at construction, in list order.
            ObjectAttributes.SetUserAttributes(daAttrs);

            ICS_Data data = parentSeries.GetDefaultPrimaryDataSource();
            // Links the parent's default primary data source under index 2.
            SetChildForDrawingToolsOnlyBecauseThisIsATerribleHack(2, data);
        }

        /// <summary>
        /// Restores a tool from already stored series details. No attribute list or data link is
        /// set up here beyond what the base class does.
        /// </summary>
        public TironeLevelsSeries(
            ICS_State state,
            IDataGroup dataGroup,
            string seriesId,
            string seriesName,
            IList<string> daAttrs,
            string label,
            MovableSeriesDrawingData drawingData,
            IXAxis xAxis)
            : base(state, drawingData, dataGroup, seriesId, seriesName, daAttrs, label, InternalDrawStyle, xAxis)
        {
        }

        public override string SingleToolName
        {
            get
            {
                return "Tirone Levels";
            }
        }
        public override string PluralToolName
        {
            get
            {
                return "Tirone Levels";
            }
        }

        protected override string GenerateTooltipText()
        {
            return "Tirone Levels";
        }

        /// <summary>
        /// Empty: this tool issues no data requests of its own.
        /// </summary>
        public override void RequestUpdate(bool updateChildren, DataRequestGroup fqlRequests)
        {
        }

        public override void ProcessUpdate(bool updateChildren, DataRequestGroup fqlRequests)
        {
        }

        /// <summary>
        /// Marks the tool as ticker based, as opposed to one with no ticker.
        /// </summary>
        public override bool IsTickerBasedTool()
        {
            return true;
        }

        public override SeriesDrawingToolType SeriesBasedToolType()
        {
            return SeriesDrawingToolType.MultiSeriesTool;
        }
    }
}
