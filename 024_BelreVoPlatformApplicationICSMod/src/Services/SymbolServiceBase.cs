/*
 * Base for symbol services. Concrete subclasses provide broadcasting, the active symbol list and
 * the queueing of change events. This class keeps identifier states per chart type so identifiers
 * can carry over when the chart type changes. A previous chart exports its primary state, or a
 * caller sets one directly; a new chart type then imports the union of the states stored for its
 * compatible types, looked up in a fixed static map. Every read or write of the stored states
 * happens under one lock per manager, and a static helper drops symbols that look like serialized
 * JSON arrays but fail to parse.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using Newtonsoft.Json;
using BelreVo.Platform.Application.ICS.Core.Serialization.Json;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.ChartTypes;

namespace BelreVo.Platform.Application.ICS.Model.Services
{
    /// <summary>
    ///     Represents a symbol service base
    /// </summary>
    public abstract class SymbolServiceBase : ISymbolService
    {
        #region Protected Classes

        /// <summary>
        ///     Represents a travelling identifiers manager
        /// </summary>
        protected class TravelingIdentifiersManager
        {
        #region Fields

            /// <summary>
            ///     ChartType -> compatible chart types mapping
            /// </summary>
            private static readonly IDictionary<ChartType, List<ChartType>> IdentifierCompatiblityMap = new Dictionary<ChartType, List<ChartType>>
                                                                                                           {
                                                                                                               {
                                                                                                                   ChartType.BaseChart,
                                                                                                                   new List
                                                                                                                       <ChartType>
                                                                                                                       {
                                                                                                                           ChartType
                                                                                                                               .
                                                                                                                               BaseChart,
                                                                                                                           ChartType
                                                                                                                               .
                                                                                                                               Consensus,
                                                                                                                           ChartType
                                                                                                                               .
                                                                                                                               Eps
                                                                                                                               ,
                                                                                                                           ChartType
                                                                                                                               .
                                                                                                                               Estimates
                                                                                                                       }
                                                                                                               },
                                                                                                               {
                                                                                                                   ChartType
                                                                                                                       .
                                                                                                                       Estimates,
                                                                                                                   new List
                                                                                                                       <ChartType>
                                                                                                                       {
                                                                                                                           ChartType
                                                                                                                               .
                                                                                                                               Estimates
                                                                                                                       }
                                                                                                               },
                                                                                                               {
                                                                                                                   ChartType
                                                                                                                       .
                                                                                                                       Consensus,
                                                                                                                   new List
                                                                                                                       <ChartType>
                                                                                                                       {
                                                                                                                           ChartType
                                                                                                                               .
                                                                                                                               Consensus,
                                                                                                                           ChartType
                                                                                                                               .
                                                                                                                               BaseChart,
                                                                                                                           ChartType
                                                                                                                               .
                                                                                                                               Eps,
                                                                                                                           ChartType
                                                                                                                               .
                                                                                                                               Estimates
                                                                                                                       }
                                                                                                               },
                                                                                                               {
                                                                                                                   ChartType
                                                                                                                       .
                                                                                                                       ApsImpliedValuation,
                                                                                                                   new List
                                                                                                                       <ChartType>
                                                                                                                       {
                                                                                                                           ChartType
                                                                                                                               .
                                                                                                                               ApsImpliedValuation
                                                                                                                       }
                                                                                                               },
                                                                                                               {
                                                                                                                   ChartType
                                                                                                                       .
                                                                                                                       Rebased,
                                                                                                                   new List
                                                                                                                       <ChartType>
                                                                                                                       {
                                                                                                                           ChartType
                                                                                                                               .
                                                                                                                               Rebased
                                                                                                                       }
                                                                                                               }
                                                                                                           };

            /// <summary>
            ///     The lock object
            /// </summary>
            private readonly object _classLock = new object();
            /// <summary>
            ///     Chart type -> identifiers state mapping
            /// </summary>
            private readonly IDictionary<ChartType, IdentifiersState> _travellingIdentifiers = new Dictionary<ChartType, IdentifiersState>();

        #endregion

        #region Public Methods

            /// <summary>
            /// Exports the previous identifiers state
            /// </summary>
            /// <param name="previousChart">The previous chart.</param>
            public void ExportPreviousChartIdentifiers(ICS_Chart previousChart)
            {
                // The caller must pass the chart being left; its IDManager decides whether
                // anything is stored.
                Contract.Requires(null != previousChart);

                // The lock guards _travellingIdentifiers, which SetTravellingIdentifiers and
                // GetImportIdentfiers also access under the same lock. The static compatibility
                // map is only read, never changed.
                lock (_classLock)
                {
                    // The previous chart's IDManager supplies both the exporting flag and the
                    // state to store.
                    var idManager = previousChart.IDManager;
                    // A chart that is not exporting leaves every stored entry as it was, including
                    // the one for its own chart type.
                    if (!idManager.IsExportingIdentifiers)
                    {
                        // keep the original state of travelling identifiers.
                        return;
                    }

                    // The chart's type becomes the key, so exporting two charts of the same type
                    // keeps only the later state.
                    var oldCharType = previousChart.GetChartType();
                    // Only the primary identifiers state is used; its identifiers and active
                    // identifiers go into a new IdentifiersState stored under the chart type.
                    var illStadingIdentifiers = idManager.PrimaryIdentifiersState;

                    // save copy of the ids
                    _travellingIdentifiers[oldCharType] = new IdentifiersState(illStadingIdentifiers.Identifiers, illStadingIdentifiers.ActiveIdentifiers);
                }
            }

            /// <summary>
            ///     Sets the traveling identifiers.
            /// </summary>
            /// <param name="type">The type of the chart.</param>
            /// <param name="ids">The identifiers state.</param>
            public void SetTravellingIdentifiers(ChartType type, IdentifiersState ids)
            {
                // This overwrites any entry for the type with the given object itself. ids should
                // not be null, because GetImportIdentfiers reads its Identifiers and
                // ActiveIdentifiers whenever the type is compatible with a requested one.
                lock (_classLock)
                {
                    _travellingIdentifiers[type] = ids;
                }
            }

            /// <summary>
            ///     Gets the identifiers for import.
            /// </summary>
            /// <param name="type">The chart tye.</param>
            /// <returns>The list of identifiers for import</returns>
            public IdentifiersState GetImportIdentfiers(ChartType type)
            {
                // The lock is held for the whole merge, so an export or set running at the same
                // time is seen either fully before or fully after this read.
                lock (_classLock)
                {
                    // A requested type without its own row in the map gets the empty state even if
                    // identifiers were stored for it. Eps is an example: it appears only inside
                    // other types' lists.
                    if (!IdentifierCompatiblityMap.ContainsKey(type))
                    {
                        // IdentifiersState.Empty is returned as is; no new object is built.
                        return IdentifiersState.Empty;
                    }

                    // The map is not symmetric. BaseChart and Consensus each import BaseChart,
                    // Consensus, Eps and Estimates, in that order, while Estimates,
                    // ApsImpliedValuation and Rebased import only themselves.
                    var compatibleTypes = IdentifierCompatiblityMap[type];
                    // Identifiers from every stored compatible state are gathered here, duplicates
                    // included until the Distinct at the end.
                    var allIdentifiers = new List<string>();
                    // This starts as the shared empty sequence, which the loop's check compares
                    // against by reference.
                    var activeIdentifiers = Enumerable.Empty<string>();
                    foreach (var t in compatibleTypes)
                    {
                        IdentifiersState state;
                        // Compatible types with nothing stored are skipped and add neither
                        // identifiers nor active identifiers.
                        if (!_travellingIdentifiers.TryGetValue(t, out state))
                        {
                            continue;
                        }

                        // combine the identifiers
                        allIdentifiers.AddRange(state.Identifiers);
                        // Enumerable.Empty returns one cached instance, so this reference test is
                        // true only until a state's active list has been taken. The first stored
                        // compatible type in list order therefore supplies the active identifiers,
                        // and later ones only add identifiers. If that first list is itself the
                        // cached empty instance, the next stored state's list is taken instead.
                        if (activeIdentifiers == Enumerable.Empty<string>())
                        {
                            // don't know for which type was the main.
                            // Selecting the first reasonable one.
                            activeIdentifiers = state.ActiveIdentifiers;
                        }
                    }

                    // Example for BaseChart: Consensus stored {A,B} with active {A}, and Estimates
                    // stored {B,C} with active {C}. The result holds identifiers A, B and C with
                    // active {A}. If nothing is stored for any compatible type, both parts are
                    // empty.
                    return new IdentifiersState(allIdentifiers.Distinct(), activeIdentifiers);
                }
            }

        #endregion
        } // end - class - TravelingIdentifiersManager

        #endregion

        #region Fields

        /// <summary>
        ///     The travelling identifiers manager
        /// </summary>
        private readonly TravelingIdentifiersManager _travelingIdentifiersManager = new TravelingIdentifiersManager();

        #endregion

        #region Public Methods

        /// <summary>
        ///     Publishes the symbols asynchronous.
        /// </summary>
        /// <param name="symbols">The symbols.</param>
        public abstract void BroadcastActiveSymbolsAsync(IEnumerable<string> symbols);

        /// <summary>
        ///     Gets the active symbols.
        /// </summary>
        public abstract IEnumerable<string> ActiveSymbols { get; }

        /// <summary>
        ///     Start queueing active symbols changed events
        /// </summary>
        public abstract void StartQueueingActiveSymbolsChanged();

        /// <summary>
        ///     Stop queueing active symbols changed events
        /// </summary>
        /// <param name="propagateQueuedTickers">
        ///     if true, propogate queued tickers, else throw them
        /// </param>
        public abstract void StopQueueingActiveSymbolsChanged(bool propagateQueuedTickers);

        /// <summary>
        ///     Exports the identfiers for given chart type.
        /// </summary>
        /// <param name="previousChart">The previous chart.</param>
        public void ExportPreviousChartIdentifierState(ICS_Chart previousChart)
        {
            // Delegates to the manager, whose lock orders this export against imports and direct
            // sets.
            _travelingIdentifiersManager.ExportPreviousChartIdentifiers(previousChart);
        }

        /// <summary>
        ///     Gets the import identfiers for given chart type.
        /// </summary>
        /// <param name="newChartType">New type of the chart.</param>
        /// <returns>The import identfiers for given chart type.</returns>
        public IdentifiersState GetImportIdentfiers(ChartType newChartType)
        {
            // Returns the merged state for newChartType's compatible types, or
            // IdentifiersState.Empty when the type has no row in the compatibility map.
            return _travelingIdentifiersManager.GetImportIdentfiers(newChartType);
        }

        /// <summary>
        ///     Sets the travelling identifiers.
        /// </summary>
        /// <param name="type">The type.</param>
        /// <param name="ids">The ids.</param>
        public void SetTravellingIdentifiers(ChartType type, IdentifiersState ids)
        {
            // Stores ids for the type, replacing any state exported or set earlier for that type.
            _travelingIdentifiersManager.SetTravellingIdentifiers(type, ids);
        }

        #endregion

        #region Protected Constructors

        /// <summary>
        ///     Prevents a default instance of the <see cref="SymbolServiceBase" /> class from being created.
        /// </summary>
        protected SymbolServiceBase()
        {
        }

        #endregion

        #region Public Statics

        /// <summary>
        ///     Trims down invalid symbols that were added due to bug in protocol serialization system.
        /// </summary>
        /// <param name="symbols">
        ///     list of symbols to trim down the erronous netry in
        /// </param>
        /// <returns>trimmed down symbols</returns>
        public static List<string> TrimDownInvalidSymbols(IEnumerable<string> symbols)
        {
            // The output keeps the input order, and symbols are only dropped, never altered.
            var validSymbols = new List<string>();
            // symbols must not be null; it is enumerated once, so a lazy sequence is evaluated a
            // single time here.
            foreach (var symbol in symbols)
            {
                // Only non-null strings that begin with "[{" are tested. Every other entry,
                // including null entries and ordinary tickers, passes straight into the result.
                if (symbol != null && symbol.StartsWith("[{"))
                {
                    // Parsing serves only as a test: the deserialized dictionary is discarded and
                    // the original string is kept. Any exception from the JSON reader or the
                    // converter drops the symbol.
                    try
                    {
                        // attempt to deserizlize the symbol
                        JsonConvert.DeserializeObject<IDictionary<string, string>>(symbol, new DictionaryAsArrayConverter<string, string>());
                    }
                    catch (Exception)
                    {
                        // failed to deserialize. Still, deserialize object checks wierd input like 
                        // close brackets / open brackets and this happens to sometimes pass for some reason
                        // do not add the symbol to the list
                        continue;
                    }
                }

                //keep the other, usually legitimate symbols
                validSymbols.Add(symbol);
            }

            // The result is always a new list; an empty input gives an empty list, and an input
            // with nothing to drop gives an equal copy.
            return validSymbols;
        }

        #endregion
    }
}
