using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Input;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.ReferenceManagerWrapper;
using BelreVo.Utilities.Office.ReferenceManagerWrapper.Models;
using BelreVo.Utilities.Office.ReferenceManagerWrapper.ViewModels;

namespace BelreVo.COIWidgets.CoiHook.ReferenceManagerDialog
{
    /// <summary>
    /// This is the view model that will supply commands to the ReferenceManagerView xaml and set properties on it.
    /// </summary>
    public class ReferenceManagerViewModel : ViewModelBase, IDataErrorInfo
    {
        #region Private Variables
        // This is the actual command that will execute the logic that handles deleting existing references
        private RelayCommand _deleteCommand;
        // This is the actual command that will execute the logic that handles creating new references
        private RelayCommand _createNewCommand;
        // This is the actual command that will execute the logic that handles adding a new reference or editing one that exists
        private RelayCommand _addModifyCommand;
        // This is the actual command that will execute the logic that handles launching the help web site for ASK
        private RelayCommand _helpCommand;
        // This is the actual dll class that will handle creating and modifying references
        private readonly IReferenceManagerWrapper _referenceManagerWrapperInstance;
        // This represents the mode of the dialog (Add or Modify)
        private EditMode _currentMode;
        // This represents the currently selected reference by the user, if null the user is creating a new reference
        private ReferenceViewModel _currentReference;
        // You need to manage these 3 in our view model to validate them and pass them along to the reference
        private string _currentReferenceDescription;
        private string _currentReferenceName;
        private string _currentReferenceValue;
        private ReferenceValueControlType _referenceValueControl;
        // This flag is used to determine whether our value controls should be performing validation on LostFocus events.  The Add/Modify button sets this, performs validation and sets it back off
        // so value controls on the same window don't perform validation while the user is editing other views
        private bool _isValidating;
        // This is a container class for references and updates to references, this clss should contain our reference collection
        private ReferenceListViewModel _referenceListViewModel;
        #endregion        

        #region Commands
        public ICommand DeleteCommand
        {
            get
            {
                // The command is created once on first access and reused, so bindings always see
                // the same instance.
                return _deleteCommand ?? (_deleteCommand = new RelayCommand(param =>
                {
                    // The parameter must be a ReferenceViewModel; any other type throws an invalid
                    // cast before RemoveReference runs.
                    RemoveReference((ReferenceViewModel)param);
                }));
            }
        }
        public ICommand CreateNewCommand
        {
            get
            {
                return _createNewCommand ?? (_createNewCommand = new RelayCommand(param =>
                {
                    CreateNewReference();
                }));
            }
        }
        public ICommand AddModifyCommand
        {
            get
            {
                return _addModifyCommand ?? (_addModifyCommand = new RelayCommand(param =>
                {
                    AddModifyReference();
                }));
            }
        }
        public ICommand HelpCommand
        {
            get
            {
                return _helpCommand ?? (_helpCommand = new RelayCommand(param =>
                {
                    HelpClick();
                }));
            }
        }
        #endregion
        #region Public Properties
        public ReferenceValueControlType ReferenceValueControl 
        {
            get 
            { 
                return _referenceValueControl; 
            }
            set
            {
                _referenceValueControl = value;
                OnPropertyChanged("ReferenceValueControl");
            }
        }
        /// <summary>
        /// Cell picking is offered only when the host is the spreadsheet; with no director it stays
        /// hidden.
        /// </summary>
        public Visibility CellRefPickerVisibility
        {
            get
            {
                if(_referenceManagerWrapperInstance == null || _referenceManagerWrapperInstance.CoiDirector == null)
                {
                    return Visibility.Collapsed;
                }

                return !_referenceManagerWrapperInstance.CoiDirector.Context.IsExcel ? Visibility.Collapsed : Visibility.Visible;
            }
        }
        /// <summary>
        /// Returns an empty string rather than null when there is no director, so the bound text
        /// stays blank.
        /// </summary>
        public string ValueFieldHelpText
        {
            get
            {
                if (_referenceManagerWrapperInstance == null || _referenceManagerWrapperInstance.CoiDirector == null)
                {
                    return string.Empty;
                }

                return !_referenceManagerWrapperInstance.CoiDirector.Context.IsExcel ? Properties.Resources.ReferenceManagerDialog_ValueFieldHelpText_WordPPT : Properties.Resources.ReferenceManagerDialog_ValueFieldHelpText_Excel;
            }
        }
        public string CurrentReferenceName
        {
            get 
            { 
                return _currentReferenceName; 
            }
            // Typing a name re-runs the lookup on every change, which can switch between Add and
            // Modify mode while the user types.
            set 
            { 
                _currentReferenceName = value;
                OnPropertyChanged("CurrentReferenceName");
                // Set the item as the current reference as our collection has three distinct interactions.  (Select from dropdown and update name box, type into name box and update dropdown)
                SetCurrentReferenceFromName();
            }
        }
        public string CurrentReferenceValue
        {
            get 
            { 
                return _currentReferenceValue; 
            }
            set 
            { 
                _currentReferenceValue = value;
                OnPropertyChanged("CurrentReferenceValue");
            }
        }
        public string CurrentReferenceDescription
        {
            get 
            { 
                return _currentReferenceDescription; 
            }
            set 
            { 
                _currentReferenceDescription = value;
                OnPropertyChanged("CurrentReferenceDescription");
            }
        }
        public EditMode CurrentMode 
        {
            get
            {
                return _currentMode;
            }
            private set
            {
                _currentMode = value;
                OnPropertyChanged("CurrentMode");
            }
        }
        public ReferenceViewModel CurrentReference
        {
            get
            {
                return _currentReference;
            }
            // Setting this rewrites all three edit fields, so any unsaved text in them is
            // replaced.
            set
            {
                _currentReference = value;
                OnPropertyChanged("CurrentReference");
                // This will perform operations based on the currently selected reference (Update Name, Value, Desc fields and switch modes)
                OnCurrentReferenceChanged();
            }
        }
        public ObservableCollection<ReferenceViewModel> ReferenceCollection
        {
            get
            {
                return _referenceListViewModel != null ? _referenceListViewModel.ReferenceList : null;
            }
        }
        #endregion

