/*
 * Edits or deletes an existing reference through the reference manager wrapper. It first validates
 * the typed name and value and asks the user to confirm renames and deletions.
 * UpdateReferenceProperties loads a reference and records its name in PreviousReferenceName, which
 * EditReference and DeleteReference use to look up the stored reference, so it has to run before
 * either of them. A successful operation rebuilds UpdateInformation and sends one ReferenceUpdate
 * to the edit or delete command and the whole set to the custom command. The warning flags also
 * hold confirmation state: a rename passes validation only once its warning has already been
 * raised, and TurnOffWarningMessage resets them all.
 */
using System;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.ReferenceManagerWrapper;
using BelreVo.Utilities.Office.ReferenceManagerWrapper.Models;

namespace BelreVo.Utilities.Office.ReferenceManagerFlyout
{
    /// <summary>
    /// View Model that holds the relevant properties needed to edit a new reference
    /// </summary>
    public class EditorControlViewModel : ReferenceControlViewModelBase
    {
        #region Private Members

        /// <summary>
        /// First holds the stored reference found by name, then is replaced by a model built from
        /// the inputs; the update records and the post-edit command carry that model.
        /// </summary>
        private ReferenceModel _currentReference;
        /// <summary>
        /// Snapshot of the stored reference taken before modification; it becomes the previous
        /// value in Modify updates.
        /// </summary>
        private ReferenceModel _oldReference;
        /// <summary>
        /// When true, a blank or whitespace-only value passes validation, and the incomplete-input
        /// warning uses BlankReferenceName.
        /// </summary>
        bool _canCreateBlankReferences;
        /// <summary>
        /// Receives Create and Modify updates from ExecutePostEditCommand.
        /// </summary>
        private System.Windows.Input.ICommand _editCommand;
        /// <summary>
        /// Receives Delete updates from ExecutePostEditCommand.
        /// </summary>
        private System.Windows.Input.ICommand _deleteCommand;

        /// <summary>
        /// ModifyAndUpdateName, NameChange and Delete raise confirmation flags rather than input
        /// errors.
        /// </summary>
        private enum WarningMessageType
        {
            IncompleteInputs = 0,
            SpacesOrSpecialCharacters = 1,
            DuplicateName = 2,
            ModifyAndUpdateName = 3,
            NameChange = 4,
            Delete = 5
        }
        #endregion

        #region Constructor

        public ReferenceUpdateInformation UpdateInformation { get; private set; }

        private const string _editReferenceNameWarningMessage = "Changing the reference name will break any BelreVo formulas or ActiveGraphs using this reference.";
        private const string _modifyReferenceNameWarningMessage = "Changing the reference name will break any BelreVo formulas or ActiveGraphs using this reference. Are you sure you want to continue?";
        private const string _deleteWarningMessage = "This will delete the selected reference from the presentation. Any formulas or ActiveGraphs referencing it will return an error until they are updated with valid inputs.";
        /// <summary>
        /// Each flag drives one warning panel, and the two name flags also let AreUserInputsValid
        /// accept a rename on a later call.
        /// </summary>
        private bool _canShowDeleteWarningMessage;
        private bool _canShowEditWarningMessage;
        private bool _canShowEditReferenceNameWarningMessage;
        private bool _canShowInvalidInputWarningMessage;
        /// <summary>
        /// Set from the constructor; together with the isModifyAndUpdate argument it decides
        /// whether EditReference pushes a change to active objects.
        /// </summary>
        private bool _canModifyAndUpdate;
        private bool _canShowModifyAndUpdateWarningMessage;

        public string EditReferenceNameWarningMessage
        {
            get { return _editReferenceNameWarningMessage; }
        }

        public string ModifyReferenceNameWarningMessage
        {
            get { return _modifyReferenceNameWarningMessage; }
        }

        public string DeleteWarningMessage
        {
            get { return _deleteWarningMessage; }
        }

        public bool CanShowDeleteWarningMessage
        {
            get { return _canShowDeleteWarningMessage; }
            set
            {
                _canShowDeleteWarningMessage = value;
                this.OnPropertyChanged("CanShowDeleteWarningMessage");
            }
        }

