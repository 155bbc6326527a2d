/*
 * Wraps each pane supplied by a loader in a view model, keeps them in AllPanes, and tracks the
 * selected one through an index where -1 means nothing is selected. On construction the loaded
 * order is saved as the default; then the stored current order and visibility are reapplied with
 * saving suppressed. After that, a pane visibility change made outside a restore is written back
 * as the current order through the shared IPaneOrderSettings, and hiding the selected pane moves
 * the selection to a neighbour. MenuPanes lists the same view models in default order, and several
 * layout properties switch when the host application reports itself as Outlook.
 */
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Manager.Settings;
using BelreVo.Utilities.Atlas;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;

namespace BelreVo.TaskPane.Manager
{
    public class AllPanesViewModel : ViewModelBase
    {
        private readonly IPaneOrderSettings _paneOrderSettings;

        #region AllPaneViewModel data

        /// <summary>
        /// Master list whose position order is the tab order: PanesVisibilityInfo saves it, and
        /// RearrangeTabs reorders it in place with Move.
        /// </summary>
        private ObservableCollection<PaneViewModel> _allPanes = new ObservableCollection<PaneViewModel>();
        public ObservableCollection<PaneViewModel> AllPanes
        {
            get => _allPanes;
            // Assigning a new collection only rebuilds MenuPanes; subscribing to pane changes
            // happens in AddPane.
            set
            {
                _allPanes = value;
                UpdateMenuPanes();
            }
        }
        private ObservableCollection<PaneViewModel> _menuPanes;
        /// <summary>
        /// Panes in the stored default tab order rather than the current one, so the menu keeps a
        /// fixed sequence when tabs are rearranged.
        /// </summary>
        public ObservableCollection<PaneViewModel> MenuPanes
        {
            get => _menuPanes;
            private set => _menuPanes = value;
        }

        private bool _allowDragAndDrop;
        public bool AllowDragAndDrop
        {
            get => _allowDragAndDrop;
            // Only a real change is persisted and announced. During construction a stored false
            // matches the field's default and is not written, while a stored true is written back
            // once.
            set
            {
                if (value == _allowDragAndDrop)
                    return;

                _allowDragAndDrop = value;
                _paneOrderSettings.SaveAllowDragAndDropTabsSetting(value);
                OnPropertyChanged(nameof(AllowDragAndDrop));
            }
        }

        /// <summary>
        /// Set while RestoreCurrentTabOrder rearranges panes, so the Visible changes it makes do
        /// not trigger SaveCurrentTabOrder partway through the restore.
        /// </summary>
        private bool _isRestoringState;

        #endregion


        private readonly bool _isOutlookApp;
        /// <summary>
        /// Stays null for Outlook, where the constructor assigns no brush.
        /// </summary>
        private readonly SolidColorBrush _backgroundBrush;
        public object BackgroundBrush => _backgroundBrush;
        /// <summary>
        /// Row sizes and row indices swap together. For Outlook the buttons sit in row 0 sized Auto
        /// and the tabs fill row 1; otherwise the tabs fill row 0 and the buttons take row 1.
        /// </summary>
        public string FirstRowHeight => _isOutlookApp ? "Auto" : "*";
        public string SecondRowHeight => _isOutlookApp ? "*" : "Auto";
        public int MainTabRow => _isOutlookApp ? 1 : 0;
        public int ButtonsRow => _isOutlookApp ? 0 : 1;

        private readonly Style _buttonStyle;
        public object ButtonStyle => _buttonStyle;
        public string SettingsIconFileName
        {
            get
            {
                return _isOutlookApp
                    ? "AD11_Settings_Icon_Grey.png"
                    : "AD11_Settings_Icon.png";
            }
        }
        public string QuestionIconFileName
        {
            get
            {
                return _isOutlookApp
                    ? "AD10_Question_Icon_Blue.png"
                    : "AD10_Question_Icon.png";
            }
        }



        public ICommand RestoreDefaultTabsCommand { get; }
        public ICommand DisplayTabCommand { get; }



        public AllPanesViewModel(PaneLoaderBase loader, HeaderMode headerMode, ResourceDictionary resources = null) :
            this(loader, headerMode, new PaneOrderSettings(null), resources)
        { }

