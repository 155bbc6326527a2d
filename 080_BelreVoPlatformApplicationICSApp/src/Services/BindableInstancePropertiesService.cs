using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using System.Runtime.CompilerServices;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Utility;

namespace BelreVo.Platform.Application.ICS.Application.Services
{
    /// <summary>
    /// Service for persisting properties specific to each instance of Interactive Charting
    /// </summary>
    [Export(typeof(BindableInstancePropertiesService))]
    [PartCreationPolicy(CreationPolicy.Shared)]
    public class BindableInstancePropertiesService : ObservableBase
    {
        /// <summary>
        /// Default constructor
        /// </summary>
        public BindableInstancePropertiesService()
        {
            // The field starts false, so the UI is marked enabled at construction.
            _enableUI.Value = true;
        }

        /// <summary>
        /// Indicates if the UI is enabled or not.
        /// </summary>
        /// <remarks>
        /// This property may be disabled via the DisableUI() method if a modal
        /// event is in progress such as Printing.
        /// </remarks>
        public bool UIEnabled
        {
            get { return _enableUI.Value; }
            private set { SetProperty(_enableUI, value); }
        }

        /// <summary>
        /// Disables the UI
        /// </summary>
        /// <remarks>
        /// This disables the UI allowing for the check and change of the chart and other UI elements to be atomic. 
        /// Use EnableUI() to enable the UI.
        /// </remarks>
        public void DisableUI()
        {
            UIEnabled = false;
        }

        /// <summary>
        /// Enables the UI
        /// </summary>
        /// <remarks>
        /// Disable the UI by calling the DisableUI() method.
        /// </remarks>
        public void EnableUI()
        {
            UIEnabled = true;
        }

        /// <summary>
        /// ReentrantBoolean's value after a set may differ from the value assigned; SetProperty
        /// compares the stored value before and after to decide whether to notify.
        /// </summary>
        private readonly ReentrantBoolean _enableUI = new ReentrantBoolean(false);

        private double _instanceWidth;
        /// <summary>
        /// Gets or sets a value for the main window width of the current instance.
        /// </summary>
        public double InstanceWidth
        {
            get { return _instanceWidth; }
            set
            {
                _instanceWidth = value;
                // Raises a change notification on every set, even when the width is unchanged.
                OnPropertyChanged();
            }
        }

        private readonly ReentrantBoolean _isChartLoading = new ReentrantBoolean(false);
        /// <summary>
        /// Gets or Sets whether or not a chart is currently loading
        /// </summary>
        /// <remarks>
        /// When Interactive Charting starts to load a chart after a chartlist is selected, this value gets set to true
        /// and once the chart is finished loading and displaying, the value is set to false.
        ///
        /// This value gets resets to the current value before setting the new value, this may be desirable in niche cases.
        /// E.G. Two failed calls to get the chartlist and/or chart will still have the value be false as well.
        /// </remarks>
        public bool IsChartLoading
        {
            get { return _isChartLoading.Value; }
            set
            {
                // Resetting to the current value clears prior reentrant state first, so the next
                // assignment behaves like a fresh set.
                _isChartLoading.ResetTo(_isChartLoading.Value);
                SetProperty(_isChartLoading, value);
            }
        }

        /// <summary>
        /// Raises PropertyChanged only when the field's effective value changes, not merely when it
        /// is assigned.
        /// </summary>
        private void SetProperty(ReentrantBoolean field, bool value, [CallerMemberName] string propertyName = "")
        {
            Contract.Requires(null != field);
            Contract.Requires(null != propertyName);
            // An empty name would mean CallerMemberName was not filled in, and the notification
            // would name no property.
            Contract.Requires(propertyName != string.Empty, "Property name may not be empty; are caller info attributes supported?");

            bool oldVal = field.Value;
            field.Value = value;
            bool newVal = field.Value;

            // Compare before and after values since the before value may have been overriden with elevated privilege.
            if (System.Collections.Generic.EqualityComparer<bool>.Default.Equals(oldVal, newVal))
                return;

            OnPropertyChanged(propertyName);
        }
    }
}
