namespace BelreVo.Platform.Application.ICS.Application.Parameters.UI
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.Windows.Input;
    using BelreVo.Platform.Application.ICS.Application.Controls;
    using BelreVo.Platform.Application.ICS.Application.Infrastructure;
    using BelreVo.Platform.Application.ICS.Application.Logging;
    using BelreVo.Platform.Application.ICS.Application.Panes.ChartsPane;
    using BelreVo.Platform.Application.ICS.Application.Services;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.Core.Services;
    using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
    using BelreVo.Platform.Application.ICS.General.Utilities;
    using BelreVo.Platform.Application.ICS.Model.Proxies;
    using BelreVo.Platform.Application.ICS.Model.Services;
    using BelreVo.Platform.Application.ICS.Model;

    /// <summary>
    /// View Model (UI Interface) for the <see cref="PrimaryIdentifierParameter"/>.
    /// </summary>
    public class PrimaryIdentifierParameterViewModel : ParameterViewModel<PrimaryIdentifierParameter>
    {
        #region Fields

        private readonly IServiceProvider _services;

        private string _localExchange;
        private bool _isTypeAheadPrimaryOnly;
        private IEnumerable<string> _includedTypeaheadIdentifiers;
        private IEnumerable<string> _excludedTypeaheadIdentifiers;
        private IEnumerable<string> _identifierTypes;
        private bool _isCompositeCreationEnabled;
        private bool _isScreeningEnabled;
        private bool _showIdentifiersOnly;
        private IEnumerable<int> _identifierDatabases;
        private string _identifierSelectorWatermark;
        private string _graphAllLabel;
        private IdentifierResolutionTypeOption _identifierResolution;

        private double _instanceWidth;

        /// <summary>
        /// Occurs when [chart activated].
        /// </summary>
        public event EventHandler ChartActivated;
        #endregion Fields

        #region Properties

        public PrimaryIdentifierParameterViewModel(IServiceProvider services, PrimaryIdentifierParameter parameter)
            : base(parameter, services.GetServiceOrThrow<IParameterRegistry>())
        {
            _services = services;
            InitializeFromChartType();

            // The parameter's values are shown under this view model's names.
            parameter.ForwardProperty(this, p => p.Identifiers, v => v.Identifiers, OnPropertyChanged);
            parameter.ForwardProperty(this, p => p.IsGraphAllModeEnabled, v => v.IsGraphAllModeEnabled, OnPropertyChanged);
            parameter.ForwardProperty(this, p => p.SupportsGraphAllMode, v => v.SupportsGraphAllMode, OnPropertyChanged);
            parameter.ForwardProperty(this, p => p.IsGraphAllActive, v => v.IsGraphAllActive, OnPropertyChanged);
            parameter.ForwardProperty(this, p => p.AreIdentifiersLocked, v => v.AreIdentifiersLocked, OnPropertyChanged);
            parameter.ForwardProperty(this, p => p.CanGraphAllBypassLocking, v => v.CanGraphAllBypassLocking, OnPropertyChanged);

            // The identifier widget follows the host's home exchange and type-ahead setting.
            var hostSettings = services.GetServiceOrThrow<IHostSettingsService>();
            OnLocalExchangeChanged(hostSettings.HomeExchange);
            OnTypeAheadPrimaryOnlyChanged(hostSettings.IsTypeAheadPrimaryOnly);
            hostSettings.Subscribe(nameof(IHostSettingsService.HomeExchange), (s, e) => OnLocalExchangeChanged(hostSettings.HomeExchange), ThreadType.UI);
            hostSettings.Subscribe(nameof(IHostSettingsService.IsTypeAheadPrimaryOnly), (s, e) => OnTypeAheadPrimaryOnlyChanged(hostSettings.IsTypeAheadPrimaryOnly), ThreadType.UI);

            parameter.Chart.WeakBind(this, c => c.ChartTypeBehavior, OnChartBehaviorChanged);
            services.GetServiceOrThrow<BindableInstancePropertiesService>().WeakBind(this, b => b.InstanceWidth, OnInstanceWidthChanged);
        }

        /// <summary>
        /// Gets or sets the identifiers.
        /// </summary>
        /// <value>
        /// The identifiers.
        /// </value>
        public IdentifierCollection Identifiers
        {
            get
            {
                return this.Parameter.Identifiers;
            }

            set
            {
                // Assigning stores the collection on the parameter and then applies it unless
                // changes are being batched.
                this.Parameter.Identifiers = value;
                this.ApplyUnlessBatchingAsync();
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether this parameter has 
        /// graph all mode enabled. If enabled, identifiers from the units
        /// are used in the resulting chart.
        /// </summary>
        /// <value>
        /// <c>true</c> if this instance is graph all mode enabled; otherwise, <c>false</c>.
        /// </value>
        public bool IsGraphAllModeEnabled
        {
            get
            {
                return this.Parameter.IsGraphAllModeEnabled;
            }

            set
            {
                Parameter.IsGraphAllModeEnabled = value;
                // Usage statistics are recorded only when graph all mode is turned on, never when
                // it is turned off.
                if (value)
                {
                    // new logging
                    var statsLogger = _services.GetServiceOrThrow<ILoggingService>().CreateLogger(LoggingConstants.GraphAllIdsLoggingKey);
                    statsLogger.AddEntry(LoggingConstants.IsEnabled, true);
                    // The count is taken from the identifiers at the moment the mode is enabled.
                    statsLogger.AddEntry(LoggingConstants.IdentifierCount, Identifiers.All.Count);
                    statsLogger.FlushLoggingContents();
                }
                // The apply call is not awaited; the setter returns before the parameter finishes
                // applying.
                this.ApplyUnlessBatchingAsync();
            }
        }

        /// <summary>
        /// Gets a value indicating whether this parameter can support 
        /// graph all mode.
        /// </summary>
        /// <value>
        ///   <c>true</c> if this parameter can enter graph all mode; otherwise, <c>false</c>.
        /// </value>
        public bool SupportsGraphAllMode
        {
            get
            {
                return this.Parameter.SupportsGraphAllMode;
            }
        }

        /// <summary>
        /// Gets a value indicating whether the underlying point chart 
        /// of this parameter is currently in graph all mode.
        /// </summary>
        /// <value>
        ///   <c>true</c> if this parameter is graph all active; otherwise, <c>false</c>.
        /// </value>
        public bool IsGraphAllActive
        {
            get
            {
                return this.Parameter.IsGraphAllActive;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether this instance is locked.
        /// </summary>
        /// <value>
        ///   <c>true</c> if this instance is locked; otherwise, <c>false</c>.
        /// </value>
        public bool AreIdentifiersLocked
        {
            get
            {
                return this.Parameter.AreIdentifiersLocked;
            }

            set
            {
                // The lock state is logged with the invariant culture, so the text is the same
                // whatever the user's locale.
                LogUsageUtilities.LogAsRawValue("IdLockSet", value.ToString(CultureInfo.InvariantCulture));
                this.Parameter.AreIdentifiersLocked = value;
                this.ApplyUnlessBatchingAsync();
            }
        }

        /// <summary>
        /// Gets a value indicating whether the GraphAll parameter can wrest control
        /// away from the identifiers from the 'lock layout'.
        /// </summary>
        /// <value>
        ///   <c>true</c> if this instance can graph all bypass locking; otherwise, <c>false</c>.
        /// </value>
        public bool CanGraphAllBypassLocking
        {
            get
            {
                return this.Parameter.CanGraphAllBypassLocking;
            }
        }

        /// <summary>
        /// Gets the parent HWND for the application
        /// </summary>
        /// <value>
        /// The parent HWND.
        /// </value>
        public IntPtr ParentHwnd
        {
            get
            {
                // Throws if no application window service is registered.
                return _services.GetServiceOrThrow<IApplicationWindow>().Handle;
            }
        }

        /// <summary>
        /// Gets the local exchange ID the underlying parameter is associated to get composites
        /// based off market data permissions.
        /// </summary>
        /// <value>
        /// The exchange ID.
        /// </value>
        public string LocalExchange
        {
            get
            {
                return _localExchange;
            }

            private set
            {
                SetProperty(ref _localExchange, value);
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether typeahead should display Primary only.
        /// </summary>
        /// <value>
        /// <c>true</c> if is typeahead shows primary only otherwise, <c>false</c>.
        /// </value>
        public bool IsTypeAheadPrimaryOnly
        {
            get
            {
                return _isTypeAheadPrimaryOnly;
            }

            private set
            {
                SetProperty(ref _isTypeAheadPrimaryOnly, value);
            }
        }

        /// <summary>
        /// Gets identifier types for this parameter in the chart.
        /// </summary>
        /// <value>
        /// The identifier types.
        /// </value>
        public IEnumerable<string> IdentifierTypes
        {
            get
            {
                return _identifierTypes;
            }

            private set
            {
                SetProperty(ref _identifierTypes, value);
            }
        }

        /// <summary>
        /// Gets identifier resolution for the instance.
        /// </summary>
        /// <value>
        /// The indetifier resolution.
        /// </value>
        public IdentifierResolutionTypeOption IdentifierResolution
        {
            get
            {
                return _identifierResolution;
            }

            private set
            {
                SetProperty(ref _identifierResolution, value);
            }
        }

        /// <summary>
        /// Gets the included typeahead identifiers.
        /// </summary>
        /// <value>
        /// The included typeahead identifiers.
        /// </value>
        public IEnumerable<string> IncludedTypeaheadIdentifiers
        {
            get
            {
                return _includedTypeaheadIdentifiers;
            }

            private set
            {
                SetProperty(ref _includedTypeaheadIdentifiers, value);
            }
        }

        /// <summary>
        /// Gets the excluded typeahead identifiers.
        /// </summary>
        /// <value>
        /// The excluded typeahead identifiers.
        /// </value>
        public IEnumerable<string> ExcludedTypeaheadIdentifiers
        {
            get
            {
                return _excludedTypeaheadIdentifiers;
            }

            private set
            {
                SetProperty(ref _excludedTypeaheadIdentifiers, value);
            }
        }

        /// <summary>
        /// Gets a value indicating whether screening should be enabled in this identifier parameter.
        /// </summary>
        /// <value>
        ///   <c>true</c> if this instance is screening enabled; otherwise, <c>false</c>.
        /// </value>
        public bool IsScreeningEnabled
        {
            get
            {
                return _isScreeningEnabled;
            }

            private set
            {
                SetProperty(ref _isScreeningEnabled, value);
            }
        }

        /// <summary>
        /// Gets a value indicating whether composite creation should be enabled in this identifier parameter.
        /// </summary>
        /// <value>
        ///   <c>true</c> if this instance is composite creation enabled; otherwise, <c>false</c>.
        /// </value>
        public bool IsCompositeCreationEnabled
        {
            get
            {
                return _isCompositeCreationEnabled;
            }

            private set
            {
                SetProperty(ref _isCompositeCreationEnabled, value);
            }
        }

        /// <summary>
        /// Gets a value indicating whether the chart should inclue Identirfiers Bonds and Corps (show_Identifiers_Only).
        /// </summary>
        /// <value>
        /// The show identifiers only.
        /// </value>
        public bool ShowIdentifiersOnly
        {
            get
            {
                return _showIdentifiersOnly;
            }

            private set
            {
                SetProperty(ref _showIdentifiersOnly, value);
            }
        }

        /// <summary>
        /// Gets identifiers in enabled databases.
        /// </summary>
        /// <value>
        /// The identifiers in enabled databases.
        /// </value>
        public IEnumerable<int> IdentifierDatabases
        {
            get
            {
                return _identifierDatabases;
            }

            private set
            {
                SetProperty(ref _identifierDatabases, value);
            }
        }

        /// <summary>
        /// Gets watermark text for identifier selector.
        /// </summary>
        /// <value>
        /// The watermark text for the identifier selector.
        /// </value>
        public string IdentifierSelectorWatermark
        {
            get
            {
                return _identifierSelectorWatermark;
            }

            private set
            {
                SetProperty(ref _identifierSelectorWatermark, value);
            }
        }

        /// <summary>
        /// Gets graph all instance button label.
        /// </summary>
        /// <value>
        /// The label of the graph all button.
        /// </value>
        public string GraphAllLabel
        {
            get
            {
                return _graphAllLabel;
            }

            private set
            {
                SetProperty(ref _graphAllLabel, value);
            }
        }

        /// <summary>
        /// Gets the command to be invoked to broadcast the current
        /// selection to the rest of the application layout.
        /// </summary>
        /// <value>The broadcast identifiers command.</value>
        public ICommand BroadcastIdentifiersCommand
        {
            get
            {
                return new StrongRelayCommand<IdentifiersChangedEventArgs>(BroadcastIdentifiers);
            }
        }

        #endregion Properties

        #region Methods

        /// <summary>
        /// Broadcasts the identifiers.
        /// </summary>
        /// <param name="e">The <see cref="IdentifiersChangedEventArgs"/> instance containing the event data.</param>
        public void BroadcastIdentifiers(IdentifiersChangedEventArgs e)
        {
            // Identifiers that arrived through a sync are not sent back out, which stops the
            // selection from echoing around the workspace.
            if (e.Source == IdentifiersChangedSource.Other) // don't broadcast sync identifiers
            {
                return;
            }

            // Only the active identifiers are broadcast, and the returned task is not awaited.
            this._services.GetServiceOrThrow<ISymbolService>().BroadcastActiveSymbolsAsync(e.NewValue.Active);
        }

        private void OnChartActivated(object sender, EventArgs e)
        {
            ChartActivated?.Invoke(this, EventArgs.Empty);
        }

        private void InitializeFromChartType()
        {
            // get some type-specific configuration values
            if (this.Parameter.Chart is PriceChartProxy)
            {
                this.RecomputeGraphAllLabel();
            }
            else if (this.Parameter.Chart is SpreadChartProxy)
            {
                this.IdentifierSelectorWatermark = ParameterUIResources.PrimaryIdentifier_SpreadChartWatermark;
                this.ShowIdentifiersOnly = true;
                this.RecomputeGraphAllLabel();
            }
            else if (this.Parameter.Chart is YieldCurveChartProxy)
            {
                // Yield curve charts restrict lookups to a single identifier database.
                this.IdentifierDatabases = new[] { 141 };
                this.IdentifierResolution = IdentifierResolutionTypeOption.TickerRegion;
                this.RecomputeGraphAllLabel();
            }
            else
            {
                // Any chart type other than the three handled here is rejected, so this fails for
                // new chart proxy types until they are added.
                throw new NotSupportedException("Chart type not supported");
            }

            // These two are turned off for every supported chart type once the type-specific
            // values are set.
            this.IsScreeningEnabled = false;
            this.IsCompositeCreationEnabled = false;
        }

        private double InstanceWidth
        {
            get
            {
                return _instanceWidth;
            }

            set
            {
                _instanceWidth = value;
                // Setting the width recomputes the label at once; the stored value itself is not
                // what the label reads.
                this.RecomputeGraphAllLabel();
            }
        }

        private void RecomputeGraphAllLabel()
        {
            // Spread charts always use the bonds label whatever the width.
            if (this.Parameter.Chart is SpreadChartProxy)
            {
                GraphAllLabel = ChartsResources.GraphAllBonds;
                return;
            }
            // The width is read from the shared service rather than from the cached field. For
            // example, 599 gives the short "IDs" label and 600 gives the full one.
            var instanceWidth = _services.GetServiceOrThrow<BindableInstancePropertiesService>().InstanceWidth;
            GraphAllLabel = instanceWidth < 600d ? ChartsResources.GraphAllIDs : ChartsResources.GraphAllIdentifiers;
        }

        private void UpdateChartBehavior(ChartBehavior behavior)
        {
            // A null behavior leaves the previous identifier type settings in place.
            if (behavior == null)
            {
                return;
            }

            this.IdentifierTypes = behavior.PrimaryIdentifierTypes;
            this.IncludedTypeaheadIdentifiers = behavior.IncludedTypeAheadIdentifierTypes;
            this.ExcludedTypeaheadIdentifiers = behavior.ExcludedTypeAheadIdentifierTypes;
        }

        #endregion Methods

        private void OnLocalExchangeChanged(string exchange)
        {
            LocalExchange = exchange;
        }

        private void OnTypeAheadPrimaryOnlyChanged(bool isPrimaryOnly)
        {
            IsTypeAheadPrimaryOnly = isPrimaryOnly;
        }

        private void OnChartBehaviorChanged(ChartBehavior behavior)
        {
            UpdateChartBehavior(behavior);
        }

        private void OnInstanceWidthChanged(double width)
        {
            InstanceWidth = width;
        }
    }
}
