	/*
	 * Exposes a ProgressModel's values as change-notifying properties for a bound progress window
	 * and handles cancellation. Each setter writes into the model and then raises PropertyChanged,
	 * except Cancelable, which raises nothing. The cancel command can run only while Cancelable is
	 * true; it marks the operation canceled, and callers poll for that through Canceled, which is
	 * never reset.
	 */
	#region

	using System.Windows.Input;
	using BelreVo.Utilities.Atlas;

	#endregion

	namespace BelreVo.Utilities.ProgressMeter
{
	using System;
	using System.Collections.Generic;

	public class ProgressMeterViewModel : ViewModelBase
	{
		private readonly ProgressModel _model = new ProgressModel();

		public ProgressMeterViewModel()
		{
			CancelCommand = new RelayCommand(x => Cancel(), x => Cancelable);
		}

		public double Progress
		{
			get => _model.Progress;
			set
			{
				// Clamped to the range 0 to 100, so 150 is stored as 100 and -5 as 0.
				_model.Progress = Math.Min(Math.Max(value, 0.0), 100.0);
				OnPropertyChanged(nameof(Progress));
			}
		}

		public string Status
		{
			get => _model.Status;
			set
			{
				_model.Status = value;
				OnPropertyChanged(nameof(Status));
			}
		}

		public bool Indeterminate
		{
			get => _model.Indeterminate;
			set
			{
				_model.Indeterminate = value;
				OnPropertyChanged(nameof(Indeterminate));
			}
		}

		public string Title
		{
			get => _model.Title;
			set
			{
				_model.Title = value;
				OnPropertyChanged(nameof(Title));
			}
		}

		public WarningModel Warnings => _model.Warnings;

		public void AddWarning(string warning)
		{
			Warnings.AddWarning(warning);
		}

		public bool Cancelable
		{
			get => _model.Cancelable;
			set => _model.Cancelable = value;
		}

		public bool Canceled { get; private set; }
		private bool IsCancelLogged { get; set; }

		private void Cancel()
		{
			Status = "Cancellation in progress...";
			Indeterminate = true;
			Canceled = true;
			// Repeated cancel clicks still reset the status, but the usage event is logged only
			// once.
			if (IsCancelLogged)
				return;
			IsCancelLogged = true;
			Atlas.Log.Usage("Progressmeter",
				new Dictionary<string, string> {{"APP", "Microsoft Excel"}, {"Action", "Canceled"}, {"Title", Title}});
		}

		public ICommand CancelCommand { get; private set; }
	}
}