        #region Constructor
        /// <summary>
        /// Returns an instance of the ReferenceManagerViewModel with test data
        /// </summary>
        public ReferenceManagerViewModel()
        {
            // This constructor will only be used in a design view of ReferenceManagerDialog.
            Console.WriteLine("DEFAULT CONSTRUCTOR SHOULD ONLY BE USED FOR DESIGN TOOL");
        }
        /// <summary>
        /// Loads the reference list at once, so ReferenceCollection is filled before the view
        /// binds.
        /// </summary>
        public ReferenceManagerViewModel(IReferenceManagerWrapper referenceManagerWrapperInstance)
        {
            if (referenceManagerWrapperInstance == null)
            {
                throw new ArgumentNullException("referenceManagerWrapperInstance", "Cannot construct ReferenceManagerViewModel object without a valid IReferenceManagerWrapper");
            }

            _referenceManagerWrapperInstance = referenceManagerWrapperInstance;
            GetLatestReferences();
        }
        #endregion

        #region Event Handlers

        /// <summary>
        /// This method will handle checking to see if the current reference selected is a valid reference. This is done 
        /// through making sure the CurrentReferenceName property on our vm is set and updating all of the bound view properties.
        /// If CurrentReference is being set to non-null we are in modify mode
        /// </summary>
        private void OnCurrentReferenceChanged()
        {
            // A non-null selection always means Modify and null always means Add; the button's
            // behaviour follows from this.
            CurrentMode = CurrentReference != null ? EditMode.Modify : EditMode.Add;
            if (CurrentReference != null)
            {
                // Setting the name here re-enters SetCurrentReferenceFromName, which returns early
                // because the match is already the current reference.
                CurrentReferenceName = CurrentReference.Name;
                CurrentReferenceValue = CurrentReference.Value;
                CurrentReferenceDescription = CurrentReference.Description;
            }
            else
            {
                CurrentReferenceName = string.Empty;
                CurrentReferenceValue = string.Empty;
                CurrentReferenceDescription = string.Empty;
            }
        }
        private static void HelpClick()
        {
            try
            {
                // A failure to open help is only logged so the dialog stays open.
                OnlineAssistantHelper.LaunchOnlineAssistant(12169);
            }
            catch (Exception ex)
            {
                Log.Error("Clicking help button in Reference Manager failed.", ex);
            }
        }

