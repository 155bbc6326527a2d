/*
 * Wraps a shared reference list for a selector window, tracking which reference is picked and
 * relaying create, modify and delete updates to that list. UpdateReferences loads the list from
 * the wrapper on demand and counts it. The CurrentReference setter mirrors each pick into the
 * list's SelectedReference. On close, ExecuteClosingMethods records a Select update if the pick
 * differs from the baseline that SetReferenceName stored. It then runs the select and custom
 * commands and disposes the list, so the next UpdateReferences fetches a fresh one.
 */
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Input;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.ReferenceManagerWrapper;
using BelreVo.Utilities.Office.ReferenceManagerWrapper.ViewModels;
using Models = BelreVo.Utilities.Office.ReferenceManagerWrapper.Models;

namespace BelreVo.Utilities.Office.ReferenceManagerFlyout
{
    public class SelectorControlViewModel : ReferenceControlViewModelBase
    {
        #region Members
        /// <summary>
        /// Baseline stored by SetReferenceName; closing compares it by reference against
        /// CurrentReference to decide whether a Select update is raised.
        /// </summary>
        private ReferenceViewModel _previousReference = null;
        private ReferenceViewModel _currentReference = null;
        private ICommand _selectCommand;
        private ICommand _referenceUpdatedCommand;
        private ReferenceListViewModel _referenceListViewModel;
        /// <summary>
        /// Set from the full count by UpdateReferences, then moved by one on add or delete
        /// depending on whether the wrapper reports a value for the name.
        /// </summary>
        private int _listCount;
        #endregion

        #region Properties
        public ReferenceViewModel CurrentReference
        {
            get => _currentReference;
            // Setting also pushes the value into the list's SelectedReference, so both stay in
            // step; null clears the selection the same way.
            set
            {
                _currentReference = value;
                OnPropertyChanged(nameof(CurrentReference));
                SetSelectedReference();
            }
        }

        public ObservableCollection<ReferenceViewModel> SelectorReferences
        {
            get
            {
                return _referenceListViewModel?.ReferenceList;
            }
        }

        public int ListCount { 
            get => _listCount;
            set 
            {
                _listCount = value;
                OnPropertyChanged(nameof(ListCount));
            }
            }
        #endregion

        #region Methods
        public SelectorControlViewModel(IReferenceManagerWrapper referenceManagerWrapperInstance,
            string refName, string refValue, ObservableCollection<string> displays, ObservableCollection<string> outputs, 
            ICommand customCommand, ICommand selectCommand, ICommand referenceUpdatedCommand = null)
        {
            ReferenceManagerWrapperInstance = referenceManagerWrapperInstance;
            // The list is not loaded yet during construction, so this call returns early; the name
            // is resolved only when SetReferenceName runs after UpdateReferences.
            SetReferenceName(refName);
            CurrentReferenceValue = refValue;
            CustomDisplays = displays;
            CustomOutputs = outputs;
            CustomCommand = customCommand;
            _selectCommand = selectCommand;
            _referenceUpdatedCommand = referenceUpdatedCommand;
        }

        public void SetReferenceName(string referenceName)
        {
            // Without a loaded list, or with a name the list does not find, the selection and
            // baseline stay unchanged.
            if (_referenceListViewModel is null)
                return;

            _referenceListViewModel.TryFindReference(referenceName, out ReferenceViewModel referenceVM);

            if (referenceVM is null)
                return;

            CurrentReference = referenceVM;
            CurrentReferenceName = referenceName;
            // Assigned after CurrentReference so the baseline equals the new selection, and
            // closing sees no change unless another entry is picked.
            _previousReference = CurrentReference;
        }

        public void UpdateReferences()
        {
            // Reuses a loaded list; a new one is fetched only on first use or after
            // ClearReferenceList nulled it.
            if (_referenceListViewModel is null)
                _referenceListViewModel = ReferenceManagerWrapperInstance.GetReferenceListViewModel();

            OnPropertyChanged(nameof(SelectorReferences));
            // Example: a loaded list of 7 references sets ListCount to 7, replacing any earlier
            // incremental count.
            ListCount = SelectorReferences.Count;
        }

        #region UpdateAReferenceCommand
        private ICommand _updateAReferenceCommand;

        public ICommand UpdateAReferenceCommand => _updateAReferenceCommand ??
                    (_updateAReferenceCommand = new RelayCommand(o => UpdateReference(o)));

        private void UpdateReference(object o)
        {
            if (!(o is ReferenceUpdateInformation refUpdateInfo))
                return;

            // Only the first update in the batch is applied and forwarded.
            ReferenceUpdate refUpdate = refUpdateInfo.Updates[0];

            switch (refUpdate.ReferenceAction)
            {
                case ReferenceUpdate.UpdateTypes.Create:
                    AddReference(refUpdate.Reference);
                    break;

                case ReferenceUpdate.UpdateTypes.Modify:
                    EditReference(refUpdate);
                    break;

                case ReferenceUpdate.UpdateTypes.Delete:
                    DeleteReference(refUpdate.Reference);
                    break;
                
            }
            // Runs after the local list was changed, and also for update types outside the three
            // handled cases.
            _referenceUpdatedCommand?.Execute(refUpdate);
        }
        #endregion

