/*
 * Shared view-model state for the reference flyouts. It holds the edited name, value, display
 * value and description and raises a property-change notification for each. It also exposes
 * tooltip and warning texts and the flags that choose which input editor is visible. CustomOutputs
 * and CustomDisplays act as parallel lists that keep the value and its display text in step.
 * Setting either one runs a lookup that sets the other, and inequality checks stop the two setters
 * from calling each other endlessly. LogUsage sends one usage record per reference update to
 * OfficeLogger.
 */
using System.Collections.ObjectModel;
using System.Windows.Input;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.ReferenceManagerWrapper;

namespace BelreVo.Utilities.Office.ReferenceManagerFlyout
{
    public abstract class ReferenceControlViewModelBase : ViewModelBase
    {

        #region Declarations

        /// <summary>
        /// Not assigned in this class, so it stays null unless a derived class sets it.
        /// </summary>
        protected IReferenceManagerWrapper ReferenceManagerWrapperInstance;
        /// <summary>
        /// These fixed texts are returned by the read-only tooltip properties further down.
        /// </summary>
        private readonly string _referenceNameTooltip = "Assign a name to identify the reference\nthroughout the document.\nNo spaces or special characters allowed.";
        private readonly string _referenceValueTooltip = "Assign a value to the reference.\nThis can be changed later via\nBelreVo menu > Reference Manager.";
        private readonly string _referenceDescriptionTooltip = "Describe the reference (optional).";

        //Warning messages
        public readonly string BlankReferenceName = "Please provide a name for the reference.";
        /// <summary>
        /// The warning texts are fields, not properties, so WPF data binding cannot target them
        /// directly.
        /// </summary>
        public readonly string IncompleteReferenceInfo = "Please provide both a name and value for the reference.";
        public readonly string SpacesOrSpecialCharactersInStringWarning = "Reference names cannot contain spaces or special characters.";
        public readonly string DuplicateReferenceNameWarning = "A reference with this name already exists in this document. Please enter a different reference name.";
        
        #endregion Declarations

        #region Methods

        protected ReferenceControlViewModelBase()
        {}

        /// <summary>
        /// What to do when the user presses on a user defined button. This is left
        /// intentionally unimplmented as subclasses child ReferenceControlViewModelBase
        /// should have their own special behaviors.
        /// </summary>
        protected virtual void ExecuteCustomCommand()
        {}

        /// <summary>
        /// Logs the data in the update information and logs it through the OfficeLogger.
        /// </summary>
        /// <param name="updateInformation">ReferenceUpdateInformation data to be logged.</param>
        protected void LogUsage(ReferenceUpdateInformation updateInformation)
        {
            // A null argument is ignored and nothing is logged.
            if (updateInformation == null)
            {
                return;
            }

            foreach (var referenceUpdate in updateInformation.Updates)
            {
                // Each update gets its own map. An entry is added only for a non-null reference,
                // so the map can be empty, and each reference is logged through its ToString().
                var polyLogMap = new System.Collections.Generic.Dictionary<string, string>();
                if (referenceUpdate.OldReference != null)
                {
                    polyLogMap.Add("Old Reference", referenceUpdate.OldReference.ToString());
                }
                if (referenceUpdate.Reference != null)
                {
                    polyLogMap.Add("Current Reference", referenceUpdate.Reference.ToString());
                }

                // One usage record is written per update, with the update's action appended to a
                // fixed prefix.
                OfficeLogger.Usage("Sidebar Reference Manager Action : " + referenceUpdate.ReferenceAction, polyLogMap);
            }
        }

        public void PrintReferenceUpdateInformationToConsole(ReferenceUpdateInformation updateInformation)
        {
            if (updateInformation == null)
            {
                return;
            }

            foreach (var referenceUpdate in updateInformation.Updates)
            {
            }

        }

        #endregion Methods

        #region Delegates

        public string CurrentReferenceName
        {
            get => _currentReferenceName;
            set
            {
                // Assigning null keeps the old value but still raises the change notification.
                if (value != null)
                {
                    _currentReferenceName = value;
                }
                OnPropertyChanged("CurrentReferenceName");
            }
        }
        public string CurrentReferenceValue
        {
            get => _currentReferenceValue;
            set
            {
                if (value != null)
                {
                    _currentReferenceValue = value;
                }
                OnPropertyChanged("CurrentReferenceValue");
                // Every assignment re-derives the display value, even when a null was ignored.
                InitializeCurrentDisplayValue();
            }
        }