        public bool CanShowEditWarningMessage
        {
            get { return _canShowEditWarningMessage; }
            set
            {
                _canShowEditWarningMessage = value;
                this.OnPropertyChanged("CanShowEditWarningMessage");
            }
        }

        public bool CanShowEditReferenceNameWarningMessage
        {
            get { return _canShowEditReferenceNameWarningMessage; }
            set
            {
                _canShowEditReferenceNameWarningMessage = value;
                this.OnPropertyChanged("CanShowEditReferenceNameWarningMessage");
            }
        }

        public bool CanShowInvalidInputWarningMessage
        {
            get { return _canShowInvalidInputWarningMessage; }
            set
            {
                _canShowInvalidInputWarningMessage = value;
                this.OnPropertyChanged("CanShowInvalidInputWarningMessage");
            }
        }

        public bool CanModifyAndUpdate
        {
            get { return _canModifyAndUpdate; }
            set
            {
                _canModifyAndUpdate = value;
                this.OnPropertyChanged("CanModifyAndUpdate");
            }
        }

        public bool CanShowModifyAndUpateWarningMessage
        {
            get { return _canShowModifyAndUpdateWarningMessage; }
            set
            {
                _canShowModifyAndUpdateWarningMessage = value;
                this.OnPropertyChanged("CanShowModifyAndUpateWarningMessage");
            }
        }
        #endregion

        /// <summary>
        /// The value is read from the wrapper only for a non-empty name, so an empty name starts
        /// with an empty value. PreviousReferenceName is not set here, so UpdateReferenceProperties
        /// must run before an edit or delete can find its reference.
        /// </summary>
        public EditorControlViewModel(IReferenceManagerWrapper referenceManagerWrapperInstance, string refName, string refDesc, System.Collections.ObjectModel.ObservableCollection<string> displays, System.Collections.ObjectModel.ObservableCollection<string> outputs, System.Windows.Input.ICommand command, System.Windows.Input.ICommand editCommand, System.Windows.Input.ICommand deleteCommand, bool canModifyAndUpdate = false, bool canCreateBlankReference = false)
        {
            this.ReferenceManagerWrapperInstance = referenceManagerWrapperInstance;
            this.CurrentReferenceName = refName;
            this.CurrentReferenceValue = string.IsNullOrEmpty(refName) ? "" : this.ReferenceManagerWrapperInstance.GetReferenceValue(refName);
            this.CurrentReferenceDescription = refDesc;
            this.CustomDisplays = displays;
            this.CustomOutputs = outputs;
            this.CustomCommand = command;
            this._editCommand = editCommand;
            this._deleteCommand = deleteCommand;
            this.IsOpened = false;
            this.IsControlEnabled = true;
            this.IsTypeaheadVisible = this.IsCustomDisplaysVisible = this.IsTextfieldVisible = false;
            this.CanModifyAndUpdate = canModifyAndUpdate;
            this._canCreateBlankReferences = canCreateBlankReference;
            InitializeCurrentDisplayValue();
        }

        /// <summary>
        /// Set only by UpdateReferenceProperties; it is the stored name that lookups use and the
        /// baseline for detecting a rename.
        /// </summary>
        public string PreviousReferenceName { get; private set; }

        /// <summary>
        /// The comparison is ordinal and case-sensitive, so typing "sales" over "SALES" counts as a
        /// rename here.
        /// </summary>
        public bool IsReferenceNameChanged
        {
            get { return PreviousReferenceName != this.CurrentReferenceName; }
        }

        #region Public Methods

