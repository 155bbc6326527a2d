/*
 * Wraps an IdentifiersManager built from the selection API so that a yield curve chart can read
 * and change its primary identifiers. The manager's state and active identifier are bound as
 * properties, and the manager's change events are forwarded through the internal handler fields.
 * In graph-all mode the class also tracks the primary identifiers that are not active and raises
 * NonPrimaryGraphedTickersChanged with the tickers added and removed. The constructor needs a
 * SelectionAPICreationService. When an ISymbolService is registered, the constructor seeds the
 * primary state from that service's yield curve import identifiers, with travelling identifiers
 * turned off.
 */
namespace BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve {
    using General;
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.CodeAnalysis;
    using System.Linq;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.Model.Benchmarks;
    using BelreVo.Platform.Application.ICS.Model.Services;

    public class YieldCurveChartIdentifierManager : BaseChartIdentifierManager {
        /// <summary>
        /// Holds the non-active primary identifiers last reported to listeners. It is replaced with
        /// a new list rather than changed in place, and it is compared against a freshly computed
        /// list to find deltas.
        /// </summary>
        private List<string>
            _nonPrimaryGraphedTickers = new List<string>();

        public YieldCurveChartIdentifierManager(ITemplateVariableState state, 
                                                    IServiceProvider serviceProvider, Action setTravellingIdsAction)
            : base(state, serviceProvider, setTravellingIdsAction) {
            var primaryServices = serviceProvider.GetService<SelectionAPICreationService>();

            // Without this service, construction fails here, before any handler is attached.
            if (primaryServices == null) {
                throw new InvalidOperationException("Selection API creation service required.");
            }
            PrimaryIdentifiersMan = new IdentifiersManager(primaryServices.CreateSelectionAPI());
            // The handlers are attached before the import-settings seeding below, so any state
            // change that the seeding causes reaches OnPrimaryIdentifiersStateChanged.
            PrimaryIdentifiersMan.IdentifiersStateChanged += OnPrimaryIdentifiersStateChanged;
            PrimaryIdentifiersMan.PreviewIdentifiersStateChanged += OnPrimaryPreviewIdentifiersStateChanged;

            // PrimaryIdentifiersState reads this bound value, so it always shows the manager's own
            // State property.
            _primaryIdentifiersState = BindProperty<IdentifiersState>(PrimaryIdentifiersStatePropertyName, 
                PrimaryIdentifiersMan, IdentifiersManager.StatePropertyName);
            _primaryActiveIdentifier = BindProperty<string>(PrimaryActiveIdentifierPropertyName, 
                PrimaryIdentifiersMan, IdentifiersManager.ActiveIdentifierPropertyName);

            // The base class sets primary state through SetPrimaryIdStateAction, and that call is
            // routed to the manager's SetState.
            _setPrimaryIdStateActionToBeUsedInBase = identifiersState => PrimaryIdentifiersMan.SetState(identifiersState);

            var symbolService = serviceProvider.GetService<ISymbolService>();
            // When no ISymbolService is registered, seeding is skipped and the manager keeps the
            // state it was created with.
            if (symbolService != null) {
                var primaryIdsFromImportSettings = symbolService.GetImportIdentfiers(ChartType.YIELD_CURVE);
                SetPrimaryIdentifiersState(primaryIdsFromImportSettings, setTravellingIdentifiers: false);
            }
        }

        private IdentifiersManager PrimaryIdentifiersMan { get; set; }

        public static readonly string PrimaryIdentifiersStatePropertyName = "PrimaryIdentifiersState";
        private readonly BoundProperty<IdentifiersState> _primaryIdentifiersState;
        public override IdentifiersState PrimaryIdentifiersState {
            get { return _primaryIdentifiersState.Value; }
        }

        private readonly Action<IdentifiersState> _setPrimaryIdStateActionToBeUsedInBase;
        protected override Action<IdentifiersState> SetPrimaryIdStateAction {
            get { return _setPrimaryIdStateActionToBeUsedInBase; }
        }

        /// <summary>
        /// The string value is spelled differently from the C# property name, so bindings should
        /// use this constant rather than a literal.
        /// </summary>
        public static readonly string PrimaryActiveIdentifierPropertyName = "PrimaryActiveIndentifier";
        private readonly BoundProperty<string> _primaryActiveIdentifier;
        public string PrimaryActiveIdentifier {
            get { return _primaryActiveIdentifier.Value; }
            // Setting this replaces the whole active set with a one-element list; a null value
            // gives a list that contains null.
            set { PrimaryIdentifiersMan.SetActiveIdentifiers(new List<string> {value}); }
        }

        public IEnumerable<string> PrimaryActiveIdentifiers {
            get { return PrimaryIdentifiersMan.ActiveIdentifiers; }
            set { PrimaryIdentifiersMan.SetActiveIdentifiers(value); }
        }

        public IEnumerable<string> PrimaryIdentifiers {
            get { return PrimaryIdentifiersMan.Identifiers; }
            set { PrimaryIdentifiersMan.SetIdentifiers(value); }
        }

        public void UpdateHomeExchange(string homeExchange) {
            PrimaryIdentifiersMan.UpdateHomeExchange(homeExchange);
        }

        /// <summary>
        /// These are plain delegate fields, not events, so code in the same assembly can assign
        /// them; the Raise methods below invoke them only when they are non-null.
        /// </summary>
        internal EventHandler<IdentifiersChangedEventArgs> PrimaryIdentifiersChanged;
        internal EventHandler<ActiveIdentifiersChangedEventArgs> PrimaryActiveIdentifiersChanged;
        internal EventHandler<IdentifiersStateChangedEventArgs> PreviewPrimaryIdentifiersStateChanged;