        /// <summary>
        /// The order of steps matters. Panes must be added before the default order is saved from
        /// their positions, and the default must exist before the current order is restored and
        /// before UpdateMenuPanes joins against it.
        /// </summary>
        public AllPanesViewModel(PaneLoaderBase loader, HeaderMode headerMode, IPaneOrderSettings paneOrderSettings, ResourceDictionary resources = null)
        {
            if (loader == null)
                throw new ArgumentNullException(nameof(loader), "No PaneLoader set. Cannot initialize AllPanesViewModel.");

            _paneOrderSettings = paneOrderSettings
                ?? throw new ArgumentNullException(nameof(paneOrderSettings), "No PaneOrderSettings set. Cannot initialize AllPanesViewModel.");

            // Load the AllowDragAndDrop setting from the settings repository
            AllowDragAndDrop = _paneOrderSettings.GetAllowDragAndDropTabsSetting();

            // Define Commands
            RestoreDefaultTabsCommand = new RelayCommand(x => RestoreDefaultTabOrder());
            // DisplayTab expects the pane ID string as the command parameter.
            DisplayTabCommand = new RelayCommand(DisplayTab);

            // Initialize TabControl items
            foreach (var pane in loader.PaneList())
            {
                AddPane(pane);
            }

            // The order in which the loader returned the panes becomes the default, saved as
            // index, ID and visibility for each pane.
            _paneOrderSettings.SaveDefaultTabOrder(PanesVisibilityInfo);
            RestoreCurrentTabOrder();

            // Only a lone pane loses its header; with two or more panes, or with AlwaysShow,
            // headers stay as each PaneViewModel set them.
            if (headerMode == HeaderMode.HideForSinglePane && _allPanes.Count == 1)
            {
                _allPanes[0].ShowHeader = false;
            }

            _isOutlookApp = Globals.OfficeAppInfo?.Name == "Outlook";
            // When the caller passes no dictionary, the library's shared resource dictionary is
            // loaded from its component URI.
            resources = resources ?? new ResourceDictionary() { Source = new Uri("/BelreVo.TaskPane.Lib;component/BelreVoResourceDictionary.xaml", UriKind.RelativeOrAbsolute) };
            if (_isOutlookApp == false)
            {
                _backgroundBrush = (SolidColorBrush)resources["Gray02Brush"];
                _buttonStyle = (Style)resources["fsButton"];
            }
            else
            {
                _buttonStyle = (Style)resources["fsSeamlessButton"];
            }

            UpdateMenuPanes();

            _isActivated = false;
        }

        /// <summary>
        /// A wrapper gets a delay-loading view model. Every added pane is subscribed, so its
        /// Visible changes reach OnChildVisibilityChanged.
        /// </summary>
        public void AddPane(HostableControl pane)
        {
            PaneViewModel newPane;
            if (pane is HostableControlWrapper)
                newPane = new DelayLoadPaneViewModel((HostableControlWrapper)pane);
            else
                newPane = new PaneViewModel(pane);

            newPane.PropertyChanged += PanePropertyChanged;
            AllPanes.Add(newPane);
        }

        public void SaveCurrentTabOrder()
        {
            _paneOrderSettings.SaveCurrentTabOrder(PanesVisibilityInfo);
        }

        /// <summary>
        /// Reapplies the stored default order and visibility and stores the result as the current
        /// order. It then asks for index 0; if that pane is hidden, the setter falls back to
        /// SelectNext or SelectPrevious from the current selection.
        /// </summary>
        public void RestoreDefaultTabOrder()
        {
            var tabOrder = _paneOrderSettings.GetDefaultTabOrder();

            RearrangeTabs(tabOrder);

            SaveCurrentTabOrder();

            SelectedPaneIndex = 0;
        }

        /// <summary>
        /// Snapshot of each pane's position, ID and visibility in current collection order. For
        /// example, panes A, B (hidden) and C give (0,A,true), (1,B,false) and (2,C,true).
        /// </summary>
        private IEnumerable<PaneOrderModel> PanesVisibilityInfo =>
        _allPanes.Select((p, inx) => new PaneOrderModel(inx, p.ID, p.Visible));

