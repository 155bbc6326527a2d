/*
 * Supplies series and series-group definitions parsed from the static resource manager's series
 * library XML, and builds ad-hoc date/value series on top of them. Every public member goes
 * through Parse. Parse returns the cached SeriesLibraryData snapshot unless a chart-state value
 * used by the XML has changed since that snapshot was built. A new parse records the current state
 * values with its results, so the next NeedsParse call can compare against them. Snapshots are
 * published whole with an atomic compare-exchange rather than a lock, so each caller works on one
 * complete snapshot.
 */
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading;
using System;

namespace BelreVo.Platform.Application.ICS.Model.Services
{
    /// <summary>
    /// The SeriesLibrary defines the Ids and Behaviors of all Series supported by Intelligent Charting
    /// </summary>
    [Export(typeof(ISeriesLibrary))]
    [PartCreationPolicy(CreationPolicy.Shared)]
    public class SeriesLibrary : ISeriesLibrary
    {
        /// <summary>
        /// LINQ concentrations can be heavy on allocations. Server environments can therefore bloat gen-2 memory
        /// quickly. By caching the last parse, and not constantly creating new dictionaries, lists and strings, we
        /// can reduce the load on the garbage collector.
        /// </summary>
        private class SeriesLibraryData
        {
            /// <summary>
            /// Date source dimension from the parser. CreateDateValueSeries copies its attributes
            /// and feed settings, and TryGetDateSource reports whether it is null.
            /// </summary>
            private readonly IcsSeriesXmlParser.DataSourceDimension _dateSource;
            /// <summary>
            /// Map from setting id to chart-state key, taken from the parser; its values are the
            /// state keys that NeedsParse re-reads.
            /// </summary>
            private readonly IDictionary<string, string> _stateKeyDictionary;
            private readonly IDictionary<string, SeriesBehavior> _series;
            private readonly IDictionary<string, SeriesBehaviorGroup> _seriesGroups;

            // noted state values the last time this library was parsed.
            private readonly IDictionary<string, string> _lastResolvedKeys;

            public IcsSeriesXmlParser.DataSourceDimension DateSource { get { return _dateSource; } }
            public IDictionary<string, string> StateKeyDictionary { get { return _stateKeyDictionary; } }
            public IDictionary<string, SeriesBehavior> Series { get { return _series; } }
            public IDictionary<string, SeriesBehaviorGroup> SeriesGroups { get { return _seriesGroups; } }
            public IDictionary<string, string> LastResolvedKeys { get { return _lastResolvedKeys; } }

            public SeriesLibraryData(
                    IcsSeriesXmlParser.DataSourceDimension dateSource,
                    IDictionary<string, string> stateKeyDictionary,
                    IDictionary<string, SeriesBehavior> series,
                    IDictionary<string, SeriesBehaviorGroup> seriesGroups,
                    IDictionary<string, string> lastResolvedKeys)
            {
                _dateSource = dateSource;
                _stateKeyDictionary = stateKeyDictionary;
                _series = series;
                _seriesGroups = seriesGroups;
                _lastResolvedKeys = lastResolvedKeys;
            }
        }

        private readonly IStaticResourceManager _staticResourceManager;
        private readonly State _state;

        /// <summary>
        /// The current snapshot, null until the first Parse. Parse replaces it with a new instance
        /// instead of editing it, so a caller holding an older snapshot keeps a consistent view.
        /// </summary>
        private SeriesLibraryData _data;

        public SeriesBehavior DefaultSeriesBehavior
        {
            get
            {
                SeriesBehavior seriesBehavior;
                // When the library has no "ICS Series" entry, a fresh series is built instead,
                // with empty description, formula and real-time field, needing a ticker and
                // without fiscal frequencies. That fallback is rebuilt on each read.
                if (!TryGetSeries("ICS Series", out seriesBehavior))
                {
                    seriesBehavior = CreateDateValueSeries("ICS Series", string.Empty, string.Empty, string.Empty, true, false);
                }

                Contract.Ensures(Contract.Result<SeriesBehavior>() != null);
                return seriesBehavior;
            }
        }

