/*
 * Keeps a spread plot in step with the yield curves of an IYieldCurvesOwner, with one
 * plot-enumerable spread series per curve matched by position. Each time the spread mode is
 * applied, the spread series are added or removed to match the curve count and the earlier
 * associations are unhooked. Each curve's start date is then resolved to an absolute date. Next,
 * each spread series' data source manager is wired to a base curve and a curve to spread against,
 * chosen by the mode. Finally the owner is notified.
 */
namespace BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve {
    using General;
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Diagnostics.Contracts;
    using System.Linq;
    using BelreVo.Platform.Application.ICS.Application.Services;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;

    public class YieldCurveSpreadPlotOverlord : ModelObject {
        private readonly List<SpreadAssociation> _spreadAssociations;
        /// <summary>
        /// Maps a curve name to its resolved absolute start date. ApplySpreadMode overwrites the
        /// entries, and the map is never cleared.
        /// </summary>
        private readonly Dictionary<string, DateTime> _resolvedDateMapping;

        internal const string g_sSpreadAgainstID = "varSpreadAgainstYieldID";
        internal const string g_sSpreadAgainstDate = "varSpreadAgainstYieldDate";

        private readonly IServiceProvider _services;

        public const string SpreadAgainstSeriesNamePropertyName = "SpreadAgainstSeriesName";
        private readonly ObservableProperty<string> _spreadAgainstSeriesName;
        private string SpreadAgainstSeriesName {
            set { _spreadAgainstSeriesName.Value = value; }
        }

        private readonly IYieldCurvesOwner _curvesOwner;
        private readonly ICS_Plot _serf;
        /// <summary>
        /// The curves are read live from the owner on every access, so the count can change between
        /// calls.
        /// </summary>
        private ReadOnlyCollection<ICS_Series> Curves { get { return _curvesOwner.Curves; } }

        public IYieldCurvesOwner CurvesOwner {
            get { return _curvesOwner; }
        }

        public ICS_Plot Serf {
            get { return _serf; }
        }

        public const string SpreadModePropertyName = "SpreadMode";
        private readonly ObservableProperty<SpreadMode> _spreadMode;
        public SpreadMode SpreadMode {
            get { return _spreadMode.Value; }
            // Every set reapplies the mode and rebuilds all associations, even when the new value
            // equals the old one.
            set {
                Contract.Requires(value != null, "value != null");
                _spreadMode.Value = value;
                SpreadModeUpdated();
            }
        }

        /// <summary>
        /// Maps a curve name to its spread series. Dictionary.Add throws ArgumentException if two
        /// curves share a name.
        /// </summary>
        private readonly IDictionary<string, ICS_Series> _curveToSpreadMappings;

        public YieldCurveSpreadPlotOverlord(ICS_Plot spreadPlot, IYieldCurvesOwner curvesOwner, 
            IServiceProvider services) {
            Contract.Requires(spreadPlot != null, "null != spreadPlot");
            Contract.Requires(curvesOwner != null, "null != curvesOwner");
            Contract.Requires(services != null, "null != services");

            _spreadAssociations = new List<SpreadAssociation>();
            _resolvedDateMapping = new Dictionary<string, DateTime>();
            _curveToSpreadMappings = new Dictionary<string, ICS_Series>();
            _serf = spreadPlot;
            _curvesOwner = curvesOwner;
            _services = services;
            _serf.Type = "Yield Curve Spread Plot";

            // The default mode spreads against the earliest curve, and the name of the curve
            // spread against starts out empty.
            _spreadMode = CreateProperty(SpreadModePropertyName, (SpreadMode)new SpreadFromEarliest());
            _spreadAgainstSeriesName = CreateProperty(SpreadAgainstSeriesNamePropertyName, string.Empty);
        }
        private void SpreadModeUpdated() {
            ApplySpreadMode();
        }

        /// <summary>
        /// Lets callers rebuild the spread wiring, for example after the curves change while the
        /// mode stays the same.
        /// </summary>
        public void ReapplyCurrentSpreadMode() {
            ApplySpreadMode();
        }

