/*
 * Base view model for a chart's plot options. Subclasses build the item option view models in
 * RefreshCore and write them back to the model in ApplyCoreAsync. Refresh rebuilds those view
 * models and keeps the selection on the same underlying model. ApplyAsync runs the subclass apply
 * and then a chart update, and holds a busy counter while that work is in flight. OnOptionChanged
 * applies automatically only after the first Refresh has finished, never while a Refresh is
 * running, and never while the view model is busy.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.SeriesOptions;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;
namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions {
	public abstract class SeriesBaseOptionsViewModel : ViewModelBase {
		/// <summary>
		/// Each constant's string matches the name that the constructor passes to the matching
		/// CreateProperty or TransformProperty call.
		/// </summary>
		public const string SupportsComparisonPropertyName = "SupportsComparison";

		public const string PrimaryItemOptionsPropertyName = "PrimaryItemOptions";

		public const string ComparisonItemOptionsPropertyName = "ComparisonItemOptions";

		public const string SelectedItemOptionsPropertyName = "SelectedItemOptions";

		public const string SelectedTechnicalParametersOptionsPropertyName = "TechnicalParameterOptions";

		public const string SupportsAdvancedOptionsPropertyName = "SupportsAdvancedOptions";

		public const string IsComparablePropertyName = "IsComparable";

		public const string IsIndexablePropertyName = "IsIndexable";

		public const string IsRelablePropertyName = "IsRelable";

		public const string IsHideInRelAndIndPropertyName = "IsHideInRelAndInd";

		private const string BusyCountPropertyName = "BusyCount";

		public const string IsBusyPropertyName = "IsBusy";

		/// <summary>
		/// Used after every apply to generate the chart update, and passed by subclasses into their
		/// item options.
		/// </summary>
		protected readonly ChartProxy _Chart;

		/// <summary>
		/// Stays false until the first Refresh finishes, so option changes raised while a subclass
		/// constructor sets up state do not start an apply.
		/// </summary>
		private bool _IsInitialized;

		/// <summary>
		/// True only inside Refresh, so property changes raised when RefreshCore replaces item
		/// options do not loop back into an apply.
		/// </summary>
		private bool _IsRefreshing;

		private readonly ObservableProperty<bool> _SupportsComparison;

		private readonly ObservableProperty<SeriesBaseItemOptionsViewModel> _PrimaryItemOptions;

		private readonly ObservableCollectionProperty<SeriesBaseItemOptionsViewModel> _ComparisonItemOptions;

		private readonly ObservableProperty<SeriesBaseItemOptionsViewModel> _SelectedItemOptions;

		private readonly ObservableProperty<TechnicalParametersOptionsViewModel> _TechnicalParametersOptions;

		private readonly ObservableProperty<bool> _SupportsAdvancedOptions;

		private readonly ObservableProperty<bool> _IsComparable;

		private readonly ObservableProperty<bool> _IsIndexable;

		private readonly ObservableProperty<bool> _IsRelable;

		private readonly ObservableProperty<bool> _IsHideInRelAndInd;

		/// <summary>
		/// Counts applies still in flight; IsBusy is derived from it rather than stored.
		/// </summary>
		private readonly ObservableProperty<int> _BusyCount;

		private readonly TransformedProperty<int, bool> _IsBusy;

		public bool SupportsComparison
		{
			get
			{
				return this._SupportsComparison.Value;
			}
			protected set
			{
				this._SupportsComparison.Value = value;
			}
		}

		public SeriesBaseItemOptionsViewModel PrimaryItemOptions
		{
			get
			{
				return this._PrimaryItemOptions.Value;
			}
			protected set
			{
				this._PrimaryItemOptions.Value = value;
			}
		}

		public IEnumerable<SeriesBaseItemOptionsViewModel> ComparisonItemOptions
		{
			get
			{
				return this._ComparisonItemOptions.Value;
			}
			protected set
			{
				this._ComparisonItemOptions.Reset(value);
			}
		}

		public SeriesBaseItemOptionsViewModel SelectedItemOptions
		{
			get
			{
				return this._SelectedItemOptions.Value;
			}
			set
			{
				this._SelectedItemOptions.Value = value;
			}
		}

		public TechnicalParametersOptionsViewModel TechnicalParameterOptions
		{
			get
			{
				return this._TechnicalParametersOptions.Value;
			}
			set
			{
				this._TechnicalParametersOptions.Value = value;
			}
		}

		public bool SupportsAdvancedOptions
		{
			get
			{
				return this._SupportsAdvancedOptions.Value;
			}
			protected set
			{
				this._SupportsAdvancedOptions.Value = value;
			}
		}

		public bool IsComparable
		{
			get
			{
				return this._IsComparable.Value;
			}
			set
			{
				this._IsComparable.Value = value;
			}
		}

		public bool IsIndexable
		{
			get
			{
				return this._IsIndexable.Value;
			}
			set
			{
				this._IsIndexable.Value = value;
			}
		}

		public bool IsRelable
		{
			get
			{
				return this._IsRelable.Value;
			}
			set
			{
				this._IsRelable.Value = value;
			}
		}

		public bool IsHideInRelAndInd
		{
			get
			{
				return this._IsHideInRelAndInd.Value;
			}
			set
			{
				this._IsHideInRelAndInd.Value = value;
			}
		}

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

		public bool IsBusy
		{
			get
			{
				return this._IsBusy.Value;
			}
		}

		public SeriesBaseOptionsViewModel(IServiceProvider services, ChartProxy chart)
			: base(services)
		{
			if (chart == null)
			{
				throw new ArgumentNullException("chart");
			}
			this._Chart = chart;
			// Comparison and advanced options default to on; subclasses may switch them off, as
			// the group options view model does.
			this._SupportsComparison = base.CreateProperty<bool>("SupportsComparison", true);
			this._PrimaryItemOptions = base.CreateProperty<SeriesBaseItemOptionsViewModel>("PrimaryItemOptions");
			this._ComparisonItemOptions = base.CreateCollection<SeriesBaseItemOptionsViewModel>("ComparisonItemOptions");
			this._SelectedItemOptions = base.CreateProperty<SeriesBaseItemOptionsViewModel>("SelectedItemOptions");
			this._TechnicalParametersOptions = base.CreateProperty<TechnicalParametersOptionsViewModel>("TechnicalParameterOptions");
			this._SupportsAdvancedOptions = base.CreateProperty<bool>("SupportsAdvancedOptions", true);
			this._IsComparable = base.CreateProperty<bool>("IsComparable", false);
			this._IsIndexable = base.CreateProperty<bool>("IsIndexable", false);
			this._IsRelable = base.CreateProperty<bool>("IsRelable", false);
			this._IsHideInRelAndInd = base.CreateProperty<bool>("IsHideInRelAndInd", false);
			this._BusyCount = base.CreateProperty<int>("BusyCount", 0);
			// IsBusy follows BusyCount through the transform i > 0, so a count of 2 reads true and
			// a count of 0 reads false.
			this._IsBusy = base.TransformProperty<int, bool>("IsBusy", this, "BusyCount", (int i) => i > 0);
			// All four advanced flags route through OnAdvancedOptionChanged, which applies only
			// when SupportsAdvancedOptions is true.
			this._IsComparable.ValueChanged += delegate(object s, ValueChangedEventArgs<bool> e)
			{
				this.OnAdvancedOptionChanged();
			};
			this._IsIndexable.ValueChanged += delegate(object s, ValueChangedEventArgs<bool> e)
			{
				this.OnAdvancedOptionChanged();
			};
			this._IsRelable.ValueChanged += delegate(object s, ValueChangedEventArgs<bool> e)
			{
				this.OnAdvancedOptionChanged();
			};
			this._IsHideInRelAndInd.ValueChanged += delegate(object s, ValueChangedEventArgs<bool> e)
			{
				this.OnAdvancedOptionChanged();
			};
		}

		public void Refresh()
		{
			this._IsRefreshing = true;
			// The model is captured rather than the view model, because RefreshCore may create new
			// view model instances that wrap the same model.
			ModelProxy oldSelection = (this.SelectedItemOptions == null) ? null : this.SelectedItemOptions.Model;
			this.RefreshCore();
			SeriesBaseItemOptionsViewModel seriesBaseItemOptionsViewModel = null;
			if (oldSelection != null)
			{
				if (this.PrimaryItemOptions != null && this.PrimaryItemOptions.Model == oldSelection)
				{
					seriesBaseItemOptionsViewModel = this.PrimaryItemOptions;
				}
				else
				{
					// Yields null when no comparison item wraps the old model, and the primary
					// item then becomes the selection.
					seriesBaseItemOptionsViewModel = (this.ComparisonItemOptions.FirstOrDefault((SeriesBaseItemOptionsViewModel i) => i.Model == oldSelection));
				}
			}
			// For example, if the selected comparison series was removed, the selection falls back
			// to the primary item; it is null if there is no primary item either.
			this.SelectedItemOptions = (seriesBaseItemOptionsViewModel ?? this.PrimaryItemOptions);
			this._IsRefreshing = false;
			this._IsInitialized = true;
		}

		public Task ApplyAsync()
		{
			// The count is raised before any work starts, so IsBusy is already true and
			// OnOptionChanged ignores changes raised during the apply. For example, the count goes
			// from 0 to 1.
			int busyCount = this.BusyCount;
			this.BusyCount = busyCount + 1;
			// The chart update is chained after ApplyCoreAsync, so the chart is regenerated only
			// from options that have already been written.
			Task task = this.ApplyCoreAsync().Then(() => this._Chart.GenerateUpdateAsyncTask());
			// This path lowers the count on the UI thread when the apply faults or is cancelled,
			// so IsBusy cannot stay stuck at true.
			base.Services.GetService<ICoordinator>().ContinueOnUI(task, delegate
			{
				this.BusyCount = this.BusyCount - 1;
			}, TaskContinuationOptions.NotOnRanToCompletion);
			return base.Services.GetService<ICoordinator>().ContinueOnUI(task, delegate
			{
				// On success the view models are rebuilt from the updated model while the count is
				// still raised, so changes during this Refresh are blocked twice over.
				this.Refresh();
				int busyCount2 = this.BusyCount;
				// The continuation runs only when the task ran to completion; a fault or
				// cancellation lowers the count in the continuation registered above.
				this.BusyCount = busyCount2 - 1;
			}, TaskContinuationOptions.OnlyOnRanToCompletion);
		}

		/// <summary>
		/// Advanced flags take effect only when the subclass supports advanced options; otherwise
		/// toggling them writes nothing.
		/// </summary>
		private void OnAdvancedOptionChanged()
		{
			if (this.SupportsAdvancedOptions)
			{
				this.OnOptionChanged();
			}
		}

		protected void OnOptionChanged()
		{
			// A change that arrives while busy, before initialization or during a refresh is
			// dropped, not queued, and the returned task is not awaited.
			if (!this.IsBusy && this._IsInitialized && !this._IsRefreshing)
			{
				this.ApplyAsync();
			}
		}

		/// <summary>
		/// Must set PrimaryItemOptions and any comparison items; Refresh then chooses the selection
		/// from them.
		/// </summary>
		protected abstract void RefreshCore();

		/// <summary>
		/// Writes the current options to the model; ApplyAsync adds the chart update afterwards.
		/// </summary>
		protected abstract Task ApplyCoreAsync();
	}
}
