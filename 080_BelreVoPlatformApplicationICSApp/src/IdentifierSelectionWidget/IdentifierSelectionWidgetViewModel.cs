/*
 * Holds the identifiers of a selection widget as an IdentifierCollection together with a selection
 * mode, and mirrors them into IdData, one row per identifier, for display. Every assignment to
 * Identifiers, whether from the constructor, the delete command or a binding, raises ValueChanged,
 * which clears IdData, queues a metadata fetch for each identifier and rebuilds the rows.
 * GetSelectedIdentifiers then reads the collection according to the mode.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Application.IdentifierSelectionWidget
{
    using Controls;
    using General;
    using General.FetcherCache.TickerMetadata;
    using GalaSoft.MvvmLight.Command;
    using Linq;

    /// <summary>
    /// The get selected identifiers method returns the set of highlighted identifier - useful for multisave and single save  – if selection mode is single the list has one element entity, multiple selection returns all of the available identifiers.
    /// </summary>
    public class IdentifierSelectionWidgetViewModel : ViewModelBase
    {
        public IEnumerable<string> IdentifierTypes
        {
            get
            {
                // A new array is split from the space-separated list on every read.
                return "PORT EQUITY CA_MUT IND MUT XRATES COU YIELD COMM FUT ETF DEBT_ALL DEBT_MUNI OPT OPX CDS_INDICES TULLET_RATES".Split(' ');
            }
        }

        private readonly string _homeExchange;
        public string HomeExchange { get { return _homeExchange; } }

        /// <summary>
        /// Always returns the Standard widget type.
        /// </summary>
        public IdWidgetType WidgetType { get { return Controls.IdWidgetType.Standard; } }

        private const string IdDataPropertyName = "IdData";
        private readonly ObservableCollectionProperty<IdentifierData> _idData;
        public IList<IdentifierData> IdData
        {
            get { return _idData.Value; }
            // Reset replaces the whole contents of the observable collection, not just single
            // items.
            private set { _idData.Reset(value); }
        }

        private const string IdentifiersPropertyName = "Identifiers";
        private readonly ObservableProperty<IdentifierCollection> _identifiers;
        public IdentifierCollection Identifiers
        {
            get { return _identifiers.Value; }
            set { _identifiers.Value = value; }
        }

        /// <summary>
        /// If a single selection, returns the selected identifier.
        /// Otherwise (a multi selection), returns all identifiers.
        /// </summary>
        /// <returns>A list of selected identifiers.</returns>
        public IList<string> GetSelectedIdentifiers()
        {
            // In Single mode only the first Active identifier is returned, or an empty list when
            // none is active. In Multiple mode every identifier is returned, active or not.
            if (IdentifierSelectionMode == IdentifierSelectionMode.Single)
            {
                // The Active collection will only have one element at this time.
                return !Identifiers.Active.Any() ?
                    new List<string>()
                    : new List<string> { Identifiers.Active.First() };
            }
            else
            {
                return Identifiers.All;
            }
        }

        private const string IdentifierSelectionModePropertyName = "IdentifierSelectionMode";
        private readonly ObservableProperty<IdentifierSelectionMode> _identifierSelectionMode;
        public IdentifierSelectionMode IdentifierSelectionMode
        {
            get { return _identifierSelectionMode.Value; }
            set { _identifierSelectionMode.Value = value; }
        }

        public class IdentifierData
        {
            internal IdentifierData(string ticker, IServiceProvider services)
            {
                if(services == null)
                {
                    throw new ArgumentNullException("services");
                }

                Ticker = ticker;

                // The initial value and the loader both build the same placeholder, filled from
                // the ticker with every other argument empty or null. The actual metadata fetch is
                // queued separately in OnIdentifiersChanged.
                _tickerData = new ObservableAsynchronousLazy<TickerMetadata>(
                    new TickerMetadata().With(ticker, "", null, null, null, null, null),
                    () => new TickerMetadata().With(ticker, "", null, null, null, null, null)
                );
            }

            private readonly ObservableAsynchronousLazy<TickerMetadata> _tickerData;
            public ObservableAsynchronousLazy<TickerMetadata> TickerData
            {
                get
                {
                    return _tickerData;
                }
            }
            public readonly string Ticker;
        }

        private readonly RelayCommand<IdentifierData> _deleteIdCommad;
        public System.Windows.Input.ICommand DeleteIdCommand
        {
            get
            {
                return _deleteIdCommad;
            }
        }

        public IdentifierSelectionWidgetViewModel(IServiceProvider services, 
            IEnumerable<string> identifiers,
            string primaryId) : base(services)
        {
            // The mode defaults to Single and switches to Multiple only when identifiers are given
            // without a primaryId. With an empty list it stays Single.
            _identifierSelectionMode = CreateProperty(IdentifierSelectionModePropertyName, IdentifierSelectionMode.Single);
            _identifiers = CreateProperty(IdentifiersPropertyName, IdentifierCollection.Empty);

            //Handler for Ids Added/Removed from the Widget
            _identifiers.ValueChanged += OnIdentifiersChanged;

            var host = Services.GetService<IChartingApplication>();
            _homeExchange = host.HostApplicationSettings.HomeExchange;

            // The collection must exist before Identifiers is assigned, because the ValueChanged
            // handler clears and refills it.
            _idData = CreateCollection<IdentifierData>(IdDataPropertyName);
            _deleteIdCommad = new RelayCommand<IdentifierData>(DeleteIdCommandHandler);

            if (identifiers.Any())
            {
                // Puts primaryId first and appends the other identifiers without duplicates. For
                // example, [X, P, Y] with primary P becomes [P, X, Y], and every identifier starts
                // out active.
                var idCollection = !string.IsNullOrEmpty(primaryId)
                    ? IdentifierCollection.AllActive(new List<string> { primaryId }.Union(identifiers.Except(primaryId)))
                    : IdentifierCollection.AllActive(identifiers);

                if (string.IsNullOrEmpty(primaryId))
                {
                    IdentifierSelectionMode = IdentifierSelectionMode.Multiple;
                }

                Identifiers = idCollection;
            }
            else
            {
                Identifiers = IdentifierCollection.Empty;
            }
        }

        private void DeleteIdCommandHandler(IdentifierData toDelete)
        {
            // Without produces a new collection, and assigning it fires ValueChanged, which
            // rebuilds IdData without the deleted ticker.
            Identifiers = Identifiers.Without(toDelete.Ticker);
        }

        private void OnIdentifiersChanged(object sender, ValueChangedEventArgs<IdentifierCollection> e)
        {
            // The rows are rebuilt from scratch on every change, so earlier IdentifierData objects
            // and their placeholder metadata are dropped.
            _idData.Clear();

            var tmdCache = Services.GetService<TickerMetadataCache>();

            // All fetches are queued before any row is created, and they cover every identifier in
            // the collection, not only the active ones.
            foreach (var idString in e.NewValue.All)
            {
                tmdCache.QueueTickerMetadataFetchJob(idString);
            }

            foreach (var idString in e.NewValue.All)
            {
                _idData.Add(new IdentifierData(idString, Services));
            }
        }
    }
}
