/*
 * Keeps a plot's relative benchmarks as an editable identifier collection and writes edits back to
 * the plot. The plot's behavior decides IsSupported, and every change to the plot's benchmark list
 * rebuilds Identifiers from scratch. ApplyCoreAsync snapshots both the requested and the current
 * lists and calls the plot's setter only when they differ.
 */
using System;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Application.Controls;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.Model.Benchmarks;
using BelreVo.Platform.Application.ICS.Model.ChartTypes;
using log4net;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Parameters
{
    public class RelativeIdentifierParameter : PlotParameter
    {
        private static readonly ApplicationParameterDescriptor _descriptor = new ApplicationParameterDescriptor("plot.relativeid", ParameterScope.Plot, ParameterResources.PlotRelativeId_Name);
        private static readonly ILog Log = LogManager.GetLogger(typeof(RelativeIdentifierParameter));

        private BenchmarkIdentifierCollection _identifiers;

        /// <summary>
        /// The descriptor for this parameter
        /// </summary>
        public static ApplicationParameterDescriptor Descriptor => _descriptor;

        public BenchmarkIdentifierCollection Identifiers
        {
            get { return _identifiers; }
            set { SetProperty(ref _identifiers, value); }
        }

        /// <summary>
        /// Updates the parameter based on the plot behavior passed in
        /// </summary>
        /// <param name="behavior">The behavior for this plot</param>
        private void UpdatePlotBehavior(PlotBehavior behavior)
        {
            // Both conditions are required: a plot that lists Relative mode but cannot change its
            // data mode is not supported.
            IsSupported = behavior.CanChangeDataMode && behavior.SupportedDataModes.Contains(PlotDataModeOptions.Relative);
        }

        /// <summary>
        /// Called when [relative benchmarks changed].
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <seealso cref="EventArgs"/> instance containing the event data.</param>
        private void OnRelativeBenchmarksChanged(object sender, EventArgs e)
        {
            // Replaces the whole collection instead of patching it, so any edits that have not
            // been applied are lost when the plot's list changes.
            Identifiers = BenchmarkIdentifierCollection.From(Plot.RelativeBenchmarks);
        }


        public RelativeIdentifierParameter(PlotProxy plot)
            : base(_descriptor, plot)
        {
            Plot.WeakBind(this, p => p.ChartTypeBehavior, UpdatePlotBehavior);
            // The handler is subscribed before the seeding call, so a change made after the
            // subscription is also picked up.
            Plot.RelativeBenchmarks.CollectionChanged += OnRelativeBenchmarksChanged;
            OnRelativeBenchmarksChanged(this, EventArgs.Empty);
        }
        protected override Task ApplyCoreAsync()
        {
            if (Identifiers == null)
            {
                Log.Error("Tried to set null relative identiifer collection");
                return Tasks.NoOp;
            }

            // Both sides are copied to lists, so the comparison and the setter call use the same
            // fixed snapshot.
            var relId = Identifiers.ToInfos().ToList();
            var current = Plot.RelativeBenchmarks.ToList();

            // Skips the setter when nothing changed and returns a completed no-op task.
            if (BenchmarkIdentifierInfo.AreEqual(relId, current))
            {
                Log.Info("Old and new relative identifiers are the same");
                return Tasks.NoOp;
            }

            Log.InfoFormat("Applying relative identifiers; Identifiers={0}", Identifiers);
            return Plot.SetRelativeBenchmarksAsync(relId);
        }
    }
}
