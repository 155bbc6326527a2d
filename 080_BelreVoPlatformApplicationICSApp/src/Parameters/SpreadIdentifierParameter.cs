/*
 * Mirrors a spread chart's comparison benchmarks as an editable collection and writes them back
 * together with RemovalMode. It does anything only when the chart is a SpreadChartProxy. For any
 * other chart nothing is subscribed and Identifiers stays null, so ApplyCoreAsync takes its first
 * branch, logs the null-collection error and returns NoOp.
 */
using System;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Application.Controls;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Benchmarks;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using log4net;

namespace BelreVo.Platform.Application.ICS.Application.Parameters
{
    public class SpreadIdentifierParameter : ChartParameter
    {
        private static readonly ApplicationParameterDescriptor _descriptor = new ApplicationParameterDescriptor("chart.spreadid", ParameterScope.Chart, ParameterResources.ChartSpreadId_Name);
        private static readonly ILog Log = LogManager.GetLogger(typeof(ComparisonIdentifierParameter));

        private BenchmarkIdentifierCollection _identifiers;
        private TickersChangedRemovalType _removalMode;

        /// <summary>
        /// The descriptor for this parameter
        /// </summary>
        public static ApplicationParameterDescriptor Descriptor => _descriptor;

        /// <summary>
        /// The cast is evaluated on every access and gives null for non-spread charts.
        /// </summary>
        private SpreadChartProxy SpreadChart => Chart as SpreadChartProxy;

        public BenchmarkIdentifierCollection Identifiers
        {
            get { return _identifiers; }
            set { SetProperty(ref _identifiers, value); }
        }

        /// <summary>
        /// RemovalMode is not read from the chart. It is only passed along when the identifiers are
        /// applied.
        /// </summary>
        public TickersChangedRemovalType RemovalMode
        {
            get { return _removalMode; }
            set { SetProperty(ref _removalMode, value); }
        }

        private void OnIdentifiersChanged(object sender, EventArgs e)
        {
            Identifiers = BenchmarkIdentifierCollection.From(SpreadChart.ComparisonBenchmarks);
        }


        public SpreadIdentifierParameter(ChartProxy chart)
            : base(_descriptor, chart)
        {
            // Skipping the subscription on non-spread charts avoids dereferencing a null
            // SpreadChart in the handler.
            if (SpreadChart != null)
            {
                SpreadChart.ComparisonBenchmarks.CollectionChanged += OnIdentifiersChanged;
                OnIdentifiersChanged(this, EventArgs.Empty);
            }
        }
        protected override Task ApplyCoreAsync()
        {
            if (Identifiers == null)
            {
                Log.Error("Tried to set null spread identifier collection");
                return Tasks.NoOp;
            }
            else if (SpreadChart == null)
            {
                Log.Error("Attempted to set spread identifier on a non-spread chart");
                return Tasks.NoOp;
            }

            // Snapshots both lists, as in the relative parameter. An equal pair returns NoOp
            // without logging.
            var spreadId = Identifiers.ToInfos().ToList();
            var current = SpreadChart.ComparisonBenchmarks.ToList();

            if (BenchmarkIdentifierInfo.AreEqual(spreadId, current)) return Tasks.NoOp;

            Log.InfoFormat("Applying spread identifiers; RemovalMode={0}, Identifiers={1}", RemovalMode, Identifiers);
            // Passes the same snapshot that was compared, together with the current RemovalMode.
            return SpreadChart.SetRelativeBenchmarksAsync(spreadId, RemovalMode);
        }
    }
}