        /// <summary>
        /// Checks run in order, and the first failure raises its warning and returns false. The
        /// duplicate and confirmation checks apply only when the name differs from
        /// PreviousReferenceName, so saving under an unchanged name never reaches the duplicate
        /// test.
        /// </summary>
        public bool AreUserInputsValid(bool isModifyAndUpdateOperation = false)
        {
            if (string.IsNullOrEmpty(this.CurrentReferenceName))
            {
                TurnOnWarningMessage(WarningMessageType.IncompleteInputs);
                return false;
            }
            if (!_canCreateBlankReferences && String.IsNullOrWhiteSpace(this.CurrentReferenceValue))
            {
                TurnOnWarningMessage(WarningMessageType.IncompleteInputs);
                return false;
            }
            if (this.CurrentReferenceName.Contains(" ") || this.CurrentReferenceName.Contains("$") || this.CurrentReferenceName.Contains("#") ||
            this.CurrentReferenceName.Contains("%") || this.CurrentReferenceName.Contains("&") || this.CurrentReferenceName.Contains("*") || this.CurrentReferenceName.Contains("?") ||
                this.CurrentReferenceName.Contains("~") || this.CurrentReferenceName.Contains("/"))
            {
                TurnOnWarningMessage(WarningMessageType.SpacesOrSpecialCharacters);
                return false;
            }
            // For a rename, each confirmation flag must already be set for the check to pass. With
            // isModifyAndUpdateOperation true and no flags set, the first call raises
            // ModifyAndUpdateName, the second raises NameChange and the third returns true, as
            // long as TurnOffWarningMessage is not called in between. Without that option, the
            // first call raises NameChange and the second passes.
            if ((this.PreviousReferenceName != this.CurrentReferenceName))
                {
                if (this.ReferenceManagerWrapperInstance.IsReferenceName(this.CurrentReferenceName))
                {
                    TurnOnWarningMessage(WarningMessageType.DuplicateName);
                    return false;
                }
                if (isModifyAndUpdateOperation && !CanShowModifyAndUpateWarningMessage)
                {
                    TurnOnWarningMessage(WarningMessageType.ModifyAndUpdateName);
                    return false;
                }
                if (!this.CanShowEditReferenceNameWarningMessage)
                {
                    TurnOnWarningMessage(WarningMessageType.NameChange);
                    return false;
                }

                }
            return true;
        }

