using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions
{
    /// <summary>
    /// A generic version of ChartLineLabelViewModel that allows you to change
    /// a property on every valid series.
    /// </summary>
    internal class SeriesListViewModel<T> : ViewModelBase
    {
        /// <summary>
        /// These names are used as property names for the option collections.
        /// </summary>
        public static readonly string SelectionOptionPropertyName = "SelectionOptions";
        public static readonly string DisabledSelectionOptionPropertyName = "DisabledSelectionOptions";

        readonly ChartProxy _chartProxy;
        /// <summary>
        /// One row per series; Add throws if the same series proxy comes up twice.
        /// </summary>
        readonly IDictionary<SeriesProxy, SeriesListEntry<T>> _proxyToListEntry = new Dictionary<SeriesProxy, SeriesListEntry<T>>();
        public IEnumerable<KeyValuePair<SeriesProxy, SeriesListEntry<T>>> ProxyToListEntry => _proxyToListEntry;

        readonly string _nameOfSelectedOptionProperty;

        IList<SeriesListEntry<T>> _entries;
        public IEnumerable<SeriesListEntry<T>> Entries => _entries;

        public string SelectionTitle { get; private set; }

        private readonly Func<T, string> _transformation;

        static readonly Func<SeriesProxy, bool> AlwaysTrue = _ => true;
        static readonly Func<SeriesProxy, bool> AlwaysFalse = _ => false;

        /// <summary>
        /// Builds the rows. It is run once by each public constructor after the fields are set,
        /// because rows read _nameOfSelectedOptionProperty and _transformation.
        /// </summary>
        void Initialize(
            Func<SeriesProxy, bool> seriesEnabledPredicate,
            Func<SeriesProxy, bool> seriesFilterPredicate,
            Func<SeriesProxy, IEnumerable<string>> enabledSeriesOptions,
            ObservableCollectionProperty<string> disabledSeriesOptions)
        {
            _entries = new List<SeriesListEntry<T>>();

            var index = 0;
            // Only plots the user may modify, and in them only editable series that pass the
            // filter, get a row.
            foreach (var plot in _chartProxy.PlotProxies.Where(p => p.CanBeModifiedByUser))
            {
                foreach (var series in plot.Series.Where(t =>t.IsEditable && seriesFilterPredicate(t)))
                {
                    // Index counts only the rows added, in plot-then-series order. For example,
                    // with two series in plot A and one in plot B, the indexes are 0, 1 and 2.
                    var entry =
                        seriesEnabledPredicate(series)
                            ? new SeriesListEntry<T>(plot, series, _nameOfSelectedOptionProperty, _transformation, enabledSeriesOptions(series), index++)
                            : new SeriesListEntry<T>(plot, series, _nameOfSelectedOptionProperty, _transformation, disabledSeriesOptions, index++, false) { SelectedOption = disabledSeriesOptions[0] };

                    _entries.Add(entry);
                    _proxyToListEntry.Add(series, entry);
                }
            }
        }

        /// <summary>
        /// Sets only the shared fields; each public constructor then calls Initialize.
        /// </summary>
        private SeriesListViewModel(
            ChartProxy chartProxy,
            string nameOfSelectedOptionProperty,
            string selectionTitle,
            Func<T, string> transformation,
            IServiceProvider serviceProvider)
            : base(serviceProvider)
        {
            _chartProxy = chartProxy;
            _nameOfSelectedOptionProperty = nameOfSelectedOptionProperty;
            _transformation = transformation;
            SelectionTitle = selectionTitle; ;
        }

        /// <summary>
        /// For when no filter or predicate are needed.
        /// </summary>
        /// <param name="chartProxy"></param>
        /// <param name="selectionOptions"></param>
        /// <param name="nameOfSelectedOptionProperty"></param>
        /// <param name="selectionTitle"></param>
        /// <param name="transformation"></param>
        /// <param name="serviceProvider"></param>
        internal SeriesListViewModel(
            ChartProxy chartProxy,
            IEnumerable<string> selectionOptions,
            string nameOfSelectedOptionProperty,
            string selectionTitle,
            Func<T, string> transformation,
            IServiceProvider serviceProvider)
            : this(chartProxy, nameOfSelectedOptionProperty, selectionTitle, transformation, serviceProvider)
        {
            // Every series gets the same collection, and no series is ever disabled.
            var selectionOptionsProp = CreateCollection<string>(SelectionOptionPropertyName, selectionOptions);
            var disabledSelectionOptionsProp = CreateCollection<string>(DisabledSelectionOptionPropertyName, Enumerable.Empty<string>());

            Initialize(AlwaysTrue, AlwaysTrue, _ => selectionOptionsProp, disabledSelectionOptionsProp);
        }

        /// <summary>
        /// Master case, this one will let you control everything!
        /// </summary>
        /// <param name="chartProxy">The chart that is being modified</param>
        /// <param name="isEnabledPredicate">Filter which defines which series may change the property</param>
        /// <param name="enabledSeriesSelectionOptions">The options to show when changes are available</param>
        /// <param name="disabledSeriesSelectionOptions">The options to show when changes are not available</param>
        /// <param name="nameOfSelectedOptionProperty">The name of the property which will be uses when changing the property.</param>
        /// <param name="selectionTitle">The title for the selection column.</param>
        /// <param name="transformation">The transformation used to render the sting shown for the available options for the property.</param>
        /// <param name="serviceProvider">needed for IServiceProvider</param>
        /// <param name="seriesFilterPredicate">Filter which defines which series will show up in the list</param>
        internal SeriesListViewModel(
            ChartProxy chartProxy,
            Func<SeriesProxy, bool> isEnabledPredicate,
            IEnumerable<string> enabledSeriesSelectionOptions,
            IEnumerable<string> disabledSeriesSelectionOptions,
            string nameOfSelectedOptionProperty,
            string selectionTitle,
            Func<T, string> transformation,
            IServiceProvider serviceProvider,
            Func<SeriesProxy, bool> seriesFilterPredicate = null)
            : this(chartProxy, nameOfSelectedOptionProperty, selectionTitle, transformation, serviceProvider)
        {
            // Series failing isEnabledPredicate get disabled rows showing
            // disabledSeriesSelectionOptions. A null seriesFilterPredicate lists every editable
            // series.
            var SelectionOptionsProp = CreateCollection<string>(SelectionOptionPropertyName, enabledSeriesSelectionOptions);
            Initialize(isEnabledPredicate, seriesFilterPredicate ?? AlwaysTrue, _ => SelectionOptionsProp, CreateCollection<string>(DisabledSelectionOptionPropertyName, disabledSeriesSelectionOptions));
        }

        /// <summary>
        /// This is how the viewmodel will be defaulted, if no seriesEnabledPredicate is specified, it will always be enabled.
        /// </summary>
        /// <param name="chartProxy"></param>
        /// <param name="seriesFilterPredicate"></param>
        /// <param name="selectionOptions"></param>
        /// <param name="nameOfSelectedOptionProperty"></param>
        /// <param name="selectionTitle"></param>
        /// <param name="transformation"></param>
        /// <param name="serviceProvider"></param>
        internal SeriesListViewModel(
            ChartProxy chartProxy,
            Func<SeriesProxy, bool> seriesFilterPredicate,
            IEnumerable<string> selectionOptions,
            string nameOfSelectedOptionProperty,
            string selectionTitle,
            Func<T, string> transformation,
            IServiceProvider serviceProvider)
            : this(chartProxy, nameOfSelectedOptionProperty, selectionTitle,transformation, serviceProvider)
        {
            // The disabled collection is empty, which is fine because AlwaysTrue keeps every row
            // enabled.
            var selectionOptionsProp = CreateCollection<string>(SelectionOptionPropertyName, selectionOptions);

            Initialize(AlwaysTrue, seriesFilterPredicate, _ => selectionOptionsProp, CreateCollection<string>(DisabledSelectionOptionPropertyName, Enumerable.Empty<string>()));
        }

        /// <summary>
        /// A case for when you want to provide master options to be used for all series.
        /// </summary>
        /// <param name="chartProxy"></param>
        /// <param name="seriesFilterPredicate"></param>
        /// <param name="masterSelectionOptions"></param>
        /// <param name="seriesSelectionOptions"></param>
        /// <param name="nameOfSelectedOptionProperty"></param>
        /// <param name="selectionTitle"></param>
        /// <param name="transformation"></param>
        /// <param name="serviceProvider"></param>
        internal SeriesListViewModel(
        ChartProxy chartProxy,
        Func<SeriesProxy, bool> seriesFilterPredicate,
        IEnumerable<string> masterSelectionOptions,
        Func<SeriesProxy, IEnumerable<string>> seriesSelectionOptions,
        string nameOfSelectedOptionProperty,
        string selectionTitle,
        Func<T, string> transformation,
        IServiceProvider serviceProvider)
        :
        this(chartProxy, nameOfSelectedOptionProperty, selectionTitle, transformation, serviceProvider)
        {
            // masterSelectionOptions is stored under SelectionOptions, but the rows take their
            // options from seriesSelectionOptions for each series.
            var selectionOptionsProp = CreateCollection<string>(SelectionOptionPropertyName, masterSelectionOptions);
            var disabledSelectionOptionsProp = CreateCollection<string>(DisabledSelectionOptionPropertyName, Enumerable.Empty<string>());

            Initialize(AlwaysTrue, seriesFilterPredicate, seriesSelectionOptions, disabledSelectionOptionsProp);
        }

        /// <summary>
        /// A case for when you need to basically do accept nearly all of the information needed, 
        /// but want to use the seriesFilterPredicate to tell if a change is allowed or not
        /// </summary>
        /// <param name="chartProxy"></param>
        /// <param name="seriesFilterPredicate"></param>
        /// <param name="filteredOpsPredicate"></param>
        /// <param name="nameOfSelectedOptionProperty"></param>
        /// <param name="selectionTitle"></param>
        /// <param name="transformation"></param>
        /// <param name="serviceProvider"></param>
        internal SeriesListViewModel(
            ChartProxy chartProxy,
            Func<SeriesProxy, bool> seriesFilterPredicate,
            Func<SeriesProxy, IEnumerable<string>> filteredOpsPredicate,
            string nameOfSelectedOptionProperty,
            string selectionTitle,
            Func<T, string> transformation,
            IServiceProvider serviceProvider)
            : this(chartProxy, nameOfSelectedOptionProperty, selectionTitle, transformation, serviceProvider)
        {
            // Each series gets its own options from filteredOpsPredicate; no row is disabled.
            var disabledSelectionOptionsProp = CreateCollection<string>(DisabledSelectionOptionPropertyName, Enumerable.Empty<string>());
            Initialize(AlwaysTrue, seriesFilterPredicate, filteredOpsPredicate, disabledSelectionOptionsProp);
        }
    }
}
