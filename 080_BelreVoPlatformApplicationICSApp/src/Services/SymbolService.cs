/*
 * Keeps the current chart's primary identifiers in step with the application's active symbols.
 * When the application reports an ActiveSymbols change, the filtered symbols are merged into the
 * chart on the model thread, unless the chart's identifiers are locked. While queueing is on,
 * changes are collected and applied as one batch when queueing stops. Broadcasting pushes symbols
 * the other way and sets a flag so the change event it causes is not fed back. Cancel detaches
 * from the application's events.
 */
namespace BelreVo.Platform.Application.ICS.Application.Services
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading;

    using BelreVo.Platform.Application.ICS.Application;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.Core.Interfaces;
    using BelreVo.Platform.Application.ICS.General;
    using BelreVo.Platform.Application.ICS.Model;
    using BelreVo.Platform.Application.ICS.Model.Services;

    public class SymbolService : SymbolServiceBase, ICancellable
    {
        private readonly IChartingApplication _app;
        private readonly ICoordinator _coordinator;
        private readonly ICS_Engine _engine;
        /// <summary>
        /// The token is checked only by BroadcastActiveSymbolsAsync.
        /// </summary>
        private readonly CancellationToken _token;
        private object _queueLock = new object();
        /// <summary>
        /// The flag suppresses feedback only for a change event raised while the ActiveSymbols
        /// setter is still running.
        /// </summary>
        private bool _broacastingIds;

        private List<string> _queuedActiveIds;
        private List<string> _queuedIds;
        private bool _queueIdChanges;

        internal SymbolService(IChartingApplication app, ICoordinator coordinator, ICS_Engine engine, CancellationToken token)
        {
            if (app == null)
                throw new ArgumentNullException("app");
            if (coordinator == null)
                throw new ArgumentNullException("coordinator");
            if (engine == null)
                throw new ArgumentNullException("engine");

            _app = app;
            _coordinator = coordinator;
            _engine = engine;
            _token = token;

            HookUpEvents();
        }

        /// <summary>
        /// Does nothing once cancellation is requested. Otherwise it must run on the UI thread.
        /// </summary>
        public override void BroadcastActiveSymbolsAsync(IEnumerable<string> symbols)
        {
            if (_token.IsCancellationRequested)
                return;

            _coordinator.VerifyUIAccess();
            _broacastingIds = true;
            _app.ActiveSymbols = symbols;
            _broacastingIds = false;
        }

        public override IEnumerable<string> ActiveSymbols
        {
            get
            {
                // A null symbol list reads as empty. Otherwise the list is filtered through
                // TrimDownInvalidSymbols.
                return _app.ActiveSymbols != null
                    ? TrimDownInvalidSymbols(_app.ActiveSymbols)
                    : Enumerable.Empty<string>();
            }
        }

        /// <summary>
        /// Starting while already queueing keeps the current batch. Otherwise the batch starts with
        /// empty lists.
        /// </summary>
        public override void StartQueueingActiveSymbolsChanged()
        {
            lock (_queueLock)
            {
                if (_queueIdChanges)
                    return;

                _queuedActiveIds = new List<string>();
                _queuedIds = new List<string>();
                _queueIdChanges = true;
            }
        }

        public override void StopQueueingActiveSymbolsChanged(bool propagateQueuedTickers)
        {
            lock (_queueLock)
            {
                // Stopping when not queueing does nothing. An empty batch still switches queueing
                // off below and applies nothing.
                if (!_queueIdChanges)
                    return;

                // The lists are taken before queueing is switched off. The batch is dropped when
                // propagation is not wanted or no active symbols were queued. Example: queued
                // changes [A,B] and then [C] give active ids [C] and ids [A,B,C]. A chart holding
                // X then gets X, A, B and C, with C active.
                var activeIds = _queuedActiveIds;
                var ids = _queuedIds;

                _queueIdChanges = false;

                if (!propagateQueuedTickers || !activeIds.Any())
                    return;

                _coordinator.ScheduleOnModel(() =>
                {
                    // The lock is checked on the model thread when the action runs, not when the
                    // batch was queued.
                    if (_engine.CurrentChart.GetIsIdentifierLocked())
                        return;

                    var primaryIds = _engine.CurrentChart.PrimaryIdentifiersState;
                    _engine.CurrentChart.SetPrimaryIdentifiersState(new IdentifiersState(primaryIds.Identifiers.Union(ids), activeIds), true);
                });
            }
        }

        private void ApplicationPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "ActiveSymbols")
            {
                if (_broacastingIds)
                    return;

                // A snapshot of the symbols is taken and filtered. If nothing valid remains, the
                // event is ignored, so the chart's identifiers are not cleared.
                var activeSymbols = _app.ActiveSymbols.ToList();
                activeSymbols = TrimDownInvalidSymbols(activeSymbols);

                if (!activeSymbols.Any())
                    return;

                lock (_queueLock)
                {
                    // While queueing, the last change replaces the active list, and every change
                    // is added to the full id list.
                    if (_queueIdChanges)
                    {
                        _queuedActiveIds = new List<string>(activeSymbols);
                        _queuedIds.AddRange(activeSymbols);
                        return;
                    }
                }

                // The filtered list is captured, so later changes to the application's symbols do
                // not affect this update.
                _coordinator.ScheduleOnModel(() =>
                {
                    if (_engine.CurrentChart.GetIsIdentifierLocked())
                        return;

                    var ids = new IdentifiersState(_engine.CurrentChart.PrimaryIdentifiersState.Identifiers.Union(activeSymbols), activeSymbols);
                    _engine.CurrentChart.SetPrimaryIdentifiersState(ids, true);
                });
            }
        }

        private void HookUpEvents()
        {
            _app.PropertyChanged += ApplicationPropertyChanged;
        }

        private void UnhookEvents()
        {
            _app.PropertyChanged -= ApplicationPropertyChanged;
        }

        /// <summary>
        /// Cancelling only detaches from application events. The token is left unchanged.
        /// </summary>
        public void Cancel()
        {
            UnhookEvents();
        }
    }
}
