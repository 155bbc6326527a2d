using BelreVo.Platform.Application.ICS.Application.Controls.DateControls;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;
using System;
using System.Collections.Generic;

#nullable disable
namespace BelreVo.Platform.Application.ICS.Application.Parameters.UI;

/// <summary>
/// Controls the mutation of a chart start date parameter.
/// </summary>
public class ChartStartDateParameterViewModel : ParameterViewModel<ChartStartDateParameter>
{
	private readonly IServiceProvider _services;

	private readonly Lazy<DateWidgetViewModel> _dateSelector;

	/// <summary>
	/// Gets or sets the start date (expressed as an offset from the context date).
	/// </summary>
	public ContextRelativeDate StartDate
	{
		get
		{
			return Parameter.StartDate;
		}
		set
		{
			Parameter.StartDate = value;
			// Every assignment, including those from the date selector, is applied at once unless
			// a batch is open.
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
		// Setting the frequency does not apply; it only changes which dates the selector offers.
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
	/// Initializes a new instance of the <see cref="T:BelreVo.Platform.Application.ICS.Application.Parameters.UI.ChartStartDateParameterViewModel" /> class.
	/// </summary>
	/// <param name="services">The services.</param>
	/// <param name="parameter">The parameter.</param>
	public ChartStartDateParameterViewModel(IServiceProvider services, ChartStartDateParameter parameter)
		: base(parameter, services.GetServiceOrThrow<IParameterRegistry>())
	{
		_services = services;
		_dateSelector = new Lazy<DateWidgetViewModel>(CreateDateSelector);
		ObservableExtensions.ForwardProperty<ChartStartDateParameter, ChartStartDateParameterViewModel, ContextRelativeDate, ContextRelativeDate>(Parameter, this, (ChartStartDateParameter p) => p.StartDate, (ChartStartDateParameterViewModel v) => v.StartDate, OnPropertyChanged);
		ObservableExtensions.ForwardProperty<ChartStartDateParameter, ChartStartDateParameterViewModel, FrequencySetting, FrequencySetting>(Parameter, this, (ChartStartDateParameter p) => p.ChartFrequency, (ChartStartDateParameterViewModel v) => v.ChartFrequency, OnPropertyChanged);
	}

	private DateWidgetViewModel CreateDateSelector()
	{
		List<ContextRelativeDate> list = new List<ContextRelativeDate>(ContextRelativeDate.DefaultFQLCompatibleDates);
		// The start date list drops the forty-two-week high and low and both specific-date
		// entries; the end date list drops the fifty-two-day pair instead.
		list.RemoveWhere((ContextRelativeDate crd) => crd.DateEnum == ContextRelativeDateEnum.FortyTwoWeekHigh);
		list.RemoveWhere((ContextRelativeDate crd) => crd.DateEnum == ContextRelativeDateEnum.FortyTwoWeekLow);
		list.RemoveWhere((ContextRelativeDate crd) => crd.DateEnum == ContextRelativeDateEnum.SpecificDate);
		list.RemoveWhere((ContextRelativeDate crd) => crd.DateEnum == ContextRelativeDateEnum.SpecificDateFromYearEnd);
		DateWidgetViewModel dateSelector = new DateWidgetViewModel(list, Parameter.StartDate, Parameter.ChartFrequency, _services);
		Parameter.WeakBind(this, (ChartStartDateParameter p) => p.StartDate, delegate(ContextRelativeDate s)
		{
			dateSelector.SetUserSelectedDateTime(s);
		}, initialize: true);
		// Here the change handler is attached before the frequency binding, which is the reverse
		// of the end date view model.
		dateSelector.SelectedDateChanged += delegate
		{
			StartDate = dateSelector.GetUserSelectedDateTime();
		};
		Parameter.WeakBind(this, (ChartStartDateParameter p) => p.ChartFrequency, delegate(FrequencySetting freq)
		{
			dateSelector.RelevantFrequency = freq;
		}, initialize: true);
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
