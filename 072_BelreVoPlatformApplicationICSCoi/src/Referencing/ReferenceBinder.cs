/*
 * Records which application parameters are bound to document references, at chart level and per
 * plot index, and pushes the references' current values into those parameters. Initialize attaches
 * to the engine and the reference service, so a chart switch, a change to the plot list or a
 * change to the references each trigger a full rebind of the stored record. Bind and Unbind update
 * the record, take or release the parameter in the registry through the reference parameter
 * controller, and raise BindingChanged when either of those changed. Both then refresh the PCM and
 * period toolbar control state. Save and Load convert the record to and from JSON, and Load
 * unbinds whatever the loaded record lacks.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel.Composition;
using System.ComponentModel.Composition.Hosting;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Application.Parameters;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using log4net;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Coi.Referencing
{
    [Export(typeof(IReferenceBinder))]
    internal class ReferenceBinder : ObservableBase, IReferenceBinder
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(ReferenceBinder));

        private readonly IDocumentReferenceService _refProvider;
        private readonly IParameterRegistry _paramRegistry;
        private readonly ReferenceParameterController _refParamController;
        /// <summary>
        /// Binder delegates keyed by parameter descriptor, filled once in the constructor;
        /// ApplyBinding throws for any descriptor that has no entry here.
        /// </summary>
        private readonly IDictionary<ApplicationParameterDescriptor, ParameterBinder> _binders;
        /// <summary>
        /// The live binding record; Bind and Unbind edit it through UpdateState, RebindAll
        /// reconciles against it and Save serializes it.
        /// </summary>
        private readonly ReferenceBindingState _state;
        private readonly WeakAwareEvent<ReferenceBindingEventArgs> _bindingChanged;

        /// <summary>
        /// Set by Initialize; every method that reads CurrentChartProxy through it assumes
        /// Initialize has already run.
        /// </summary>
        private EngineProxy _engine;

        public event EventHandler<ReferenceBindingEventArgs> BindingChanged
        {
            add { _bindingChanged.Add(value); }
            remove { _bindingChanged.Remove(value); }
        }

        public bool IsInitialized { get; private set; }

        [ImportingConstructor]
        public ReferenceBinder(IDocumentReferenceService refProvider,
                               IParameterRegistry paramRegistry,
                               ReferenceParameterController refParamController)
        {
            Contract.Requires(refProvider != null);
            Contract.Requires(paramRegistry != null);
            Contract.Requires(refParamController != null);

            _refProvider = refProvider;
            _paramRegistry = paramRegistry;
            _refParamController = refParamController;

            _state = new ReferenceBindingState();
            _bindingChanged = new WeakAwareEvent<ReferenceBindingEventArgs>();

            // Only the ParameterBinders type is composed, so binders come solely from its exports;
            // ToDictionary throws ArgumentException if two exports map to the same descriptor.
            var composer = new CompositionContainer(new TypeCatalog(typeof(ParameterBinders)));
            var binders = composer.GetExports<ParameterBinder, IParameterBinderMetadata>();
            _binders = binders.ToDictionary(p => ParameterBinderMetadata.GetParameterDescriptor(p.Metadata),
                                            p => p.Value);
        }

        public void Initialize(EngineProxy engine)
        {
            Contract.Requires(engine != null);
            Contract.Requires(engine != null);

            _engine = engine;

            _engine.CurrentChartProxyChanged += WeakEventHandler.Wrap<ValueChangedEventArgs<ChartProxy>>(this, OnChartChanged);
            _refProvider.ReferencesChanged += WeakEventHandler.Wrap(this, new EventHandler(OnReferencesChanged));

            UpdateAll();

            this.IsInitialized = true;
            Contract.Ensures(IsInitialized);
        }

        private void OnReferencesChanged(object sender, EventArgs e)
        {
            UpdateAll();
        }

        private void OnChartChanged(object sender, ValueChangedEventArgs<ChartProxy> e)
        {
            // OldValue is null for the first chart, so there is nothing to detach.
            if (e.OldValue != null)
            {
                e.OldValue.PlotProxies.CollectionChanged -= WeakEventHandler.Wrap(this, OnPlotsChanged);
            }
            e.NewValue.PlotProxies.CollectionChanged += WeakEventHandler.Wrap(this, OnPlotsChanged);

            UpdateAll();
        }

        private void OnPlotsChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            UpdateAll();
        }

        private void UpdateAll()
        {
            // Passing _state as the target means nothing counts as missing, so the unbind phase
            // does nothing and the pass re-binds every stored entry, picking up fresh reference
            // values.
            RebindAll(_state);
        }

        /// <summary>
        /// Two phases: unbind each descriptor held in _state but absent from newBindings, then Bind
        /// every entry of newBindings, which writes them into _state. Example: _state holds A→r1
        /// and B→r2 and the loaded record holds B→r3; A is unbound, then B is bound to r3.
        /// </summary>
        private void RebindAll(ReferenceBindingState newBindings)
        {
            Contract.Requires(newBindings != null);
            Contract.Requires(_engine.CurrentChartProxy != null);

            // The keys are copied to an array because Unbind removes entries from _state while the
            // loop runs.
            var chart = _engine.CurrentChartProxy;

            // Unbind all parameters that are not bound in the new binding state
            foreach (var descriptor in _state.ChartBindings.Keys.ToArray())
            {
                if (!newBindings.ChartBindings.ContainsKey(descriptor))
                {
                    var parameter = ApplicationParameterFactory.CreateParameter(descriptor, _engine.CurrentChartProxy);
                    Unbind(parameter);
                }
            }
            // Plot indices are positions in the current PlotProxies list, so stored indices at or
            // beyond Count are skipped by both phases.
            for (var i = 0; i < chart.PlotProxies.Count; i++)
            {
                var plot = chart.PlotProxies[i];
                // GetPlotBindings adds an empty collection for an index it has not seen before, on
                // either state object.
                foreach (var descriptor in _state.GetPlotBindings(i).Keys.ToArray())
                {
                    if (!newBindings.GetPlotBindings(i).ContainsKey(descriptor))
                    {
                        var parameter = ApplicationParameterFactory.CreateParameter(descriptor, plot);
                        Unbind(parameter);
                    }
                }
            }

            // Rebind all bindings in the new binding state
            foreach (var p in newBindings.ChartBindings.ToArray())
            {
                // The snapshot keeps the enumeration stable even when newBindings is _state itself
                // and Bind touches the same collection.
                var parameter = ApplicationParameterFactory.CreateParameter(p.Key, chart);
                Bind(parameter, p.Value);
            }
            for (var i = 0; i < chart.PlotProxies.Count; i++)
            {
                var plot = chart.PlotProxies[i];
                foreach (var p in newBindings.GetPlotBindings(i).ToArray())
                {
                    var parameter = ApplicationParameterFactory.CreateParameter(p.Key, plot);
                    Bind(parameter, p.Value);
                }
            }
        }

        public ReferenceBinding GetBinding(ApplicationParameter param)
        {
            Contract.Requires(param != null);
            // Returns Unset before initialization, for a plot that is not in the current chart, or
            // when no entry exists; otherwise it wraps the stored reference name.
            var value = IsInitialized ? GetBindingCollection(param) : null;
            string refName;
            var result = (value != null) && value.TryGetValue(param.Descriptor, out refName)
                             ? ReferenceBinding.Create(refName)
                             : ReferenceBinding.Unset;
            Contract.Ensures(Contract.Result<ReferenceBinding>() != null);
            return result;
        }

        public void Bind(ApplicationParameter param, string refName)
        {
            Contract.Requires(IsInitialized);
            Contract.Requires(param != null);
            Contract.Requires(refName != null);

            // The value before the change is captured here so the event can carry both the old and
            // the new binding.
            var oldValue = GetBinding(param);
            var argsChanged = UpdateState(param, refName);
            var controllerChanged = UpdateController(param, true);
            // Re-binding the same name on a parameter this binder already controls changes
            // nothing, so no event fires, but the value below is still applied.
            var isChanged = argsChanged || controllerChanged;

            if (isChanged)
            {
                var newValue = GetBinding(param);
                var e = new ReferenceBindingEventArgs(param.Identifier, oldValue, newValue);
                _bindingChanged.Invoke(this, e);
            }

            DocumentReferenceValue value;
            _refProvider.References.TryGetValue(refName, out value);
            // If the reference name is unknown to the provider, the binder delegate receives null
            // as the value.
            ApplyBinding(param, value == null ? null : value.ResolvedValue);

            // Hack: PCM open state is not based on a parameter, need to update UI state manually
            UpdatePcmBindingState();

            // Hack: Use date-range parameter state to determine whether or not to enable the controller
            UpdatePeriodToolbarBindingState();
        }

        public void Unbind(ApplicationParameter param)
        {
            Contract.Requires(IsInitialized);
            Contract.Requires(param != null);

            var oldValue = GetBinding(param);
            // A null value makes UpdateState remove the entry; unlike Bind, the parameter's
            // current value is left as it is and only the record and control are released.
            var argsChanged = UpdateState(param, null);
            var controllerChanged = UpdateController(param, false);
            var isChanged = argsChanged || controllerChanged;

            if (isChanged)
            {
                var newValue = GetBinding(param);
                var e = new ReferenceBindingEventArgs(param.Identifier, oldValue, newValue);
                _bindingChanged.Invoke(this, e);
            }

            // Hack: PCM open state is not based on a parameter, need to update UI state manually
            UpdatePcmBindingState();

            // Hack: Use date-range parameter state to determine whether or not to enable the controller
            UpdatePeriodToolbarBindingState();
        }

        private void UpdatePeriodToolbarBindingState()
        {
            var toolbarParam = new PeriodToolbarParameter(_engine.CurrentChartProxy);
            // Hack: Use range start parameter to determine if the controller should become active
            var rangeParam = new ChartStartDateParameter(_engine.CurrentChartProxy);
            // The toolbar is treated as controlled whenever the start-date parameter has any
            // controller in the registry, not only this binder's.
            var isControlled = _paramRegistry.GetController(rangeParam) != null;
            UpdateController(toolbarParam, isControlled);
        }

        private void UpdatePcmBindingState()
        {
            var pcmParam = new PriceChangeMonitorParameter(_engine.CurrentChartProxy);

            // PCM stays controlled while at least one chart or plot binding exists; only plot
            // indices within the current plot count are checked.
            var chartParams = _state.ChartBindings.Any();
            var anyPlotParams = Enumerable.Range(0, _engine.CurrentChartProxy.PlotProxies.Count)
                                          .Any(i => _state.GetPlotBindings(i).Any());
            var pcmChanged = UpdateController(pcmParam, chartParams || anyPlotParams);

            // hack: PCM open state is not associated with a parameter, so when newly bound manually close the window here
            var isBound = chartParams || anyPlotParams;
            // Closing the window is applied only when this call newly took control, not when
            // control is released or was already held.
            if (isBound && pcmChanged)
            {
                pcmParam.ShouldOpen = false;
                pcmParam.ApplyAsync();
            }
        }

        public void Load(string state)
        {
            Contract.Requires(IsInitialized);
            Contract.Requires(state != null);

            try
            {
                var binding = JsonConvert.DeserializeObject<ReferenceBindingState>(state);
                // A JSON literal null deserializes to null and is ignored, leaving the current
                // bindings untouched.
                if (binding != null)
                {
                    RebindAll(binding);
                }
            }
            catch (JsonException e)
            {
                // Only JsonException is caught, and the existing bindings remain in place; other
                // exceptions raised during the rebind propagate.
                Log.Error("Failed to load state '" + state + "'", e);
            }
        }

        public string Save()
        {
            Contract.Requires(IsInitialized);

            // Output shape comes from ReferenceBindingState's opt-in properties and the custom
            // collection converter.
            var result = JsonConvert.SerializeObject(_state);

            Contract.Ensures(result != null);
            return result;
        }

        private bool UpdateController(ApplicationParameter param, bool isControlled)
        {
            var current = _paramRegistry.GetController(param);
            // Nothing changes when the desired state already holds. For example, if another
            // controller owns the parameter and isControlled is false, the comparison is false ==
            // false, so that controller is not cleared.
            if ((current == _refParamController) == isControlled)
            {
                return false;
            }

            if (isControlled)
            {
                _paramRegistry.SetController(param.Identifier, _refParamController);
                return true;
            }
            _paramRegistry.ClearController(param.Identifier);
            return true;
        }

        private bool UpdateState(ApplicationParameter param, string value)
        {
            // Null means the parameter's scope has no collection or its plot is not in the current
            // chart; the error is logged and nothing is recorded.
            var collection = GetBindingCollection(param);
            if (collection == null)
            {
                Log.ErrorFormat("Unable to save binding data for parameter '{0}'", param.Descriptor.Id);
                return false;
            }

            if (value == null)
            {
                // Returns true only if an entry was actually removed, so unbinding an unbound
                // parameter reports no change.
                return collection.Remove(param.Descriptor);
            }

            string currentValue;
            if (collection.TryGetValue(param.Descriptor, out currentValue) && currentValue == value)
            {
                return false;
            }

            collection[param.Descriptor] = value;
            return true;
        }

        private ReferenceBindingCollection GetBindingCollection(ApplicationParameter param)
        {
            ReferenceBindingCollection collection = null;
            // Only Chart and Plot scopes have storage; any other scope yields null.
            if (param.Descriptor.Scope == ParameterScope.Chart)
            {
                collection = _state.ChartBindings;
            }
            if (param.Descriptor.Scope == ParameterScope.Plot)
            {
                // The cast assumes that every Plot-scope parameter is a PlotParameter.
                var plotParam = (PlotParameter)param;
                var index = _engine.CurrentChartProxy.PlotProxies.IndexOf(plotParam.Plot);
                if (index >= 0)
                {
                    collection = _state.GetPlotBindings(index);
                }
            }
            return collection;
        }

        private void ApplyBinding(ApplicationParameter param, string refValue)
        {
            Contract.Requires(param != null);

            ParameterBinder binder;
            if (!_binders.TryGetValue(param.Descriptor, out binder))
            {
                throw new InvalidOperationException("Parameter " + param.Descriptor + " could not be bound");
            }
            // ParameterBinder is a delegate, invoked directly with the parameter and the resolved
            // value, which may be null.
            binder(param, refValue);
        }
    }
}