        private void AddReference(Models.ReferenceModel newReference)
        {
            var referenceToAdd = new ReferenceViewModel(ReferenceManagerWrapperInstance, newReference);

            _referenceListViewModel.AddReference(referenceToAdd, true);
            // Example: with ListCount at 4, adding a reference whose name has a non-empty value in
            // the wrapper makes it 5; an empty or null value leaves it at 4.
            if (!string.IsNullOrEmpty(ReferenceManagerWrapperInstance.GetReferenceValue(newReference.Name)))
            {
                ListCount++;
            }
        }

        private void EditReference(ReferenceUpdate updateInfo)
        {
            var oldReference = updateInfo.OldReference;
            var newReference = updateInfo.Reference;

            if (oldReference is null || newReference is null)
                return;

            if (_referenceListViewModel.TryFindReference(oldReference.Name, out ReferenceViewModel vm))
                vm.EditReference(newReference.Name, newReference.Value, newReference.Description);
        }

        private void DeleteReference(Models.ReferenceModel deleteReference)
        {
            if (_referenceListViewModel.TryFindReference(deleteReference.Name, out ReferenceViewModel referenceVM))
                referenceVM.DeleteReference();

            // Falls back to the model's name when no view model was found, so the count can still
            // drop for a reference absent from the list.
            if(string.IsNullOrEmpty(ReferenceManagerWrapperInstance.GetReferenceValue(referenceVM?.Name ?? deleteReference.Name)))
            {
                ListCount--;
            }
        }
        private void SetSelectedReference()
        {
            if (_referenceListViewModel != null)
            {
                _referenceListViewModel.SelectedReference = CurrentReference; 
            }
        }

        public void CloseWindow()
        {
            IsOpened = false;
        }

        /// <summary>
        /// Executed when the Selector window is closed.
        /// </summary>
        public void ExecuteClosingMethods()
        {
            //Select reference command
            if (_referenceListViewModel != null 
                && _referenceListViewModel.SelectedReference != null 
                && CurrentReference != null 
                && _previousReference != CurrentReference)
            {
                // Built from the list's SelectedReference, which the CurrentReference setter keeps
                // equal to CurrentReference.
                ReferenceUpdate selectUpdate = new ReferenceUpdate
                    (ReferenceUpdate.UpdateTypes.Select, _referenceListViewModel.SelectedReference.Reference, null);
                // Added to the list's accumulated updates so the custom command below receives it
                // along with any edits made in the window.
                _referenceListViewModel.ReferenceUpdateInfo.Updates.Add(selectUpdate);

                // A separate batch holding only the Select update is what gets logged.
                ReferenceUpdateInformation refInfo = new ReferenceUpdateInformation();
                refInfo.Updates.Add(selectUpdate);
                LogUsage(refInfo);

                ExecutePostSelectCommand();
            }

            //Custom command
            ExecuteCustomCommand();

            // Must come last: ExecuteCustomCommand reads the list's update info, which is
            // unreachable once the list is disposed and the field set to null.
            ClearReferenceList();
        }

        protected override void ExecuteCustomCommand()
        {
            // With no command, no list, or an empty batch, nothing is sent.
            if (CustomCommand is null || _referenceListViewModel is null || _referenceListViewModel.ReferenceUpdateInfo.Updates.Count == 0)
                return; 

            CustomCommand.Execute(_referenceListViewModel.ReferenceUpdateInfo);
        }

        private void ExecutePostSelectCommand()
        {
            if (_selectCommand is null)
            {
                OfficeLogger.Error("Select command is null during ExecutePostSelectCommand.");
                return;
            }

            if (CurrentReference is null)
                return;

            // Wraps the Reference model of CurrentReference, which is why a null CurrentReference
            // returns above.
            ReferenceUpdate selectUpdate = new ReferenceUpdate
                    (ReferenceUpdate.UpdateTypes.Select, _currentReference.Reference, null);

            _selectCommand.Execute(selectUpdate);
        }

        private void ClearReferenceList()
        {
            if (_referenceListViewModel is null)
                return;

            _referenceListViewModel.Dispose();
            _referenceListViewModel = null;
        }

        public void ClearCurrentSelectedReference()
        {
            CurrentReference = null;
        }
        #endregion

        protected override void OnDispose()
        {
            // Disposes the selected reference and the list; the list field is nulled so later
            // calls treat it as unloaded.
            if (CurrentReference != null)
                CurrentReference.Dispose();
            if (_referenceListViewModel != null)
                _referenceListViewModel.Dispose();
            _referenceListViewModel = null;
            _selectCommand = null;
            base.OnDispose();
        }
    }
}
