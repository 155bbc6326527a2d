/*
 * Adds an extended-line flag to a drawing series proxy. Once its view model is set up, the proxy
 * corrects the series' axis placement on the model thread without marking the chart dirty.
 */
namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    using BelreVo.Platform.Application.ICS.Core;
    using System.Threading.Tasks;

    public class TwoPointDrawingSeriesProxy : DrawingSeriesProxy
    {
        public static readonly string IsExtendedPropertyName = "IsExtended";

        private readonly TwoPointDrawingSeries _series;
        private readonly BoundProperty<bool> _isExtended;

        public bool IsExtended => _isExtended.Value;

        public TwoPointDrawingSeriesProxy(TwoPointDrawingSeries series, ICoordinator coordinator, IProxyFactory proxyFactory)
            : base(series, coordinator, proxyFactory)
        {
            _series = series;
            _isExtended = BindProperty<bool>(IsExtendedPropertyName, series);
        }

        /// <summary>
        /// This override is sealed, so subclasses cannot replace the post-initialization axis
        /// correction. Callers receive the Task of the queued correction.
        /// </summary>
        public sealed override Task PostViewModelInitializationTasks()
        {
            return CorrectAxisPlacementAsync();
        }

        private Task CorrectAxisPlacementAsync()
        {
            return NonChartDirtyActionOnModelThread(() => _series.CorrectAxisPlacement());
        }
    }
}