        private void ManageSpreadSeries() {
            // Series are added and removed inside the plot's batch change scope, which the using
            // block disposes even on an exception.
            using (_serf.GetBatchSeriesCollectionChangeScopeGuard()) {
                // Associations are unhooked first so that no spread data source stays pointed at
                // curves while the series are reshaped.
                UnhookAllSpreadAssociations();

                var spreadSeriesCount = Serf.Series.Count(s => s.IsPlotEnumerable);

                if (Curves.Count > spreadSeriesCount) {
                    // Example: 2 spread series and 4 curves add two series, which are mapped to
                    // the names of Curves[2] and Curves[3].
                    for (var i = Serf.Series.Count(s => s.IsPlotEnumerable); i < Curves.Count; ++i) {
                        Serf.AddSeries("Yield Curve Spread");
                        _curveToSpreadMappings.Add(Curves[i].Name, Serf.Series.Last(s => s.IsPlotEnumerable));
                    }
                } else if (Curves.Count < spreadSeriesCount) {
                    // When shrinking, only mapped series whose curve name is no longer present are
                    // removed.
                    HashSet<string> remainingCurves = new HashSet<string>(Curves.Select(c => c.Name));
                    foreach (var kvp in new List<KeyValuePair<string, ICS_Series>>(
                        _curveToSpreadMappings.Where(kvp => !remainingCurves.Contains(kvp.Key)))) {
                        Serf.RemoveSeries(kvp.Value);
                        _curveToSpreadMappings.Remove(kvp);
                    }
                }

                spreadSeriesCount = Serf.Series.Count(s => s.IsPlotEnumerable);
                // If removal by name does not make the counts equal, for instance when a spread
                // series has no mapping entry, this throws InvalidOperationException.
                if (Curves.Count != spreadSeriesCount) {
                    throw new InvalidOperationException("Curves and Spreads are out of sync despite just ensuring that");
                }

                for (var i = 0; i < spreadSeriesCount; ++i) {
                    // Each spread series takes the start date of the curve at the same index.
                    GetSpreadSeriesAtIndex(i).SetStartDate(Curves[i].StartDate.Date);
                }
            }
        }

        /// <summary>
        /// Rebuilds the name mapping from the existing series by position. Example: 3 curves and 2
        /// spread series make both series be removed and the mapping cleared; ManageSpreadSeries
        /// then adds three new series.
        /// </summary>
        internal void ConstructCurveToSpreadMappings() {
            IList<ICS_Series> spreadSeries = Serf.Series.Where(s => s.IsPlotEnumerable).ToList();
            if (Curves.Count != spreadSeries.Count) {
                using (_serf.GetBatchSeriesCollectionChangeScopeGuard()) {
                    foreach (ICS_Series series in spreadSeries) {
                        _serf.RemoveSeries(series);
                    }
                }
                _curveToSpreadMappings.Clear();
                ManageSpreadSeries();
                return;
            }
            _curveToSpreadMappings.Clear();
            for (var i = 0; i < Curves.Count; ++i) {
                _curveToSpreadMappings.Add(Curves[i].Name, spreadSeries[i]);
            }
        }

        private void ApplySpreadMode() {
            ManageSpreadSeries();

            // This throws if the service is missing, after the series have already been reshaped.
            IDateResolutionService dateResolutionService = _services.GetServiceOrThrow<IDateResolutionService>();
            foreach (ICS_Series series in Curves) {
                DateTime absoluteDateTime = dateResolutionService.ResolveToAbsoluteDateTime(series.StartDate.Date);
                _resolvedDateMapping[series.Name] = absoluteDateTime;
            }

            // With no curves, both the mode wiring and the owner notification are skipped.
            if (Curves.Count <= 0) {
                return;
            }

            switch (SpreadMode.SpreadModeType) {
                case YieldCurveSpreadMode.BaseCurve:
                    ApplyBaseCurveSpreadMode();
                    break;
                case YieldCurveSpreadMode.AgainstSpecificSeries:
                    ApplySpreadAgainst();
                    break;
                case YieldCurveSpreadMode.FromEarliest:
                    ApplySpreadFromEarliest();
                    break;
                case YieldCurveSpreadMode.FromLatest:
                    ApplySpreadFromLatest();
                    break;
                case YieldCurveSpreadMode.Sequential:
                    ApplySequentialSpread();
                    break;
                default:
                    // An unknown mode type throws, so the owner is not notified.
                    throw new ArgumentOutOfRangeException("SpreadMode.SpreadModeType");
            }

            _curvesOwner.SpreadModeUpdated();
        }

