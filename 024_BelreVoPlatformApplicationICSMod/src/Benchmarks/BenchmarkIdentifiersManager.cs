using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Benchmarks;
using BelreVo.Platform.Application.ICS.Model.Resources;
using BelreVo.Platform.Application.ICS.Model.Services;

namespace BelreVo.Platform.Application.ICS.Model.Benchmarks
{
    /// <summary>
    /// Manages benchmark resolution and sync with SelectionAPI
    /// </summary>
    public class BenchmarkIdentifiersManager : ModelObject
    {
        /// <summary>
        /// Name of the bound comparison identifiers state property.
        /// </summary>
        public const string ComparisonIdentifiersStatePropertyName = "ComparisonIdentifiersState"; // bound from _identifierManager to provoke synchronisation with SelectionAPI

        #region Constants, Fields and Constructors
        /// <summary>
        /// The _remove dynamic
        /// </summary>
        private static readonly bool _shouldRemoveDynamic = true;

        /// <summary>
        /// The _id manager
        /// </summary>
        private readonly IdentifiersManager _idManager;

        /// <summary>
        /// Gets the state of the Identifiers that currently exist on the _identifierManager
        /// </summary>
        private readonly BoundProperty<IdentifiersState> _identfierState;

        /// <summary>
        /// Service providing resolution of dynamic benchmarks
        /// </summary>
        private IBenchmarkResolutionService _bmService;

        /// <summary>
        /// The _mode
        /// </summary>
        private BenchmarkIdentifiersManagerMode _mode;

        /// <summary>
        /// Indicates that we're in the middle of a bulk update, and should suppress
        /// firing of non-bulk benchmark change notifications
        /// </summary>
        private bool _suppressNotify;

        /// <summary>
        /// The _notify even when relative id blank
        /// </summary>
        private readonly bool _notifyEvenWhenRelativeIdBlank;

        /// <summary>
        /// Contains the Source Data, in some arbitrary orientation
        /// </summary>
        private List<BenchmarkIdentifierInfo> _benchmarks;

        /// <summary>
        /// The _relative ID
        /// </summary>
        private string _relativeID = string.Empty;

        /// <summary>
        /// The widget resolution service
        /// </summary>
        private readonly IWidgetResolution _widgetResolution;
        #endregion

        #region Public

        #region Add/Remove/Reset Benchmarks

        /// <summary>
        /// Create a dynamic benchmark.
        /// </summary>
        /// <param name="benchmarkId">The id of the benchmark</param>
        /// <returns>a resolveable benchmark based on the ID given</returns>
        public static BenchmarkIdentifierInfo CreateDynamicBenchmark(string benchmarkId)
        {
            // Leaves IsResolved false so the next ResolveBenchmarks call passes this benchmark's
            // DynamicID to the resolution service; the empty ResolvedIDs list keeps SelectMany
            // callers from meeting null.
            return new BenchmarkIdentifierInfo { DynamicID = benchmarkId, ResolvedIDs = new List<string>(), IsActive = true };
        }

        /// <summary>
        /// Create a listbox item for a ticker benchmark.
        /// </summary>
        /// <param name="ticker">The ticker.</param>
        /// <returns>The created list box item</returns>
        public static BenchmarkIdentifierInfo CreateTickerBenchmark(string ticker)
        {
            // A ticker benchmark has no DynamicID, so IsDynamic is false and resolution never
            // touches it; it is marked resolved from the start.
            return new BenchmarkIdentifierInfo { ResolvedIDs = new List<string> { ticker }, IsResolved = true, IsActive = true };
        }
        #endregion
        #region Construction

