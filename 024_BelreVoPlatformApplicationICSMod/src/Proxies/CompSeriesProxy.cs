/*
 * Exposes a comp series to callers as a proxy. Its primary series is surfaced as another series
 * proxy built by the factory, and its synchronized-with-primary flag as a read-only bound value.
 * Resyncing goes through the base's chart-dirtying model-thread scheduling rather than touching
 * the series on the caller's thread.
 */
namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    using BelreVo.Platform.Application.ICS.Core;
    using System.Threading.Tasks;

    public class CompSeriesProxy : SeriesProxy
    {
        public const string PrimarySeriesPropertyName = "PrimarySeries";
        public const string IsSynchronizedWithPrimaryPropertyName = "IsSynchronizedWithPrimary";

        private readonly TransformedProperty<ICS_Series, SeriesProxy> _primarySeries;
        private readonly ICS_CompSeries _compSeries;
        private readonly BoundProperty<bool> _isSynchronizedWithPrimary;

        public SeriesProxy PrimarySeries => _primarySeries.Value;

        public bool IsSynchronizedWithPrimary => _isSynchronizedWithPrimary.Value;

        public CompSeriesProxy(ICS_CompSeries compSeries, ICoordinator coordinator, IProxyFactory proxyFactory)
            : base(compSeries, coordinator, proxyFactory)
        {
            _compSeries = compSeries;
            // The primary series is mapped through the factory, so callers get a SeriesProxy and
            // never the raw ICS_Series.
            _primarySeries = TransformProperty<ICS_Series, SeriesProxy>(PrimarySeriesPropertyName, _compSeries, s => ProxyFactory.GetSeriesProxy(s), PrimarySeriesPropertyName);
            _isSynchronizedWithPrimary = BindProperty<bool>(IsSynchronizedWithPrimaryPropertyName, _compSeries, IsSynchronizedWithPrimaryPropertyName);
        }

        public Task ResyncCompSeriesToParentAsync()
        {
            return ChartDirtyActionOnModelThread(() =>
            {
                // Resync runs before UpdateChart so that the chart update sees the resynced state.
                _compSeries.ResyncCompToParent();
                _compSeries.UpdateChart();
            });
        }
    }
}