        #endregion

        #region Button Logic
        /// <summary>
        /// This method will perform the appropriate logic to create a new reference depending on what mode we are in.
        /// </summary>
        private void AddModifyReference()
        {
            switch (CurrentMode)
            {
                case EditMode.Add:
                    AddReference();
                    break;
                case EditMode.Modify:
                    EditReference();
                    break;
            }
        }

        /// <summary>
        /// This method will handle clearing out all data control fields as well as our mode and current reference, which should switch us
        /// back to "add" mode.
        /// </summary>
        private void CreateNewReference()
        {
            CurrentReference = null;
        }

        /// <summary>
        /// This method will take the user's user input from the Reference Name property which is bound to a textbox and set the CurrentReference property
        /// based on whether or not matches with an existing reference.
        /// </summary>
        private void SetCurrentReferenceFromName()
        {
            // Names are compared exactly and case-sensitively, and the first match wins if names
            // repeat.
            var matchingReference = ReferenceCollection.FirstOrDefault(reference => reference.Name == CurrentReferenceName);

            // If the reference currently set as our reference matches, no need to continue
            if (CurrentReference == matchingReference)
            {
                return;
            }

            // Changing CurrentReference clears or overwrites the name box, so the typed text is
            // saved and put back; without this, typing a new name would wipe what was typed.
            var previousValue = CurrentReferenceName;
            CurrentReference = matchingReference;
            CurrentReferenceName = previousValue;
        }
        #endregion
        #region PIAB Methods

        /// <summary>
        /// This method will pull down the current references information from the backing source
        /// </summary>
        private void GetLatestReferences()
        {
            // The list is loaded only once per view model; later calls just raise the change
            // notice.
            if (_referenceListViewModel == null)
            {
                _referenceListViewModel = new ReferenceListViewModel(_referenceManagerWrapperInstance.GetLatestReferences(true, false));
            }
            // Otherwise just update the collection with the latest
            OnPropertyChanged("ReferenceCollection");
        }

        /// <summary>
        /// This method will save changes that have been made to references to the backing source
        /// </summary>
        public void SaveReferences()
        {
            // Updates are replayed in the order they were made, so an add followed by a delete of
            // the same name reaches the store in that order.
            foreach (ReferenceUpdate update in _referenceListViewModel.ReferenceUpdateInfo.Updates)
            {
                switch (update.ReferenceAction)
                {
                    // Write out the add to the backing source
                    case ReferenceUpdate.UpdateTypes.Create:
                        _referenceManagerWrapperInstance.AddReference(update.Reference.Name, update.Reference.Value, update.Reference.Description);
                        break;
                    // Write out the deletion to the backing source
                    case ReferenceUpdate.UpdateTypes.Delete:
                        _referenceManagerWrapperInstance.DeleteReference(update.Reference.Name);
                        break;
                    // Write out the modification to the backing source
                    case ReferenceUpdate.UpdateTypes.Modify:
                        // Modify is keyed by the old name, because the new name may differ from
                        // the stored one.
                        _referenceManagerWrapperInstance.ModifyReference(update.OldReference.Name, update.Reference.Value, string.Empty, update.Reference.Description);
                        break;
                }
                Log.Debug(update.ToString());
            }
        }