        /// <summary>
        /// Initializes a new instance of the <see cref="BenchmarkIdentifiersManager"/> class.
        /// </summary>
        /// <param name="serviceProvider">The service provider.</param>
        /// <param name="mode">The mode.</param>
        /// <param name="notifyEvenWhenRelativeIdBlank">if set to <c>true</c> [notify even when relative id blank].</param>
        public BenchmarkIdentifiersManager(IServiceProvider serviceProvider, BenchmarkIdentifiersManagerMode mode, bool notifyEvenWhenRelativeIdBlank)
        {
            Contract.Requires(serviceProvider != null);

            this._mode = mode;
            this._benchmarks = new List<BenchmarkIdentifierInfo>();
            this._notifyEvenWhenRelativeIdBlank = notifyEvenWhenRelativeIdBlank;
            // The selection service is mandatory: without it there is no IdentifiersManager to
            // mirror the benchmark tickers into, so construction fails at once.
            var creationService = serviceProvider.GetService<SelectionAPICreationService>();
            if (creationService == null)
            {
                throw new InvalidOperationException(ModelStrings.IdentifierSelectionServiceRequiredError);
            }

            this._idManager = new IdentifiersManager(creationService.CreateSelectionAPI());
            // Binding the manager's State property to ComparisonIdentifiersState makes a state
            // change on the identifier manager raise change notification on this object as well.
            this._identfierState = this.BindProperty<IdentifiersState>(ComparisonIdentifiersStatePropertyName, this._idManager, IdentifiersManager.StatePropertyName); // this is needed in order change notifications to fire when the _identifierManager's state changes
            this._widgetResolution = serviceProvider.GetServiceOrThrow<IWidgetResolution>();
            // Checked right after lookup because every SetBenchmarks call goes through
            // ResolveBenchmarks, which calls this service with no null check.
            this._bmService = serviceProvider.GetService<IBenchmarkResolutionService>();
            if (this._bmService == null)
            {
                throw new InvalidOperationException(ModelStrings.BenchmarkResolutionServiceRequiredError);
            }
        }
        #endregion
        #endregion

        #region Events

        /// <summary>
        /// Raised when the list of tickers are changed.
        /// This can be triggered by changes on the BelreVo IDWidget or by changes to the collection
        /// of user controls.
        /// This occurs when the ticker state is changed.
        /// </summary>
        public event TickersChangedEventHandler TickersChanged;

        /// <summary>
        /// Raised when the resolved benchmark identifiers have changed.
        /// </summary>
        public event BenchmarkSelectionsChangedEventHandler BenchmarkSelectionsModified;

        /// <summary>
        /// Raised when the relative identifier changes
        /// </summary>
        public event RelativeIdentifierChangedEventHandler RelativeIdentifierChanged;
        #endregion

        #region Internal

        #region Properties

        /// <summary>
        /// Returns the list of benchmarks maintained in this <see cref="BenchmarkIdentifiersManager"/>
        /// </summary>
        public ReadOnlyCollection<BenchmarkIdentifierInfo> Benchmarks
        {
            get { return this._benchmarks.AsReadOnly(); }
        }

        /// <summary>
        /// Gets or sets the relative ID.
        /// </summary>
        /// <value>
        /// The relative ID.
        /// </value>
        public string RelativeID
        {
            get
            {
                return this._relativeID ?? string.Empty;
            }

            set
            {
                // Assigning the same value does nothing, so no re-resolution and no events happen.
                if (this._relativeID != value)
                {
                    this._relativeID = value;
                    // The tickers are captured before resolving so TickersChanged can report the
                    // difference; dynamic benchmarks may resolve to different tickers against the
                    // new relative ID.
                    var originalTickers = this._benchmarks.SelectMany(x => x.ResolvedIDs).ToList();
                    // resolveAll is true because every dynamic benchmark was resolved against the
                    // old relative ID and has to be resolved again.
                    this.ResolveBenchmarks(resolveAll: true);

                    // Only raise "TickersChanged" if a relative ID is set, or notifications are wanted even when it is blank.
                    if (this._notifyEvenWhenRelativeIdBlank || !string.IsNullOrEmpty(this._relativeID))
                    {
                        this.RaiseTickersChanged(TickersChangedRemovalType.TickerRemoval, originalTickers);
                    }

                    // Raised even when TickersChanged was held back because the relative ID is
                    // blank.
                    this.RaiseRelativeIdentifierChanged(value);
                }
            }
        }
        #endregion

        #region Method

        /// <summary>
        /// Adds the benchmarks as tickers to the _identifierManager.
        /// Removes only, and explicitly, any dynamic benchmarks contained in items to add which resolve to the same tickers as existing dynamic benchmarks
        /// </summary>
        /// <param name="bms">The bms.</param>
        public void AddBenchmarks(List<BenchmarkIdentifierInfo> bms)
        {
            this.AddBenchmarks(bms, TickersChangedRemovalType.TickerRemoval);
        }

