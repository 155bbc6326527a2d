/*
 * Gives price series their own proxy type; all behavior comes from SeriesProxy, which receives the
 * arguments unchanged.
 */
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    public class PriceSeriesProxy : SeriesProxy
    {
        public PriceSeriesProxy(ICS_PriceSeries series, ICoordinator coordinator, IProxyFactory proxyFactory)
            : base(series, coordinator, proxyFactory)
        {
        }
    }
}
