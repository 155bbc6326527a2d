/*
 * Mirrors a chart's primary identifiers, Graph All state and identifier lock as bindable
 * properties, and writes edited values back to the chart. The constructor binds four chart
 * properties to handlers that refresh Identifiers, SupportsGraphAllMode, IsGraphAllActive and
 * AreIdentifiersLocked. IsGraphAllModeEnabled is not fed from the chart and holds only the
 * requested value. ApplyCoreAsync compares the requested values with the chart's current ones,
 * refuses invalid combinations, and chains the needed setter calls in a fixed order.
 */
using System;
using System.Diagnostics.Contracts;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Application.Controls;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using log4net;

namespace BelreVo.Platform.Application.ICS.Application.Parameters
{
    /// <summary>
    /// A parameter class that represents the chart's primary ID, Graph-All mode enabled/disable, and identifier location
    /// </summary>
    public class PrimaryIdentifierParameter : ChartParameter
    {
        private static readonly ApplicationParameterDescriptor _descriptor = new ApplicationParameterDescriptor("chart.primaryid", ParameterScope.Chart, ParameterResources.ChartPrimaryId_Name);
        private static readonly ILog Log = LogManager.GetLogger(typeof(PrimaryIdentifierParameter));

        private IdentifierCollection _identifiers;
        private bool _supportsGraphAllMode;
        /// <summary>
        /// Requested Graph All state, set from outside; _isGraphAllActive below is what the chart
        /// reports, and ApplyCoreAsync compares the request against the chart's IsGraphAllMode.
        /// </summary>
        private bool _isGraphAllModeEnabled;
        private bool _areIdentifiersLocked;
        private bool _canGraphAllBypassLocking;
        private bool _isGraphAllActive;

        /// <summary>
        /// The descriptor for this parameter
        /// </summary>
        public static ApplicationParameterDescriptor Descriptor => _descriptor;

        /// <summary>
        /// Identifies if the chart supports Graph All Mode
        /// </summary>
        public bool SupportsGraphAllMode
        {
            get { return _supportsGraphAllMode; }
            private set { SetProperty(ref _supportsGraphAllMode, value); }
        }

        /// <summary>
        /// The value indicating whether the chart has Graph All Mode enabled
        /// </summary>
        public bool IsGraphAllModeEnabled
        {
            get { return _isGraphAllModeEnabled; }
            set { SetProperty(ref _isGraphAllModeEnabled, value); }
        }

        /// <summary>
        /// Gets a value indicating whether Graph All mode is currently in effect
        /// </summary>
        public bool IsGraphAllActive
        {
            get { return _isGraphAllActive; }
            private set { SetProperty(ref _isGraphAllActive, value); }
        }

        /// <summary>
        /// Gets the current collection of identifiers in the view's Identifiers control
        /// </summary>
        public IdentifierCollection Identifiers
        {
            get { return _identifiers; }
            set { SetProperty(ref _identifiers, value); }
        }

        /// <summary>
        /// Gets a value indicating whether the [AreIDs locked].
        /// </summary>
        /// <value><c>true</c> if [AreIDs locked]; otherwise, <c>false</c>.</value>
        public bool AreIdentifiersLocked
        {
            get { return _areIdentifiersLocked; }
            set { SetProperty(ref _areIdentifiersLocked, value); }
        }

        /// <summary>
        /// Indicates whether Graph-All can bypass the identifier autolock behavior
        /// </summary>
        public bool CanGraphAllBypassLocking
        {
            get { return _canGraphAllBypassLocking; }
            private set { SetProperty(ref _canGraphAllBypassLocking, value); }
        }

        private void UpdateIdentifiers(IdentifiersState identifiers)
        {
            // A null chart state becomes IdentifierCollection.Empty, so this path never leaves
            // Identifiers null; only the public setter can, which ApplyCoreAsync guards against.
            Identifiers = identifiers == null ? IdentifierCollection.Empty : IdentifierCollection.IdentifierStateToCollection(identifiers);
        }

