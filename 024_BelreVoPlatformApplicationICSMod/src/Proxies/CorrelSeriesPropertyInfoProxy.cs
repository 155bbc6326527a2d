/*
 * Adds a correlation-mode value to the series property-info proxy. Reads come from a bound
 * property, and writes are queued on the model thread through the base's chart-dirtying path,
 * where they set the mode on the underlying correlation info.
 */
namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.General;
    using BelreVo.Platform.Application.ICS.Model.Property;
    using System.Threading.Tasks;

    public class CorrelSeriesPropertyInfoProxy : SeriesFdsChartPropertyInfoProxy
    {
        private readonly BoundProperty<CorrelationModeType> _correlationMode;

        /// <summary>
        /// This is recomputed by an as-cast on every access, so it yields null if the base field
        /// holds a different info type.
        /// </summary>
        private CorrelSeriesFdsChartPropertyInfo _correlSeriesPropertyInfo => _seriesPropertyInfo as CorrelSeriesFdsChartPropertyInfo;

        public CorrelationModeType CorrelationMode => _correlationMode.Value;

        public Task SetCorrelationModeTypeAsync(CorrelationModeType correlType)
        {
            return ChartDirtyActionOnModelThread(() => _correlSeriesPropertyInfo.CorrelationMode = correlType);
        }

        public CorrelSeriesPropertyInfoProxy(CorrelSeriesFdsChartPropertyInfo info, ICoordinator coordinator, IProxyFactory proxyFactory)
                            : base(info, coordinator, proxyFactory)
        {
            _correlationMode = BindProperty<CorrelationModeType>(CorrelSeriesFdsChartPropertyInfo.CorrelationModePropertyName, _correlSeriesPropertyInfo);
        }
    }
}
