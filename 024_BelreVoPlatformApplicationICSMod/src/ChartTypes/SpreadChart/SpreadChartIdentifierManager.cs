/*
 * Keeps a spread chart's primary identifiers in an observable property and its relative benchmarks
 * in an observable collection. The benchmarks mirror an internal single-active benchmark manager.
 * Setting the primary state goes through the action exposed as SetPrimaryIdStateAction. That
 * action resolves the identifiers, removes duplicates, passes the first active identifier to the
 * benchmark manager as its RelativeID, and stores the result. Each benchmark manager event first
 * refreshes the collection from the manager and then re-raises the event to this class's
 * subscribers.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Benchmarks;
using BelreVo.Platform.Application.ICS.Model.Services;
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Model.ChartTypes.SpreadChart
{
    public class SpreadChartIdentifierManager : BaseChartIdentifierManager
    {
        public static readonly string PrimaryIdentifiersStatePropertyName = "PrimaryIdentifiersState";
        public static readonly string RelativeBenchmarksPropertyName = "RelativeBenchmarks";

        IWidgetResolution _resolutionApi;
        readonly ObservableProperty<IdentifiersState> _primaryIdentifiersState;
        readonly Action<IdentifiersState> _setPrimaryIdStateActionToBeUsedInBase;

        readonly ObservableCollectionProperty<BenchmarkIdentifierInfo> _relativeBenchmarks;
        readonly BenchmarkIdentifiersManager _benchmarkManager;
        public event TickersChangedEventHandler BenchmarkTickersChanged;
        public event BenchmarkSelectionsChangedEventHandler BenchmarkSelectionsModified;

        public SpreadChartIdentifierManager(ITemplateVariableState state, IServiceProvider services, Action setTravellingIdsAction)
            : base(state, services, setTravellingIdsAction)
        {
            _benchmarkManager = new BenchmarkIdentifiersManager(services, BenchmarkIdentifiersManagerMode.SingleActive, true);
            _benchmarkManager.TickersChanged += OnBenchmarkTickersChanged;
            _benchmarkManager.BenchmarkSelectionsModified += OnBenchmarkSelectionsModified;

            // Starts with empty identifier and active lists until an import or a later set
            // replaces them.
            _primaryIdentifiersState = CreateProperty(PrimaryIdentifiersStatePropertyName, new IdentifiersState(Enumerable.Empty<string>(), Enumerable.Empty<string>()));
            // Resolves every identifier. In graph-all mode, all resolved identifiers are active;
            // otherwise only the first resolved active identifier is. For example, identifiers [A,
            // A, B] with active [B], outside graph-all mode and with resolution returning the
            // names unchanged, store identifiers [A, B] and active [B].
            _setPrimaryIdStateActionToBeUsedInBase = new Action<IdentifiersState>((IdentifiersState identifiersState) =>
            {
                Contract.Requires(identifiersState != null);

                IEnumerable<string> resolveFailures;
                var resolvedIdentifiers = _resolutionApi.PerformWidgetResolve(
                    identifiersState.Identifiers, true, out resolveFailures);

                var activeIdentifiers = IsGraphAllMode ? resolvedIdentifiers :
                    _resolutionApi.PerformWidgetResolve(identifiersState.ActiveIdentifiers, true, out resolveFailures).Take(1);

                // Spread chart does not allow "dupliate" identifiers
                // QR-1235112
                resolvedIdentifiers = resolvedIdentifiers.Distinct();
                // De-duplicating active identifiers matters mainly in graph-all mode, where they
                // are the resolved list itself.
                activeIdentifiers = activeIdentifiers.Distinct();

                // The benchmark manager's RelativeID always follows the first active identifier,
                // and falls back to an empty string when none is active.
                _benchmarkManager.RelativeID = activeIdentifiers.FirstOrDefault() ?? string.Empty;

                var primaryIdentifiersState = new IdentifiersState(resolvedIdentifiers, activeIdentifiers);
                // Assigning Value here is the change that OnPrimaryIdentifiersStateChanged listens
                // for once it is subscribed.
                _primaryIdentifiersState.Value = primaryIdentifiersState;
            });

            _relativeBenchmarks = CreateCollection<BenchmarkIdentifierInfo>(RelativeBenchmarksPropertyName);

            // This must be assigned before the import call below, because the action dereferences
            // _resolutionApi; importing earlier would reach a null field.
            _resolutionApi = services.GetServiceOrThrow<IWidgetResolution>();
            var symbolService = services.GetService<ISymbolService>();
            if (symbolService != null)
            {
                // Without a symbol service no import happens, and the state stays empty.
                var identState = symbolService.GetImportIdentfiers(ChartType.SPREAD);
                SetPrimaryIdentifiersState(new IdentifiersState(identState.Identifiers, identState.ActiveIdentifiers), false);
            }

            // Subscribed last, so the initial import does not go through the locked-ID check.
            _primaryIdentifiersState.ValueChanged += OnPrimaryIdentifiersStateChanged;
        }

        private void OnBenchmarkSelectionsModified(object sender, BenchmarkSelectionsChangedEventArgs e)
        {
            // The collection is reset before the event is re-raised, so handlers already see the
            // updated RelativeBenchmarks.
            _relativeBenchmarks.Reset(_benchmarkManager.Benchmarks);
            BenchmarkSelectionsModified?.Invoke(sender, e);
        }

        private void OnBenchmarkTickersChanged(object sender, TickersChangedEventArgs e)
        {
            _relativeBenchmarks.Reset(_benchmarkManager.Benchmarks);
            BenchmarkTickersChanged?.Invoke(sender, e);
        }

        public override IdentifiersState PrimaryIdentifiersState
        {
            get { return _primaryIdentifiersState.Value; }
        }

        protected override Action<IdentifiersState> SetPrimaryIdStateAction
        {
            get { return _setPrimaryIdStateActionToBeUsedInBase; }
        }

        private void OnPrimaryIdentifiersStateChanged(object sender, ValueChangedEventArgs<IdentifiersState> args)
        {
            // This runs after the new value has already been stored; it only reports the locked-ID
            // set attempt.
            if (IsIdLocked)
            {
                OnLockedIDSetAttempt();
            }
        }

        public IEnumerable<BenchmarkIdentifierInfo> RelativeBenchmarks
        {
            get { return _relativeBenchmarks.Value; }
            set
            {
                // The collection is not written directly; it updates through the manager's events,
                // which reset it from the manager's Benchmarks.
                _benchmarkManager.SetBenchmarks(value.ToList(), TickersChangedRemovalType.None);
            }
        }

        /// <summary>
        /// Re-applies the current state through the action, so the active set is recomputed for the
        /// new mode; for example, switching graph-all mode on makes every resolved identifier
        /// active.
        /// </summary>
        public override bool IsGraphAllMode
        {
            set
            {
                base.IsGraphAllMode = value;
                // Re-set to activate
                SetPrimaryIdentifiersState(PrimaryIdentifiersState, false);
            }
        }

        public override IEnumerable<string> NonPrimaryGraphedIdentifiers
        {
            get { throw new NotImplementedException("This must be implemented when SpreadChart is enhanced to support proper Comparison Series."); }
        }
    }
}
