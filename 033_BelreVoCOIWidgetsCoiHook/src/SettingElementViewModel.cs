using System;
using System.Windows;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;

namespace BelreVo.COIWidgets.CoiHook
{
    /// <summary>
    /// Abstract base class for a setting element 
    /// to undergo initialize/persist settings logic.
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public abstract class SettingElementViewModel<T> : ViewModelBase
    {
        private T _currentValue;
        private bool _isSettingEnabled;
        private string _toolTip;
        private readonly SettingEvents _events;

        #region abstract methods

        /// <summary>Calls the concrete initialize setting logic.</summary>
        protected abstract T initializeSettingImpl();

        /// <summary>Calls the concrete persist setting logic.</summary>
        protected abstract bool persistSettingImpl();
        #endregion

        #region ctor

        /// <summary>Initializes a new instance of the <see cref="SettingElementViewModel{T}" /> class.</summary>
        /// <param name="content">The GUI checkbox label.</param>
        /// <param name="settingName">Setting name. This will be used to determine the setting in the list of settings.</param>
        /// <param name="defaultValue">The default value of this setting.</param>
        /// <param name="events">SettingEvents instnace from SettingsManagerViewModel.</param>
        /// <param name="toolTip">The checkbox tooltip.</param>
        /// <param name="isSettingEnabled">Whether the setting should be enabled/visible.</param>
        protected SettingElementViewModel(string content, string settingName, T defaultValue, SettingEvents events, string toolTip = null, bool isSettingEnabled = true)
        {
            // CurrentValue and OriginalValue both start at the default, so before the Loaded
            // event, or when the value is absent, hasChangedImpl is false.
            IsSettingEnabled = isSettingEnabled;
            Content = content;
            SettingName = settingName;
            DefaultValue = defaultValue;
            CurrentValue = defaultValue;
            ToolTip = toolTip;
            OriginalValue = defaultValue;
            _events = events;
            // The element wires itself to the shared dialog events; OnDispose must detach the same
            // six handlers, or the shared SettingEvents object keeps every disposed element alive
            // and still calling it.
            _events.Loaded += InitializeSetting;
            _events.Saved += PersistSetting;
            _events.Cancelling += OnCancel;
            _events.Closed += OnClosed;
            _events.RestoreDefaults += RestoreDefault;
            _events.RestoreOriginals += RestoreOriginal;
        }

        /// <summary>Determines whether this instance is setting enabled.</summary>
        public bool IsSettingEnabled
        {
            get { return _isSettingEnabled; }
            protected set
            {
                _isSettingEnabled = value;
                OnPropertyChanged("IsSettingEnabled");
            }
        }

        /// <summary>Gets the setting checkbox content.</summary>
        public string Content { get; private set; }

        /// <summary>Gets the setting name.</summary>
        public string SettingName { get; private set; }

        /// <summary>Gets the default value.</summary>
        public T DefaultValue { get; private set; }

        /// <summary>Gets the setting checkbox tool tip.</summary>
        public string ToolTip
        {
            get { return _toolTip; }
            protected set
            {
                _toolTip = value;
                OnPropertyChanged("ToolTip");
            }
        }

        /// <summary>Gets the original value.</summary>
        public T OriginalValue { get; private set; }

        /// <summary>Gets or sets the current value.</summary>
        public T CurrentValue
        {
            get { return _currentValue; }
            set
            {
                _currentValue = value;
                OnPropertyChanged("CurrentValue");
            }
        }
        #endregion

        #region method impl

        /// <summary>Cleanup logic done at the right time during the 
        /// lifespan of the object.</summary>
        protected override void OnDispose()
        {
            _events.Loaded -= InitializeSetting;
            _events.Saved -= PersistSetting;
            _events.Cancelling -= OnCancel;
            _events.Closed -= OnClosed;
            _events.RestoreDefaults -= RestoreDefault;
            _events.RestoreOriginals -= RestoreOriginal;
            // Handlers are detached before base cleanup so a late event cannot reach a
            // half-disposed element.
            base.OnDispose();
        }

        /// <summary>
        /// Initializes the setting.
        /// Calls the concrete initialize setting logic,
        /// sets the current value and saves the original value.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="RoutedEventArgs"/> instance containing the event data.</param>
        protected virtual void InitializeSetting(object sender, EventArgs e)
        {
            // Calling initializeSettingImpl may itself disable the element and set the error
            // tooltip before returning its fallback value.
            CurrentValue = initializeSettingImpl();

            // The loaded value becomes the baseline for change detection and for RestoreOriginals.
            OriginalValue = CurrentValue;
        }

        /// <summary>
        /// Persists the setting.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="SavingEventArgs"/> instance containing the event data.</param>
        private void PersistSetting(object sender, SavingEventArgs e)
        {
            // Unchanged settings leave SuccessfullyPersistedSettings untouched, so one failed
            // write is not overwritten by a skipped element.
            if (!hasChangedImpl())
            {
                return;
            }

            try
            {
                // Each changed element overwrites the shared flag, so the result left on the args
                // comes from the last changed element to run, not from all of them.
                e.SuccessfullyPersistedSettings = persistSettingImpl();
            }
            catch (Exception exception)
            {
                OfficeLogger.Error("Error encountered while trying to persist setting", exception);
                e.SuccessfullyPersistedSettings = false;
            }
        }

        /// <summary>
        /// Restores the original.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
        private void RestoreOriginal(object sender, EventArgs e)
        {
            CurrentValue = OriginalValue;
        }

        /// <summary>
        /// Restores the default.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
        private void RestoreDefault(object sender, EventArgs e)
        {
            CurrentValue = DefaultValue;
        }

        /// <summary>
        /// Called when the user clicks the cancel button of the setting manager dialog.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="CancellingEventArgs"/> instance containing the event data.</param>
        private void OnCancel(object sender, CancellingEventArgs e)
        {
            // The first element with unsaved changes marks the args handled; later elements return
            // at once and leave the flag as set.
            if (e.Handled || !hasChangedImpl())
            {
                return;
            }

            e.HasUnsavedSettings = true;

            e.Handled = true;
        }

        /// <summary>
        /// Called when the setting manager dialog closes.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="cancelEventArgs">The <see cref="CancellingEventArgs"/> instance containing the event data.</param>
        private void OnClosed(object sender, EventArgs cancelEventArgs)
        {
            // Closing disposes the element, which detaches all its event handlers; the element
            // cannot be reused for another dialog session.
            base.Dispose();
        }

        /// <summary>
        /// Determines whether registry element value has changed.
        /// </summary>
        /// <returns>
        /// <c>true</c> if the current value differs from the original value; otherwise, <c>false</c>.
        /// </returns>
        protected virtual bool hasChangedImpl()
        {
            // Uses T.Equals, so T must give value equality; for a null reference CurrentValue this
            // call throws.
            return !CurrentValue.Equals(OriginalValue);
        }
        #endregion
    }
}