        /// <summary>
        /// Adds the benchmarks as tickers to the _identifierManager.
        /// Removes only, and explicitly, any dynamic benchmarks contained in items to add which resolve to the same tickers as existing dynamic benchmarks
        /// </summary>
        /// <param name="bms">The bms.</param>
        /// <param name="removalType">Type of the removal.</param>
        public void AddBenchmarks(List<BenchmarkIdentifierInfo> bms, TickersChangedRemovalType removalType)
        {
            // Suppression hides the events from the clash removal, so listeners see only the
            // single notification from SetBenchmarks below, whose "before" list still holds the
            // removed tickers.
            this._suppressNotify = true;

            this.RemoveBenchmarks(bms, removalType); // Remove any benchmarks that would have clashed to ensure the TickerRemoval event contains everything that was removed (#68264)

            this._suppressNotify = false;

            // Union uses the value equality of BenchmarkIdentifierInfo, so an incoming item equal
            // in every field to an existing one is added only once.
            var allBenchmarks = this._benchmarks.Union(bms);
            this.SetBenchmarks(allBenchmarks.ToList(), removalType);
        }

        /// <summary>
        /// Removes the given benchmarks: dynamic ones are matched by their dynamic ID,
        /// all others by the tickers they resolve to.
        /// </summary>
        /// <param name="toRemove">The bms to remove.</param>
        /// <param name="removalType">The removal type</param>
        public void RemoveBenchmarks(List<BenchmarkIdentifierInfo> toRemove, TickersChangedRemovalType removalType)
        {
            this.UpdateBenchmarks(Enumerable.Empty<BenchmarkIdentifierInfo>(), toRemove, removalType);
        }

        /// <summary>
        /// Updates the benchmarks from state.  Used to de-couple benchmark manager from SelectionAPI when recovering CC state.
        /// WARNING: Will completely hose _identifierManager if the removalType parameter is set to something other than ComparisonStateChanged.
        /// </summary>
        /// <param name="state">The state.</param>
        /// <param name="removalType">Type of the removal.</param>
        public void UpdateBenchmarksFromState(IdentifiersState state, TickersChangedRemovalType removalType)
        {
            // Captured before SetState so the final TickersChanged can compare the tickers before
            // and after the state is applied.
            var originalTickers = this._idManager.Identifiers.ToList();
            this._idManager.SetState(state);

            var newBenchmarks = state.Identifiers.ToList();
            var currentBmsToRemove = new List<BenchmarkIdentifierInfo>();
            foreach (var bm in this._benchmarks)
            {
                // A dynamic benchmark that is resolved but has no tickers is kept; every other
                // benchmark is removed when none of its tickers appears in the new state.
                if ((!bm.IsDynamic) || (!bm.IsResolved) || (bm.ResolvedIDs.Any()))
                {
                    if (!bm.ResolvedIDs.Any(resolvedID => newBenchmarks.Contains(resolvedID)))
                    {
                        currentBmsToRemove.Add(bm);
                    }
                }
            }

            var bmsToAdd = new List<BenchmarkIdentifierInfo>();
            foreach (var newBM in newBenchmarks)
            {
                // Each ticker in the state that no current benchmark resolves to becomes a new
                // plain ticker benchmark.
                if (!this._benchmarks.Any(x => x.ResolvedIDs.Contains(newBM)))
                {
                    bmsToAdd.Add(CreateTickerBenchmark(newBM));
                }
            }

            // This goes through SetBenchmarks, which raises TickersChanged from the already
            // updated identifier manager, so that event reports no added or removed tickers; the
            // explicit raise below reports the real difference against the original tickers.
            this.UpdateBenchmarks(bmsToAdd, currentBmsToRemove, removalType);

            this.RaiseTickersChanged(removalType, originalTickers);
        }

        /// <summary>
        /// Returns the full collection of tickers.
        /// </summary>
        /// <returns>A list of all tickers in the collection</returns>
        public List<string> GetTickers()
        {
            return this._idManager.Identifiers.ToList();
        }
        #endregion

        #region Internal volatile, I.E non-lib, Methods

