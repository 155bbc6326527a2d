/*
 * Base view model for one selectable frequency choice: it wraps a fixed FrequencySetting, tracks
 * whether that choice is selected and valid, and exposes an ApplyCommand that runs the subclass's
 * Apply. It listens to the parent quick-frequency view model and re-announces its description
 * properties whenever the parent reports a ResolvedPeriodInfo change, so bound text refreshes.
 * Subclasses call SetChecked with the model's current frequency to update IsSelected.
 */
using System;
using System.ComponentModel;
using System.Diagnostics.Contracts;
using System.Windows.Input;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using GalaSoft.MvvmLight.Command;

namespace BelreVo.Platform.Application.ICS.Application.Frequency
{
    public abstract class FrequencyItemViewModel : ObservableBase
    {
        private readonly FrequencySetting _value;
        private bool _isSelected;
        private bool _isValid;

        protected readonly IServiceProvider _services;
        protected readonly QuickFrequencyViewModel _frequencySelectorVM;
        private readonly RelayCommand _applyCommand;


        protected abstract void Apply();
        
        public virtual string ShortDisplayDescription => _value.ShortDisplayDescription;

        public virtual string DisplayDescription => _value.DisplayDescription;

        public FrequencySetting Value => _value;

        public bool IsSelected
        {
            get => _isSelected;
            protected set => SetProperty(ref _isSelected, value, "IsSelected");
        }

        public bool IsValid
        {
            get => _isValid;
            set => SetProperty(ref _isValid, value, "IsValid");
        }

        protected FrequencyItemViewModel(FrequencySetting setting, QuickFrequencyViewModel freqSelectorVM, IServiceProvider services)
        {
            Contract.Requires(null != setting);
            Contract.Requires(null != services);
            // Items start valid until a caller clears IsValid.
            _isValid = true;

            _services = services;
            _value = setting;
            _frequencySelectorVM = freqSelectorVM;
            // freqSelectorVM must not be null, since it is dereferenced here to subscribe.
            freqSelectorVM.PropertyChanged += ParentPropertyChange;
            _applyCommand = new RelayCommand(Apply);
        }

        private void ParentPropertyChange(object sender, PropertyChangedEventArgs propertyChangedEventArgs)
        {
            // Only this parent property triggers a refresh; raising both description notifications
            // makes bindings read the descriptions from the setting again.
            if (propertyChangedEventArgs.PropertyName == "ResolvedPeriodInfo")
            {
                OnPropertyChanged("DisplayDescription");
                OnPropertyChanged("ShortDisplayDescription");
            }
        }

        public ICommand ApplyCommand => _applyCommand;

        protected void SetChecked(FrequencySetting modelFrequency)
        {
            // A null model frequency clears the selection instead of comparing.
            if (null == modelFrequency)
            {
                IsSelected = false;
                return;
            }

            var equalValues = Value == modelFrequency;
            // Any two automatic settings count as a match, so an automatic item stays checked even
            // when the == comparison above fails.
            var auto = Value.IsAutomatic() && modelFrequency.IsAutomatic();
            IsSelected = equalValues || auto;
        }
    }
}
