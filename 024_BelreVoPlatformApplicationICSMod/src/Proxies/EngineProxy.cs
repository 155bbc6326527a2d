/*
 * Fronts the engine. The current chart, the property library, the styleset path and the
 * top-toolbar flag are exposed as bound or factory-transformed values. Settings, crosshair, zoom,
 * toolbar and tick-observer commands are queued on the model thread without marking the chart
 * dirty. The engine's settings-updated notifications are relayed to UI-thread subscribers through
 * a weak-aware event. The proxy owns the engine, and Dispose disposes it.
 */
namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.General;
    using BelreVo.Platform.Application.ICS.IO;
    using BelreVo.Platform.Application.ICS.Model.Property;
    using System;
    using System.Threading.Tasks;

    public class EngineProxy : ModelProxy, IDisposable
    {
        public const string ActiveStylesetPathPropertyName = "ActiveStylesetPath";

        private readonly ICS_Engine _engine;

        private readonly TransformedProperty<ICS_Chart, ChartProxy> _currentChartProxy;
        private readonly BoundProperty<FilePathInfo> _activeStylesetPath;
        private readonly BoundProperty<bool> _isTopToolbarVisible;
        private readonly TransformedProperty<PropertyLibrary, FdsChartPropertyLibraryProxy> _propLibraryProx;

        public FilePathInfo ActiveStylesetPath => _activeStylesetPath.Value;

        public ChartProxy CurrentChartProxy => _currentChartProxy.Value;

        /// <summary>
        /// Subscriptions go straight to the transformed property's ValueChanged. Handlers therefore
        /// run when the engine's current chart changes, and they receive the ChartProxy built by
        /// the factory.
        /// </summary>
        public event EventHandler<ValueChangedEventArgs<ChartProxy>> CurrentChartProxyChanged
        {
            add => _currentChartProxy.ValueChanged += value;

            remove => _currentChartProxy.ValueChanged -= value;
        }

        public bool IsTopToolbarVisible => _isTopToolbarVisible.Value;

        public FdsChartPropertyLibraryProxy PropertyLibraryProx => _propLibraryProx.Value;

        public EngineProxy(ICS_Engine engine, ICoordinator coordinator, IProxyFactory proxyFactory)
            : base(engine, coordinator, proxyFactory)
        {
            if (engine == null)
            {
                throw new ArgumentNullException("engine");
            }

            _engine = engine;

            this._currentChartProxy = TransformProperty<ICS_Chart, ChartProxy>(ICS_Engine.CurrentChartPropertyName, this._engine, proxyFactory.GetChartProxy);
            _propLibraryProx = TransformProperty<PropertyLibrary, FdsChartPropertyLibraryProxy>(ICS_Engine.PropertyLibraryPropertyName, _engine, proxyFactory.GetPropertyLibraryProxy);
            // The flag is bound under this settings key, not under the name of the engine property
            // that the setter below writes.
            _isTopToolbarVisible = BindProperty<bool>("ICS$SHOW_TOP_TOOLBAR", _engine);

            _engine.AppSettingsUpdated += OnApplicationSettingsUpdated;
            _activeStylesetPath = BindProperty<FilePathInfo>(ActiveStylesetPathPropertyName, _engine, ActiveStylesetPathPropertyName);
        }

        public Task SetTopToolbarVisibleAsync(bool visible)
        {
            return NonChartDirtyActionOnModelThread(() => _engine.IsTopToolbarVisible = visible);
        }

        public WeakAwareEvent<EventArgs> OnApplicationSettingsApplied = new WeakAwareEvent<EventArgs>();

        private void OnApplicationSettingsUpdated(object sender, EventArgs args)
        {
            // The public field is copied to a local first. The UI-thread callback then invokes the
            // instance that was present when the engine raised the event, even if the field is
            // reassigned in the meantime.
            var evt = OnApplicationSettingsApplied;
            if (evt != null)
            {
                Coordinator.ScheduleOnUI(() => evt.Invoke(this, args));
            }
        }

        public Task ApplyCrosshairsStyleAsync()
        {
            return NonChartDirtyActionOnModelThread(() => _engine.ApplyCrosshairsStyle());
        }

        public Task ReApplyZoomType()
        {
            return NonChartDirtyActionOnModelThread(() => _engine.ReApplyZoomType());
        }

        public Task ApplyApplicationOptionsAsync(ApplicationOptionsInfo appInfo)
        {
            return NonChartDirtyActionOnModelThread(() => _engine.ApplyApplicationSettings(appInfo));
        }

        public Action<ApplicationOptionsInfo> GetApplicationOptionsCallback()
        {
            // The returned delegate discards the Task, so whoever calls it cannot await the
            // settings being applied or observe a failure.
            return t => ApplyApplicationOptionsAsync(t);
        }

        public ControllerStateWrapper StateWrapper => _engine.StateWrapper;

        public Task SetTicksObserverStarted(bool enabled)
        {
            // A value of true opens the real-time tick observer and false closes it. The data
            // fetcher is obtained inside the queued action, on the model thread.
            if (enabled)
            {
                return NonChartDirtyActionOnModelThread(() => _engine.GetDataFetcher().OpenRealTimeTickObserver());
            }
            else
            {
                return NonChartDirtyActionOnModelThread(() => _engine.GetDataFetcher().CloseRealTimeTickObserver());
            }
        }

        public void Dispose()
        {
            // Disposing the proxy disposes the wrapped engine, so nothing else should use the
            // engine after this proxy is disposed.
            _engine.Dispose();
        }
    }
}