        /// <summary>
        /// This method will save changes to references as well as send update events that will update all text boxes that reference the changed reference(s)
        /// </summary>
        public void SaveAndUpdateReferences()
        {
            // References are saved first so the refresh events below see the new values.
            SaveReferences();
            ICoiEvent updateAllAFsEvent = new CoiEventImplClass() as ICoiEvent;

            if (updateAllAFsEvent == null)
            {
                return;
            }

            // Text boxes are refreshed first, then charts; if an event object can't be made, later
            // refreshes are skipped.
            updateAllAFsEvent.ActionID = "AF.APWUpdateAllAFs";
            _referenceManagerWrapperInstance.CoiDirector.PostCoiEvent(updateAllAFsEvent);

            ICoiEvent updateAllAGsEvent = new CoiEventImplClass() as ICoiEvent;

            if (updateAllAGsEvent == null)
            {
                return;
            }

            updateAllAGsEvent.ActionID = "Graph.UpdateAllAGs";
            _referenceManagerWrapperInstance.CoiDirector.PostCoiEvent(updateAllAGsEvent);

            // If you are in powerpoint and you have legacy items, update all the links so they show up correctly...
            if(_referenceManagerWrapperInstance.CoiDirector.Context.IsPowerPoint && AtlasProductValidity.IsAtlasFeatureActive("ShowLegacyLogos"))
            {
                ICoiEvent legacyLogoEvent = new CoiEventImplClass() as ICoiEvent;

                if(legacyLogoEvent == null)
                {
                    return;
                }
                legacyLogoEvent.ActionID = "RalroMexPowerPoint.UpdateAllLogos";
                _referenceManagerWrapperInstance.CoiDirector.PostCoiEvent(legacyLogoEvent);
            }
        }

        /// <summary>
        /// This method will add the reference based on the currently entered name, value, and name of reference.
        /// When adding, we set our view model to perform validation, so we can make sure the entered name is valid.
        /// </summary>
        private void AddReference()
        {
            // Failed validation leaves the fields as typed so the user can correct them.
            if (!ValidationSucceeded())
            {
                return;
            }

            // The new name is not checked against existing names here; the mode switch means a
            // typed existing name goes down the Modify path instead.
            var newReference = new ReferenceViewModel(_referenceManagerWrapperInstance, new ReferenceModel(CurrentReferenceName, CurrentReferenceValue, CurrentReferenceDescription));
            _referenceListViewModel.AddReference(newReference);

            // Selecting the new item refills the fields with the same values and moves to Modify,
            // so pressing the button again edits instead of adding a duplicate.
            CurrentReference = newReference;
            CurrentMode = EditMode.Modify;
        }

        /// <summary>
        /// This method will remove the currently selected reference.  It will iterate over the entire collection of references and select the first one
        /// when deleted.  It will also clear fields if it is the last one in the collection.
        /// </summary>
        /// <param name="referenceVm">The reference.  Note that this is bound to the items in the CurrentReferencesCollection.  (selecting a new item in the collection will set this property)</param>
        private void RemoveReference(ReferenceViewModel referenceVm)
        {
            if (referenceVm == null)
            {
                throw new ArgumentNullException("referenceVm", "referenceVm cannot be null");
            }

            // Deleting raises the event that removes the item from the list and disposes it.
            referenceVm.DeleteReference();
            // Only an empty list clears the fields; otherwise the selection is left to the bound
            // combobox.
            if (!ReferenceCollection.Any())
            {
                CurrentReference = null;
            }
        }

        /// <summary>
        /// This method will edit the selected reference based on the user selecting a reference in the drop down, making the changes and hitting the edit button.
        /// When changing, we set our view model to perform validation, so we can make sure the entered name is valid.
        /// </summary>
        private void EditReference()
        {
            if (!ValidationSucceeded())
            {
                return;
            }

            // CurrentReference is non-null here because Modify mode is only set with a selection.
            CurrentReference.EditReference(CurrentReferenceName, CurrentReferenceValue, CurrentReferenceDescription);
        }

        /// <summary>
        /// This method will check for blank references and make sure that our view model implementation of IDataErrorInfo 
        /// returns no violations by setting the _isValidating flag to true and iterating over validation checks in our ViewModel.  No other button logic should be performed unless this returns true.
        /// </summary>
        /// <returns>A boolean of whether or not the violations returned from validation were non existent</returns>
        private bool ValidationSucceeded()
        {
            // Reference Manager is the only dialog that needs validation on Add/Modify and it needs to let its controls still run validation on LostFocus
            _isValidating = true;
            // The indexer reports errors only while _isValidating is set, so the flag must be on
            // for this read and the change notice that follows.
            var error = this["CurrentReferenceName"];
            // Raising the change notice makes the bound box query the indexer now, so the error
            // shows while the flag is still on.
            OnPropertyChanged("CurrentReferenceName");
            // Resetting the flag stops later LostFocus checks from showing this error while the
            // user edits other fields.
            _isValidating = false;
            return string.IsNullOrEmpty(error);
        }

