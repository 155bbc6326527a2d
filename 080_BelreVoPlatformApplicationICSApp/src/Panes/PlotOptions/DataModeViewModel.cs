/*
 * Mirrors one data mode option of a plot (chart default, absolute, index, relative or index comps)
 * into editable child view models, and writes user edits back to the plot. Synchronize rebuilds
 * every child from the plot's current DataMode and relative benchmarks. It sets _IsSynchronizing
 * while it runs, so the property changes it causes do not start an apply. Edits to the selection,
 * the benchmark identifiers, the index date or the absolute and identifier sources all pass
 * through OnDataModePropertyChanged into ApplyAsync. ApplyAsync builds IndexInfo and RelativeInfo,
 * raises BusyCount, calls SetDataModeAsync on the plot and, back on the UI thread, lowers the
 * count and synchronizes again. IsBusy (BusyCount > 0) blocks further applies while one is
 * pending.
 */
using BelreVo.Platform.Application.ICS.Application.Controls;
using BelreVo.Platform.Application.ICS.Application.Controls.DateControls;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Benchmarks;
using BelreVo.Platform.Application.ICS.Model.ChartTypes;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
    /// <summary>
    /// ModeType comes from the constructor argument, and this class exposes no setter for it, so an
    /// instance keeps one mode for its whole life while its parameters are rebuilt from the plot.
    /// </summary>
    public class DataModeViewModel : ViewModelBase
    {
        /// <summary>
        /// These constants hold the same strings that the constructor passes as literals to
        /// CreateProperty, CreateCollection and TransformProperty; the two must be kept identical.
        /// </summary>
        public const string ModeTypePropertyName = "ModeType";
        public const string DescriptionPropertyName = "Description";
        public const string RelativeBenchmarkIdentifiersPropertyName = "RelativeBenchmarkIdentifiers";
        public const string AbsoluteIndexValueSourcePropertyName = "AbsoluteIndexValueSource";
        public const string IdentifierIndexValueSourcePropertyName = "IdentifierIndexValueSource";
        public const string PrimaryIdentifierIndexValueSourcePropertyName = "PrimaryIdentifierIndexValueSource";
        public const string IndexValueSourcesPropertyName = "IndexValueSources";
        public const string SelectedIndexValueSourcePropertyName = "SelectedIndexValueSource";
        public const string IndexDatePropertyName = "IndexDate";
        public const string IndexBasedRelativeCalculationPropertyName = "IndexBasedRelativeCalculation";
        public const string DivideByBenchmarkRelativeCalculationPropertyName = "DivideByBenchmarkRelativeCalculation";
        public const string SubtractByBenchmarkRelativeCalculationPropertyName = "SubtractByBenchmarkRelativeCalculation";
        public const string RelativeCalculationsPropertyName = "RelativeCalculations";
        public const string SelectedRelativeCalculationPropertyName = "SelectedRelativeCalculation";
        public const string UsesParametersPropertyName = "UsesParameters";
        public const string UsesIndexParametersPropertyName = "UsesIndexParameters";
        public const string UsesRelativeParametersPropertyName = "UsesRelativeParameters";
        /// <summary>
        /// TransformProperty looks up BusyCount by this name to derive IsBusy, so it must match the
        /// name given to CreateProperty for _BusyCount.
        /// </summary>
        private const string BusyCountPropertyName = "BusyCount";
        public const string IsBusyPropertyName = "IsBusy";
        /// <summary>
        /// Set to string.Empty in the constructor, then to RelativeBenchmarkIdentifiers.Current by
        /// each SynchronizeRelative; BuildRelativeInfo passes it unchanged to whichever
        /// RelativeInfo factory matches the selected calculation.
        /// </summary>
        public string ResolvedRelID;
        private readonly PlotProxy _Plot;
        /// <summary>
        /// True only while Synchronize runs; OnDataModePropertyChanged checks it so that the child
        /// and selection assignments made during a rebuild do not immediately call ApplyAsync.
        /// </summary>
        private bool _IsSynchronizing;
        private readonly ObservableProperty<PlotDataModeOptions> _ModeType;
        private readonly ObservableProperty<string> _Description;
        private readonly ObservableProperty<BenchmarkIdentifierCollection> _RelativeBenchmarkIdentifiers;
        private readonly ObservableProperty<AbsoluteIndexValueSourceViewModel> _AbsoluteIndexValueSource;
        private readonly ObservableProperty<IdentifierIndexValueSourceViewModel> _IdentifierIndexValueSource;
        private readonly ObservableProperty<PrimaryIdentifierIndexValueSourceViewModel> _PrimaryIndentifierIndexValueSource;
        private readonly ObservableCollectionProperty<IndexValueSourceViewModel> _IndexValueSources;
        private readonly ObservableProperty<IndexValueSourceViewModel> _SelectedIndexValueSource;
        private readonly ObservableProperty<DateWidgetViewModel> _IndexDate;
        private readonly ObservableProperty<RelativeCalculationViewModel> _IndexBasedRelativeCalculation;
        private readonly ObservableProperty<RelativeCalculationViewModel> _DivideByBenchmarkRelativeCalculation;
        private readonly ObservableProperty<RelativeCalculationViewModel> _SubtractByBenchmarkRelativeCalculation;
        private readonly ObservableCollectionProperty<RelativeCalculationViewModel> _RelativeCalculations;
        private readonly ObservableProperty<RelativeCalculationViewModel> _SelectedRelativeCalculation;
        private readonly ObservableProperty<bool> _UsesParameters;
        private readonly ObservableProperty<bool> _UsesIndexParameters;
        private readonly ObservableProperty<bool> _UsesRelativeParameters;
        private readonly ObservableProperty<int> _BusyCount;
        /// <summary>
        /// Derived from BusyCount with i &gt; 0: a count of 0 gives false and a count of 1 gives
        /// true.
        /// </summary>
        private readonly TransformedProperty<int, bool> _IsBusy;
        /// <summary>
        /// Follows the plot's IsIntradayMode property; SynchronizeRelative reads it to choose the
        /// label of the index-based relative calculation.
        /// </summary>
        private readonly BoundProperty<bool> _IsIntraday;
        public PlotDataModeOptions ModeType => this._ModeType.Value;
        public bool IsIntraday => this._IsIntraday.Value;

        public string Description
        {
            get
            {
                return this._Description.Value;
            }

            private set
            {
                this._Description.Value = value;
            }
        }

        public BenchmarkIdentifierCollection RelativeBenchmarkIdentifiers
        {
            get
            {
                return this._RelativeBenchmarkIdentifiers.Value;
            }

            set
            {
                this._RelativeBenchmarkIdentifiers.Value = value;
            }
        }

        public AbsoluteIndexValueSourceViewModel AbsoluteIndexValueSource
        {
            get
            {
                return this._AbsoluteIndexValueSource.Value;
            }

            private set
            {
                this._AbsoluteIndexValueSource.Value = value;
            }
        }

        public IdentifierIndexValueSourceViewModel IdentifierIndexValueSource
        {
            get
            {
                return this._IdentifierIndexValueSource.Value;
            }

            private set
            {
                this._IdentifierIndexValueSource.Value = value;
            }
        }

        public PrimaryIdentifierIndexValueSourceViewModel PrimaryIdentifierIndexValueSource
        {
            get
            {
                return this._PrimaryIndentifierIndexValueSource.Value;
            }

            private set
            {
                this._PrimaryIndentifierIndexValueSource.Value = value;
            }
        }

        public IEnumerable<IndexValueSourceViewModel> IndexValueSources
        {
            get
            {
                return this._IndexValueSources.Value;
            }

            private set
            {
                this._IndexValueSources.Reset(value);
            }
        }

        public IndexValueSourceViewModel SelectedIndexValueSource
        {
            get
            {
                return this._SelectedIndexValueSource.Value;
            }

            // A null value is ignored and keeps the current selection. Any other value must be an
            // element of IndexValueSources, or an ArgumentException is thrown. Because
            // SynchronizeIndex replaces the list with new instances on every pass, an instance
            // held from before the latest Synchronize no longer qualifies.
            set
            {
                if (value == null)
                {
                    return;
                }

                if (!this.IndexValueSources.Contains(value))
                {
                    throw new ArgumentException("SelectedIndexValueSource value must a member of IndexValueSources");
                }

                this._SelectedIndexValueSource.Value = value;
            }
        }

        public DateWidgetViewModel IndexDate
        {
            get
            {
                return this._IndexDate.Value;
            }

            private set
            {
                this._IndexDate.Value = value;
            }
        }

        public RelativeCalculationViewModel IndexBasedRelativeCalculation
        {
            get
            {
                return this._IndexBasedRelativeCalculation.Value;
            }

            private set
            {
                this._IndexBasedRelativeCalculation.Value = value;
            }
        }

        public RelativeCalculationViewModel DivideByBenchmarkRelativeCalculation
        {
            get
            {
                return this._DivideByBenchmarkRelativeCalculation.Value;
            }

            private set
            {
                this._DivideByBenchmarkRelativeCalculation.Value = value;
            }
        }

        public RelativeCalculationViewModel SubtractByBenchmarkRelativeCalculation
        {
            get
            {
                return this._SubtractByBenchmarkRelativeCalculation.Value;
            }

            private set
            {
                this._SubtractByBenchmarkRelativeCalculation.Value = value;
            }
        }

        public IEnumerable<RelativeCalculationViewModel> RelativeCalculations
        {
            get
            {
                return this._RelativeCalculations.Value;
            }

            private set
            {
                this._RelativeCalculations.Reset(value);
            }
        }

        public RelativeCalculationViewModel SelectedRelativeCalculation
        {
            get
            {
                return this._SelectedRelativeCalculation.Value;
            }

            // Same rule as SelectedIndexValueSource: null is ignored, and a value outside
            // RelativeCalculations throws ArgumentException. The three calculations are recreated
            // on every SynchronizeRelative, so stale instances are rejected.
            set
            {
                if (value == null)
                {
                    return;
                }

                if (!this.RelativeCalculations.Contains(value))
                {
                    throw new ArgumentException("SelectedRelativeCalculation value must a member of RelativeCalculations");
                }

                this._SelectedRelativeCalculation.Value = value;
            }
        }

        /// <summary>
        /// UpdateUsingFlags is the only writer of this flag and the two below; the values depend on
        /// ModeType and, in relative mode, on the selected calculation.
        /// </summary>
        public bool UsesParameters
        {
            get
            {
                return this._UsesParameters.Value;
            }

            private set
            {
                this._UsesParameters.Value = value;
            }
        }

        public bool UsesIndexParameters
        {
            get
            {
                return this._UsesIndexParameters.Value;
            }

            private set
            {
                this._UsesIndexParameters.Value = value;
            }
        }

        public bool UsesRelativeParameters
        {
            get
            {
                return this._UsesRelativeParameters.Value;
            }

            private set
            {
                this._UsesRelativeParameters.Value = value;
            }
        }

        /// <summary>
        /// Counts applies started by ApplyAsync and not yet finished: it goes up before
        /// SetDataModeAsync and down in the UI continuation. ApplyAsync returns early while IsBusy,
        /// so calls made through it one at a time keep the count at 0 or 1.
        /// </summary>
        private int BusyCount
        {
            get
            {
                return this._BusyCount.Value;
            }

            set
            {
                this._BusyCount.Value = value;
            }
        }

        public bool IsBusy => this._IsBusy.Value;

        public DataModeViewModel(
          IServiceProvider services,
          PlotProxy plot,
          PlotDataModeOptions mode)
          : base(services)
        {
            // A null plot throws ArgumentNullException before any property is created.
            this.ResolvedRelID = string.Empty;
            if (plot == null)
                throw new ArgumentNullException(nameof(plot));
            this._Plot = plot;
            this._ModeType = this.CreateProperty<PlotDataModeOptions>("ModeType", mode);
            this._Description = this.CreateProperty<string>("Description");
            this._RelativeBenchmarkIdentifiers = this.CreateProperty<BenchmarkIdentifierCollection>("RelativeBenchmarkIdentifiers");
            this._AbsoluteIndexValueSource = this.CreateProperty<AbsoluteIndexValueSourceViewModel>("AbsoluteIndexValueSource");
            this._IdentifierIndexValueSource = this.CreateProperty<IdentifierIndexValueSourceViewModel>("IdentifierIndexValueSource");
            this._PrimaryIndentifierIndexValueSource = this.CreateProperty<PrimaryIdentifierIndexValueSourceViewModel>("PrimaryIdentifierIndexValueSource");
            this._IndexValueSources = this.CreateCollection<IndexValueSourceViewModel>("IndexValueSources");
            this._SelectedIndexValueSource = this.CreateProperty<IndexValueSourceViewModel>("SelectedIndexValueSource");
            this._IndexDate = this.CreateProperty<DateWidgetViewModel>("IndexDate");
            this._IndexBasedRelativeCalculation = this.CreateProperty<RelativeCalculationViewModel>("IndexBasedRelativeCalculation");
            this._DivideByBenchmarkRelativeCalculation = this.CreateProperty<RelativeCalculationViewModel>("DivideByBenchmarkRelativeCalculation");
            this._SubtractByBenchmarkRelativeCalculation = this.CreateProperty<RelativeCalculationViewModel>("SubtractByBenchmarkRelativeCalculation");
            this._RelativeCalculations = this.CreateCollection<RelativeCalculationViewModel>("RelativeCalculations");
            this._SelectedRelativeCalculation = this.CreateProperty<RelativeCalculationViewModel>("SelectedRelativeCalculation");
            this._UsesParameters = this.CreateProperty<bool>("UsesParameters");
            this._UsesIndexParameters = this.CreateProperty<bool>("UsesIndexParameters");
            this._UsesRelativeParameters = this.CreateProperty<bool>("UsesRelativeParameters");
            this._BusyCount = this.CreateProperty<int>("BusyCount");
            // IsBusy is recomputed from this object's own BusyCount rather than from the plot.
            this._IsBusy = this.TransformProperty<int, bool>("IsBusy", (ObservableObject)this, "BusyCount", i => i > 0);
            this._IsIntraday = this.BindProperty<bool>("IsIntraday", (ObservableObject)this._Plot, "IsIntradayMode");
            // Listeners are attached before the first Synchronize so that the children it creates
            // get subscribed through the ValueChanged handlers. _IsSynchronizing stops that first
            // pass from applying anything back to the plot. A mode outside the five handled cases
            // makes the constructor throw NotSupportedException.
            this.AttachListeners();
            this.Synchronize();
        }

        private void AttachListeners()
        {
            // Moves the DataModePropertyChanged subscription from the replaced absolute source to
            // the new one. Because Synchronize replaces this child on every pass, only the current
            // instance can trigger an apply.
            this._AbsoluteIndexValueSource.ValueChanged += (s, e) =>
            {
                if (e.OldValue != null)
                {
                    e.OldValue.DataModePropertyChanged -= new EventHandler(this.OnDataModePropertyChanged);
                }

                if (e.NewValue == null)
                {
                    return;
                }

                e.NewValue.DataModePropertyChanged += new EventHandler(this.OnDataModePropertyChanged);
            };
            // Same handover for the identifier source, whose identifier edits report through
            // DataModePropertyChanged.
            this._IdentifierIndexValueSource.ValueChanged += (s, e) =>
            {
                if (e.OldValue != null)
                {
                    e.OldValue.DataModePropertyChanged -= new EventHandler(this.OnDataModePropertyChanged);
                }

                if (e.NewValue == null)
                {
                    return;
                }

                e.NewValue.DataModePropertyChanged += new EventHandler(this.OnDataModePropertyChanged);
            };
            // Moves the PropertyChanged subscription to the new date widget;
            // OnDateWidgetPropertyChanged then forwards only SelectedDate changes.
            this._IndexDate.ValueChanged += (s, e) =>
            {
                if (e.OldValue != null)
                {
                    e.OldValue.PropertyChanged -= new PropertyChangedEventHandler(this.OnDateWidgetPropertyChanged);
                }

                if (e.NewValue == null)
                {
                    return;
                }

                e.NewValue.PropertyChanged += new PropertyChangedEventHandler(this.OnDateWidgetPropertyChanged);
            };
            // Replacing the benchmark identifier collection counts as an edit and goes through the
            // same busy and synchronizing gate.
            this._RelativeBenchmarkIdentifiers.ValueChanged += new EventHandler<ValueChangedEventArgs<BenchmarkIdentifierCollection>>(this.OnDataModePropertyChanged);
            // A selection change both requests an apply and recomputes the Uses flags. The flags
            // update even during Synchronize, where the apply itself is suppressed.
            this._SelectedIndexValueSource.ValueChanged += (s, e) =>
            {
                this.OnDataModePropertyChanged(s, e);
                this.UpdateUsingFlags();
            };
            this._SelectedRelativeCalculation.ValueChanged += (s, e) =>
            {
                this.OnDataModePropertyChanged(s, e);
                this.UpdateUsingFlags();
            };
            // Changes to the plot's data mode or to its relative benchmark list trigger a full
            // Synchronize. Both handlers are registered through WeakEventHandler.Wrap with this
            // view model as the owner.
            this._Plot.DataModeChanged += WeakEventHandler.Wrap<ValueChangedEventArgs<PlotDataModeInfo>>((ObservableBase)this, new EventHandler<ValueChangedEventArgs<PlotDataModeInfo>>(this.OnPlotDataModeChanged));
            this._Plot.RelativeBenchmarks.CollectionChanged += WeakEventHandler.Wrap((ObservableBase)this, new NotifyCollectionChangedEventHandler(this.OnPlotRelativeBenchmarksChanged));
        }

        private void OnPlotDataModeChanged(object sender, ValueChangedEventArgs<PlotDataModeInfo> e) => this.Synchronize();

        private void OnPlotRelativeBenchmarksChanged(
          object sender,
          NotifyCollectionChangedEventArgs e)
        {
            this.Synchronize();
        }

        /// <summary>
        /// Sets the mode's description label, then rebuilds the index children, then the relative
        /// children. UpdateUsingFlags runs last because it compares SelectedRelativeCalculation
        /// with IndexBasedRelativeCalculation, and SynchronizeRelative replaces both.
        /// </summary>
        private void Synchronize()
        {
            this._IsSynchronizing = true;
            switch (this.ModeType)
            {
                case PlotDataModeOptions.ChartDefault:
                    this.Description = PlotOptionsResources.ChartDefaultDataModeLabel;
                    break;
                case PlotDataModeOptions.Absolute:
                    this.Description = PlotOptionsResources.AbsoluteDataModeLabel;
                    break;
                case PlotDataModeOptions.Index:
                    this.Description = PlotOptionsResources.IndexDataModeLabel;
                    break;
                case PlotDataModeOptions.Relative:
                    this.Description = PlotOptionsResources.RelativeDataModeLabel;
                    break;
                case PlotDataModeOptions.IndexComps:
                    this.Description = PlotOptionsResources.IndexCompDataModeLabel;
                    break;
                default:
                    // This throw is raised before _IsSynchronizing is reset below.
                    throw new NotSupportedException("Unsupported data mode: " + this.ModeType.ToString());
            }
            this.SynchronizeIndex();
            this.SynchronizeRelative();
            this.UpdateUsingFlags();
            this._IsSynchronizing = false;
        }

        /// <summary>
        /// Rebuilds the three index value sources from the plot's IndexInfo. The absolute source is
        /// seeded with index.Value, the identifier source with index.CustomTicker and the plot, and
        /// the primary source with nothing. The list is replaced before the selection because the
        /// setter requires membership.
        /// </summary>
        private void SynchronizeIndex()
        {
            IndexInfo index = this._Plot.DataMode.IndexInfo;
            this.AbsoluteIndexValueSource = new AbsoluteIndexValueSourceViewModel(this.Services, index.Value);
            this.IdentifierIndexValueSource = new IdentifierIndexValueSourceViewModel(this.Services, index.CustomTicker, this._Plot);
            this.PrimaryIdentifierIndexValueSource = new PrimaryIdentifierIndexValueSourceViewModel(this.Services);
            this.IndexValueSources = new IndexValueSourceViewModel[3]
            {
        this.AbsoluteIndexValueSource,
        this.IdentifierIndexValueSource,
        this.PrimaryIdentifierIndexValueSource
            };
            // Maps the stored value type to the matching new instance; for example,
            // CustomIdentifier selects the identifier source. An unknown value type throws
            // NotSupportedException.
            switch (index.ValueType)
            {
                case IndexValueType.Value:
                    this.SelectedIndexValueSource = this.AbsoluteIndexValueSource;
                    break;
                case IndexValueType.CustomIdentifier:
                    this.SelectedIndexValueSource = this.IdentifierIndexValueSource;
                    break;
                case IndexValueType.PrimaryIdentifier:
                    this.SelectedIndexValueSource = this.PrimaryIdentifierIndexValueSource;
                    break;
                default:
                    throw new NotSupportedException("Unsupported index value source: " + index.ValueType.ToString());
            }
            // The date widget offers two context choices, FirstTradingRecord and None, and starts
            // from the stored context start date.
            this.IndexDate = new DateWidgetViewModel( new ContextRelativeDate[2]
            {
        new ContextRelativeDate( ContextRelativeDateEnum.FirstTradingRecord, null),
        new ContextRelativeDate( ContextRelativeDateEnum.None, null)
            }, index.GetContextStartDate(), this.Services);
        }

        /// <summary>
        /// Rebuilds the three relative calculations and selects the one matching the plot's
        /// RelativeInfo.ValueType. It then copies the plot's relative benchmarks into a new
        /// identifier collection and records that collection's Current as ResolvedRelID.
        /// </summary>
        private void SynchronizeRelative()
        {
            RelativeInfo relative = this._Plot.DataMode.RelativeInfo;
            // In intraday mode the index-based calculation gets its intraday label; the other two
            // labels do not depend on the mode.
            this.IndexBasedRelativeCalculation = new RelativeCalculationViewModel(this.Services, this.IsIntraday ? PlotOptionsResources.IntradayIndexBasedRelativeCalculationLabel : PlotOptionsResources.IndexBasedRelativeCalculationLabel);
            this.DivideByBenchmarkRelativeCalculation = new RelativeCalculationViewModel(this.Services, PlotOptionsResources.DivideByBenchmarkRelativeCalculationLabel);
            this.SubtractByBenchmarkRelativeCalculation = new RelativeCalculationViewModel(this.Services, PlotOptionsResources.SubtractByBenchmarkRelativeCalculationLabel);
            this.RelativeCalculations = new RelativeCalculationViewModel[3]
            {
        this.IndexBasedRelativeCalculation,
        this.DivideByBenchmarkRelativeCalculation,
        this.SubtractByBenchmarkRelativeCalculation
            };
            switch (relative.ValueType)
            {
                case RelativeValueType.UseIndexValueAndDate:
                    this.SelectedRelativeCalculation = this.IndexBasedRelativeCalculation;
                    break;
                case RelativeValueType.DivideByBenchmark:
                    this.SelectedRelativeCalculation = this.DivideByBenchmarkRelativeCalculation;
                    break;
                case RelativeValueType.SubtractbyBenchmark:
                    this.SelectedRelativeCalculation = this.SubtractByBenchmarkRelativeCalculation;
                    break;
                default:
                    throw new NotSupportedException("Unsupported relative calculation: " + relative.ValueType.ToString());
            }
            NotifyingReadOnlyObservableCollection<BenchmarkIdentifierInfo> relativeBenchmarks = this._Plot.RelativeBenchmarks;
            this.RelativeBenchmarkIdentifiers = BenchmarkIdentifierCollection.From(relativeBenchmarks);
            this.ResolvedRelID = this.RelativeBenchmarkIdentifiers.Current;
        }

        /// <summary>
        /// Absolute and ChartDefault turn all three flags off. Index and IndexComps turn on general
        /// and index parameters. Relative turns on general and relative parameters, and index
        /// parameters only when the index-based calculation is selected. Example: Relative with
        /// divide-by-benchmark gives true, false, true.
        /// </summary>
        private void UpdateUsingFlags()
        {
            if (this.ModeType == PlotDataModeOptions.Absolute || this.ModeType == PlotDataModeOptions.ChartDefault)
            {
                this.UsesParameters = false;
                this.UsesIndexParameters = false;
                this.UsesRelativeParameters = false;
            }
            else if (this.ModeType == PlotDataModeOptions.Index || this.ModeType == PlotDataModeOptions.IndexComps)
            {
                this.UsesParameters = true;
                this.UsesIndexParameters = true;
                this.UsesRelativeParameters = false;
            }
            else
            {
                if (this.ModeType != PlotDataModeOptions.Relative)
                    return;
                this.UsesParameters = true;
                this.UsesIndexParameters = this.SelectedRelativeCalculation == this.IndexBasedRelativeCalculation;
                this.UsesRelativeParameters = true;
            }
        }

        public Task ApplyAsync()
        {
            // While an apply is pending, edits are dropped and a completed no-op task is returned.
            // The pending apply's continuation then synchronizes the view from the plot.
            if (this.IsBusy)
                return Tasks.NoOp;
            // Both infos are built before BusyCount is raised, so an InvalidOperationException
            // from an unmatched selection leaves the count unchanged.
            IndexInfo indexInfo = this.BuildIndexInfo();
            RelativeInfo relativeInfo = this.BuildRelativeInfo();
            PlotDataModeInfo dataMode = PlotDataModeInfo.CreatePlotDataInfo(this.ModeType, indexInfo, relativeInfo);
            Task task = null;
            // The checked block makes the increment throw OverflowException at int.MaxValue
            // instead of wrapping to a negative count.
            checked
            {
                int busyCount = BusyCount;
                BusyCount =  busyCount + 1 ;
                task = this._Plot.SetDataModeAsync(dataMode);
                // Decrements BusyCount and resynchronizes once the task finishes, whether it ran
                // to completion, faulted or was cancelled.
                return this.Services.GetService<ICoordinator>().ContinueOnUI(task, () =>
                {
                    BusyCount -= 1;
                    this.Synchronize();
                }, TaskContinuationOptions.None);
            }
        }

        /// <summary>
        /// Reads all three inputs whatever the selection, so IndexInfo always carries the absolute
        /// value, the chosen date and the identifier source's current identifier. Only the value
        /// type depends on the selection. Example: with the identifier source selected, the result
        /// is CustomIdentifier with the same three values.
        /// </summary>
        private IndexInfo BuildIndexInfo()
        {
            double num = this.AbsoluteIndexValueSource.Value;
            ContextRelativeDate userSelectedDateTime = this.IndexDate.GetUserSelectedDateTime();
            string current = this.IdentifierIndexValueSource.Identifiers.Current;
            if (this.SelectedIndexValueSource == this.AbsoluteIndexValueSource)
                return IndexInfo.CreateIndexInfo(IndexValueType.Value, num, userSelectedDateTime, current);
            if (this.SelectedIndexValueSource == this.IdentifierIndexValueSource)
                return IndexInfo.CreateIndexInfo(IndexValueType.CustomIdentifier, num, userSelectedDateTime, current);
            if (this.SelectedIndexValueSource == this.PrimaryIdentifierIndexValueSource)
                return IndexInfo.CreateIndexInfo(IndexValueType.PrimaryIdentifier, num, userSelectedDateTime, current);
            // Reached when the selection is none of the three current instances, including null,
            // which leaves the message suffix empty.
            throw new InvalidOperationException("Invalid index value source selection: " + this.SelectedIndexValueSource?.ToString());
        }

        /// <summary>
        /// Every branch passes ResolvedRelID as the benchmark; only the factory method changes with
        /// the selected calculation. A selection matching none of the three throws
        /// InvalidOperationException.
        /// </summary>
        private RelativeInfo BuildRelativeInfo()
        {
            string resolvedRelId = this.ResolvedRelID;
            if ( this.SelectedRelativeCalculation == this.IndexBasedRelativeCalculation)
                return RelativeInfo.UseIndex(resolvedRelId);
            if (this.SelectedRelativeCalculation == this.DivideByBenchmarkRelativeCalculation)
                return RelativeInfo.DivideByBenchmark(resolvedRelId);
            if (this.SelectedRelativeCalculation == this.SubtractByBenchmarkRelativeCalculation)
                return RelativeInfo.SubtractBenchmark(resolvedRelId);
            throw new InvalidOperationException("Invalid relative calculation selection: " + this.SelectedRelativeCalculation?.ToString());
        }

        /// <summary>
        /// Other date widget property changes are ignored, so only a change of the chosen date can
        /// start an apply.
        /// </summary>
        private void OnDateWidgetPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (!(e.PropertyName == "SelectedDate"))
                return;
            this.OnDataModePropertyChanged(sender, e);
        }

        /// <summary>
        /// The shared gate for every edit: it does nothing while an apply is pending or a
        /// synchronization is running. Otherwise it starts ApplyAsync and discards the returned
        /// task.
        /// </summary>
        private void OnDataModePropertyChanged(object sender, EventArgs e)
        {
            if (this.IsBusy || this._IsSynchronizing)
                return;
            this.ApplyAsync();
        }
    }
}
