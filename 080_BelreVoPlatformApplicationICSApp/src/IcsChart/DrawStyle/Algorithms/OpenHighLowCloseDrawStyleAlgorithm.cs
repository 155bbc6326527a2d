/*
 * Draw-style steps for open-high-low-close series: the high, low and open data names are attached
 * in that order under the close data presenter. Chart attributes come from the base class, so only
 * the color-data flag is set.
 */
namespace BelreVo.Platform.Application.ICS.Application.IcsChart.DrawStyle.Algorithms
{
    using System;
    using System.Collections.Generic;

    using BelreVo.Platform.Application.ICS.Application.FdsChart;
    using BelreVo.Platform.Application.ICS.Model;
    using BelreVo.Platform.Application.ICS.Model.Proxies;

    public sealed class OpenHighLowCloseDrawStyleAlgorithm : DrawStyleAlgorithm
    {
        public OpenHighLowCloseDrawStyleAlgorithm(AlgorithmApplyDrawStyleParameters parameters)
            : base(parameters)
        {
        }

        protected override void StructureDataChildren(IcsSeriesViewModel seriesPresenter)
        {
            // Slots are 0 high, 1 low and 2 open. Roles without a proxy leave an empty string, so
            // the open name stays at index 2 even when high or low is absent.
            IList<string> childrenNames = GenerateListOfEmptyStrings(capacity: 3);

            DataProxy highDataProxy = this.GetDataProxyByRole(OpenHighLowCloseDrawStyleCategory.Instance.HighDrawStyleRole);
            if (highDataProxy != null)
            {
                childrenNames[0] = highDataProxy.Y.Name;
            }

            DataProxy lowDataProxy = this.GetDataProxyByRole(OpenHighLowCloseDrawStyleCategory.Instance.LowDrawStyleRole);
            if (lowDataProxy != null)
            {
                childrenNames[1] = lowDataProxy.Y.Name;
            }

            DataProxy openDataProxy = this.GetDataProxyByRole(OpenHighLowCloseDrawStyleCategory.Instance.OpenDrawStyleRole);
            if (openDataProxy != null)
            {
                childrenNames[2] = openDataProxy.Y.Name;
            }

            // Fails if the series has no data presenter named after the close role's Y data,
            // because the children would have nowhere to attach.
            string primaryPresenterName = this.GetDataProxyByRole(OpenHighLowCloseDrawStyleCategory.Instance.CloseDrawStyleRole).Y.Name;
            FdsChartDataPresenter primaryDataChildPresenter = seriesPresenter.GetDataPresenter(primaryPresenterName);
            if (primaryDataChildPresenter == null)
            {
                throw new InvalidOperationException($"Primary Y Data was not found via '{primaryPresenterName}'");
            }

            primaryDataChildPresenter.SetChildren(childrenNames);
        }
    }
}
