/*
 * Binds one meter window to a ProgressModel: each setter writes the model and raises
 * PropertyChanged, so the window refreshes. Warnings live in a separate collection, and adding one
 * also raises WarningsExist. Cancellation happens only through CancelCommand, which updates the
 * status and mode, sets Canceled and logs one usage record. ProgressMeterWindowImpl turns the
 * Canceled change into OnCancelled.
 */
using System.Collections.Generic;
using System.Windows.Input;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.OfficeProgressMeter.Model;
using BelreVo.Utilities.OfficeProgressMeter.Properties;

namespace BelreVo.Utilities.OfficeProgressMeter.ViewModel
{
    internal class ProgressMeterViewModel : ViewModelBase
    {
        private readonly ProgressModel _model;
        private bool _isCancelLogged;
        private bool _canceled;

        public ProgressMeterViewModel(bool cancelable)
        {
            _model = new ProgressModel(cancelable);
            Warnings = new WarningViewModel();

            CancelCommand = new RelayCommand(x => Cancel(), x => Cancelable);
        }

        public byte Progress
        {
            get => _model.Progress;
            set
            {
                _model.Progress = value;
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

        public WarningViewModel Warnings { get; }

        public bool WarningsExist => Warnings.WarningsCount > 0;

        public void AddWarning(string warning)
        {
            Warnings.AddWarning(warning);
            OnPropertyChanged(nameof(WarningsExist));
        }

        public bool Cancelable => _model.Cancelable;

        public bool Canceled
        {
            get => _canceled;
            private set
            {
                // Raising the event only on a real change keeps the cancel relay from firing again
                // on repeated cancels.
                if (value == _canceled)
                    return;

                _canceled = value;
                OnPropertyChanged();
            }
        }

        private void Cancel()
        {
            // This check sits here as well as in the command's second delegate, so a
            // non-cancelable meter never reports canceled.
            if (!Cancelable)
                return;

            // Status and indeterminate mode are set before Canceled, so the display already shows
            // the cancel state when the cancel relay runs.
            Status = Resources.CancelationStatus;
            Indeterminate = true;
            Canceled = true;

            // Repeated cancels update the display again but log usage only once.
            if (_isCancelLogged)
                return;

            _isCancelLogged = true;
            Log.Usage("Progressmeter", new Dictionary<string, string> { { "Action", "Canceled" }, { "Title", Title } });
        }

        public ICommand CancelCommand { get; }
    }
}
