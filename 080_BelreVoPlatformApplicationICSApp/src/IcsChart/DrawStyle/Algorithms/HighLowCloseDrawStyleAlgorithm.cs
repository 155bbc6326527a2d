/*
 * Draw-style steps for high-low-close series. The high and low data names are placed under the
 * close data presenter. For the FC_DRAW_HLC chart style it also turns on high/low labels and
 * outside value placement, and resets both when that style is left.
 */
namespace BelreVo.Platform.Application.ICS.Application.IcsChart.DrawStyle.Algorithms
{
    using System;
    using System.Collections.Generic;

    using BelreVo.Interop.WelleDor;
    using BelreVo.Platform.Application.ICS.Application.FdsChart;
    using BelreVo.Platform.Application.ICS.Model;
    using BelreVo.Platform.Application.ICS.Model.Proxies;

    public sealed class HighLowCloseDrawStyleAlgorithm : DrawStyleAlgorithm
    {
        public HighLowCloseDrawStyleAlgorithm(AlgorithmApplyDrawStyleParameters parameters)
            : base(parameters)
        {
        }

        protected override void StructureDataChildren(IcsSeriesViewModel seriesPresenter)
        {
            // Slot 0 holds the high name and slot 1 the low name. A missing role leaves an empty
            // string, so each name keeps its position.
            IList<string> childrenNames = GenerateListOfEmptyStrings(capacity: 2);

            DataProxy highDataProxy = this.GetDataProxyByRole(HighLowCloseDrawStyleCategory.Instance.HighDrawStyleRole);
            if (highDataProxy != null)
            {
                childrenNames[0] = highDataProxy.Y.Name;
            }

            DataProxy lowDataProxy = this.GetDataProxyByRole(HighLowCloseDrawStyleCategory.Instance.LowDrawStyleRole);
            if (lowDataProxy != null)
            {
                childrenNames[1] = lowDataProxy.Y.Name;
            }

            // The close role's data presenter is the primary one that receives the children. If
            // the series has no presenter with that name, the method throws.
            string primaryPresenterName = this.GetDataProxyByRole(HighLowCloseDrawStyleCategory.Instance.CloseDrawStyleRole).Y.Name;
            FdsChartDataPresenter primaryDataChildPresenter = seriesPresenter.GetDataPresenter(primaryPresenterName);
            if (primaryDataChildPresenter == null)
            {
                throw new InvalidOperationException($"Primary Y Data was not found via '{primaryPresenterName}'");
            }

            primaryDataChildPresenter.SetChildren(childrenNames);
        }

        protected override void SetChartAttributes(FdsChartSeriesPresenter seriesPresenter, IcsDrawStyle drawStyle)
        {
            // The base class sets the color-data flag first. The label and placement settings
            // follow only when the chart style is exactly FC_DRAW_HLC.
            base.SetChartAttributes(seriesPresenter, drawStyle);

            if (drawStyle.FdsChartDrawStyle == DrawStyle.FC_DRAW_HLC)
            {
                seriesPresenter.IsHighLowLabelVisible = true;
                seriesPresenter.SeriesValuePlacement = FCPlacement.FC_PLACEMENT_OUTSIDE;
            }
        }

        protected override void UnsetChartAttributes(FdsChartSeriesPresenter seriesPresenter, IcsDrawStyle previousDrawStyle)
        {
            // Resets only what SetChartAttributes set, and only when the previous style was
            // FC_DRAW_HLC.
            if (previousDrawStyle.FdsChartDrawStyle == DrawStyle.FC_DRAW_HLC)
            {
                seriesPresenter.ResetIsHighLowLabelVisible();
                seriesPresenter.ResetSeriesValuePlacement();
            }
        }
    }
}
