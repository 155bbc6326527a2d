/*
 * Validates a new reference's name and value, adds it through the reference manager wrapper, and
 * reports the result to two optional commands. CreateReferenceCommand runs CreateReference.
 * CreateReference validates the inputs, adds the reference and builds UpdateInformation. It then
 * sends one ReferenceUpdate to the post-create command and the whole update set to the custom
 * command, and finally clears the inputs. A failed check raises a warning and disables the control
 * until TurnOffWarningMessage is called.
 */
using System;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.ReferenceManagerWrapper;
using BelreVo.Utilities.Office.ReferenceManagerWrapper.Models;

namespace BelreVo.Utilities.Office.ReferenceManagerFlyout
{
    /// <summary>
    /// View Model that holds the relevant properties needed to create a new reference
    /// </summary>
    public class CreatorControlViewModel : ReferenceControlViewModelBase
    {
        #region Private Members
        /// <summary>
        /// When true, a blank or whitespace-only value passes validation, and the incomplete-input
        /// warning shows BlankReferenceName instead of IncompleteReferenceInfo.
        /// </summary>
        bool _canCreateBlankReferences;

        /// <summary>
        /// Built on the first read of CreateReferenceCommand, so every later read returns the same
        /// RelayCommand.
        /// </summary>
        private System.Windows.Input.ICommand _createReferenceCommand;
        /// <summary>
        /// Receives one Create ReferenceUpdate after each add; OnDispose sets it to null.
        /// </summary>
        private System.Windows.Input.ICommand _postCreateCommand;

        private enum WarningMessageType
        {
            IncompleteInputs = 0,
            SpacesOrSpecialCharacters = 1,
            DuplicateName = 2
        }

        #endregion

        #region Constructor

        /// <summary>
        /// Null until the first creation. Each creation replaces it with a fresh set holding one
        /// Create entry, and ExecuteCustomCommand does nothing while it is null.
        /// </summary>
        public ReferenceUpdateInformation UpdateInformation { get; private set; }

        /// <summary>
        /// The description always starts empty, and the typeahead, custom-display and text-field
        /// areas start hidden. InitializeCurrentDisplayValue is called only after every input has
        /// been stored.
        /// </summary>
        public CreatorControlViewModel(IReferenceManagerWrapper referenceManagerWrapperInstance, string refName, string refVal, System.Collections.ObjectModel.ObservableCollection<string> displays, System.Collections.ObjectModel.ObservableCollection<string> outputs, System.Windows.Input.ICommand customCommand, System.Windows.Input.ICommand postCreateCommand, bool canCreateBlankReferences = false)
        {
            this.ReferenceManagerWrapperInstance = referenceManagerWrapperInstance;
            this.CurrentReferenceName = refName;
            this.CurrentReferenceValue = refVal;
            this.CurrentReferenceDescription = string.Empty;
            this.CustomDisplays = displays;
            this.CustomOutputs = outputs;
            this.CustomCommand = customCommand;
            this._postCreateCommand = postCreateCommand;
            this.IsOpened = false;
            this.IsControlEnabled = true;
            this.IsTypeaheadVisible = this.IsCustomDisplaysVisible = this.IsTextfieldVisible = false;
            _canCreateBlankReferences = canCreateBlankReferences;
            InitializeCurrentDisplayValue();
        }

        #endregion

        #region Public Properties
        public System.Windows.Input.ICommand CreateReferenceCommand
        {
            get
            {
                if (_createReferenceCommand == null)
                {
                    _createReferenceCommand = new RelayCommand(o => { CreateReference(); });
                }
                return _createReferenceCommand;
            }
        }