        /// <summary>
        /// Sets the benchmarks, replacing the current collection.
        /// </summary>
        /// <param name="bms">A list of instances of BenchmarkIdentifier class</param>
        /// <param name="removalType">Type of the removal.</param>
        public void SetBenchmarks(IList<BenchmarkIdentifierInfo> bms, TickersChangedRemovalType removalType)
        {
            // Both snapshots are taken before Clear; afterwards the old contents are gone and the
            // events could not report what was removed.
            var allOldDynamicRemovedBMs = this._benchmarks.Where(x => x.IsDynamic).Select(x => x.DynamicID).ToList();
            var allOldResolvedIDs = this._benchmarks.SelectMany(x => x.ResolvedIDs).ToList();

            this._benchmarks.Clear();

            List<string> newAddedDynamicBMs;
            // SingleActive mode keeps exactly one active benchmark: going backwards, the last
            // active item in the list wins and every other item is made inactive.
            if (this._mode == BenchmarkIdentifiersManagerMode.SingleActive)
            {
                bool foundActive = false;
                var duplicatedBms = new List<BenchmarkIdentifierInfo>();
                // Reverse on IList needs the LINQ version, which buffers the items, so this loop
                // does not disturb the later RemoveWhere on bms.
                foreach (var bii in bms.Reverse())
                {
                    if (bii.IsActive && !foundActive)
                    {
                        foundActive = true;
                    }
                    else
                    {
                        bii.IsActive = false;

                        // If there are already non-dynamic BMs for anything this resolves to, convert this to a ticker.
                        if (_shouldRemoveDynamic && bii.IsDynamic)
                        {
                            // Single() throws if a resolved dynamic benchmark maps to more than
                            // one ticker. An inactive dynamic benchmark is dropped when it is
                            // unresolved, has no tickers, or duplicates a plain ticker; otherwise
                            // it becomes a plain ticker.
                            if ((!bii.IsResolved) || (!bii.ResolvedIDs.Any()) || (bms.Where(x => !x.IsDynamic).SelectMany(y => y.ResolvedIDs).Any(id => id == bii.ResolvedIDs.Single())))
                            {
                                duplicatedBms.Add(bii);
                            }
                            else
                            {
                                // Clearing DynamicID also resets IsResolved through the DynamicID
                                // setter, so the flag is set back to true on the next line.
                                bii.DynamicID = string.Empty;
                                bii.IsResolved = true;
                            }
                        }
                    }
                }

                bms.RemoveWhere(duplicatedBms.Contains);
                // When no item was active, the last item is made active; an empty list keeps
                // nothing active.
                if (!foundActive)
                {
                    var lbii = bms.LastOrDefault();

                    if (lbii != null)
                    {
                        lbii.IsActive = true;
                    }
                }
            }

            this._benchmarks.AddRange(bms);
            newAddedDynamicBMs = bms.Where(x => x.IsDynamic).Select(x => x.DynamicID).ToList();

            // BenchmarkSelectionsModified reports only dynamic IDs. Every dynamic benchmark that
            // was present before counts as removed, and every one present now counts as added,
            // even when some are the same.
            if ((newAddedDynamicBMs.Count > 0) || (allOldDynamicRemovedBMs.Count > 0))
            {
                this.RaiseBenchmarkSelectionsModified(newAddedDynamicBMs, allOldDynamicRemovedBMs);
            }

            // resolveAll is false here so only new or converted dynamic benchmarks hit the
            // service; the identifier manager state is rebuilt whatever the case.
            this.ResolveBenchmarks(resolveAll: false);

            // Only raise "TickersChanged" if a relative ID is set, or notifications are wanted even when it is blank.
            if (this._notifyEvenWhenRelativeIdBlank || !string.IsNullOrEmpty(this._relativeID))
            {
                this.RaiseTickersChanged(removalType, allOldResolvedIDs);
            }
        }

        /// <summary>
        /// Updates the respective Id's as the home exchange chenged through the Preferences UI
        /// </summary>
        /// <param name="homeExchange">The new Home Exchange</param>
        public void UpdateHomeExchange(string homeExchange)
        {
            this._idManager.UpdateHomeExchange(homeExchange);
            // Only the IDResolutionWrapper implementation has a local exchange to update; other
            // resolvers are left as they are.
            var resolution = this._widgetResolution as IDResolutionWrapper;
            if (resolution != null)
            {
                resolution.UpdateLocalExchange(homeExchange);
            }
        }

        #endregion
        #endregion

        #region Private

        #region Methods: (Dynamic) Resolution

