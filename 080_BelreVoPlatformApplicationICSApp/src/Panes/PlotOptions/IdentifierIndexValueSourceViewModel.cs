/*
 * Index value source that takes the index base from an identifier. It holds an
 * IdentifierCollection that starts with a single identifier and calls the base
 * OnDataModePropertyChanged whenever that collection is replaced. It also exposes the plot's home
 * exchange and the application window handle.
 */
using BelreVo.Platform.Application.ICS.Application.Controls;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using System;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
    public class IdentifierIndexValueSourceViewModel : IndexValueSourceViewModel
    {
        public const string IdentifiersPropertyName = "Identifiers";
        public const string LocalExchangePropertyName = "LocalExchange";
        private readonly ObservableProperty<IdentifierCollection> _Identifiers;
        /// <summary>
        /// Bound to the plot property named by ICS_Plot.HomeExchangePropertyName, so LocalExchange
        /// follows that property.
        /// </summary>
        private readonly BoundProperty<string> _localExchange;
        public IdentifierCollection Identifiers
        {
            get
            {
                return this._Identifiers.Value;
            }

            set
            {
                this._Identifiers.Value = value;
            }
        }

        public string LocalExchange => this._localExchange.Value;

        /// <summary>
        /// The handle is looked up from the IApplicationWindow service on every read instead of
        /// being stored.
        /// </summary>
        public IntPtr ParentHwnd
        {
            get
            {
                return this.Services.GetServiceOrThrow<IApplicationWindow>().Handle;
            }
        }

        public IdentifierIndexValueSourceViewModel(
          IServiceProvider services,
          string identifier,
          PlotProxy plot)
          : base(services, PlotOptionsResources.IdentifierIndexValueSourceLabel)
        {
            // Seeded with a single-element collection built from the constructor's identifier;
            // DataModeViewModel passes the plot's CustomTicker here.
            this._Identifiers = this.CreateProperty<IdentifierCollection>("Identifiers", IdentifierCollection.Single(identifier));
            this._localExchange = this.BindProperty<string>("LocalExchange", (ObservableObject)plot, ICS_Plot.HomeExchangePropertyName);
            // Only replacing the whole collection raises ValueChanged here; DataModeViewModel
            // reads Identifiers.Current when it builds IndexInfo.
            this._Identifiers.ValueChanged += (s, e) => this.OnDataModePropertyChanged();
        }
    }
}
