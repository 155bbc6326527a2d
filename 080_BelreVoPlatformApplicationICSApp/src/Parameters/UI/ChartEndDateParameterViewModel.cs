using BelreVo.Platform.Application.ICS.Application.Controls.DateControls;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;
using System;
using System.Collections.Generic;

#nullable disable
namespace BelreVo.Platform.Application.ICS.Application.Parameters.UI;

/// <summary>
/// Controls the mutation of a chart end date parameter.
/// </summary>
public class ChartEndDateParameterViewModel : ParameterViewModel<ChartEndDateParameter>
{
	private readonly IServiceProvider _services;

	private readonly Lazy<DateWidgetViewModel> _dateSelector;

	/// <summary>
	/// Gets or sets the end date (expressed as an offset from the context date).
	/// </summary>
	public ContextRelativeDate EndDate
	{
		get
		{
			return Parameter.EndDate;
		}
		set
		{
			Parameter.EndDate = value;
			// Every assignment is pushed to the parameter and applied at once unless a batch is
			// open, so the date selector's change event commits directly.
			ApplyUnlessBatchingAsync();
		}
	}

	/// <summary>
	/// Gets or sets the chart frequency.
	/// This is needed to determine which dates should be available. Not all dates are valid for all chart frequencies.
	/// </summary>
	public FrequencySetting ChartFrequency
	{
		get
		{
			return Parameter.ChartFrequency;
		}
		// Unlike EndDate, setting the frequency does not apply; it only changes which dates the
		// selector offers.
		set
		{
			Parameter.ChartFrequency = value;
		}
	}

	/// <summary>
	/// Gets the date selector user-interface bridge.
	/// </summary>
	public DateWidgetViewModel DateSelector => _dateSelector.Value;

	/// <summary>
	/// Initializes a new instance of the <see cref="T:BelreVo.Platform.Application.ICS.Application.Parameters.UI.ChartEndDateParameterViewModel" /> class.
	/// </summary>
	/// <param name="services">The services.</param>
	/// <param name="parameter">The parameter.</param>
	public ChartEndDateParameterViewModel(IServiceProvider services, ChartEndDateParameter parameter)
		: base(parameter, services.GetServiceOrThrow<IParameterRegistry>())
	{
		_services = services;
		// The selector is built lazily so its list and bindings exist only once the view asks for
		// DateSelector.
		_dateSelector = new Lazy<DateWidgetViewModel>(CreateDateSelector);
		ObservableExtensions.ForwardProperty<ChartEndDateParameter, ChartEndDateParameterViewModel, ContextRelativeDate, ContextRelativeDate>(Parameter, this, (ChartEndDateParameter p) => p.EndDate, (ChartEndDateParameterViewModel v) => v.EndDate, OnPropertyChanged);
		ObservableExtensions.ForwardProperty<ChartEndDateParameter, ChartEndDateParameterViewModel, FrequencySetting, FrequencySetting>(Parameter, this, (ChartEndDateParameter p) => p.ChartFrequency, (ChartEndDateParameterViewModel v) => v.ChartFrequency, OnPropertyChanged);
	}

	private DateWidgetViewModel CreateDateSelector()
	{
		List<ContextRelativeDate> list = new List<ContextRelativeDate>(ContextRelativeDate.DefaultFQLCompatibleDates);
		// The end date list drops the fifty-two-day high and low and both specific-date entries;
		// the start date list drops the forty-two-week pair instead.
		list.RemoveWhere((ContextRelativeDate crd) => crd.DateEnum == ContextRelativeDateEnum.FiftyTwoDayHigh);
		list.RemoveWhere((ContextRelativeDate crd) => crd.DateEnum == ContextRelativeDateEnum.FiftyTwoDayLow);
		list.RemoveWhere((ContextRelativeDate crd) => crd.DateEnum == ContextRelativeDateEnum.SpecificDate);
		list.RemoveWhere((ContextRelativeDate crd) => crd.DateEnum == ContextRelativeDateEnum.SpecificDateFromYearEnd);
		DateWidgetViewModel dateSelector = new DateWidgetViewModel(list, Parameter.EndDate, Parameter.ChartFrequency, _services);
		// With the weak binding, parameter changes reach the selector without the parameter
		// holding this view model alive.
		Parameter.WeakBind(this, (ChartEndDateParameter p) => p.EndDate, delegate(ContextRelativeDate s)
		{
			dateSelector.SetUserSelectedDateTime(s);
		}, initialize: true);
		Parameter.WeakBind(this, (ChartEndDateParameter p) => p.ChartFrequency, delegate(FrequencySetting freq)
		{
			dateSelector.RelevantFrequency = freq;
		}, initialize: true);
		// Selector changes come back through EndDate, so they are applied the same way as any
		// other assignment.
		dateSelector.SelectedDateChanged += delegate
		{
			EndDate = dateSelector.GetUserSelectedDateTime();
		};
		return dateSelector;
	}

	/// <summary>
	/// Used to deafen the parameter view model for deactivation.
	/// This is a "fire and forget" request that works within the parameter view model's access to the underlying disposable model.
	/// </summary>
	public void DeafenParameter()
	{
		Parameter.IgnoreModel();
	}
}
