/*
 * Exposes a price chart's comparison benchmarks as an application parameter. The constructor keeps
 * IsSupported in step with the chart type behavior. It copies the chart's ComparisonBenchmarks
 * into Identifiers once at construction and again on every collection change. It recomputes
 * IsActive whenever the primary active identifier or CanAcceptIdentifiers changes. ApplyCoreAsync
 * converts Identifiers to info objects and compares them with the chart's current benchmarks. Only
 * when they differ does it ask the chart to replace them, passing RemovalMode.
 */
namespace BelreVo.Platform.Application.ICS.Application.Parameters
{
    using System;
    using System.Linq;
    using Controls;
    using Core;
    using General;
    using General.ChartTypeBehavior;
    using log4net;
    using Model.Benchmarks;
    using Model.Proxies;

    /// <summary>
    /// This parameter provides control over the comparison tickers in the Interactive Chart
    /// </summary>
    public class ComparisonIdentifierParameter : ChartParameter
    {
        private static readonly ApplicationParameterDescriptor _descriptor = new ApplicationParameterDescriptor(@"chart.comparisonid", ParameterScope.Chart, ParameterResources.ChartComparisonId_Name);
        private static readonly ILog Log = LogManager.GetLogger(typeof(ComparisonIdentifierParameter));
                
        private BenchmarkIdentifierCollection _identifiers;
        /// <summary>
        /// Never read from the model; it only travels to the chart together with the identifiers
        /// when they are applied.
        /// </summary>
        private TickersChangedRemovalType _removalMode;
        
        /// <summary>
        /// Gets the descriptor for this parameter
        /// </summary>
        public static new ApplicationParameterDescriptor Descriptor
        {
            get { return _descriptor; }
        }

        private PriceChartProxy PriceChart
        {
            get { return Chart as PriceChartProxy; }
        }

        /// <summary>
        /// Gets or sets the identifiers used for comparison in the chart.
        /// </summary>
        public BenchmarkIdentifierCollection Identifiers
        {
            get { return _identifiers; }
            set { SetProperty(ref _identifiers, value); }
        }

        /// <summary>
        /// Gets or sets the removal mode of tickers from the chart.
        /// </summary>
        public TickersChangedRemovalType RemovalMode
        {
            get { return _removalMode; }
            set { SetProperty(ref _removalMode, value); }
        }

        #region Helpers

        /// <summary>
        /// All four conditions must hold. For example, a price chart that supports comparison and
        /// accepts identifiers but has a null or empty primary identifier is inactive. The
        /// PriceChart null test comes before PrimaryActiveIdentifier is read, so a non-price chart
        /// is simply inactive.
        /// </summary>
        private void UpdateIsActive()
        {
            IsActive = Chart.SupportsComparison && PriceChart != null
                && Chart.CanAcceptIdentifiers && !string.IsNullOrEmpty(PriceChart.PrimaryActiveIdentifier);
        }

        private void UpdateChartBehavior(ChartBehavior behavior)
        {
            if (behavior != null)
                IsSupported = behavior.CanChangeComparisonTickers;
        }

        /// <summary>
        /// Rebuilds the whole collection from the chart rather than applying the change's delta; it
        /// is only reached when PriceChart is non-null.
        /// </summary>
        private void OnIdentifiersChanged(object sender, EventArgs e)
        {
            Identifiers = BenchmarkIdentifierCollection.From(PriceChart.ComparisonBenchmarks);
        }

        #endregion

        public ComparisonIdentifierParameter(ChartProxy chart)
            : base(_descriptor, chart)
        {
            Chart.WeakBind(this, c => c.ChartTypeBehavior, UpdateChartBehavior);
            if (PriceChart != null)
            {
                // A direct event subscription rather than a WeakBind, so the chart's collection
                // keeps a reference to this parameter through the handler.
                PriceChart.ComparisonBenchmarks.CollectionChanged += OnIdentifiersChanged;
                PriceChart.WeakBind(this, c => c.PrimaryActiveIdentifier, _ => UpdateIsActive());
                // Seeds Identifiers from the current benchmarks, because CollectionChanged only
                // reports later changes.
                OnIdentifiersChanged(this, EventArgs.Empty);
            }
            // Bound for every chart; on a non-price chart UpdateIsActive always yields false.
            Chart.WeakBind(this, c => c.CanAcceptIdentifiers, _ => UpdateIsActive());
        }


        protected override System.Threading.Tasks.Task ApplyCoreAsync()
        {
            if (Identifiers == null)
            {
                Log.Error(@"Tried to set null comparison identifier collection");
                return Tasks.NoOp;
            }

            if (PriceChart == null)
            {
                Log.Error(@"Attempted to set comparison identifiers on a non-price chart");
                return Tasks.NoOp;
            }

            var newSet = Identifiers.ToInfos().ToList();

            var curSet = PriceChart.ComparisonBenchmarks.ToList();

            // When AreEqual finds the new and current sets the same, nothing is sent and nothing
            // is logged.
            if (BenchmarkIdentifierInfo.AreEqual(newSet, curSet))
                return Tasks.NoOp;

            Log.InfoFormat(@"Applying comparison identifiers; RemovalMode={0}, Identifiers={1}", RemovalMode, Identifiers);
            return PriceChart.SetCompBenchmarksAsync(newSet, RemovalMode);
        }
    }
}
