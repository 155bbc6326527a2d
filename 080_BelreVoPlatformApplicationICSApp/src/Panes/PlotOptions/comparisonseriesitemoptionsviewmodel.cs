/*
 * Options view model for a comparison series, adding an IsSynchronized flag on top of the shared
 * series options. ApplyAsync compares that flag against the series' current synchronized state to
 * choose how the edits reach the model.
 */
using System;
using System.Diagnostics.Contracts;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
    public class ComparisonSeriesItemOptionsViewModel : SeriesBaseItemOptionsViewModel
    {
        public ComparisonSeriesItemOptionsViewModel(
            IServiceProvider services,
            CompSeriesProxy series,
            ChartProxy chartProx,
            PrimarySeriesItemOptionsViewModel primaryOptions)
            : base (services, series, chartProx)
        {
            if (null == primaryOptions) { throw new ArgumentNullException("primaryOptions"); }

            _PrimaryOptions = primaryOptions;

            // The flag starts from the series' real synchronized state. ApplyAsync can then detect
            // a change by comparing the two.
            _IsSynchronized = CreateProperty(IsSynchronizedPropertyName, this.Series.IsSynchronizedWithPrimary);
            this.InitializeFrom(this.Series);
        }

        public CompSeriesProxy Series
        {
            // The cast holds because the constructor passes a CompSeriesProxy to the base as the
            // model.
            get { return (CompSeriesProxy)Model; }
        }

        public override bool SupportsColorOptions
        {
            get { return false; }
        }

        public bool IsSynchronized
        {
            get { return _IsSynchronized.Value; }
            set { _IsSynchronized.Value = value; }
        }

        /// <summary>
        /// Four cases, keyed on (series state, requested flag). (off, on) resyncs the series to its
        /// parent. (on, off) uses ForceApplyToAsync to write this view model's options. (off, off)
        /// applies them normally with ApplyToAsync. (on, on) does nothing and returns a completed
        /// no-op task.
        /// </summary>
        public override Task ApplyAsync()
        {
            if (!this.Series.IsSynchronizedWithPrimary
                && this.IsSynchronized)
            {
                return this.Series.ResyncCompSeriesToParentAsync();
            }
            else if (this.Series.IsSynchronizedWithPrimary
                     && !this.IsSynchronized)
            {
                return ForceApplyToAsync(this.Series);
            }
            else if (!this.Series.IsSynchronizedWithPrimary
                     && !this.IsSynchronized)
            {
                return ApplyToAsync(this.Series);
            }
            else //Synchronized with primary series
            {
                return Tasks.NoOp;
            }
        }

        public const string IsSynchronizedPropertyName = "IsSynchronized";

        private readonly ObservableProperty<bool> _IsSynchronized;

        private readonly PrimarySeriesItemOptionsViewModel _PrimaryOptions;
    }
}
