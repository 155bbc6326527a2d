/*
 * Edits one ToggleDecimalPrecision option by splitting its value into a boolean toggle and a
 * decimal-precision choice, each held by its own child view model. The constructor builds one
 * ConfigurationOption per part from the same descriptor. It then forwards each child's property
 * changes out as this object's IsEnabled and SelectedPrecision. GenerateConfigurationOptionAsync
 * joins the children's current values back into one ToggleDecimalPrecision.
 */
using System;
using System.Threading.Tasks;

using BelreVo.Platform.Application.ICS.Application.Panes.Drawing;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.DrawingToolOptions
{
	/// <summary>
	/// View model for ToggleDecimalPrecision
	/// </summary>
	public class ToggleDecimalPrecisionOptionViewModel : ToolOptionViewModelBase<ToggleDecimalPrecision>
	{
		// Child View Models
		private readonly DecimalPrecisionOptionViewModel _decimalPrecisionOptionViewModel;
		private readonly ToggleOptionViewModel _toggleOptionViewModel;

		// Observable Properties
		private readonly ObservableProperty<string> _lineLabel;
		private readonly ObservableProperty<bool> _isDecimalControlActive;

		#region Bindable Properties

		public string LineLabel
		{
			get { return _lineLabel.Value; }
		}

		public bool IsDecimalControlActive
		{
			get { return _isDecimalControlActive.Value; }
		}

		public bool IsEnabled
		{
			get { return _toggleOptionViewModel.IsOptionEnabled; }
			set
			{
				_toggleOptionViewModel.IsOptionEnabled = value;
				// Copies the new toggle value into IsDecimalControlActive, which is otherwise set
				// only once, from the toggle, at construction.
				_isDecimalControlActive.Value = value;
			}
		}
		
		#endregion

		public DecimalPrecision SelectedPrecision
		{
			get {  return _decimalPrecisionOptionViewModel.SelectedPrecision; }
			set {  _decimalPrecisionOptionViewModel.SelectedPrecision = value; }
		}

		#region Construction

		public ToggleDecimalPrecisionOptionViewModel([UIServices] IServiceProvider services, ConfigurationOption<ToggleDecimalPrecision> option, string displayLabel) : base(services, option, String.Empty)
		{
			// Create child view nmodels
			var toggleOptionDescriptor = option.Descriptor;
			var toggleOption = new ConfigurationOption<bool>(toggleOptionDescriptor, option.Value.IsEnabled);
			_toggleOptionViewModel = new ToggleOptionViewModel(services, toggleOption, String.Empty);

			// Raises PropertyChanged for IsEnabled whenever the child's IsOptionEnabled changes,
			// so bindings see edits made through the child.
			_toggleOptionViewModel.ForwardProperty(this, src => src.IsOptionEnabled, vm => vm.IsEnabled, OnPropertyChanged);

			var decimalPrecisionDescriptor = option.Descriptor;
			var decimalPrecisionOption = new ConfigurationOption<DecimalPrecision>(decimalPrecisionDescriptor, option.Value.DecimalPrecision);
			_decimalPrecisionOptionViewModel = new DecimalPrecisionOptionViewModel(services, decimalPrecisionOption, String.Empty);

			_decimalPrecisionOptionViewModel.ForwardProperty(this, src => src.SelectedPrecision, vm => vm.SelectedPrecision, OnPropertyChanged);
			
			// The display label lives here, since the base constructor receives String.Empty.
			_lineLabel = CreateProperty(nameof(LineLabel), displayLabel);
			_isDecimalControlActive = CreateProperty(nameof(IsDecimalControlActive), _toggleOptionViewModel.IsOptionEnabled);
		}
		#endregion

		public override Task<ConfigurationOption> GenerateConfigurationOptionAsync()
		{
			// Reads both children at call time: toggle off with any precision P gives
			// ToggleDecimalPrecision(P, false), so the chosen precision is kept while disabled.
			ToggleDecimalPrecision toggleDecimalPrecisionOption = new ToggleDecimalPrecision(_decimalPrecisionOptionViewModel.SelectedPrecision, _toggleOptionViewModel.IsOptionEnabled);
			// The task is already complete, and the option reuses this view model's descriptor.
			return Tasks.FromResult((ConfigurationOption)new ConfigurationOption<ToggleDecimalPrecision>(OptionDescriptor, toggleDecimalPrecisionOption));
		}
	}
}
