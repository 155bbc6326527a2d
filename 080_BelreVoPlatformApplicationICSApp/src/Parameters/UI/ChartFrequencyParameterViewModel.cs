using BelreVo.Platform.Application.ICS.Application.Frequency;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;
using System;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;

#nullable disable
namespace BelreVo.Platform.Application.ICS.Application.Parameters.UI;

/// <summary>
/// Controls the mutation flow of chart frequency parameter with a view model containing a chart frequency selector.
/// </summary>
public class ChartFrequencyParameterViewModel : ParameterViewModel<ChartFrequencyParameter>
{
	private class FrequencySelectorBridge : ChartFrequencySelectorViewModel
	{
		private readonly ChartFrequencyParameterViewModel _parameterViewModel;

		public FrequencySelectorBridge(ChartFrequencyParameterViewModel parameterViewModel, IServiceProvider services)
			: base(parameterViewModel.Parameter.Chart, services)
		{
			_parameterViewModel = parameterViewModel;
			// The selector shows the parameter's frequency as it changes.
			parameterViewModel.Parameter.WeakBind(this, p => p.Frequency, OnFrequencyChanged);
		}

		/// <summary>
		/// Gets or sets the frequency interval.
		/// </summary>
		/// <value>The frequency interval.</value>
		public override int FrequencyInterval
		{
			get
			{
				return base.FrequencyInterval;
			}
			set
			{
				base.FrequencyInterval = value;
				// Each change to the interval or the unit rebuilds the setting and assigns it
				// through Frequency, which applies unless a batch is open.
				_parameterViewModel.Frequency = CreateFrequency();
			}
		}

		/// <summary>
		/// Gets or sets the frequency unit.
		/// </summary>
		/// <value>The frequency unit.</value>
		public override FrequencyUnit SelectedFrequencyUnit
		{
			get
			{
				return base.SelectedFrequencyUnit;
			}
			set
			{
				base.SelectedFrequencyUnit = value;
				_parameterViewModel.Frequency = CreateFrequency();
			}
		}

		private FrequencySetting CreateFrequency()
		{
			// GetOrCreate is given the unit and the interval together, so a unit change keeps the
			// current interval.
			return FrequencySetting.GetOrCreate(SelectedFrequencyUnit, FrequencyInterval);
		}

		/// <summary>
		/// Applies any changes made to the values.
		/// </summary>
		/// <returns>A task that represents the asynchronous operation.</returns>
		public override Task Apply()
		{
			// Apply writes to the parameter directly, without the Frequency setter, and returns
			// the apply task to the caller.
			_parameterViewModel.Parameter.Frequency = CreateFrequency();
			return _parameterViewModel.ApplyUnlessBatchingAsync();
		}

		private void OnFrequencyChanged(FrequencySetting f)
		{
			// A null frequency leaves the selector's unit and interval unchanged.
			if (f != null)
			{
				SetFrequencyUnit(f.FreqUnit);
				SetFrequencyInterval(f.Interval);
			}
		}
	}

	private readonly IServiceProvider _services;

	private readonly FrequencySelectorBridge _frequencySelector;

	public ChartFrequencyParameterViewModel(IServiceProvider services, ChartFrequencyParameter parameter)
		: base(parameter, services.GetServiceOrThrow<IParameterRegistry>())
	{
		_services = services;
		_frequencySelector = new FrequencySelectorBridge(this, services);
		parameter.ForwardProperty(this, p => p.Frequency, v => v.Frequency, OnPropertyChanged);
	}

	/// <summary>
	/// Gets or sets the chart frequency.
	/// </summary>
	public FrequencySetting Frequency
	{
		get
		{
			return Parameter.Frequency;
		}
		set
		{
			Parameter.Frequency = value;
			ApplyUnlessBatchingAsync();
		}
	}

	/// <summary>
	/// Gets the chart frequency selector view model.
	/// </summary>
	public ChartFrequencySelectorViewModel FrequencySelector => _frequencySelector;

	/// <summary>
	/// Used to deafen the parameter view model for deactivation.
	/// This is a "fire and forget" request that works within the parameter view model's access to the underlying disposable model.
	/// </summary>
	public void DeafenParameter()
	{
		Parameter.IgnoreModel();
	}
}