        private void UpdateMenuPanes()
        {
            var tabOrder = _paneOrderSettings.GetDefaultTabOrder();
            // The inner join keeps the default-order sequence. A stored ID with no loaded pane is
            // dropped, and a pane whose ID is missing from the default order does not appear in
            // the menu.
            var genericEnumerable = tabOrder.Join(_allPanes, s => s.ID, pane => pane.ID, (s, pane) => pane);
            _menuPanes = new ObservableCollection<PaneViewModel>(genericEnumerable);
            OnPropertyChanged(nameof(MenuPanes));
        }

        #region Public Commands

        /// <summary>
        /// Hidden panes are ignored rather than made visible. A non-string parameter becomes null,
        /// so it matches only a pane whose ID is null.
        /// </summary>
        private void DisplayTab(object param)
        {
            try
            {
                var item = _allPanes.FirstOrDefault(p => p.ID == param as string);
                if (item == null)
                    return;
                if (item.Visible)
                {
                    SelectedPaneIndex = _allPanes.IndexOf(item);
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }
        #endregion

        /// <summary>
        /// The flag is cleared in finally, so a failing settings read cannot leave visibility
        /// saving switched off.
        /// </summary>
        internal void RestoreCurrentTabOrder()
        {
            _isRestoringState = true;
            try
            {
                var tabOrder = _paneOrderSettings.GetCurrentTabOrder();

                RearrangeTabs(tabOrder);
            }
            finally
            {
                _isRestoringState = false;
            }
        }

        /// <summary>
        /// Works in two passes. First each in-range stored index is mapped to its pane and the
        /// pane's visibility is applied; unknown IDs are skipped, and a later entry for the same
        /// index overwrites an earlier one. Then positions are walked upward and each mapped pane
        /// is moved into place. For example, [A,B,C] with C→0, A→1, B→2: i=0 moves C from 2 to 0,
        /// giving [C,A,B], and A and B are already in place.
        /// </summary>
        private void RearrangeTabs(IEnumerable<PaneOrderModel> tabOrder)
        {
            var newPositions = new Dictionary<int, PaneViewModel>();
            foreach (var tab in tabOrder)
            {
                if (tab.Index >= 0 && tab.Index < _allPanes.Count)
                {
                    var pane = _allPanes.FirstOrDefault(p => p.ID == tab.ID);
                    if (pane != null)
                    {
                        newPositions[tab.Index] = pane;
                        // Setting Visible raises PanePropertyChanged, which can change the
                        // selection before the moves below run.
                        pane.Visible = tab.Visible;
                    }
                }
            }

            // The selected pane object is kept, not its index, because the moves below shift
            // indices.
            var selectedPane = CurrentPane;

            for (var i = 0; i < _allPanes.Count; i++)
            {
                if (newPositions.TryGetValue(i, out var pane))
                    _allPanes.Move(_allPanes.IndexOf(pane), i);
            }

            if (selectedPane != null)
            {
                // The backing field is written directly, which skips the setter's visibility
                // checks and Selected/Active toggling; only the notifications for the pane's new
                // position are raised.
                _selectedPaneIndex = _allPanes.IndexOf(selectedPane);
                OnPropertyChanged(nameof(SelectedPaneIndex));
                OnPropertyChanged(nameof(CurrentPane));
            }
        }

        #region Visibility

        private void PanePropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            try
            {
                var pane = sender as PaneViewModel;
                if (pane == null)
                    return;

                // Only Visible changes matter here. Exceptions are logged, so a failure in this
                // handling does not propagate back into the pane raising the event.
                if (e.PropertyName == "Visible")
                {
                    OnChildVisibilityChanged(pane);
                }

            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        #endregion

        /// <summary>
        /// Showing a pane selects it only when nothing is selected. Hiding the selected pane while
        /// this view is visible moves to the next visible pane, else the previous one, else clears
        /// the selection.
        /// </summary>
        private void OnChildVisibilityChanged(PaneViewModel pane)
        {
            if (pane.Visible)
            {
                if (SelectedPaneIndex == NO_PANE_SELECTED)
                    SelectedPaneIndex = AllPanes.IndexOf(pane);
            }
            else
            {
                // Once disposal starts, hiding a pane neither reselects nor saves the tab order.
                if (_isDisposing)
                    return;

                // If the pane that's currently visible is being closed, then select the next available pane.
                // If there is no other available pane, then deselect.
                if (_isVisible && SelectedPaneIndex != NO_PANE_SELECTED && pane == AllPanes[SelectedPaneIndex])
                {
                    if (!SelectNext() && !SelectPrevious())
                        SelectedPaneIndex = -1;
                }
            }

            // The order is saved on every visibility change, showing or hiding, except during
            // RestoreCurrentTabOrder.
            if (!_isRestoringState)
                SaveCurrentTabOrder();
        }

        #region Disposal

        private bool _isDisposing;

        /// <summary>
        /// Guarded so that a second call returns at once.
        /// </summary>
        protected override void OnDispose()
        {
            if (_isDisposing)
                return;

            _isDisposing = true;

            if (AllPanes != null)
            {
                // Acquire the current length manually rather than using for-each, because
                // it guarantees that it picks up any items that might have been added while
                // disposing another paneViewModel instance.

                for (var i = AllPanes.Count; --i >= 0;)
                {
                    // Walking from the end lets RemoveAt(i) run without shifting items not yet
                    // visited.
                    var paneVm = AllPanes[i];
                    if (paneVm != null)
                    {
                        // Unsubscribing before hiding means the Visible change below does not
                        // reach OnChildVisibilityChanged.
                        paneVm.PropertyChanged -= PanePropertyChanged;
                        paneVm.Visible = false;
                        paneVm.Dispose();
                    }

                    AllPanes.RemoveAt(i);
                }
            }

            base.OnDispose();
        }


        #endregion


        #region Active pane


        private const int NO_PANE_SELECTED = -1;
        private int _selectedPaneIndex = NO_PANE_SELECTED;
        /// <summary>
        /// The setter ignores values below -1, values at or past Count, the current index, and any
        /// value during disposal. A hidden target is replaced by the next or previous visible pane,
        /// or by -1 if there is none.
        /// </summary>
        public int SelectedPaneIndex
        {
            get => _selectedPaneIndex;

            set
            {
                if (_isDisposing)
                    return;

                if (value < NO_PANE_SELECTED || value >= AllPanes.Count || value == _selectedPaneIndex)
                    return;

                if (value != NO_PANE_SELECTED && AllPanes[value].Visible == false)
                {
                    // SelectNext and SelectPrevious search from the current index, not from value,
                    // and re-enter this setter with a visible index.
                    if (SelectNext() || SelectPrevious())
                        return;

                    SelectedPaneIndex = NO_PANE_SELECTED;
                    return;
                }


                TPLogger.Debug("Changing SelectedPaneIndex to " + value);


                // The old pane is deselected, and deactivated only while activated, before the new
                // one is selected. Each step is guarded by Exists and by its own try, so a failure
                // on one pane still lets the other update.
                var oldIndex = _selectedPaneIndex;
                _selectedPaneIndex = value;

                OnPropertyChanged(nameof(SelectedPaneIndex));

                try
                {
                    if (oldIndex != NO_PANE_SELECTED && oldIndex < AllPanes.Count && AllPanes[oldIndex].Exists)
                    {
                        AllPanes[oldIndex].Selected = false;

                        if (_isActivated)
                            AllPanes[oldIndex].Active = false;
                    }
                }
                catch (Exception e)
                {
                    TPLogger.Error("Error deselecting pane", e);
                }

                try
                {
                    if (_selectedPaneIndex != NO_PANE_SELECTED && _selectedPaneIndex < AllPanes.Count && AllPanes[_selectedPaneIndex].Exists)
                    {
                        AllPanes[_selectedPaneIndex].Selected = true;

                        if (_isActivated)
                            AllPanes[_selectedPaneIndex].Active = true;
                    }
                }
                catch (Exception e)
                {
                    TPLogger.Error("Error selecting pane", e);
                }

                OnPropertyChanged(nameof(CurrentPane));
            }
        }

        public PaneViewModel CurrentPane
            => _selectedPaneIndex != NO_PANE_SELECTED ? _allPanes[_selectedPaneIndex] : null;

        /// <summary>
        /// Returns false without changing the selection when no later pane is visible. With nothing
        /// selected (-1), the search starts at index 0.
        /// </summary>
        public bool SelectNext()
        {
            // Select the next visible pane
            for (var i = SelectedPaneIndex + 1; i < AllPanes.Count; i++)
            {
                if (AllPanes[i].Visible)
                {
                    SelectedPaneIndex = i;
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// With nothing selected, the loop starts at -2 and finds nothing, so it returns false.
        /// </summary>
        public bool SelectPrevious()
        {
            // Select the previous visible pane
            for (var i = SelectedPaneIndex - 1; i >= 0; i--)
            {
                if (AllPanes[i].Visible)
                {
                    SelectedPaneIndex = i;
                    return true;
                }
            }

            return false;
        }

        public bool PaneExists(string paneId)
        {
            foreach (var p in AllPanes)
            {
                if (p.ID == paneId)
                    return true;
            }
            return false;
        }

        public void TogglePaneVisibility(string paneId)
        {
            foreach (var p in AllPanes)
            {
                if (p.ID == paneId)
                {
                    p.Visible = !p.Visible;
                    break;
                }
            }
        }

        /// <summary>
        /// Makes the pane visible first, which through OnChildVisibilityChanged may already select
        /// it, and then selects it. The return value reports whether that index actually became
        /// selected.
        /// </summary>
        public bool SelectPaneById(string paneId)
        {
            foreach (var p in AllPanes)
            {
                if (p.ID == paneId)
                {
                    var index = AllPanes.IndexOf(p);
                    AllPanes[index].Visible = true;
                    SelectedPaneIndex = index;
                    return SelectedPaneIndex == index;
                }
            }
            return false;
        }

        public bool IsPaneSelected(string paneId)
        {
            foreach (var p in AllPanes)
            {
                if (p.ID == paneId)
                {
                    var index = AllPanes.IndexOf(p);
                    return SelectedPaneIndex == index;
                }
            }
            return false;
        }

        /// <summary>
        /// Returns an empty string when nothing is selected.
        /// </summary>
        public string SelectedPaneId
        {
            get
            {
                if (_selectedPaneIndex >= 0)
                    return AllPanes[_selectedPaneIndex].ID;
                return "";
            }
        }

        /// <summary>
        /// While set, selection changes move the Active state from the old pane to the new one;
        /// Activate and Deactivate apply it to the current pane.
        /// </summary>
        private bool _isActivated;

        public void Activate()
        {
            _isActivated = true;
            if (_selectedPaneIndex != NO_PANE_SELECTED && _selectedPaneIndex < AllPanes.Count && AllPanes[_selectedPaneIndex].Exists)
                AllPanes[_selectedPaneIndex].Active = true;

        }

        public void Deactivate()
        {
            _isActivated = false;
            if (_selectedPaneIndex != NO_PANE_SELECTED && _selectedPaneIndex < AllPanes.Count && AllPanes[_selectedPaneIndex].Exists)
                AllPanes[_selectedPaneIndex].Active = false;
        }

        public void Enable()
        {
            foreach (var p in AllPanes)
            {
                p.Enabled = true;
            }
        }

        public void Disable()
        {
            foreach (var p in AllPanes)
            {
                p.Enabled = false;
            }
        }

        private bool _isVisible = true;
        /// <summary>
        /// Holds the selection taken away on hiding, so showing the view again returns to it.
        /// </summary>
        private int _lastSelectedPaneIndex;

        /// <summary>
        /// Hiding clears the selection after remembering it; showing restores the remembered index,
        /// or 0 if none was remembered. For example, hiding with pane 2 selected stores 2, and
        /// showing selects 2 again.
        /// </summary>
        public bool IsVisible
        {
            get => _isVisible;
            set
            {
                if (_isVisible == value)
                    return;

                _isVisible = value;
                if (!value)
                {
                    _lastSelectedPaneIndex = SelectedPaneIndex;
                    SelectedPaneIndex = NO_PANE_SELECTED;
                }
                if (value)
                {
                    SelectedPaneIndex = _lastSelectedPaneIndex == NO_PANE_SELECTED ? 0 : _lastSelectedPaneIndex;
                }
            }
        }

        /// <summary>
        /// HideForSinglePane hides the header only when the loader returns exactly one pane.
        /// </summary>
        public enum HeaderMode { AlwaysShow, HideForSinglePane }

        #endregion
    }
}