        /// <summary>
        /// Runs its checks in order and stops at the first failure, which raises that warning and
        /// returns false. An empty name always fails, while a whitespace-only value fails only when
        /// blank references are not allowed. A name of "   " is not empty, so it passes the first
        /// check but fails the second because it contains spaces.
        /// </summary>
        public bool AreUserInputsValid()
        {
            if (string.IsNullOrEmpty(this.CurrentReferenceName) || (!_canCreateBlankReferences && string.IsNullOrWhiteSpace(this.CurrentReferenceValue)))
            {
                TurnOnWarningMessage(WarningMessageType.IncompleteInputs);
                return false;
            }
            // A name containing a space or any of $ # % & * ? ~ / is rejected; for example
            // "NET_SALES" passes and "NET SALES" fails.
            if (this.CurrentReferenceName.Contains(" ") || this.CurrentReferenceName.Contains("$") || this.CurrentReferenceName.Contains("#") ||
            this.CurrentReferenceName.Contains("%") || this.CurrentReferenceName.Contains("&") || this.CurrentReferenceName.Contains("*") || this.CurrentReferenceName.Contains("?") ||
                this.CurrentReferenceName.Contains("~") || this.CurrentReferenceName.Contains("/"))
            {
                TurnOnWarningMessage(WarningMessageType.SpacesOrSpecialCharacters);
                return false;
            }
            // The wrapper decides whether the name is already taken; this runs only after the
            // format checks pass.
            if (this.ReferenceManagerWrapperInstance.IsReferenceName(this.CurrentReferenceName))
            {
                TurnOnWarningMessage(WarningMessageType.DuplicateName);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Disables the control while a warning is shown; TurnOffWarningMessage re-enables it.
        /// </summary>
        private void TurnOnWarningMessage(WarningMessageType warningType)
        {
            this.CanShowWarningMessage = true;
            this.IsControlEnabled = false;
            switch (warningType)
            {
                case WarningMessageType.IncompleteInputs:
                    this.WarningMessageText = !_canCreateBlankReferences ? IncompleteReferenceInfo : BlankReferenceName;
                    break;
                case WarningMessageType.SpacesOrSpecialCharacters:
                    this.WarningMessageText = SpacesOrSpecialCharactersInStringWarning;
                    break;
                case WarningMessageType.DuplicateName:
                    this.WarningMessageText = DuplicateReferenceNameWarning;
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Undoes TurnOnWarningMessage: it hides the warning, re-enables the control and clears the
        /// text.
        /// </summary>
        public void TurnOffWarningMessage()
        {
            this.CanShowWarningMessage = false;
            this.IsControlEnabled = true;
            this.WarningMessageText = string.Empty;
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// Models how to create a reference and clear the view model if done so successfully
        /// </summary>
        public void CreateReference()
        {
            // Don't create a new reference if no input was given in the textboxes
            if (!AreUserInputsValid())
            {
                return;
            }

            // Check if a reference with this name exists and exit if so
            var exists = this.ReferenceManagerWrapperInstance.GetReferenceValue(this.CurrentReferenceName);
            // A second guard on the wrapper: if the wrapper holds a non-empty value for this name,
            // creation stops without showing a warning.
            if (!string.IsNullOrEmpty(exists))
            {
                return;
            }

            this.ReferenceManagerWrapperInstance.AddReference(CurrentReferenceName, CurrentReferenceValue, CurrentReferenceDescription);
            this.IsOpened = false;

            // Must run before the inputs are cleared, because it copies the current name, value
            // and description into a ReferenceModel, which uppercases the name.
            SetupUpdateInformation(ReferenceUpdate.UpdateTypes.Create);
            LogUsage(UpdateInformation);
            // Builds its own ReferenceUpdate from the same still-filled inputs, so it also has to
            // stay ahead of the clearing line.
            ExecutePostCreateCommand();

            // Execute the command after everything was successful
            ExecuteCustomCommand();
            // Clears the inputs for the next reference; UpdateInformation keeps the strings it
            // already copied and is unaffected.
            CurrentReferenceValue = CurrentReferenceDescription = this.CurrentReferenceName = string.Empty;

            PrintReferenceUpdateInformationToConsole(UpdateInformation);
        }

        /// <summary>
        /// Models how to execute the custom command that is passed into the viewmodel upon creation of a new reference
        /// </summary>
        protected override void ExecuteCustomCommand()
        {
            if (this.CustomCommand == null || this.UpdateInformation == null)
            {
                return;
            }

            int numUpdates = this.UpdateInformation.Updates.Count;

            // The custom command receives the whole ReferenceUpdateInformation rather than a
            // single update.
            this.CustomCommand.Execute(this.UpdateInformation);
        }

        private void ExecutePostCreateCommand()
        {
            if (_postCreateCommand == null)
            {
                // A missing post-create command is logged as an error but does not stop the rest
                // of CreateReference.
                OfficeLogger.Error("Create command is null during ExecutePostCreateCommand.");
                return;
            }

            ReferenceUpdate updateInformation = new ReferenceUpdate(ReferenceUpdate.UpdateTypes.Create, new ReferenceModel(CurrentReferenceName, CurrentReferenceValue, CurrentReferenceDescription), null);
            _postCreateCommand.Execute(updateInformation);
        }
        
        private void SetupUpdateInformation(ReferenceUpdate.UpdateTypes action)
        {
            UpdateInformation = new ReferenceUpdateInformation();

            // The previous-reference slot is null because a creation has nothing to replace.
            UpdateInformation.Updates.Add(new ReferenceUpdate(action, new ReferenceModel(CurrentReferenceName, CurrentReferenceValue, CurrentReferenceDescription), null));
        }

        protected override void OnDispose()
        {
            CustomDisplays = null;
            CustomOutputs = null;
            CustomCommand = null;
            _postCreateCommand = null;
            base.OnDispose();
        }
        #endregion
    }
}