        private void UpdateChartBehavior(ChartBehavior behavior)
        {
            // A null behavior leaves SupportsGraphAllMode at its previous value, which starts as
            // false.
            if (behavior != null)
                SupportsGraphAllMode = behavior.CanToggleGraphAllMode;
        }

        private void InitializeByChartType()
        {
            // Spread charts may not toggle Graph All while identifiers are locked; every other
            // chart type may.
            CanGraphAllBypassLocking = !(Chart is SpreadChartProxy);
        }


        public PrimaryIdentifierParameter(ChartProxy chart)
            : base(_descriptor, chart)
        {
            InitializeByChartType();
            // These bindings keep the read-side properties in step with the chart, so later edits
            // to Identifiers or AreIdentifiersLocked are judged against live chart values.
            Chart.WeakBind(this, c => c.PrimaryIdentifiersState, UpdateIdentifiers);
            Chart.WeakBind(this, c => c.ChartTypeBehavior, UpdateChartBehavior);
            Chart.WeakBind(this, c => c.IsGraphAllMode, isGraphAll => IsGraphAllActive = isGraphAll);
            Chart.WeakBind(this, c => c.IsIDLocked, isLocked => AreIdentifiersLocked = isLocked);
        }
        protected override Task ApplyCoreAsync()
        {
            if (Identifiers == null)
            {
                Log.Error("Atempted to apply null identifier collection");
                return Tasks.NoOp;
            }

            // Each flag marks one aspect that differs from the chart; if all three are false,
            // every branch below is skipped and NoOp is returned.
            var applyGraphAll = IsGraphAllModeEnabled != Chart.IsGraphAllMode;
            var applyIdentifiers = !Identifiers.ToIdentifiersState().Equals(Chart.PrimaryIdentifiersState);
            var applyLocking = AreIdentifiersLocked != Chart.IsIDLocked;

            // An unsupported Graph All toggle aborts the whole apply, including any identifier or
            // lock change made in the same request.
            if (applyGraphAll && !SupportsGraphAllMode)
            {
                Log.Error("Attempted to toggle Graph All mode but the chart does not support it");
                return Tasks.NoOp;
            }

            // Example: the chart is locked, AreIdentifiersLocked stays true and the identifiers
            // differ, so the apply is refused. If the request also unlocks, AreIdentifiersLocked
            // is false and the check passes. Newly locking also passes because applyLocking is
            // true and the lock is set last.
            if (((applyGraphAll && !CanGraphAllBypassLocking) || applyIdentifiers) && AreIdentifiersLocked && !applyLocking)
            {
                Log.Error("Attempted change identifiers while identifiers are locked");
                return Tasks.NoOp;
            }

            Log.InfoFormat("Applying primary identifiers; Locked={0} GraphAll={1} Identifiers={2}", AreIdentifiersLocked, IsGraphAllModeEnabled, Identifiers);

            var applyTasks = Tasks.NoOp;
            // The order is: unlock, turn Graph All off, write identifiers, turn Graph All on,
            // lock. The identifiers are therefore written while the chart is unlocked, and the new
            // lock only takes effect after every other change.
            if (!AreIdentifiersLocked && applyLocking)
                applyTasks = applyTasks.Then(() => Chart.SetIsIDLockedAsync(false));
            if (!IsGraphAllModeEnabled && applyGraphAll)
                applyTasks = applyTasks.Then(() => Chart.SetIsGraphAllModeAsync(false));
            if (applyIdentifiers)
                applyTasks = applyTasks.Then(() => Chart.SetPrimaryIdentifiersStateAsync(Identifiers.ToIdentifiersState()));
            if (IsGraphAllModeEnabled && applyGraphAll)
                applyTasks = applyTasks.Then(() => Chart.SetIsGraphAllModeAsync(true));
            if (AreIdentifiersLocked && applyLocking)
                applyTasks = applyTasks.Then(() => Chart.SetIsIDLockedAsync(true));

            return applyTasks;
        }
    }
}
