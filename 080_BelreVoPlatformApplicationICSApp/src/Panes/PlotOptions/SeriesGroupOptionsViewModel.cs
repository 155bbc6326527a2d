/*
 * Plot options for a series group. Comparison and advanced options are switched off, and the
 * technical parameters come from the group's parameter manager. A single item options view model
 * acts as both the primary and the selected item. Any property change on it or on the technical
 * parameters starts an automatic apply, which writes the parameters and the item options
 * concurrently.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.SeriesOptions;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Proxies;
namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions {
	public class SeriesGroupOptionsViewModel : SeriesBaseOptionsViewModel {
		private readonly SeriesGroupProxy _Group;

		public bool SupportsShowSeriesValues
		{
			get
			{
				return false;
			}
		}

		public SeriesGroupOptionsViewModel(IServiceProvider services, ChartProxy chart, SeriesGroupProxy group)
			: base(services, chart)
		{
			if (group == null)
			{
				throw new ArgumentNullException("group");
			}
			this._Group = group;
			base.SupportsComparison = false;
			base.SupportsAdvancedOptions = false;
			// True when the group has at least one technical parameter.
			bool supportsTechnicalParameters = group.GroupTechnicalParameterManager.TechnicalParameters.Any<KeyValuePair<string, string>>();
			base.TechnicalParameterOptions = new TechnicalParametersOptionsViewModel(base.Services, supportsTechnicalParameters, group.GroupTechnicalParameterManager.TechnicalParameters);
			// Builds the item options and marks the base as initialized, so later edits apply
			// automatically.
			this.Refresh();
		}

		protected override void RefreshCore()
		{
			if (base.PrimaryItemOptions != null)
			{
				// Detaching from the old view model stops a discarded instance from triggering
				// applies.
				base.PrimaryItemOptions.PropertyChanged -= this.OnItemOptionsPropertyChanged;
			}
			base.PrimaryItemOptions = new SeriesGroupItemOptionsViewModel(base.Services, this._Group, this._Chart);
			base.SelectedItemOptions = base.PrimaryItemOptions;
			base.PrimaryItemOptions.PropertyChanged += this.OnItemOptionsPropertyChanged;
			base.TechnicalParameterOptions.PropertyChanged += this.OnItemOptionsPropertyChanged;
		}

		protected override Task ApplyCoreAsync()
		{
			List<Task> list = new List<Task>();
			Dictionary<string, string> dictionary = new Dictionary<string, string>();
			// Dictionary.Add throws an ArgumentException if two parameters share a key.
			foreach (TechnicalParameterDisplayObject current in base.TechnicalParameterOptions.TechnicalParameters)
			{
				dictionary.Add(current.Key, current.Value);
			}
			list.Add(this._Group.SetTechnicalParametersAsync(dictionary));
			list.Add(base.PrimaryItemOptions.ApplyAsync());
			// Both writes run concurrently, and the returned task completes only when both finish.
			return Task.WhenAll(list);
		}

		private void OnItemOptionsPropertyChanged(object sender, PropertyChangedEventArgs e)
		{
			this.OnOptionChanged();
		}
	}
}