        /// <summary>
        /// exposes what keys in the chart state correlate with configuration parameters on series leading to duplicate key behavior
        /// </summary>
        public IDictionary<string, string> StateKeyDictionary
        {
            get
            {
                // Reading this property can trigger a reparse if tracked state values have
                // changed.
                IDictionary<string, string> stateKeyDictionary = Parse().StateKeyDictionary;

                Contract.Ensures(Contract.Result<IDictionary<string, string>>() != null);
                return stateKeyDictionary;
            }
        }

        [ImportingConstructor]
        public SeriesLibrary(IStaticResourceManager staticResourceManager, State state)
        {
            Contract.Requires(staticResourceManager != null);
            Contract.Requires(state != null);

            _staticResourceManager = staticResourceManager;
            _state = state;
        }

        public bool TryGetSeries(string seriesId, out SeriesBehavior seriesBehavior)
        {
            Contract.Requires(seriesId != null);

            return Parse().Series.TryGetValue(seriesId, out seriesBehavior);
        }


        public bool TryGetSeriesGroup(string seriesGroupId, out SeriesBehaviorGroup seriesBehaviorGroup)
        {
            Contract.Requires(seriesGroupId != null);

            var data = Parse();

            SeriesBehavior seriesBehavior;

            // An explicit group takes precedence over a series with the same id.
            if (data.SeriesGroups.TryGetValue(seriesGroupId, out seriesBehaviorGroup))
            {
                return true;
            }
            if (data.Series.TryGetValue(seriesGroupId, out seriesBehavior))
            {
                // A lone series is wrapped as a one-member group with the series id and menu
                // title. The wrapper is built anew on each call and not stored.
                seriesBehaviorGroup = new SeriesBehaviorGroup(
                    seriesBehavior.Id,
                    seriesBehavior.MenuTitle,
                    new[] { seriesBehavior });
                return true;
            }

            return false;
        }

        public SeriesBehavior CreateDateValueSeries(
            string id,
            string description,
            string formula,
            string rtField,
            bool needsTicker,
            bool supportsFiscalFrequencies,
            DataType type = DataType.Float,
            DataType xType = DataType.Date,
            IDictionary<string, string> xAttrs = null,
            IDictionary<string, string> yAttrs = null)
        {
            Contract.Requires(!string.IsNullOrEmpty(id));
            Contract.Requires(description != null);
            Contract.Requires(formula != null);
            Contract.Requires(rtField != null);

            var data = Parse();

            // Clone Chart Attributes
            var clonedChartAttributes = data.DateSource.ChartAttributes.ToDictionary(
                x => x.Key,
                x => x.Value);

            // Add X Attributes
            if (xAttrs != null)
            {
                foreach (var xAttr in xAttrs)
                {
                    // Indexer assignment means an x attribute with an existing key replaces the
                    // date source's value instead of throwing.
                    clonedChartAttributes[xAttr.Key] = xAttr.Value;
                }
            }

            // Float series start with the default value-format attribute, and yAttrs are applied
            // after it, so a y attribute with the same key overrides it. The cast is needed
            // because Dictionary exposes Add(KeyValuePair) only through ICollection.
            var clonedYAttributes = new Dictionary<string, string>();

            // Add Y Attributes
            if (type == DataType.Float)
            {
                ((ICollection<KeyValuePair<string, string>>)clonedYAttributes).Add(Globals.FdsChartDefaultValueDataFormatAttribute);
            }
            if (yAttrs != null)
            {
                foreach (var yAttr in yAttrs)
                {
                    clonedYAttributes[yAttr.Key] = yAttr.Value;
                }
            }

            // Wraps the new data item in a single DataSourceReference. It holds an FQL definition
            // of the formula with TimeSpan.MaxValue, a real-time definition for rtField with the
            // default BinStrategy, an empty intraday definition and the x and y data types, all
            // under the date source's FQL, real-time, intraday and label settings.
            var keysReference = new DataSourceReference(
                new DataSourceDescriptor(

                    // DataItemDefinition
                    new DataItemDefinition(
                        id,
                        
                        // FQL
                        new FqlDataItemDefinitions(
                            data.DateSource.Fql,
                            new FqlDataItemDefinition(
                                formula,
                                TimeSpan.MaxValue)),

                        // RTT
                        new RealTimeDataItemDefinitions(
                            data.DateSource.RealTime,
                            new RealTimeDataItemDefinition(rtField, default(BinStrategy))),

                        // FQL Intraday
                        new IntradayDataItemDefinitions(
                            data.DateSource.Intraday,
                            IntradayDataItemDefinition.Empty),

                        // DataTypes
                        new DataTypes(xType, type),

                        // NeedsTicker
                        needsTicker,

                        // SupportsFiscalFrequencies
                        supportsFiscalFrequencies,
                         
                        // SupportsFlexSpans 
                        true,

                        // SupportedFrequencies
                        (IEnumerable<string>)null),

                    // ChartDefinition
                    new FdsChartInfo(
                        data.DateSource.Label,
                        new DataSourceLabelInfo(description, false),
                        clonedChartAttributes,
                        clonedYAttributes)),
                    
                // Limit
                true,
                
                // Hidden
                true,
                                
                // isTicker
                false,
               
                new Dictionary<string, string>()
                {
                    {LineDrawStyleCategory.Instance.Type, LineDrawStyleCategory.Instance.ValueDrawStyleRole}
                },
                
                // isConstituent
                false);

            SeriesBehavior seriesBehavior;
            // When the library defines "ICS Series", the new series is derived from it through
            // With, using the new id, description and data source. Otherwise a bare SeriesBehavior
            // is built from the same three values.
            var seriesBehaviorNew = data.Series.TryGetValue("ICS Series", out seriesBehavior) ?
                seriesBehavior.With(id, description, new[]{ keysReference }, null) :
                new SeriesBehavior(id, description, new[]{ keysReference });
            // The label is set from the description on both paths.
            seriesBehaviorNew.Label = description;

            Contract.Ensures(Contract.Result<SeriesBehavior>() != null);
            return seriesBehaviorNew;
        }

