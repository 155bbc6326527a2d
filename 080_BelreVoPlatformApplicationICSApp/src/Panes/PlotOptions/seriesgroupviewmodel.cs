/*
 * Plot options row for a series group, presenting the group's member series as child view models.
 * The child list mirrors the group proxy through the view model factory. The group's Ordinal is
 * the smallest child Ordinal and is recomputed whenever the list changes or any child's Ordinal
 * changes. Description is bound to the group's Id, and deleting asks the plot model to remove the
 * whole group.
 */
using System;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
    /// <summary>
    /// View model for a series group.
    /// </summary>
    public sealed class SeriesGroupViewModel : SeriesBaseViewModel
    {
        public SeriesGroupViewModel(
            IServiceProvider services,
            ChartProxy chart,
            PlotViewModel plot,
            SeriesGroupProxy seriesGroup) : base(services, plot, seriesGroup)
        {
            Contract.Requires(null != chart);

            _Group = seriesGroup;
            // Mirrors the SeriesProxy items of the group as SeriesViewModel items built by the
            // factory. It must be assigned before _Ordinal, because ComputeOrdinal reads Series.
            _Series = TransformCollection<SeriesProxy, SeriesViewModel>(SeriesPropertyName, _Group, SeriesProxyToViewModel, SeriesPropertyName);
            // The value comes from ComputeOrdinal and is refreshed only by the explicit Recompute
            // calls in the handlers below.
            _Ordinal = ComputeProperty(OrdinalPropertyName, ComputeOrdinal);
            // The displayed description is the group's Id property, not separate text.
            _Description = BindProperty<string>(DescriptionPropertyName, _Group, "Id");

            // We need to recompute our ordinal anytime the collection or it's contents change
            this.Series.CollectionChanged += WeakEventHandler.Wrap(this, OnSeriesChanged);
            // A child changing its own Ordinal does not change the collection, so this handler is
            // what keeps the minimum up to date in that case.
            this.Series.RegisterItemPropertyChangedHandler(OrdinalPropertyName, WeakEventHandler.Wrap(this, OnSeriesOrdinalChanged));

            _ReplaceSeriesWidget = CreateProperty(
                ReplaceSeriesWidgetPropertyName,
                new AddSeriesWidget.ReplaceSeriesWidgetViewModel(this.Services, chart, this.Plot.Model, _Group));

            _Options = CreateProperty(OptionsPropertyName, ViewModelFactory.CreateSeriesGroupOptions(_Group));
        }

        public SeriesGroupProxy Model
        {
            get { return this._Group; }
        }

        public const string SeriesPropertyName = "Series";

        public override int Ordinal
        {
            get { return this._Ordinal.Value; }
        }

        public override string IdLabel
        {
            get { return PlotOptionsResources.SeriesGroupIdLabel; }
        }

        public override string Description
        {
            get { return _Description.Value; }
        }

        public override SeriesBaseOptionsViewModel Options
        {
            get { return _Options.Value; }
        }

        public override AddSeriesWidget.ReplaceSeriesWidgetViewModel ReplaceSeriesWidget
        {
            get { return _ReplaceSeriesWidget.Value; }
        }

        public override bool CanReplace
        {
            get { return true; }
        }

        public override bool CanDelete
        {
            get { return true; }
        }

        public NotifyingReadOnlyObservableCollection<SeriesViewModel> Series
        {
            get { return _Series.Value; }
        }

        public override bool IsGroup
        {
            get { return true; }
        }

        private SeriesViewModel SeriesProxyToViewModel(SeriesProxy series)
        {
            return this.ViewModelFactory.CreateSeries(this.Plot, series);
        }

        /// <summary>
        /// An empty group returns int.MaxValue, which ranks after any real ordinal. Otherwise the
        /// lowest child wins; for example, children with ordinals 3, 1 and 5 give 1.
        /// </summary>
        private int ComputeOrdinal()
        {
            if (Series.Count == 0)
            {
                return int.MaxValue;
            }
            return Series.Min(s => s.Ordinal);
        }

        private void OnSeriesChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            this._Ordinal.Recompute();
        }

        private void OnSeriesOrdinalChanged(object sender, PropertyChangedEventArgs e)
        {
            this._Ordinal.Recompute();
        }

        /// <summary>
        /// Deletes the whole group through the plot's model rather than removing the children one
        /// by one.
        /// </summary>
        public override void DeleteAsync()
        {
            this.Plot.Model.DeleteSeriesGroupAsync(this._Group);
        }

        private readonly SeriesGroupProxy _Group;

        private readonly BoundProperty<string> _Description;

        private readonly ComputedProperty<int> _Ordinal;

        private readonly TransformedCollectionProperty<SeriesProxy, SeriesViewModel> _Series;

        private readonly ObservableProperty<AddSeriesWidget.ReplaceSeriesWidgetViewModel> _ReplaceSeriesWidget;

        private readonly ObservableProperty<SeriesGroupOptionsViewModel> _Options;

    }
}
