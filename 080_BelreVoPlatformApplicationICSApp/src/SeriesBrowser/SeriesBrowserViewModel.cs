/*
 * View model for the series browser. It holds the search text, the matched series, the chosen
 * series, and the subset and frequency filters, each as an observable property created in the
 * constructor. Setting QueryString reruns the search against the shared SeriesHierarchy, which is
 * fetched from the service provider and must be present. The view calls RaiseSeriesSelected to
 * fire SeriesSelected, whose handlers are stored in a WeakAwareEvent.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Shell;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;

namespace BelreVo.Platform.Application.ICS.Application.SeriesBrowser
{
    public class SeriesBrowserViewModel : ViewModelBase
    {
        #region Fields

        private readonly ObservableProperty<SeriesSubset>           _seriesSubset;
        private readonly ObservableProperty<FrequencySetting>       _relevantFrequency;
        private readonly ObservableProperty<SeriesItem>             _selectedSeries;

        /// <summary>
        /// Upper bound on how many items Requery puts into PrefixMatches.
        /// </summary>
        private const int MaxResults = 15;

        private readonly ObservableProperty<ObservableCollection<SeriesItem>> _prefixMatches;
        private readonly ObservableProperty<string> _queryString;
        /// <summary>
        /// Backing store for the SeriesSelected event; add and remove are forwarded to it.
        /// </summary>
        private readonly WeakAwareEvent<EventArgs> _seriesSelected;

        #endregion

        #region Properties

        public SeriesSubset SeriesSubset
        {
            get { return _seriesSubset.Value; }
            set { _seriesSubset.Value = value; }
        }

        public FrequencySetting RelevantFrequency
        {
            get { return _relevantFrequency.Value; }
            set { _relevantFrequency.Value = value; }
        }

        public SeriesHierarchy SeriesHierarchy { get; private set; }

        #endregion

        #region Events

        public event EventHandler<EventArgs> SeriesSelected
        {
            add { _seriesSelected.Add(value); }
            remove { _seriesSelected.Remove(value); }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// The names given to CreateProperty match the public property names. Construction throws
        /// if the provider has no SeriesHierarchy.
        /// </summary>
        public SeriesBrowserViewModel(IServiceProvider services)
            : base(services)
        {
            _queryString = CreateProperty("QueryString", string.Empty);
            _selectedSeries = CreateProperty<SeriesItem>("SelectedSeries");
            _prefixMatches = CreateProperty("PrefixMatches", new ObservableCollection<SeriesItem>());
            _seriesSubset = CreateProperty("SeriesSubset", SeriesSubset.Empty);
            _relevantFrequency = CreateProperty("RelevantFrequency", FrequencySetting.Automatic);
            _seriesSelected = new WeakAwareEvent<EventArgs>();
            SeriesHierarchy = Services.GetService<SeriesHierarchy>();
            if(SeriesHierarchy == null)
                throw new InvalidOperationException("Tried to get a service that wasn't available");
        }

        #endregion

        #region Properties
        #region Search

        /// <summary>
        /// A list of the matched objects in the tree
        /// </summary>
        public ObservableCollection<SeriesItem> PrefixMatches
        {
            get { return _prefixMatches.Value; }
            set { _prefixMatches.Value = value; }
        }
        
        /// <summary>
        /// The currently selected item in the tree
        /// </summary>
        public SeriesItem SelectedSeries
        {
            get { return _selectedSeries.Value; }
            set { _selectedSeries.Value = value; }
        }

        /// <summary>
        /// The query string, this implicitly updates the matched items list
        /// </summary>
        public string QueryString
        {
            get { return _queryString.Value; }
            set
            {
                _queryString.Value = value;
                // Non-empty text reruns the search. Null or empty text replaces PrefixMatches with
                // a new empty collection. Whitespace-only text still runs Requery, where splitting
                // yields no words and the matches are cleared.
                if(!string.IsNullOrEmpty(QueryString))
                    Requery();
                else
                    PrefixMatches = new ObservableCollection<SeriesItem>();
            }
        }
        #endregion

        #endregion

        #region Methods

        /// <summary>
        /// Publically visible method to call the hidden event.
        /// </summary>
        internal void RaiseSeriesSelected()
        {
            _seriesSelected.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Refresh the matched items
        /// </summary>
        private void Requery()
        {
            // A null separator array splits on whitespace, and empty entries are dropped; words
            // are then ordered longest first. This is a deferred query, so it is enumerated again
            // by Count() further down.
            var query_strings = QueryString.Split((char[]) null, StringSplitOptions.RemoveEmptyEntries).OrderByDescending(word => word.Length);
            // Counts, for each item, how many query words matched it. Distinct keeps one word from
            // counting twice for the same item.
            var matchCount = new System.Collections.Generic.Dictionary<SeriesItem, int>();
            foreach (var word in query_strings)
                foreach (var m in SeriesHierarchy.GetSeriesItemsMatchingPrefix(word, SeriesSubset.SeriesIds, RelevantFrequency).Distinct()) 
                    if (matchCount.ContainsKey(m))
                        ++matchCount[m];
                    else
                        matchCount.Add(m, 1);
            if (matchCount.Count == 0)
            {
                PrefixMatches.Clear();
                return;
            }
            // Items ordered by number of matched words, highest first.
            var order = (from kvp in matchCount orderby kvp.Value descending select kvp.Key).ToList();
            // The top item's count must be at least the word count minus one. For "gold price
            // index" (3 words) the best item needs 2 matches, otherwise the result is empty; with
            // 1 word the threshold is 0.
            int bestMatchScore = matchCount[order.First()];
            // Return empty set if best match is less than the number of search words minus one.
            if (bestMatchScore < query_strings.Count() - 1)
            {
                PrefixMatches.Clear(); 
                return;
            }

            // With the factor at 1, minMatchScore equals bestMatchScore, so only items tied with
            // the best count survive. If the best count is 3, items with 2 are dropped, and at
            // most MaxResults remain.
            float matchStdPercentage = 1f;
            int minMatchScore = (int)(bestMatchScore * matchStdPercentage);
            // Here a new collection replaces the old one, whereas the empty cases above clear the
            // existing collection in place.
            PrefixMatches = new ObservableCollection<SeriesItem>(
                    (from ser in order where matchCount[ser] >= minMatchScore select ser).Take(MaxResults)
                  );
        }
        #endregion
    }
}