        /// <summary>
        /// Pairs each curve with the next one. Example: 3 curves give spread0 = curve0 against
        /// curve1 and spread1 = curve1 against curve2, while spread2 gets no association and is
        /// flagged invalid.
        /// </summary>
        private void ApplySequentialSpread() {
            for (var i = 0; i < Curves.Count - 1; ++i) {
                ICS_Series incomingSpreadSeries = GetSpreadSeriesAtIndex(i);
                incomingSpreadSeries.InvalidForCurrentYCSpreadMode = false;

                SpreadAssociation association = new SpreadAssociation(incomingSpreadSeries, Curves[i], Curves[i + 1]);
                association.Hookup();
                _spreadAssociations.Add(association);
            }

            GetSpreadSeriesAtIndex(Curves.Count - 1).InvalidForCurrentYCSpreadMode = true;
        }

        private void ApplySpreadFromEarliest() {
            // OrderBy is stable, so among tied dates the earliest curve in list order wins; Curves
            // is known to be non-empty here.
            ICS_Series seriesAgainst = Curves.OrderBy(c => _resolvedDateMapping[c.Name]).First();

            SpreadAgainstSeriesName = seriesAgainst.Name;
            for (var i = 0; i < Curves.Count; ++i) {
                ICS_Series incomingSpreadSeries = GetSpreadSeriesAtIndex(i);
                // The reference curve's own spread series is flagged invalid but is still hooked
                // up against itself.
                incomingSpreadSeries.InvalidForCurrentYCSpreadMode = Curves[i] == seriesAgainst;

                SpreadAssociation association = new SpreadAssociation(incomingSpreadSeries, Curves[i], seriesAgainst);
                association.Hookup();
                _spreadAssociations.Add(association);
            }
        }

        private void ApplySpreadFromLatest() {
            // Among tied dates, the last curve in list order is chosen.
            ICS_Series seriesAgainst = Curves.OrderBy(c => _resolvedDateMapping[c.Name]).Last();

            SpreadAgainstSeriesName = seriesAgainst.Name;
            for (var i = 0; i < Curves.Count; ++i) {
                ICS_Series incomingSpreadSeries = GetSpreadSeriesAtIndex(i);
                incomingSpreadSeries.InvalidForCurrentYCSpreadMode = Curves[i] == seriesAgainst;

                SpreadAssociation association = new SpreadAssociation(incomingSpreadSeries, Curves[i], seriesAgainst);
                association.Hookup();
                _spreadAssociations.Add(association);
            }
        }

        private void ApplySpreadAgainst() {
            // The curve is matched by the SeriesNumber from the AgainstSeries mode.
            var seriesAgainst = Curves.FirstOrDefault(ser => ser.SeriesNumber == ((AgainstSeries)SpreadMode).SeriesNumber);

            // With no match, no associations are made and the name of the curve spread against
            // keeps its old value, but ApplySpreadMode still notifies the owner.
            if (seriesAgainst == null) {
                return;
            }

            SpreadAgainstSeriesName = seriesAgainst.Name;
            
            for (var i = 0; i < Curves.Count; ++i) {
                // The flags, the overrides and the association all use the i-th enumerable spread
                // series.
                ICS_Series incomingSpreadSeries = GetSpreadSeriesAtIndex(i);
                incomingSpreadSeries.InvalidForCurrentYCSpreadMode = false;
                // FQL variable overrides are cleared on every spread series each time this mode is
                // applied.
                incomingSpreadSeries.ClearAllFqlVariableOverrides();

                var association = new SpreadAssociation(incomingSpreadSeries, Curves[i], seriesAgainst);
                association.Hookup();
                _spreadAssociations.Add(association);

                if (seriesAgainst == Curves[i]) {
                    incomingSpreadSeries.InvalidForCurrentYCSpreadMode = true;
                }
            }
        }