        public void InitializeCurrentDisplayValue()
        {
            // The mapping applies only when both lists exist and have the same length. The first
            // output equal to the value gives the index of the display text to use. Example: with
            // displays [Yes, No] and outputs [1, 0], value 0 matches index 1, so the display
            // becomes No. The display setter then calls UpdateCurrentValue, which finds No at
            // index 1, sees the value is already 0 and stops.
            if (CustomDisplays != null && CustomOutputs != null && CustomDisplays.Count == CustomOutputs.Count)
            {
                for (int i = 0; i < CustomOutputs.Count; i++)
                {
                    if (CurrentReferenceValue == CustomOutputs[i])
                    {
                        if (CurrentReferenceDisplayValue != CustomDisplays[i])
                        {
                            CurrentReferenceDisplayValue = CustomDisplays[i];
                        }
                        return;
                    }
                }
            }
            // With no usable mapping or no match, the display simply mirrors the raw value.
            if (CurrentReferenceDisplayValue != CurrentReferenceValue)
            {
                CurrentReferenceDisplayValue = CurrentReferenceValue;
            }
        }

        public void UpdateCurrentValue()
        {
            // Reverse lookup: the first display equal to the display value selects the output. If
            // two displays are equal, the earlier index wins in both directions.
            if (CustomDisplays != null && CustomOutputs != null && CustomDisplays.Count == CustomOutputs.Count)
            {
                for (int i = 0; i < CustomOutputs.Count; i++)
                {
                    if (CurrentReferenceDisplayValue == CustomDisplays[i])
                    {
                        if (CurrentReferenceValue != CustomOutputs[i])
                        {
                            CurrentReferenceValue = CustomOutputs[i];
                        }
                        return;
                    }
                }
            }
            // With no usable mapping or no match, the display text itself becomes the value.
            if (CurrentReferenceValue != CurrentReferenceDisplayValue)
            {
                CurrentReferenceValue = CurrentReferenceDisplayValue;
            }
        }

        public string CurrentReferenceDisplayValue
        {
            get => _currentReferenceDisplayValue;
            set
            {
                // There is no null check here, unlike the other text setters. Trace: with value 0
                // stored, setting the display to null reaches UpdateCurrentValue, which assigns
                // null to the value. That setter ignores null and re-runs
                // InitializeCurrentDisplayValue, which sets the display back to No, the text
                // mapped from 0.
                _currentReferenceDisplayValue = value;
                OnPropertyChanged("CurrentReferenceDisplayValue");
                UpdateCurrentValue();
            }
        }

        public string CurrentReferenceDescription
        {
            get => _currentReferenceDescription;
            set
            {
                if (value != null)
                {
                    _currentReferenceDescription = value;
                }
                OnPropertyChanged("CurrentReferenceDescription");
            }
        }

        public string ReferenceNameTooltip { get { return _referenceNameTooltip; } }

        public string ReferenceValueTooltip { get { return _referenceValueTooltip; } }

        public string ReferenceDescriptionTooltip { get { return _referenceDescriptionTooltip; } }

        public ObservableCollection<string> CustomDisplays { get; set; }

        public ObservableCollection<string> CustomOutputs { get; set; }

        public ICommand CustomCommand { get; set; }

        /// <summary>
        /// This flag and those below raise a notification on every assignment, even when the value
        /// is unchanged.
        /// </summary>
        public bool IsOpened
        {
            get => _isOpened;
            set
            {
                _isOpened = value;
                OnPropertyChanged("IsOpened");
            }
        }

        /// <summary>
        /// ReferenceControlBase.SetValueInputMethod turns this flag or one of the two editor flags
        /// below on, depending on the input type.
        /// </summary>
        public bool IsTextfieldVisible
        {
            get => _isTextfieldVisible;
            set
            {
                _isTextfieldVisible = value;
                OnPropertyChanged("IsTextfieldVisible");
            }
        }

        public bool IsTypeaheadVisible
        {
            get => _isTypeaheadVisible;
            set
            {
                _isTypeaheadVisible = value;
                OnPropertyChanged("IsTypeaheadVisible");
            }
        }

        public bool IsCustomDisplaysVisible
        {
            get => _isCustomDisplaysVisible;
            set
            {
                _isCustomDisplaysVisible = value;
                OnPropertyChanged("IsCustomDisplaysVisible");
            }
        }

        public bool IsControlEnabled
        {
            get => _isControlEnabled;
            set
            {
                _isControlEnabled = value;
                OnPropertyChanged("IsControlEnabled");
            }
        }

        public bool CanShowWarningMessage
        {
            get => _canShowWarningMessage;
            set
            {
                _canShowWarningMessage = value;
                OnPropertyChanged("CanShowWarningMessage");
            }
        }

        public string WarningMessageText
        {
            get => _warningMessageText;
            set
            {
                _warningMessageText = value;
                OnPropertyChanged("WarningMessageText");
            }
        }

        #endregion Delegates

        #region Fields
        /// <summary>
        /// All fields start at null or false, so no editor flag is on until SetValueInputMethod
        /// sets one.
        /// </summary>
        private string _currentReferenceName;
        private string _currentReferenceValue;
        private string _currentReferenceDisplayValue;
        private string _currentReferenceDescription;
        private bool _isOpened;
        private bool _isTextfieldVisible;
        private bool _isTypeaheadVisible;
        private bool _isCustomDisplaysVisible;
        private bool _isControlEnabled;
        private bool _canShowWarningMessage;
        private string _warningMessageText;
        #endregion Fields
    }
}
