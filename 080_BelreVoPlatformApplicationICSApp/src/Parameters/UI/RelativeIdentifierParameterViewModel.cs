/*
 * View model that connects a RelativeIdentifierParameter to the benchmark identifier picker. The
 * constructor reads the host's home exchange into LocalExchange and re-reads it on the UI thread
 * whenever it changes. It also mirrors the parameter's Identifiers into this model's Identifiers
 * and refreshes IdentifierTypes from the chart's behavior. User edits arrive through
 * SetIdentifiersCommand, which calls SetIdentifiersAsync to write the identifiers back and apply
 * them. ParentHwnd and BenchmarkMenu resolve their services from the provider on every read.
 */
using System;
using System.Diagnostics.Contracts;
using System.Windows.Input;
using BelreVo.Platform.Application.ICS.Application.Controls;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Benchmarks;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;

namespace BelreVo.Platform.Application.ICS.Application.Parameters.UI
{
    /// <summary>
    /// View model for <see cref="RelativeIdentifierParameter"/>
    /// </summary>
    public class RelativeIdentifierParameterViewModel : ParameterViewModel<RelativeIdentifierParameter>
    {
        #region Fields

        /// <summary>
        /// Proxy to the associated chart
        /// </summary>
        private readonly ChartProxy _chart;
        /// <summary>
        /// Kept so ParentHwnd and BenchmarkMenu can look up services on each read rather than
        /// caching them.
        /// </summary>
        private readonly IServiceProvider _services;
        /// <summary>
        /// Backing field for Identifiers, fed from the parameter by the binding made in the
        /// constructor.
        /// </summary>
        private BenchmarkIdentifierCollection _identifiers;
        private ICommand _setIdentifiersCommand;
        private string _localExchange;
        /// <summary>
        /// Backing field for IdentifierTypes, filled only from a non-null chart behavior in
        /// UpdateChartBehavior.
        /// </summary>
        private System.Collections.Generic.IEnumerable<string> _identifierTypes;

        #endregion Fields

        #region public UI Properties

        /// <summary>
        /// Gets or sets the identifiers.
        /// </summary>
        public BenchmarkIdentifierCollection Identifiers
        {
            get { return _identifiers; }
            set { SetProperty(ref _identifiers, value); }
        }

        /// <summary>
        /// Gets the set identifiers command.
        /// </summary>
        public ICommand SetIdentifiersCommand { get { return _setIdentifiersCommand; } }

        /// <summary>
        /// Gets the handle of the parent window.
        /// </summary>
        public IntPtr ParentHwnd { get { return this._services.GetServiceOrThrow<IApplicationWindow>().Handle; } }

        /// <summary>
        /// Gets the identifier types.
        /// </summary>
        public System.Collections.Generic.IEnumerable<string> IdentifierTypes { get { return _identifierTypes; } private set { SetProperty(ref _identifierTypes, value); } }

        /// <summary>
        /// Gets the local exchange.
        /// </summary>
        public string LocalExchange { get { return _localExchange; } private set { SetProperty(ref _localExchange, value); } }

        /// <summary>
        /// Gets the benchmark menu.
        /// </summary>
        public BenchmarkMenu BenchmarkMenu
        {
            // Maps the Comparison menu type to its name, then fetches that menu by name; the
            // spread view model uses the Relative type instead.
            get { return this._services.GetServiceOrThrow<IStaticResourceManager>().BenchmarkMenus.Menus[BenchmarkMenus.BenchmarkMenuNames[BenchmarkMenus.BenchmarkMenuType.Comparison]]; }
        }

        #endregion public UI Properties

        #region Public Methods
        public RelativeIdentifierParameterViewModel(IServiceProvider services, RelativeIdentifierParameter parameter, ChartProxy chart)
            : base(parameter, services.GetServiceOrThrow<IParameterRegistry>())
        {
            _chart = chart;
            _services = services;
            // The command receives the picker's change arguments and forwards them to
            // SetIdentifiersAsync.
            _setIdentifiersCommand = new StrongRelayCommand<BenchmarkIdentifiersChangedEventArgs>(e => SetIdentifiersAsync(e));
            // The identifier widget follows the host's home exchange.
            var hostSettings = services.GetServiceOrThrow<IHostSettingsService>();
            // Read once here so LocalExchange has a value before any change notification arrives.
            LocalExchange = hostSettings.HomeExchange;
            // Each later HomeExchange change is re-read from the service and assigned on the UI
            // thread.
            hostSettings.Subscribe(nameof(IHostSettingsService.HomeExchange), (s, e) => LocalExchange = hostSettings.HomeExchange, ThreadType.UI);
            // Keeps this model's Identifiers in step with the parameter, including the values
            // written by SetIdentifiersAsync.
            Parameter.WeakBind(this, p => p.Identifiers, identifiers => Identifiers = identifiers);
            // Each change of the chart's behavior runs UpdateChartBehavior.
            _chart.WeakBind(this, c => c.ChartTypeBehavior, UpdateChartBehavior);
        }


        /// <summary>
        /// Applies the benchmark identifiers to the parameter.
        /// </summary>
        /// <param name="e">The <see cref="BenchmarkIdentifiersChangedEventArgs"/> instance containing the event data.</param>
        public System.Threading.Tasks.Task SetIdentifiersAsync(BenchmarkIdentifiersChangedEventArgs e)
        {
            Contract.Requires(e != null);
            // Changes reported with source Other leave the parameter untouched and return
            // Tasks.NoOp.
            if (e.Source == BenchmarkIdentifiersChangedSource.Other)
            {
                return Tasks.NoOp;
            }

            // The new identifiers go into the parameter first, so the apply step works on them.
            this.Parameter.Identifiers = e.NewValue;

            return this.ApplyUnlessBatchingAsync();
        }

        #endregion Public Methods

        #region Private Methods

        private void UpdateChartBehavior(ChartBehavior behavior)
        {
            // A null behavior keeps the last IdentifierTypes instead of clearing it.
            if (behavior != null)
            {
                this.IdentifierTypes = behavior.PrimaryIdentifierTypes;
            }
        }

        #endregion Private Methods
    }
}