        public bool TryGetDateSource(out IcsSeriesXmlParser.DataSourceDimension dataSource)
        {
            var data = Parse();

            dataSource = data.DateSource;
            // False when the parsed library has no date source.
            return dataSource != null;
        }

        private SeriesLibraryData Parse()
        {
            var snapshot = _data;
            // _data is read once into a local, so the check and the compare-exchange below refer
            // to the same snapshot even if another thread publishes meanwhile.
            if (!NeedsParse(snapshot))
            {
                return snapshot;
            }

            // The XML is parsed again here on every cache miss, using the library XML, the chart
            // state and a false flag.
            var parser = IcsSeriesXmlParserFactory.GetIcsSeriesXmlParser(_staticResourceManager.SeriesLibraryXml, _state, false);

            // Map state keys
            IDictionary<string, string> stateKeyDictionary = new Dictionary<string, string>();
            // Records the current value of each state key that has one. Keys with no value are
            // left out, and NeedsParse reads that as "had no value".
            foreach (var stateKey in parser.SettingKeysById.Values)
            {
                string stateValue = null;
                if (_state.TryGetString(stateKey, ref stateValue))
                {
                    stateKeyDictionary[stateKey] = stateValue;
                }
            }

            var result = new SeriesLibraryData(
                parser.DateSource,
                parser.SettingKeysById,
                parser.SeriesBehaviorsById,
                parser.SeriesBehaviorGroupsById,
                stateKeyDictionary);

            // Publishes only if no other thread has replaced the snapshot since it was read. If
            // one has, this result is discarded and the snapshot now in _data is returned.
            Interlocked.CompareExchange(ref _data, result, snapshot);

            return _data;
        }

        /// <summary>
        /// True when there is no snapshot yet, or when a tracked state key has gained or lost a
        /// value or now holds a different string. Example: a key recorded as "A" that now reads "B"
        /// gives true. A key absent both then and now leaves both values null and counts as
        /// unchanged.
        /// </summary>
        private bool NeedsParse(SeriesLibraryData data)
        {
            if (data == null)
            {
                return true;
            }

            foreach (var stateKey in data.StateKeyDictionary.Values)
            {
                string lastHandledValue;
                string newValue = null;

                bool hadValue = data.LastResolvedKeys.TryGetValue(stateKey, out lastHandledValue);
                bool newHasValue = _state.TryGetString(stateKey, ref newValue);

                if ((hadValue != newHasValue) || // handles stateKey no longer exists
                    (lastHandledValue != newValue))
                {
                    return true;
                }
            }

            return false;
        }
    }
}
