/*
 * Keeps two linked sets of ids for a price chart: the primary identifiers, held by an
 * IdentifiersManager built from a selection API, and the comparison benchmarks, held by a
 * BenchmarkIdentifiersManager. Both are published as bound properties, and their change events are
 * passed on through the internal handlers. In graph-all mode the primary ids other than the active
 * one are copied into the comparisons. OnPrimaryIdentifiersStateChanged and OnCompsChanged then
 * reconcile edits made on either side, and _adjustingSync stops OnCompsChanged from reacting to
 * some of the class's own edits. The constructor needs a SelectionAPICreationService and, when an
 * ISymbolService exists, loads the initial primary state from it last.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Benchmarks;
using BelreVo.Platform.Application.ICS.Model.Services;

namespace BelreVo.Platform.Application.ICS.Model.ChartTypes.PriceChart
{
  public class PriceChartIdentifierManager : BaseChartIdentifierManager
  {
    /// <summary>
    /// These are the names under which BindProperty in the constructor publishes the primary state
    /// and the active identifier, so changing a string changes the published name.
    /// </summary>
    public static readonly string PrimaryIdentifiersStatePropertyName = "PrimaryIdentifiersState";
    public static readonly string PrimaryActiveIdentifierPropertyName = "PrimaryActiveIndentifier";

    private readonly IServiceProvider _services;
    /// <summary>
    /// This flag is true while this class rewrites the comparison benchmarks, and OnCompsChanged
    /// skips its graph-all reconciliation while it is set.
    /// </summary>
    private bool _adjustingSync;

    internal EventHandler<IdentifiersChangedEventArgs> PrimaryIdentifiersChanged;
    internal EventHandler<ActiveIdentifiersChangedEventArgs> PrimaryActiveIdentifiersChanged;
    internal EventHandler<IdentifiersStateChangedEventArgs> PreviewPrimaryIdentifiersStateChanged;

    private readonly BoundProperty<IdentifiersState> _primaryIdentifiersState;
    /// <summary>
    /// The base class gets this delegate through SetPrimaryIdStateAction, and it forwards to
    /// PrimaryIdentifiersMan.SetState.
    /// </summary>
    private readonly Action<IdentifiersState> _setPrimaryIdStateActionToBeUsedInBase;
    private readonly BoundProperty<string> _primaryActiveIdentifier;
    private readonly BoundProperty<IdentifiersState> _comparisonIdentifierState;
    private readonly BenchmarkIdentifiersManager _compTickers;

    internal EventHandler<BenchmarkSelectionsChangedEventArgs> BenchmarkSelectionModified;
    internal EventHandler<TickersChangedEventArgs> ComparisonTickersChanged;

    /// <summary>
    /// The steps run in order: PrimaryIdentifiersMan and _compTickers must exist before the
    /// BindProperty calls that read them, and the import state is applied only after every handler
    /// and binding is in place.
    /// </summary>
    public PriceChartIdentifierManager(ITemplateVariableState state, IServiceProvider serviceProvider, Action setTravellingIdsAction)
      : base(state, serviceProvider, setTravellingIdsAction)
    {
      _services = serviceProvider;

      SelectionAPICreationService selectionAPICreationService = serviceProvider.GetService<SelectionAPICreationService>();
      if (selectionAPICreationService == null)
        throw new InvalidOperationException("Selection API creation service required.");

      PrimaryIdentifiersMan = new IdentifiersManager(selectionAPICreationService.CreateSelectionAPI());
      this.PrimaryIdentifiersMan.IdentifiersStateChanged += OnPrimaryIdentifiersStateChanged;
      this.PrimaryIdentifiersMan.PreviewIdentifiersStateChanged += OnPrimaryPreviewIdentifiersStateChanged;

      _compTickers = new BenchmarkIdentifiersManager(_services, BenchmarkIdentifiersManagerMode.ActiveAgnostic, false);
      // OnCompsChanged is subscribed to TickersChanged before the forwarding handler
      // RaiseCompTickersChange is added further down.
      _compTickers.TickersChanged += OnCompsChanged;

      this._primaryIdentifiersState = this.BindProperty<IdentifiersState>(PriceChartIdentifierManager.PrimaryIdentifiersStatePropertyName,
        this.PrimaryIdentifiersMan, IdentifiersManager.StatePropertyName);
      this._primaryActiveIdentifier = this.BindProperty<string>(PriceChartIdentifierManager.PrimaryActiveIdentifierPropertyName,
        this.PrimaryIdentifiersMan, IdentifiersManager.ActiveIdentifierPropertyName);

      this._compTickers.TickersChanged += RaiseCompTickersChange;
      this._compTickers.BenchmarkSelectionsModified += RaiseBenchmarkSelectionModified;
      // The comparison state is bound to the benchmark manager itself, with no source property
      // name, unlike the two primary bindings.
      this._comparisonIdentifierState = this.BindProperty<IdentifiersState>("ComparisonIdentifiersState", this._compTickers);

      _setPrimaryIdStateActionToBeUsedInBase = (state2) => PrimaryIdentifiersMan.SetState(state2);

      // The symbol service is optional, and when it is absent the primary ids keep whatever the
      // new IdentifiersManager starts with.
      var symSvc = serviceProvider.GetService<ISymbolService>();
      if (symSvc != null)
      {
        var identifiersState = symSvc.GetImportIdentfiers(ChartType.PRICE);
        SetPrimaryIdentifiersState(identifiersState, false);
      }
    }
    /// <summary>
    /// The handler is copied to a local before the null check, so an unsubscribe between the check
    /// and the call cannot leave a null invocation; the original sender is passed through.
    /// </summary>
    private void RaiseBenchmarkSelectionModified(object sender, BenchmarkSelectionsChangedEventArgs args)
    {
      var evt = BenchmarkSelectionModified;
      if (evt != null) evt(sender, args);
    }

    private void RaiseCompTickersChange(object sender, TickersChangedEventArgs args)
    {
      var evt = ComparisonTickersChanged;
      if (evt != null) evt(sender, args);
    }

    /// <summary>
    /// This returns false when the comparison tickers are null or empty.
    /// </summary>
    public bool ContainsComparisonTickers()
    {
      return (_compTickers.GetTickers() != null && _compTickers.GetTickers().Any());
    }

    /// <summary>
    /// Example: primaries {A,B,C} with A active give removed = {B,C}. If the new comparison ids
    /// still contain B and C, nothing changes. If they hold only B, toKeep = {B}, C is unsynced,
    /// and graph-all ends.
    /// </summary>
    private void OnCompsChanged(object sender, TickersChangedEventArgs e)
    {
      if (IsGraphAllMode && !_adjustingSync)
      {
        _adjustingSync = true;
        List<string> removed = PrimaryIdentifiers.Except(PrimaryActiveIdentifiers).ToList();
        if (!removed.All(x => e.IdState.Identifiers.Contains(x)))
        {
          // from graph all, keep active id only if primary changed
          List<string> toKeep = e.IdState.Identifiers.Intersect(removed).ToList();
          // This must run before graph-all is cleared, because UnsyncFromComparisonIds does
          // nothing outside graph-all mode.
          UnsyncFromComparisonIds(removed.Except(toKeep).ToList(), e.RemovalType);
          // Writing the underlying value skips the overridden IsGraphAllMode setter, so no further
          // sync or unsync pass happens.
          _isGraphAllMode.Value = false;
        }
        _adjustingSync = false;
      }
    }

    private IdentifiersManager PrimaryIdentifiersMan { get; set; }
    public override IdentifiersState PrimaryIdentifiersState { get { return _primaryIdentifiersState.Value; } }

    protected override Action<IdentifiersState> SetPrimaryIdStateAction
    {
      get { return _setPrimaryIdStateActionToBeUsedInBase; }
    }

    /// <summary>
    /// Setting this replaces every active id with the single value, and reading it returns the
    /// bound copy of the manager's active-identifier property.
    /// </summary>
    public string PrimaryActiveIdentifier
    {
      get
      {
        return _primaryActiveIdentifier.Value;
      }
      set
      {
        PrimaryIdentifiersMan.SetActiveIdentifiers(new List<string> { value });
      }
    }

    public IEnumerable<string> PrimaryActiveIdentifiers
    {
      get
      {
        return PrimaryIdentifiersMan.ActiveIdentifiers;
      }
      set
      {
        PrimaryIdentifiersMan.SetActiveIdentifiers(value);
      }
    }

    public IEnumerable<string> PrimaryIdentifiers
    {
      get
      {
        return PrimaryIdentifiersMan.Identifiers;
      }

      set
      {
        PrimaryIdentifiersMan.SetIdentifiers(value);
      }
    }

    public void UpdateHomeExchange(string homeExchange)
    {
      PrimaryIdentifiersMan.UpdateHomeExchange(homeExchange);
    }

    /// <summary>
    /// For this chart, the graphed ids that are not primary are exactly the comparison tickers.
    /// </summary>
    public override IEnumerable<string> NonPrimaryGraphedIdentifiers
    {
      get
      {
       return GetComparisonTickers();
      }
    }

    public void RemoveComparisonBenchmarks(List<BenchmarkIdentifierInfo> toRemove, TickersChangedRemovalType removalType)
    {
      _compTickers.RemoveBenchmarks(toRemove, removalType);
    }

    /// <summary>
    /// This mutates the caller's list: any benchmark whose resolved ids include the current active
    /// primary is dropped, so the active primary never becomes its own comparison. A null list
    /// throws.
    /// </summary>
    public void AddComparisonBenchmarks(List<BenchmarkIdentifierInfo> toAdd, TickersChangedRemovalType removalType = TickersChangedRemovalType.TickerRemoval)
    {
      if (toAdd == null)
      {
        throw new ArgumentNullException("toAdd");
      }

      toAdd.RemoveAll(bmi => bmi.ResolvedIDs.Contains(PrimaryActiveIdentifier));

      _compTickers.AddBenchmarks(toAdd);
    }

    public bool DoesComparisonBenchmarkExist(string resolvedBenchmarkID)
    {
      // This is true if any comparison benchmark lists the id among its resolved ids.
      return _compTickers.Benchmarks.Any(bm => bm.ResolvedIDs.Contains(resolvedBenchmarkID));
    }

    public IEnumerable<BenchmarkIdentifierInfo> GetComparisonBenchmarks()
    {
      return _compTickers.Benchmarks;
    }

    public IList<string> GetComparisonTickers()
    {
      var tickers = _compTickers.GetTickers();
      return tickers;
    }

    public void UpdateComparisonBenchmarksFromState(IdentifiersState state, TickersChangedRemovalType removalType)
    {
      _compTickers.UpdateBenchmarksFromState(state, removalType);
    }

    /// <summary>
    /// Static benchmarks are first resolved into new single-id entries, the active primary is then
    /// filtered out, and the result replaces the comparison set. Because resolution returns a new
    /// list, the caller's list is not trimmed.
    /// </summary>
    public void SetComparisonBenchmarks(List<BenchmarkIdentifierInfo> benchmarkInfos, TickersChangedRemovalType removalType)
    {
      benchmarkInfos = ResolveStaticBenchmarks(benchmarkInfos);
      benchmarkInfos.RemoveAll(bmi => bmi.ResolvedIDs.Contains(PrimaryActiveIdentifier));
      _compTickers.SetBenchmarks(benchmarkInfos, removalType);
    }

    /// <summary>
    /// Example: a static benchmark whose ids resolve to [X1, X2] becomes two clones, one holding
    /// [X1] and one holding [X2]. A static one that resolves to nothing is dropped, and dynamic
    /// benchmarks are passed through as the same instance.
    /// </summary>
    private List<BenchmarkIdentifierInfo> ResolveStaticBenchmarks(List<BenchmarkIdentifierInfo> benchmarkInfos)
    {
      List<BenchmarkIdentifierInfo> toReturn = new List<BenchmarkIdentifierInfo>();
      var resolver = _services.GetServiceOrThrow<IWidgetResolution>();
      foreach (BenchmarkIdentifierInfo bmInfo in benchmarkInfos)
      {
        if (!bmInfo.IsDynamic) 
        {
          IEnumerable<string> errors;
          var resolvedIds = resolver.PerformWidgetResolve(bmInfo.ResolvedIDs, true, out errors);
          foreach (string id in resolvedIds)
          {
            var clonedBmInfo = bmInfo.Clone();
            clonedBmInfo.ResolvedIDs = new List<string> { id };
            toReturn.Add(clonedBmInfo);
          }
        }
        else
        {
          toReturn.Add(bmInfo);
        }
      }
      return toReturn;
    }

    /// <summary>
    /// OnPrimaryIdentifiersStateChanged also sets this from the first new active id.
    /// </summary>
    public string CompBenchmarkRelativeID
    {
      get
      {
        return _compTickers.RelativeID;
      }
      set
      {
        _compTickers.RelativeID = value;
      }
    }

    /// <summary>
    /// Example: with primaries {A,B,C}, A active, and comparisons already resolving B, only C is
    /// added as a ticker benchmark. Outside graph-all mode this does nothing.
    /// </summary>
    void SyncPrimaryToComparisonIds()
    {
      if (!IsGraphAllMode) { return; }

      List<string> toSync = PrimaryIdentifiers.Where(id => id != PrimaryActiveIdentifier).ToList();
      var compIds = new HashSet<string>(_compTickers.Benchmarks.SelectMany(x => x.ResolvedIDs));
      var toSyncDistinct = toSync.Where(x => !compIds.Contains(x)).ToList();
      AddToComparisonIds(toSyncDistinct);
    }

    /// <summary>
    /// An empty list is a no-op, and each id is wrapped as a ticker benchmark before it is added.
    /// </summary>
    private void AddToComparisonIds(List<string> toAdd)
    {
      if (!toAdd.Any())
        return;
      var bmInfos = toAdd.Select(x => BenchmarkIdentifiersManager.CreateTickerBenchmark(x)).ToList();
      _compTickers.AddBenchmarks(bmInfos, TickersChangedRemovalType.TickerRemoval);
    }

    /// <summary>
    /// This is a no-op outside graph-all mode or for an empty list, and each id is removed through
    /// a freshly created ticker benchmark.
    /// </summary>
    private void UnsyncFromComparisonIds(List<string> toUnsync, TickersChangedRemovalType removalType)
    {
      if (!IsGraphAllMode) { return; }
      if (!toUnsync.Any())
        return;
      var bmInfos = toUnsync.Select(x => BenchmarkIdentifiersManager.CreateTickerBenchmark(x)).ToList();
      _compTickers.RemoveBenchmarks(bmInfos, removalType);
    }

    /// <summary>
    /// Only the setter is overridden, and an unchanged value returns early. The unsync runs under
    /// the old mode, so it acts only when graph-all is being switched off; the sync runs under the
    /// new mode, so it adds only when graph-all is being switched on. With
    /// SyncModeRetainCurrentComps true, mirrored primaries stay as ordinary comparisons after
    /// switching off.
    /// </summary>
    public override bool IsGraphAllMode
    {
      set
      {
        if (IsGraphAllMode == value)
          return;
        if (!SyncModeRetainCurrentComps)
          UnsyncFromComparisonIds(PrimaryIdentifiers.ToList(), TickersChangedRemovalType.TickerRemoval);

        base.IsGraphAllMode = value;

        SyncPrimaryToComparisonIds();
      }
    }
    public bool SyncModeRetainCurrentComps { get; set; }

    private void OnPrimaryIdentifiersStateChanged(object sender, IdentifiersStateChangedEventArgs e)
    {
      //Check both Identifer setter and Active Identifer setter since there is no bounded 
      //Property in Identifier Manager , it only tells you what poperty is changed
      if (IsIdLocked)
      {
        // Processing continues after this call, so a change is still applied while the id is
        // locked.
        OnLockedIDSetAttempt();
      }
      IdentifiersChangedEventArgs idsChange = e.IdentifiersChangedArgs;
      ActiveIdentifiersChangedEventArgs activeIdsChange = e.ActiveIdentifiersChangedArgs;

      if (activeIdsChange != null)
      {
        // Only the first new active id sets the relative id, and an empty or missing id leaves it
        // unchanged.
        string activeId = activeIdsChange.NewActiveIdentifiers.FirstOrDefault();
        if (!String.IsNullOrEmpty(activeId))
        {
          _adjustingSync = true;
          _compTickers.RelativeID = activeId;
          _adjustingSync = false;
        }
      }

      if (idsChange != null)
      {
        // Primary ids are mirrored only when at least one exists, and removed primaries are then
        // taken out of the comparisons.
        if (PrimaryIdentifiers.Any())
        {
          SyncPrimaryToComparisonIds();
        }
        UnsyncFromComparisonIds(idsChange.IdentifiersRemoved.ToList(), TickersChangedRemovalType.TickerRemoval);
        //Fire these events if and only if the actual value is changed if there is no value changed then its usless to fire event
        RaisePrimaryIdentifiersChanged(idsChange);
      }

      // Example in graph-all with primaries {A,B}, where the active id changes from A to B: toAdd
      // = {B} and toRemove = {A}, so B leaves the comparisons and A joins them. Outside graph-all,
      // only the removal of benchmarks holding the active id has an effect.
      if (activeIdsChange != null)
      {
        _adjustingSync = true;
        List<string> toAdd = activeIdsChange.NewActiveIdentifiers.ToList();
        List<string> toRemove = new List<string>();

        if (toAdd.Any() && IsGraphAllMode)
        {
          // replacing one primary for another - we want to keep the comp of the old ID
          var primaryIds = new HashSet<string>(PrimaryIdentifiers);
          toRemove.AddRange(activeIdsChange.OldActiveIdentifiers.Where(x => primaryIds.Contains(x)).ToList());
        }

        UnsyncFromComparisonIds(toAdd, TickersChangedRemovalType.TickerRemoval);
        AddToComparisonIds(toRemove);

        _adjustingSync = false;
        // This runs after _adjustingSync is cleared, so OnCompsChanged can react to it. It removes
        // comparisons holding the new active id whether or not graph-all is on.
        var toRemoveBMIs = _compTickers.Benchmarks.Where(BM => BM.ResolvedIDs.Contains(this.PrimaryActiveIdentifier)).ToList();
        _compTickers.RemoveBenchmarks(toRemoveBMIs, TickersChangedRemovalType.TickerRemoval);
        RaisePrimaryActiveIdentifiersChanged(activeIdsChange);
      }
    }

    private void OnPrimaryPreviewIdentifiersStateChanged(object sender, IdentifiersStateChangedEventArgs e)
    {
      RaisePreviewPrimaryIdentifiersStateChanged(e);
    }

    private void RaisePreviewPrimaryIdentifiersStateChanged(IdentifiersStateChangedEventArgs e)
    {
      // This re-raises the preview event with this manager as the sender, replacing the
      // IdentifiersManager; the two other Raise methods below do the same.
      EventHandler<IdentifiersStateChangedEventArgs> evt = PreviewPrimaryIdentifiersStateChanged;

      if (evt != null)
        evt(this, e);
    }

    private void RaisePrimaryIdentifiersChanged(IdentifiersChangedEventArgs e)
    {
      EventHandler<IdentifiersChangedEventArgs> evt = PrimaryIdentifiersChanged;

      if (evt != null)
        evt(this, e);
    }

    private void RaisePrimaryActiveIdentifiersChanged(ActiveIdentifiersChangedEventArgs e)
    {
      EventHandler<ActiveIdentifiersChangedEventArgs> evt = PrimaryActiveIdentifiersChanged;

      if (evt != null)
        evt(this, e);
    }
  }
}