        /// <summary>
        /// This method will check to see if the inputted values differ from the values of the selected reference.  A reference must be selected for this to have any meaning
        /// </summary>
        /// <returns>A boolean of whether or not the user has edited the selected reference.</returns>
        public bool HasOutstandingEdits()
        {
            // If the user hasn't input a valid name, they don't have any edits to existing references
            if (string.IsNullOrEmpty(CurrentReferenceName))
            {
                return false;
            }

            // A name with no match counts as an edit because it would add a new reference.
            var matchingReference = ReferenceCollection.FirstOrDefault(reference => reference.Name == CurrentReferenceName);

            return matchingReference == null || (matchingReference.Value != CurrentReferenceValue || matchingReference.Description != CurrentReferenceDescription);
        }

        /// <summary>
        /// This method will allow you to select a reference based on its name.  It is used when another application is launching ReferenceManagerDialog
        /// and wants to have an initial reference selected/
        /// </summary>
        /// <param name="name">The name of the reference that it would be nice to have as our initial selected reference</param>
        public void SetCurrentReference(string name)
        {
            // A null or empty name leaves the current selection as it is.
            if (string.IsNullOrEmpty(name))
            {
                return;
            }

            // The way FY works it is hooked into the xaml combobox that holds references in a very particular way.  We need to set our  combobox's SelectedItem so up and FY can 
            // seamlessly update everything else.  In order to take advantage of this feature we need to find the reference in our reference collection.
            CurrentReference = ReferenceCollection.FirstOrDefault(reference => reference.Name == name);
        }
        #endregion
        #region IDataErrorInfo implementation

        /// <summary>
        /// This indexer will retrieve a validation string from the viewmodel for the given columnName
        /// </summary>
        /// <param name="columnName">A string of the UI property that should be validated</param>
        /// <returns>The validation message, or null/empty when there is none</returns>
        public string this[string columnName]
        {
            get
            {
                // This is necessary because Reference Manager contains value controls that need to perform validation on LostFocus, and their properties are bound to
                // the reference name i.e. "CurrentReferenceName".  We only want to return validation information when we are actually validating due to the user attempting to add/modify a reference.
                if (!_isValidating)
                {
                    return string.Empty;
                }

                string result = null;

                // Only the name is validated; value and description accept any text.
                if (string.Equals(columnName, "CurrentReferenceName"))
                {
                    // Allows only letters, digits, underscores and square brackets; for example
                    // "Sales_Q1" passes while "Sales Q1" fails on the space.
                    var regex = new Regex("[^a-zA-Z\\d\\[\\]_]", RegexOptions.IgnoreCase);

                    if (string.IsNullOrEmpty(CurrentReferenceName))
                    {
                        result = Properties.Resources.ReferenceManagerDialog_EmptyNameError;
                    }
                    else if (regex.Match(CurrentReferenceName).Success)
                    {
                        result = Properties.Resources.ReferenceManagerDialog_SpacesAndSpecialCharactersError;
                    }
                }

                return result;
            }
        }
        public string Error
        {
            get
            {
                return string.Empty;
            }
        }

        #endregion
        /// <summary>
        /// Cleanup when ReferenceManager is closed
        /// </summary>
        protected override void OnDispose()
        {
            if (CurrentReference != null)
            {
                CurrentReference.Dispose();
            }
            if (_referenceListViewModel != null)
            {
                _referenceListViewModel.Dispose();
            }
            _referenceListViewModel = null;

            base.OnDispose();
        }

        public enum EditMode
        {
            /// <summary>
            /// Add mode for Add/Modify button in ReferenceManagerView, handles adding new references to the reference manager service
            /// </summary>
            Add,
            /// <summary>
            /// Modify mode for Add/Modify button in ReferenceManagerView, handles modifying references in the reference manager service
            /// </summary>
            Modify
        }
        public enum ReferenceValueControlType
        {
            /// <summary>
            /// Basic MS textbox for Value field
            /// </summary>
            Textbox,
            /// <summary>
            /// Type ahead using JSD PIAB
            /// </summary>
            Typeahead
        }
    }
}