        /// <summary>
        /// Every case disables the control and shows the general warning. The first three cases
        /// also set the invalid-input flag, while the others set their own confirmation flag.
        /// </summary>
        private void TurnOnWarningMessage(WarningMessageType warningType)
        {
            this.CanShowWarningMessage = true;
            this.IsControlEnabled = false;
            switch (warningType)
            {
                case WarningMessageType.IncompleteInputs:
                    this.CanShowInvalidInputWarningMessage = true;
                    this.WarningMessageText = !_canCreateBlankReferences ? IncompleteReferenceInfo : BlankReferenceName;
                    break;
                case WarningMessageType.SpacesOrSpecialCharacters:
                    this.CanShowInvalidInputWarningMessage = true;
                    this.WarningMessageText = SpacesOrSpecialCharactersInStringWarning;
                    break;
                case WarningMessageType.DuplicateName:
                    this.CanShowInvalidInputWarningMessage = true;
                    this.WarningMessageText = DuplicateReferenceNameWarning;
                    break;
                case WarningMessageType.ModifyAndUpdateName:
                    this.CanShowModifyAndUpateWarningMessage = true;
                    this.WarningMessageText = ModifyReferenceNameWarningMessage;
                    break;
                case WarningMessageType.NameChange:
                    this.CanShowEditReferenceNameWarningMessage = true;
                    this.WarningMessageText = EditReferenceNameWarningMessage;
                    break;
                // No text is assigned for Delete, so WarningMessageText keeps whatever it held
                // before.
                case WarningMessageType.Delete:
                    this.CanShowDeleteWarningMessage = true;
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Clears every warning flag, including the confirmation flags, so a later rename must be
        /// confirmed again.
        /// </summary>
        public void TurnOffWarningMessage()
        {
            this.CanShowWarningMessage = false;
            this.IsControlEnabled = true;
            this.CanShowEditReferenceNameWarningMessage = false;
            this.CanShowInvalidInputWarningMessage = false;
            this.CanShowModifyAndUpateWarningMessage = false;
            this.CanShowDeleteWarningMessage = false;
            this.WarningMessageText = string.Empty;
        }

        /// <summary>
        /// Model the edit function on EditorControlViewModel
        /// </summary>
        public void EditReference(bool canCreateNewReference = false, bool isModifyAndUpdate = false)
        {
            // Don't edit a reference if no input was given in the textboxes
            if (!AreUserInputsValid(isModifyAndUpdate))
            {
                return;
            }

            // Don't edit a reference if the reference we are trying to edit doesn't exist
            _currentReference = this.ReferenceManagerWrapperInstance.GetReference(this.PreviousReferenceName);

            // Looked up by PreviousReferenceName, not the typed name, so a rename still finds the
            // stored reference.
            if (_currentReference == null)
            {
                return;
            }

            // Copies the stored fields before _currentReference is overwritten, keeping the
            // pre-edit state for the Modify record.
            this._oldReference = new ReferenceModel(_currentReference.Name, _currentReference.Value, _currentReference.Description);
            if (String.IsNullOrEmpty(this.CurrentReferenceName) && String.IsNullOrEmpty(this.CurrentReferenceValue) && string.IsNullOrEmpty(this.CurrentReferenceDescription))
            {
                // Don't edit a reference if no input was given in the textboxes
                return;
            }
            // ReferenceModel uppercases the typed name here, so the comparisons and records that
            // follow use the uppercase form.
            this._currentReference = new ReferenceModel(this.CurrentReferenceName, this.CurrentReferenceValue, this.CurrentReferenceDescription);
            bool success;
            if (!canCreateNewReference)
            {
                // When the uppercased old and new names match, an empty string goes in the
                // new-name slot. For example, stored "SALES" with typed "sales" gives two models
                // named "SALES" and an empty argument.
                success = this.ReferenceManagerWrapperInstance.ModifyReference(_oldReference.Name, _currentReference.Value, _oldReference.Name == _currentReference.Name? string.Empty : _currentReference.Name, _currentReference.Description);
            }
            else
            {
                // With canCreateNewReference, the typed values are added as a new reference and
                // the stored one is not modified here.
                success = this.ReferenceManagerWrapperInstance.AddReference(_currentReference.Name, _currentReference.Value, _currentReference.Description);
            }

            ReferenceUpdate.UpdateTypes action = canCreateNewReference? ReferenceUpdate.UpdateTypes.Create : ReferenceUpdate.UpdateTypes.Modify;

            // IsOpened is cleared whether or not the wrapper call succeeded.
            this.IsOpened = false;

            if(success)
            {
                SetupUpdateInformation(action);
                LogUsage(UpdateInformation);

                ExecutePostEditCommand(action);

                // Active objects are updated only for a successful modify that keeps the name,
                // with CanModifyAndUpdate set and a modify-and-update request.
                if (!IsReferenceNameChanged && CanModifyAndUpdate && !canCreateNewReference && isModifyAndUpdate)
                {
                    this.ReferenceManagerWrapperInstance.UpdateActiveObjectsWithReferences(UpdateInformation);
                }

                ExecuteCustomCommand();
            }
            // Warnings and confirmation flags are reset after every attempt that reached the
            // wrapper, whether it succeeded or not.
            TurnOffWarningMessage();

            // After a failed call UpdateInformation is not rebuilt, so this prints the record left
            // by the last successful operation, or null if there was none.
            PrintReferenceUpdateInformationToConsole(UpdateInformation);
        }

        /// <summary>
        /// Shows the delete confirmation; the removal itself happens in a separate DeleteReference
        /// call.
        /// </summary>
        public void PromptDeleteWarningMessage()
        { 
            TurnOnWarningMessage(WarningMessageType.Delete);
        }

        public void DeleteReference()
        {
            // Don't delete the reference if the reference we are trying to delete doesn't exist
            _currentReference = this.ReferenceManagerWrapperInstance.GetReference(this.PreviousReferenceName);

            // Also looked up by PreviousReferenceName; an unknown name returns quietly without
            // resetting the warnings.
            if (_currentReference == null)
            {
                return;
            }

            // The name passed comes from the stored reference found by the lookup, not from the
            // typed input.
            bool success = this.ReferenceManagerWrapperInstance.DeleteReference(_currentReference.Name);
            this.IsOpened = false;

            // Update records and commands follow only a successful delete, while the control
            // closes and the warnings reset either way.
            if (success)
            {
                SetupUpdateInformation(ReferenceUpdate.UpdateTypes.Delete);
                LogUsage(UpdateInformation);

                ExecutePostEditCommand(ReferenceUpdate.UpdateTypes.Delete);
                ExecuteCustomCommand();
            }

            TurnOffWarningMessage();

            PrintReferenceUpdateInformationToConsole(UpdateInformation);
        }

        /// <summary>
        /// Create and Delete records have no previous reference; Modify records carry the snapshot
        /// from _oldReference.
        /// </summary>
        private void SetupUpdateInformation(ReferenceUpdate.UpdateTypes action)
        {
            UpdateInformation = new ReferenceUpdateInformation();

            switch (action)
            {
                case ReferenceUpdate.UpdateTypes.Create:
                case ReferenceUpdate.UpdateTypes.Delete:
                    UpdateInformation.Updates.Add(new ReferenceUpdate(action, _currentReference, null));
                    break;
                case ReferenceUpdate.UpdateTypes.Modify:
                    UpdateInformation.Updates.Add(new ReferenceUpdate(action, _currentReference, _oldReference));
                    break;
            }
        }
        #endregion

        #region Protected Methods
        /// <summary>
        /// Models how to execute the custom command that is passed into the viewmodel upon creation of a new reference
        /// </summary>
        protected override void ExecuteCustomCommand()
        {
            // Nothing is sent without a command or an update record.
            if (this.CustomCommand == null || this.UpdateInformation == null)
            {
                return;
            }

            int numUpdates = UpdateInformation.Updates.Count;

            // The custom command gets the whole update set.
            this.CustomCommand.Execute(this.UpdateInformation); 
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// Builds one ReferenceUpdate for the action, then sends Create or Modify to the edit
        /// command and Delete to the delete command. If the matching command is null, an error is
        /// logged instead.
        /// </summary>
        private void ExecutePostEditCommand(ReferenceUpdate.UpdateTypes action)
        {
            ReferenceUpdate updateInformation = null;
            switch (action)
            {
                case ReferenceUpdate.UpdateTypes.Create:
                    updateInformation = new ReferenceUpdate(ReferenceUpdate.UpdateTypes.Create, _currentReference, null);
                    break;
                case ReferenceUpdate.UpdateTypes.Modify:
                    updateInformation = new ReferenceUpdate(ReferenceUpdate.UpdateTypes.Modify, _currentReference, _oldReference);
                    break;
                case ReferenceUpdate.UpdateTypes.Delete:
                    updateInformation = new ReferenceUpdate(ReferenceUpdate.UpdateTypes.Delete, _currentReference, null);
                    break;
            }

            if ((action == ReferenceUpdate.UpdateTypes.Create || action == ReferenceUpdate.UpdateTypes.Modify))
            {
                if(this._editCommand != null && updateInformation != null)
                {
                    this._editCommand.Execute(updateInformation);
                    return;
                }
            }

            if (action == ReferenceUpdate.UpdateTypes.Delete)
            {
                if(this._deleteCommand != null && updateInformation != null)
                {
                    this._deleteCommand.Execute(updateInformation);
                    return;
                }
            }

            OfficeLogger.Error("Edit or Delete command is null during ExecutePostEditCommand.");
        }

        /// <summary>
        /// Loads the named reference into the inputs, reading its value and description from the
        /// wrapper, and makes refName the new PreviousReferenceName.
        /// </summary>
        public void UpdateReferenceProperties(string refName)
        {
            this.CurrentReferenceName = refName;
            this.OnPropertyChanged("CurrentReferenceName");

            this.CurrentReferenceValue = this.ReferenceManagerWrapperInstance.GetReferenceValue(refName);
            this.OnPropertyChanged("CurrentReferenceValue");
            
            this.CurrentReferenceDescription = this.ReferenceManagerWrapperInstance.GetReferenceDescription(refName);
            this.OnPropertyChanged("CurrentReferenceDescription");

            // Set last, so IsReferenceNameChanged is false straight after loading and any rename
            // is measured from this point.
            PreviousReferenceName = CurrentReferenceName;
        }

        /// <summary>
        /// Drops the passed-in collections and commands before the base disposal runs.
        /// </summary>
        protected override void OnDispose()
        {
            CustomDisplays = null;
            CustomOutputs = null;
            CustomCommand = null;
            _editCommand = null;
            _deleteCommand = null;
            base.OnDispose();
        }
        #endregion
    }
}
