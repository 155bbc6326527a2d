/*
 * Lets a dialog edit a PlotBehavior. The constructor copies the behavior's three flags, its
 * supported series and its supported data modes into observable state. Each PlotDataModeOptions
 * value becomes one checkable entry, checked when the source behavior supports that mode.
 * CreateModelObject reads the current dialog state back and builds a new PlotBehavior, so the
 * behavior passed in is never changed.
 */
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.Application.Dialogs;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using System;
using System.Linq;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;

namespace BelreVo.Platform.Application.ICS.Application.ChartTypeOptions
{
	public class PlotChartTypeOptionsViewModel : BaseDialogViewModel
	{
		private readonly ObservableProperty<bool> _canBeRemoved;
		private readonly ObservableProperty<bool> _canChangeDataMode;
		private readonly ObservableProperty<bool> _canAddSeries;
		private readonly ObservableProperty<List<Checkable<PlotDataModeOptions>>> _dataModeOptions;

		public IEnumerable<Checkable<PlotDataModeOptions>> DataModeOptions { get { return _dataModeOptions.Value; } }

		public bool CanBeRemoved
		{
			get { return _canBeRemoved.Value; }
			set { _canBeRemoved.Value = value; }
		}

		public bool CanChangeDataMode
		{
			get { return _canChangeDataMode.Value; }
			set { _canChangeDataMode.Value = value; }
		}

		public bool CanAddSeries
		{
			get { return _canAddSeries.Value; }
			set { _canAddSeries.Value = value; }
		}

		public SeriesSelectorViewModel SupportedSeries { get; private set; }

		public PlotChartTypeOptionsViewModel(PlotBehavior behavior, IServiceProvider services)
			: base(services)
		{
			Height = 650;

			_canBeRemoved = CreateProperty("CanBeRemoved", behavior.CanBeRemoved);
			_canChangeDataMode = CreateProperty("CanChangeDataMode", behavior.CanChangeDataMode);
			_canAddSeries = CreateProperty("CanAddSeries", behavior.CanAddSeries);

			// The list starts empty and is filled in place by the loop below, not replaced.
			_dataModeOptions = CreateProperty("DataModeOptions", new List<Checkable<PlotDataModeOptions>>());

			SupportedSeries = new SeriesSelectorViewModel(services,
				behavior.SupportedSeries.SeriesIds,
				behavior.SupportedSeries.ExpandedSeriesMenus,
				behavior.SupportedSeries.CanUseSeriesLookup);

			// There is one entry per enum value, in enum order. A value missing from
			// behavior.SupportedDataModes starts unchecked, so the user can still turn it on.
			foreach (PlotDataModeOptions item in typeof(PlotDataModeOptions).EnumAsEnumerable<PlotDataModeOptions>())
			{
				_dataModeOptions.Value.Add(new Checkable<PlotDataModeOptions>(item, services, behavior.SupportedDataModes.Contains(item)));
			}
		}

		public PlotBehavior CreateModelObject()
		{
			// The series subset comes from whatever is selected in the series selector at the time
			// of the call, not from the original behavior.
			SeriesSubset series = SupportedSeries.GetSelectedSubset();

			bool canBeRemoved = CanBeRemoved;
			bool canChangeDataMode = CanChangeDataMode;
			bool canAddSeries = CanAddSeries;

			// The data modes are passed as a deferred LINQ query over the checkable entries. It
			// keeps only checked values in enum order, and it runs whenever the receiver
			// enumerates it.
			return new PlotBehavior(
				series,
				canBeRemoved,
				canChangeDataMode,
				canAddSeries,
				DataModeOptions.Where(mode => mode.IsChecked).Select(mode => mode.Value));
		}
	}
}