        /// <summary>
        /// For each comp of curve i, the matching comp of spread series i is flagged valid, gets
        /// the curve comp's color index, and is spread against curve i itself. A curve with no
        /// comps leaves its spread series' flag unchanged.
        /// </summary>
        private void ApplyBaseCurveSpreadMode() {
            for (var i = 0; i < Curves.Count; ++i) {
                foreach (ICS_CompSeries comp in Curves[i].GetComps()) {
                    ICS_Series spreadSeries = GetSpreadSeriesAtIndex(i);

                    // Mark base curve as invalid data
                    spreadSeries.InvalidForCurrentYCSpreadMode = true;

                    ICS_Series spreadComp = spreadSeries.CompsManager.GetComp(comp.Ticker);
                    spreadComp.InvalidForCurrentYCSpreadMode = false;

                    ICS_CompSeries currentCurve = Curves[i].CompsManager.GetComp(comp.Ticker);
                    // When the curve has no comp for this ticker, the spread comp stays flagged
                    // valid but gets no color and no association.
                    if (currentCurve != null) {
                        var currentCurveId = currentCurve.GetSeriesAutoColorIndex();
                        spreadComp.SetSeriesAutoColorIndex(currentCurveId);

                        var association = new SpreadAssociation(spreadComp, comp, Curves[i]);
                        association.Hookup();
                        _spreadAssociations.Add(association);
                    }
                }
            }
        }

        /// <summary>
        /// The plot's series are filtered on every call, and an index past the end throws
        /// ArgumentOutOfRangeException from ElementAt.
        /// </summary>
        private ICS_Series GetSpreadSeriesAtIndex(int index) {
            return Serf.Series.Where(s => s.IsPlotEnumerable)
                                 .ElementAt(index);
        }

        private void UnhookAllSpreadAssociations() {
            _spreadAssociations.ForEach(association => {
                association.Unhook();
            });
            _spreadAssociations.Clear();
        }

        /// <summary>
        /// Records a spread series with its base curve and the curve it is spread against. Hookup
        /// and Unhook act only when the spread series' default data source manager is a
        /// YieldCurveSpreadDataSourceManager and do nothing otherwise.
        /// </summary>
        private class SpreadAssociation {
            private readonly ICS_Series _spreadSeries;
            private readonly ICS_Series _baseCurve;
            private readonly ICS_Series _againstCurve;

            public SpreadAssociation(ICS_Series spreadSeries, ICS_Series baseCurve, ICS_Series againstCurve) {
                _spreadSeries = spreadSeries;
                _baseCurve = baseCurve;
                _againstCurve = againstCurve;
            }

            public void Hookup() {
                var mgrAsSpreadMgr = _spreadSeries.GetDefaultPrimaryDataSource().DataSourceManager as YieldCurveSpreadDataSourceManager;
                if (mgrAsSpreadMgr != null) {
                    mgrAsSpreadMgr.CurveBase = _baseCurve.GetDefaultPrimaryDataSource();
                    mgrAsSpreadMgr.CurveAgainst = _againstCurve.GetDefaultPrimaryDataSource();
                }
            }

            public void Unhook() {
                var mgrAsSpreadMgr = _spreadSeries.GetDefaultPrimaryDataSource().DataSourceManager as YieldCurveSpreadDataSourceManager;
                if (mgrAsSpreadMgr != null) {
                    // Both references are cleared so that the manager no longer reads from the
                    // earlier curves.
                    mgrAsSpreadMgr.CurveBase = null;
                    mgrAsSpreadMgr.CurveAgainst = null;
                }
            }
        }
    }
}