        public event TickersChangedEventHandler NonPrimaryGraphedTickersChanged;

        public override bool IsGraphAllMode {
            set {
                // An unchanged value returns early, so no recomputation runs and no event is
                // raised.
                if (IsGraphAllMode == value) {
                    return;
                }
                // The base value is set first so that HandleNonPrimaryGraphedIdentifiersChanged
                // sees the new mode.
                base.IsGraphAllMode = value;
                HandleNonPrimaryGraphedIdentifiersChanged();
            }
        }

        public override IEnumerable<string> NonPrimaryGraphedIdentifiers {
            get {
                // Outside graph-all mode this is empty, whatever the stored list holds.
                return IsGraphAllMode ? _nonPrimaryGraphedTickers : Enumerable.Empty<string>();
            }
        }

        public void InitializeNonPrimaryGraphedIdentifiers(IEnumerable<string> nonPrimaryGraphedIdentifiers) {
            // Copies the input without raising NonPrimaryGraphedTickersChanged; a null argument
            // throws ArgumentNullException from ToList.
            _nonPrimaryGraphedTickers = nonPrimaryGraphedIdentifiers.ToList();
        }

        /// <summary>
        /// Computes deltas against the stored list. Example: primary identifiers {A,B,C}, active
        /// {B} and stored {A,D} give the target {A,C}, so C is added, D is removed and the stored
        /// list becomes {A,C}.
        /// </summary>
        private void HandleNonPrimaryGraphedIdentifiersChanged() {
            IList<string> tickersAdded;
            IList<string> tickersRemoved;
            if (IsGraphAllMode) {
                // This list holds the primary identifiers that are not currently active.
                IList<string> activePrimaryIdentifiers = PrimaryIdentifiers.Except(PrimaryActiveIdentifiers).ToList();
                tickersAdded = activePrimaryIdentifiers.Except(_nonPrimaryGraphedTickers).ToList();
                tickersRemoved = _nonPrimaryGraphedTickers.Except(activePrimaryIdentifiers).ToList();
            } else {
                tickersAdded = new List<string>();
                tickersRemoved = _nonPrimaryGraphedTickers;
            }
            // Outside graph-all mode NonPrimaryGraphedIdentifiers is empty, so the stored list
            // ends up empty.
            _nonPrimaryGraphedTickers =
                new List<string>(NonPrimaryGraphedIdentifiers.Except(tickersRemoved).Union(tickersAdded));
            RaiseNonPrimaryGraphedIdentifiersChanged(tickersAdded, tickersRemoved);
        }

        private void RaiseNonPrimaryGraphedIdentifiersChanged(IList<string> tickersAdded, IList<string> tickersRemoved) {
            var handler = NonPrimaryGraphedTickersChanged;
            if (handler != null) {
                // The stored list is still updated when there are no listeners, and no event is
                // raised when nothing changed.
                if (!tickersAdded.Any() && !tickersRemoved.Any()) {
                    return;
                }
                // Every delta is reported with a null first argument and the TickerRemoval type,
                // whether tickers were added or removed.
                var tickersChangedEventArgs = new TickersChangedEventArgs(null, TickersChangedRemovalType.TickerRemoval,
                    tickersAdded, tickersRemoved);
                handler(this, tickersChangedEventArgs);
            }
        }

        //#### Primary - IDs ####
        private void OnPrimaryIdentifiersStateChanged(object sender, IdentifiersStateChangedEventArgs e) {
            // A locked ID only triggers OnLockedIDSetAttempt; the change is still forwarded below.
            if (IsIdLocked) {
                OnLockedIDSetAttempt();
            }
            IdentifiersChangedEventArgs identifiersChangedEventArgs = e.IdentifiersChangedArgs;
            if (identifiersChangedEventArgs != null) {
                RaisePrimaryIdentifiersChanged(identifiersChangedEventArgs);
            }
            ActiveIdentifiersChangedEventArgs activeIdentifiersChangedEventArgs = e.ActiveIdentifiersChangedArgs;
            if (activeIdentifiersChangedEventArgs != null) {
                RaisePrimaryActiveIdentifiersChanged(activeIdentifiersChangedEventArgs);
            }
            // Outside graph-all mode the tracked list is not recomputed when identifiers change.
            if (IsGraphAllMode) {
                HandleNonPrimaryGraphedIdentifiersChanged();
            }
        }

        private void OnPrimaryPreviewIdentifiersStateChanged(object sender, IdentifiersStateChangedEventArgs e) {
            // The preview args are passed on unchanged, with this manager as the sender.
            RaisePreviewPrimaryIdentifiersStateChanged(e);
        }

        private void RaisePreviewPrimaryIdentifiersStateChanged(IdentifiersStateChangedEventArgs e) {
            if (PreviewPrimaryIdentifiersStateChanged != null) {
                PreviewPrimaryIdentifiersStateChanged(this, e);
            }
        }

        private void RaisePrimaryIdentifiersChanged(IdentifiersChangedEventArgs e) {
            if (PrimaryIdentifiersChanged != null) {
                PrimaryIdentifiersChanged(this, e);
            }
        }

        private void RaisePrimaryActiveIdentifiersChanged(ActiveIdentifiersChangedEventArgs e) {
            if (PrimaryActiveIdentifiersChanged != null) {
                PrimaryActiveIdentifiersChanged(this, e);
            }
        }
    }
}
