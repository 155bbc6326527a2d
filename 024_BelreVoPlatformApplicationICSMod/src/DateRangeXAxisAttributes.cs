using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.General;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Only members marked JsonProperty are read from or written to JSON, so the driver file must
    /// hold a "DaysToAttributes" object keyed by whole days.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class DateRangeXAxisAttributes
    {
        /// <summary>
        /// Sorted by day count so that enumeration runs from the shortest span upward, which the
        /// first-match search in GetAttributesForSpan depends on.
        /// </summary>
        [JsonProperty("DaysToAttributes")]
        private readonly SortedDictionary<int, IDictionary<string, string>> _daysToAttributes;
        private ISet<string> _allAttributes = null;

        /// <summary>
        /// A dictionary mapping all possible span length (in days) to an attribute, value loaded from a driver file.
        /// </summary>
        public IDictionary<int, IDictionary<string, string>> DaysToAttributes
        {
            get { return _daysToAttributes; }
        }

        /// <summary>
        /// Used by Json.NET, which fills the private readonly field directly; after this
        /// constructor alone the field is still null until deserialization sets it.
        /// </summary>
        [JsonConstructor]
        private DateRangeXAxisAttributes()
        {
        }

        /// <summary>
        /// Creates a new instance of <see cref="DateRangeXAxisAttributes"/> with a given dictionary.
        /// </summary>
        /// <param name="daysToAttributes">The proposed dictionary of durations and attributes.</param>
        private DateRangeXAxisAttributes(IDictionary<int, IDictionary<string, string>> daysToAttributes)
        {
            // A null argument yields an empty map rather than a null field, so the lookups below
            // never need a null check on this path.
            _daysToAttributes =
                new SortedDictionary<int, IDictionary<string, string>>(daysToAttributes ??
                                                                       new Dictionary<int, IDictionary<string, string>>());
        }

        /// <summary>
        /// Returns the set of attributes to associate to the zero-size timeframe interval. Useful for TickMode. The
        /// set of attributes should describe a `look` such that the label `MM/dd/yyyy` is perfectly displayed.
        /// </summary>
        /// <returns>The attributes corresponding to the TickMode look of the xAxis.</returns>
        public IDictionary<string, string> GetAttributesForTickMode()
        {
            IDictionary<string, string> attributesForTickMode;
            // An explicit 0-day entry wins; otherwise the smallest configured span stands in for
            // tick mode.
            if (!_daysToAttributes.TryGetValue(0, out attributesForTickMode))
            {
                if (DaysToAttributes.Count < 1)
                {
                    // With no entries at all an empty map is returned, never null.
                    attributesForTickMode = new Dictionary<string, string>();
                }
                else
                {
                    var firstEntry = DaysToAttributes.First();
                    attributesForTickMode = firstEntry.Value;
                }
            }
            return attributesForTickMode;
        }

        /// <summary>
        /// Returns the set of attributes which are associated to a given "span" of dates. The span
        /// is defined as the number of days between the end of the date range, and the start of the date
        /// range. "span" can probably be described better.
        /// </summary>
        /// <param name="span">A timeframe interval describing inclusively how much of a span of time the
        /// chart covers. If a chart covers 5 days, the number of days between the earliest and the latest
        /// should be ~4 days.</param>
        /// <returns>The set of attributes for the closest given "driver-value" of days which is greater than
        /// or equal to the given span of days. If no values exist, the set of attributes for the last date
        /// span is given instead. If no "driver-values" were given, an  empty collection of attributes is
        /// given.</returns>
        public IDictionary<string, string> GetAttributesForSpan(TimeSpan span)
        {
            // Returns the first, and so smallest, day count that covers the span. With keys 7, 30
            // and 365, a span of 10 days matches 30 and a span of exactly 7 days matches 7.
            foreach (var driverValue in DaysToAttributes)
            {
                if (TimeSpan.FromDays(driverValue.Key) >= span)
                {
                    return driverValue.Value;
                }
            }
            // Reached when the span is longer than every key, or when there are no keys at all.
            if (DaysToAttributes.Count < 1)
            {
                return new Dictionary<string, string>();
            }
            // A span longer than every key uses the largest key. With keys 7, 30 and 365, a span
            // of 400 days gets the 365 entry.
            var lastEntry = DaysToAttributes.Last();
            return lastEntry.Value;
        }

        /// <summary>
        /// A zero-computation snapshot of all attributes that will ever result from a call to
        /// <see cref="DateRangeXAxisAttributes.GetAttributesForTickMode"/> or
        /// <see cref="DateRangeXAxisAttributes.GetAttributesForSpan"/>. Preferred over calling
        /// <see cref="Enumerable.SelectMany{TSource,TResult}(System.Collections.Generic.IEnumerable{TSource},
        /// Func{TSource,IEnumerable{TResult}}, Func{TSource,TResult,string})"/> repeatedly on the result of
        /// <see cref="DaysToAttributes"/>.
        /// </summary>
        /// <remarks>
        /// This is immutable for the duration of the application's lifetime.
        /// </remarks>
        [JsonIgnore]
        public ISet<string> AllAttributes
        {
            get
            {
                // Built once on first read and then cached. Later changes to DaysToAttributes are
                // not reflected here.
                if (_allAttributes == null)
                {
                    // Collects attribute names only, not values. Names repeated across several day
                    // entries appear once.
                    return (_allAttributes =
                        new HashSet<string>(
                            _daysToAttributes.Values.SelectMany(attrsForDay => attrsForDay,
                                (attrsForDay, attrVal) => attrVal.Key)));
                }
                return _allAttributes;
            }
        }

        /// <summary>
        /// Creates a new instance of <see cref="DateRangeXAxisAttributes"/> with the proposed dictionary provided by
        /// driver file. If the driver file cannot be retrieved or deserialized, a new empty <see cref="DateRangeXAxisAttributes"/>
        /// instance is provided instead.
        /// </summary>
        /// <returns>The new, proposed <see cref="DateRangeXAxisAttributes"/> instance, or an empty dictionary
        /// <see cref="DateRangeXAxisAttributes"/> instance on failure.</returns>
        private static DateRangeXAxisAttributes InitDefault()
        {
            var fileContentsStr = ConfigFileReader.ReadFile("RangeAttributes.txt");
            var initializedDefaultObj = new DateRangeXAxisAttributes(new Dictionary<int, IDictionary<string, string>>());
            // An empty read leaves the empty instance in place, so Default is never null on this
            // path.
            if (fileContentsStr != string.Empty)
            {
                try
                {
                    initializedDefaultObj =
                        JsonConvert.DeserializeObject<DateRangeXAxisAttributes>(fileContentsStr);
                }
                catch (Exception ex)
                {
                    AtlasLogger.Error(
                        "Failed to parse x-axis range attributes driver file, defaulting to empty list.", ex);
                    // A parse failure also falls back to an empty instance, so callers see no
                    // entries rather than an exception.
                    initializedDefaultObj = new DateRangeXAxisAttributes(new Dictionary<int, IDictionary<string, string>>());
                }
            }
            return initializedDefaultObj;
        }

        /// <summary>
        /// Lazy defaults to thread-safe initialization, so the driver file is read at most once per
        /// run even with concurrent first access.
        /// </summary>
        private static readonly Lazy<DateRangeXAxisAttributes> _default = new
            Lazy<DateRangeXAxisAttributes>(InitDefault);

        /// <summary>
        /// Returns the default parsing of a driver file. This value is lazily instantiated once per application run.
        /// </summary>
        public static DateRangeXAxisAttributes Default
        {
            get { return _default.Value; }
        }
    }
}