        /// <summary>
        /// Resolves the benchmarks.
        /// </summary>
        /// <param name="resolveAll">If set to <c>true</c>, resolves dynamic BMs whether or not they have been resolved before</param>
        private void ResolveBenchmarks(bool resolveAll)
        {
            var dynamicIDs
                = this._benchmarks.Where(x => x.IsDynamic && (resolveAll || !x.IsResolved))
                    .Select(x => x.DynamicID)
                    .ToList();
            // The relative ID is passed as the single context entry; RelativeID returns an empty
            // string, never null.
            foreach (var resolved in this._bmService.ResolveBenchmarks(dynamicIDs, new List<string> { this.RelativeID }))
            {
                // First matches on DynamicID, so when two benchmarks share a dynamic ID only the
                // first one receives the resolution. It throws if the service returns an ID that
                // is not in the list.
                var dynamicBM = this._benchmarks.First(x => x.DynamicID == resolved.DynamicID);
                IEnumerable<string> _;
                // The service's raw IDs go through widget resolution before they are stored as
                // tickers; the unresolved output is discarded.
                dynamicBM.ResolvedIDs = this._widgetResolution.PerformWidgetResolve(resolved.ResolvedIDs, false, out _).ToList();
                dynamicBM.IsResolved = true;
            }

            if (this._mode == BenchmarkIdentifiersManagerMode.SingleActive)
            {
                // In SingleActive mode every ticker is listed but only the active benchmark's
                // tickers are selected; in the other mode all listed tickers are selected.
                var state = new IdentifiersState(this._benchmarks.SelectMany(x => x.ResolvedIDs), this._benchmarks.Where(x => x.IsActive).SelectMany(x => x.ResolvedIDs));
                this._idManager.SetState(state);
            }
            else
            {
                var totalIDs = this._benchmarks.SelectMany(x => x.ResolvedIDs).ToList();
                var state = new IdentifiersState(totalIDs, totalIDs);
                this._idManager.SetState(state);
            }
        }

        /// <summary>
        /// Adds/removes BenchmarkIdentifierInfo objects from the benchmarks collection and changes
        /// the state of the _identifierManager accordingly.
        /// </summary>
        /// <param name="toAdd">The benchmarks to add.</param>
        /// <param name="toRemove">The benchmarks to remove. Equality based on ResolvedID they're mapped to.</param>
        /// <param name="removalType">Type of the removal.</param>
        private void UpdateBenchmarks(IEnumerable<BenchmarkIdentifierInfo> toAdd, IEnumerable<BenchmarkIdentifierInfo> toRemove, TickersChangedRemovalType removalType)
        {
            // tack new ones on the end - we're going to make a copy and adjust the entries in this copy only -- no one else has a handle on it.
            // step 1: create a list of what should remain;
            var beforeUpdate = toAdd.Concat(this._benchmarks).ToList();

            // step 2: remove the dynamic ones.
            beforeUpdate.RemoveAll(x => x.IsDynamic && toRemove.Select(y => y.DynamicID).Contains(x.DynamicID));

            // step 3: remove ones by resolved ID;
            beforeUpdate.RemoveAll(x => !x.IsDynamic && x.ResolvedIDs.Intersect(toRemove.SelectMany(y => y.ResolvedIDs)).Any());
            this.SetBenchmarks(beforeUpdate, removalType);
        }

        /// <summary>
        /// Raises the benchamrk selections changedAdded event.
        /// </summary>
        /// <param name="selectionsAdded">IEnumerable of the BenchmarkIdentifiers added .</param>
        /// <param name="selectionsRemoved">IEnumerable of the BenchmarkIdentifiers removed.</param>
        private void RaiseBenchmarkSelectionsModified(IEnumerable<string> selectionsAdded, IEnumerable<string> selectionsRemoved)
        {
            var handler = this.BenchmarkSelectionsModified;
            // All three raisers honour _suppressNotify, so events raised while AddBenchmarks is
            // removing clashes are dropped, not queued.
            if ((handler != null) && !this._suppressNotify)
            {
                handler(this, new BenchmarkSelectionsChangedEventArgs(selectionsAdded, selectionsRemoved));
            }
        }

        /// <summary>
        /// Raises the benchmark removed event.
        /// </summary>
        /// <param name="removalType">Type of the removal.</param>
        /// <param name="resolvedTickersBeforeChange">The resolved ids before change.</param>
        private void RaiseTickersChanged(TickersChangedRemovalType removalType, List<string> resolvedTickersBeforeChange)
        {
            var handler = this.TickersChanged;
            if ((handler != null) && !this._suppressNotify)
            {
                var tickers = this._idManager.Identifiers.ToList();
                // Added and removed are set differences between the tickers after and before the
                // change. Example: before [A,B], after [B,C] gives added [C], removed [A].
                var args = new TickersChangedEventArgs(this._idManager.State, removalType, tickers.Except(resolvedTickersBeforeChange).ToList(), resolvedTickersBeforeChange.Except(tickers).ToList());
                handler(this, args);
            }
        }

        /// <summary>
        /// Raises the relative identifier changed event.
        /// </summary>
        /// <param name="id">The identifier.</param>
        private void RaiseRelativeIdentifierChanged(string id)
        {
            var handler = this.RelativeIdentifierChanged;
            if ((handler != null) && !this._suppressNotify)
            {
                handler(this, new RelativeIdentifierChangedEventArgs(id));
            }
        }
        #endregion
        #endregion
    }
}
