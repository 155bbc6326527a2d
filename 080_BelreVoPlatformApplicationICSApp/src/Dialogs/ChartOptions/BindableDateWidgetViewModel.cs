using System;
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.Application.Controls.DateControls;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions
{
    /// <summary>
    /// DateWidgetViewModel that can be bound to an external <see cref="ContextRelativeDate"/>.
    /// </summary>
    public sealed class BindableDateWidgetViewModel : DateWidgetViewModel, IDisposable
    {
        private readonly BoundProperty<FrequencySetting> _modelFrequency;
        private readonly BoundProperty<ContextRelativeDate> _baseSelectedDateHook;
        private bool _isDisposed;

        /// <summary>
        /// Triggered when a date selection changed.
        /// </summary>
        /// <param name="sender">The Source object of the OnBaseSelectionDateHookEvent.</param>
        /// <param name="arg">The date change event arguments with the old value and the new value.</param>
        private void OnBaseSelectionDateHookEvent(object sender, ValueChangedEventArgs<ContextRelativeDate> arg)
        {
            // Changes to the bound date from outside update the picker's selection.
            SetUserSelectedDateTime(arg.NewValue);
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="dates">A collection of dates for the combo box.</param>
        /// <param name="modelBoundProperty">A BoundProperty for the selected date.</param>
        /// <param name="modelFrequency">A bindable property for frequency.</param>
        /// <param name="provider">DI provider</param>
        internal BindableDateWidgetViewModel(IEnumerable<ContextRelativeDate> dates, BoundProperty<ContextRelativeDate> modelBoundProperty, BoundProperty<FrequencySetting> modelFrequency, IServiceProvider provider) : base(dates, modelBoundProperty.Value, modelFrequency.Value, provider)
        {
            // The view model subscribes to the shared bound properties. Dispose must be called to
            // unsubscribe, or the properties keep this instance alive.
            _baseSelectedDateHook = modelBoundProperty;
            _baseSelectedDateHook.ValueChanged += OnBaseSelectionDateHookEvent;

            _modelFrequency = modelFrequency;
            _modelFrequency.ValueChanged += ModelFrequencyOnValueChanged;
        }

        /// <summary>
        /// Event to listen when the model's date frequency set by something that's not this object
        /// </summary>
        /// <param name="sender">The Source object of the ModelFrequencyOnValueChanged.</param>
        /// <param name="valueChangedEventArgs">The frequency change event arguments with the old value and the new value.</param>
        private void ModelFrequencyOnValueChanged(object sender, ValueChangedEventArgs<FrequencySetting> valueChangedEventArgs)
        {
            // A frequency changed by another object updates this widget's frequency.
            RelevantFrequency = valueChangedEventArgs.NewValue;
        }

        /// <summary>
        /// Remove event handlers.
        /// </summary>
        public void Dispose()
        {
            // Dispose may be called more than once; the handlers are removed only on the first
            // call.
            if (_isDisposed)
                return;
            _isDisposed = true;
            _baseSelectedDateHook.ValueChanged -= OnBaseSelectionDateHookEvent;
            _modelFrequency.ValueChanged -= ModelFrequencyOnValueChanged;
        }
    }
}
