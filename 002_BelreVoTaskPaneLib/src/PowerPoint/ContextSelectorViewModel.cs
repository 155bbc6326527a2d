using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Input;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.PowerPoint;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.TaskPane.Lib.PowerPoint
{
    internal partial class ContextSelectorViewModel : ViewModelBase
    {
        //the command called when the user clicks the refresh icon that appears when the PowerPointActiveObjectViewModel is selected.
        private ICommand _refreshCurrentSelection;
        //the command called when the user clicks the refresh icon that appears when the PowerPointActiveObjectViewModel is selected.
        // ReSharper disable once InconsistentNaming
        public ICommand RefreshCurrentSelection
        {
            // The command is created once on first read and reused, so bindings always see the
            // same instance.
            get { return _refreshCurrentSelection ?? (_refreshCurrentSelection = new RelayCommand(RefreshSelection)); }
        }

        private readonly PowerPointActiveObjectViewModel _nullActiveObject;
        private ActiveObjectsSelectionChangedArgs _previousListArgs;
        private ObservableCollection<PowerPointActiveObjectViewModel> _availableContexts;
        private PowerPointActiveObjectViewModel _currentSelection;

        private void RefreshSelection(object o)
        {
            // Refreshes only when the command parameter is the boxed value true; null, false or
            // any non-bool parameter does nothing.
            if (!(o is bool && (bool)o))
                return;

            ContextSelectionCommon.RefreshWithoutContextChangePowerPoint(_currentSelection.ActiveObject, Globals.CoiDirector);
        }

        /// <summary>
        /// Helper view model that handles the highlight border around the selected context
        /// </summary>
        public SelectorHighlighterViewModel SelectorHighlighter { get; set; }

        private PowerPointSelectionInfoBase _pptSelectionInfo;

        /// <summary>
        /// Constructor, should be fixed for the lifespan of the ContextCollectionManager
        /// </summary>
        public ContextSelectorViewModel()
        {
            // A single placeholder stands for "nothing selected", so the rest of the class tests
            // for it with ReferenceEquals instead of null checks.
            _nullActiveObject = new PowerPointActiveObjectViewModel(new NullActiveObjectSelection());
            SelectorHighlighter = new SelectorHighlighterViewModel(_nullActiveObject);
            AvailableContexts = new ObservableCollection<PowerPointActiveObjectViewModel>();
            // Assigned to the field rather than the property so that construction raises no
            // ContextChanged or highlight update.
            _currentSelection = _nullActiveObject;
        }


        /// <summary>
        /// Takes in the arguments returned from the Finder that contains the list of contextual select-able AFs
        /// as well as the AF that was selected, if any.  
        /// </summary>
        /// <param name="selectionChangedEventArgs">the Argument returned from the Finder</param>
        /// <param name="overrideCurrentSelection">Variable that contains the AF that was selected by the user</param>
        public void SetActiveObjectsAndCurrentSelection(ActiveObjectsSelectionChangedArgs selectionChangedEventArgs, IActiveObjectSelection overrideCurrentSelection)
        {
            try
            {
                // Both values are stored before the empty check, so BringSlideToFront works from
                // the newest selection even when the list ends up empty.
                _previousListArgs = selectionChangedEventArgs;
                _pptSelectionInfo = selectionChangedEventArgs.OriginalSelection as PowerPointSelectionInfoBase;
                var objs = new ObservableCollection<PowerPointActiveObjectViewModel>();
                if (selectionChangedEventArgs.ActiveObjectsInSelection.Count == 0)
                {
                    // With no active objects the list is cleared to null rather than left empty,
                    // so code reading AvailableContexts must handle null.
                    AvailableContexts = null;
                    CurrentSelection = _nullActiveObject;
                    CanDisplayContextCollection = false;
                    return;
                }

                CanDisplayContextCollection = true;
                PowerPointActiveObjectViewModel newSelection = _nullActiveObject;
                PowerPointActiveObjectViewModel clickedSelection = null;
                // Convert each AF returned by the Finder to a ViewModel that can be binded to the Sidebar and added
                // to the collection
                foreach (IActiveObjectSelection afSelection in selectionChangedEventArgs.ActiveObjectsInSelection)
                {
                    PowerPointActiveObjectViewModel activeObjectViewModel = new PowerPointActiveObjectViewModel(afSelection);
                    objs.Add(activeObjectViewModel);

                    // update current selection to the object that is still in the selection
                    if (ReferenceEquals(newSelection, _nullActiveObject) && _currentSelection.ActiveObject.IsSameSelectedObject(afSelection))
                        newSelection = activeObjectViewModel;

                    // flag the object clicked by user
                    if (overrideCurrentSelection != null && overrideCurrentSelection.IsSameSelectedObject(afSelection))
                        clickedSelection = activeObjectViewModel;
                }

                // the clicked object always wins the selection election
                if (clickedSelection != null)
                    newSelection = clickedSelection;

                // This repeats the empty check above, because objs gets one view model per Finder
                // item.
                if (objs.Count == 0)
                {
                    AvailableContexts = null;
                    CurrentSelection = _nullActiveObject;
                    CanDisplayContextCollection = false;
                    return;
                }

                // The list is published before CurrentSelection changes, so handlers of
                // ContextChanged already see the new collection.
                AvailableContexts = objs;
                if (!ReferenceEquals(newSelection, _nullActiveObject))
                {
                    CurrentSelection = newSelection;
                    return;
                }

                // When nothing carries over and nothing was clicked, the item whose Index matches
                // the top slide is chosen; a TopSlide of -1 means there is no such slide.
                var topSlideIndex = Globals.PowerPointApplication.TopSlide;
                if (topSlideIndex != -1 && AvailableContexts.Any(c => c.ActiveObject.Index == topSlideIndex))
                {
                    CurrentSelection = AvailableContexts.First(c => c.ActiveObject.Index == topSlideIndex);
                    return;
                }

                // No match leaves the pane with a list but no selection, so HasCurrentSelection
                // becomes false.
                CurrentSelection = _nullActiveObject;
            }
            catch (Exception e)
            {
                TPLogger.Warn(e);
                AvailableContexts = null;
                CurrentSelection = _nullActiveObject;
                CanDisplayContextCollection = false;
            }
        }

        /// <summary>
        /// Flag which indicates whether or not the TaskPane is in the correct state to be repopulated
        /// with the cached PowerPointActiveObjectViewModel and CurrentSelection
        /// </summary>
        public bool CanDisplayContextCollection { get; set; }


        /// <summary>
        /// The collection of PowerPointActiveObjectViewModels the user can choose from.
        /// This is shared with the Task Pane and thus is binded to the AFSelectorUserControl.xaml 
        /// </summary>
        public ObservableCollection<PowerPointActiveObjectViewModel> AvailableContexts
        {
            get { return _availableContexts; }
            set
            {
                _availableContexts = value;
                OnPropertyChanged("AvailableContexts");
            }
        }

        /// <summary>
        /// The active PowerPointActiveObjectViewModel that the user is currently selected.
        /// This is shared with the Task Pane and thus is binded to the AFSelectorUserControl.xaml 
        /// </summary>
        public PowerPointActiveObjectViewModel CurrentSelection
        {
            get { return _currentSelection; }
            set
            {
                // Setting null counts as setting the placeholder, and setting the current value
                // again does nothing, so no event fires twice.
                PowerPointActiveObjectViewModel newSelection = value ?? _nullActiveObject;
                if (ReferenceEquals(newSelection, _currentSelection))
                {
                    return;
                }

                _currentSelection = newSelection;

                // The order matters: the highlight and the slide change come first, then
                // HasCurrentSelection, and only then ContextChanged and the property notification,
                // so listeners see a finished state.
                SelectorHighlighter.UpdateCurrentSelection(_currentSelection);
                BringSlideToFront(_currentSelection.ActiveObject.Index);
                HasCurrentSelection = !ReferenceEquals(_currentSelection, _nullActiveObject);

                OnContextChanged(new SelectionChangedEventArgs(new PowerPointActiveObjectSelectionInfo(_currentSelection.ActiveObject)));
                OnPropertyChanged("CurrentSelection");
            }
        }

        public void Activate()
        {
            SelectorHighlighter.Activate();
        }
        public void Deactivate()
        {
            SelectorHighlighter.Deactivate();
        }

        /// <summary>
        /// Flag which indicate whether or not user has selected any AF from within the AvailableContexts collection.
        /// The sidebar will remain blank until the user has made a selection,
        /// even though we have the option to default select the AF that the user double clicked.
        /// </summary>
        public bool HasCurrentSelection
        {
            get { return _hasCurrentSelection; }
            set { _hasCurrentSelection = value; OnPropertyChanged("HasCurrentSelection"); }
        }
        private bool _hasCurrentSelection;

        /// <summary>
        /// Handler that changed the selected active object by the given selection object
        /// </summary>
        /// <param name="activeObjectSelection">active object that should be currently selected</param>
        public void SetCurrentSelection(IActiveObjectSelection activeObjectSelection)
        {
            // The lookup compares the selection object by reference; an object that is only
            // equivalent to one in the list is not found, and the call then does nothing.
            if (ReferenceEquals(activeObjectSelection, _currentSelection.ActiveObject))
                return;
            
            if (AvailableContexts != null)
                foreach (var activeObjectViewModel in AvailableContexts)
                {
                    if (!ReferenceEquals(activeObjectViewModel.ActiveObject, activeObjectSelection))
                        continue;

                    CurrentSelection = activeObjectViewModel;
                    return;
                }
        }

        /// <summary>
        /// Helper method that handle incrementing/decrementing when users click on the Next/Previous button in sidebar
        /// </summary>
        /// <param name="choice">choice of Decrement or Increment</param>
        private void IncrementDecrementSelection(SelectionMove choice)
        {
            // This assumes AvailableContexts is not null. If CurrentSelection is not in the list,
            // IndexOf gives -1, so Increment moves to index 0 and Decrement moves to the last index.
            var currentIndex = AvailableContexts.IndexOf(CurrentSelection);
            var totalAvailableContexts = AvailableContexts.Count;

            // Stepping wraps around. With 3 items, Next from index 2 goes to 0 and Previous from 0
            // goes to 2.
            if (currentIndex + 1 == totalAvailableContexts && choice == SelectionMove.Increment)
                CurrentSelection = AvailableContexts[0];
            else if (choice == SelectionMove.Decrement && currentIndex <= 0)
                CurrentSelection = AvailableContexts[totalAvailableContexts - 1];
            else
            {
                int newIndex = choice == SelectionMove.Increment ? (currentIndex + 1) : (currentIndex - 1);
                CurrentSelection = AvailableContexts[newIndex];
            }
        }

        /// <summary>
        /// Logic to bring the document slide to the front of PowerPoint.
        /// </summary>
        /// <remarks>
        /// For most FL AFs and any IC AFs within a single slide then this does not need to be called.
        /// For IC AFS that span multiple slides then we need to call.
        /// </remarks>
        public void BringSlideToFront(int slideIndex)
        {
            // Only a slide-range selection is re-shown; every other selection type leaves the
            // slide view as it is.
            if (_pptSelectionInfo == null || _pptSelectionInfo.Type != OfficeSelectionType.SlideRange)
                return;

            PowerPointSlideRangeSelection sr = _pptSelectionInfo as PowerPointSlideRangeSelection;
            if (sr == null)
                return;

            // The whole original slide range stays selected while the given slide becomes the
            // active one.
            Globals.PowerPointApplication.SelectSlidesWithSpecifiedSlideAsActive(slideIndex, sr.SlideIndexes);
        }

        /// <summary>
        /// Command called when the user clicks the previous button.
        /// </summary>
        private ICommand _selectPreviousCommand;

        public ICommand SelectPreviousCommand
        {
            get
            {
                return _selectPreviousCommand ?? (_selectPreviousCommand = new RelayCommand((o) =>
                {
                    IncrementDecrementSelection(SelectionMove.Decrement);
                }));
            }
        }


        /// <summary>
        /// Command called when the user clicks the next button.
        /// </summary>
        private ICommand _selectNextCommand;

        public ICommand SelectNextCommand
        {
            get
            {
                return _selectNextCommand ?? (_selectNextCommand = new RelayCommand((o) =>
                {
                    IncrementDecrementSelection(SelectionMove.Increment);
                }));
            }
        }


        /// <summary>
        /// Command called when the user clicks icon to select all slides.
        /// </summary>
        private ICommand _selectAllCommand;

        public ICommand SelectAllCommand
        {
            get
            {
                return _selectAllCommand ?? (_selectAllCommand = new RelayCommand((o) =>
                {
                    Globals.PowerPointApplication.SelectAllSlides();
                }));
            }
        }

        /// <summary>
        /// Event handler called when the context of the PowerPoint SelectorUI changes
        /// </summary>
        public event EventHandler<SelectionChangedEventArgs> ContextChanged;

        /// <summary>
        /// Helper method that raises the ContextChanged Event
        /// </summary>
        /// <param name="e"></param>
        private void OnContextChanged(SelectionChangedEventArgs e)
        {
            // Checked for null before the call, so raising the event with no subscribers does
            // nothing.
            if (ContextChanged != null)
            {
                ContextChanged(this, e);
            }
        }

        // ReSharper disable once InconsistentNaming
        private enum SelectionMove
        {
            Increment,
            Decrement
        };
    }
}
