/*
 * Code-behind for a flyout that lets the user pick a reference from a list driven by
 * SelectorControlViewModel. Dependency properties carry the name, value, commands and option
 * flags, and SetDataContext packs their current values into a new view model that becomes the
 * DataContext of ReferenceMenuContainer. When the flyout opens, the list is refreshed, the
 * selection is cleared, and the current name and value are pushed back in; on close, the view
 * model's closing methods run. The mouse and Enter handlers clear the current reference when the
 * list selection is not a ReferenceViewModel, then stop the event from routing further.
 */
using System.Windows;
using System.Windows.Input;
using BelreVo.Utilities.Office.ReferenceManagerWrapper.ViewModels;
using System.Windows.Controls;
using System.Windows.Media;

namespace BelreVo.Utilities.Office.ReferenceManagerFlyout
{
    /// <summary>
    /// Interaction logic for ReferenceSelectorControl.xaml
    /// </summary>
    public partial class ReferenceSelectorControl
    {
        /// <summary>
        /// The command properties are read only when SetDataContext builds the view model, so a
        /// command set later takes effect only after the next rebuild.
        /// </summary>
        public static readonly DependencyProperty ReferenceUpdatedCommandProperty =
            DependencyProperty.Register("ReferenceUpdatedCommand", typeof(ICommand), typeof(ReferenceSelectorControl), new PropertyMetadata(null));

        public static readonly DependencyProperty SelectCommandProperty =
            DependencyProperty.Register("SelectCommand", typeof(ICommand), typeof(ReferenceSelectorControl), new PropertyMetadata(null));

        /// <summary>
        /// Both input-type properties default to RawText when nothing sets them.
        /// </summary>
        public static readonly DependencyProperty CreatorInputTypeProperty =
            DependencyProperty.Register("CreatorInputType", typeof(ReferenceValueInputTypes), typeof(ReferenceSelectorControl), new PropertyMetadata(ReferenceValueInputTypes.RawText));

        public static readonly DependencyProperty EditorInputTypeProperty =
            DependencyProperty.Register("EditorInputType", typeof(ReferenceValueInputTypes), typeof(ReferenceSelectorControl), new PropertyMetadata(ReferenceValueInputTypes.RawText));

        public static readonly DependencyProperty CreatorControlCanCreateBlankReferencesProperty =
            DependencyProperty.Register("CreatorControlCanCreateBlankReferences", typeof(bool), typeof(ReferenceSelectorControl), new PropertyMetadata(false));

        public static readonly DependencyProperty EditorControlCanCreateBlankReferencesProperty =
            DependencyProperty.Register("EditorControlCanCreateBlankReferences", typeof(bool), typeof(ReferenceSelectorControl), new PropertyMetadata(false));

        public static readonly DependencyProperty EditorControlCanCanModifyAndUpdateProperty =
            DependencyProperty.Register("EditorControlCanCanModifyAndUpdate", typeof(bool), typeof(ReferenceSelectorControl), new PropertyMetadata(false));

        /// <summary>
        /// This is replaced on every SetDataContext call; the other methods always act on whichever
        /// instance was built most recently.
        /// </summary>
        private SelectorControlViewModel _selectorViewModel;

        /// <summary>
        /// A null name is ignored. A non-null name is stored through the base property and also
        /// forwarded to the view model. Bindings and XAML write the dependency property directly
        /// and skip this setter, so ReferenceControl_OnOpened re-forwards the name.
        /// </summary>
        public override string ReferenceName
        {
            get { return (string)GetValue(ReferenceNameProperty); }
            set
            {
                if (value != null)
                {
                    base.ReferenceName = value;
                    ChangeReferenceName();
                }
            }
        }

        /// <summary>
        /// This works like ReferenceName: a null value is ignored, and a non-null value is stored
        /// and then copied into the view model's CurrentReferenceValue.
        /// </summary>
        public override string ReferenceValue
        {
            get { return (string)GetValue(ReferenceValueProperty); }
            set
            {
                if (value != null)
                {
                    base.ReferenceValue = value;
                    ChangeReferenceValue();
                }
            }
        }

        /// <summary>
        /// A null assignment is ignored, so once a command is set it cannot be cleared through this
        /// wrapper.
        /// </summary>
        public ICommand ReferenceUpdatedCommand
        {
            get { return (ICommand)GetValue(ReferenceUpdatedCommandProperty); }
            set
            {
                if (value != null)
                {
                    SetValue(ReferenceUpdatedCommandProperty, value);
                }
            }
        }

        public ICommand SelectCommand
        {
            get { return (ICommand)GetValue(SelectCommandProperty); }
            set
            {
                if (value != null)
                {
                    SetValue(SelectCommandProperty, value);
                }
            }
        }

        public ReferenceValueInputTypes CreatorInputType
        {
            get { return (ReferenceValueInputTypes)GetValue(CreatorInputTypeProperty); }
            set
            {
                SetValue(CreatorInputTypeProperty, value);
            }
        }

        public ReferenceValueInputTypes EditorInputType
        {
            get { return (ReferenceValueInputTypes)GetValue(EditorInputTypeProperty); }
            set
            {
                SetValue(EditorInputTypeProperty, value);
            }
        }

        public bool CreatorControlCanCreateBlankReferences
        {
            get { return (bool)GetValue(CreatorControlCanCreateBlankReferencesProperty); }
            set
            {
                SetValue(CreatorControlCanCreateBlankReferencesProperty, value);
            }
        }

        public bool EditorControlCanCreateBlankReferences
        {
            get { return (bool)GetValue(EditorControlCanCreateBlankReferencesProperty); }
            set
            {
                SetValue(EditorControlCanCreateBlankReferencesProperty, value);
            }
        }

        public bool EditorControlCanCanModifyAndUpdate
        {
            get { return (bool)GetValue(EditorControlCanCanModifyAndUpdateProperty); }
            set
            {
                SetValue(EditorControlCanCanModifyAndUpdateProperty, value);
            }
        }

        public ReferenceSelectorControl()
        {
            InitializeComponent();
            // This first view model is built from whatever values the properties hold during
            // construction, which are usually still the registered defaults.
            SetDataContext();

            // Fires after the parent window has fully loaded. If the references are updated too early, the template blows up. We don't even know why. Leave it be.
            Loaded += OnLoaded;
        }

        /// <summary>
        /// The view model receives the commands and the name and value as they are at this moment.
        /// Swapping the DataContext rebinds everything inside ReferenceMenuContainer to the new
        /// instance.
        /// </summary>
        protected override void SetDataContext()
        {
            _selectorViewModel = new SelectorControlViewModel(ReferenceManagerWrapperInstance, ReferenceName, ReferenceValue,
                 CustomDisplays, CustomOutputs, CustomCommand, SelectCommand, ReferenceUpdatedCommand);
            ReferenceMenuContainer.DataContext = _selectorViewModel;
        }

        protected override void ReferenceControl_OnOpened(object sender, RoutedEventArgs e)
        {
            // The reference list is refreshed before anything else, so the selection steps below
            // run against the current list.
            _selectorViewModel.UpdateReferences();

            if (_selectorViewModel == null)
            {
                return;
            }

            // The old selection is cleared first so that one from a previous opening does not
            // survive. The name and value are then reapplied, but only when non-empty, so an empty
            // name or value leaves the selection cleared.
            _selectorViewModel.ClearCurrentSelectedReference();

            if (!string.IsNullOrEmpty(ReferenceName))
            {
                ChangeReferenceName();
            }

            if (!string.IsNullOrEmpty(ReferenceValue))
            {
                ChangeReferenceValue();
            }
        }

        /// <summary>
        /// This is a guarded forward of the current ReferenceName to the view model and does
        /// nothing while no view model exists.
        /// </summary>
        private void ChangeReferenceName()
        {
            if (_selectorViewModel != null)
            {
                _selectorViewModel.SetReferenceName(ReferenceName);
            }
        }

        private void ChangeReferenceValue()
        {
            if (_selectorViewModel != null)
            {
                _selectorViewModel.CurrentReferenceValue = ReferenceValue;
            }
        }

        protected override void ReferenceControl_OnClosed(object sender, RoutedEventArgs e)
        {
            // Closing logic is left to the view model's ExecuteClosingMethods.
            _selectorViewModel.ExecuteClosingMethods();
        }

        /// <summary>
        /// Event handler that specifically looks for mouse clicks outside the scope of the ListBoxItem, 
        /// simulates a blank reference name query, removes the current  item, and closes the window
        /// </summary>
        private void HandleMouseClick(object sender, MouseButtonEventArgs e)
        {
            // A selection that is not a ReferenceViewModel, such as nothing or the filter
            // placeholder, counts as a blank query, so the current reference is dropped before the
            // window closes.
            if (!(ReferencesListBox.SelectedItem is ReferenceViewModel))
            {
                _selectorViewModel.CurrentReference = null;
            }
            _selectorViewModel.CloseWindow();
            // Marking the click handled stops it from routing on to other handlers.
            e.Handled = true;
        }

        /// <summary>
        ///  Event handler that specifically looks for enter key presses, simulates a blank reference name query, 
        ///  and removes the current item
        /// </summary>
        /// <remarks>
        /// Invoked on keypress subscribed by the host window. Only if the current item is just the 
        /// filter placeholder, hitting enter closes the window instead of switching to the active list item
        /// </remarks>
        private void HandleEnterKeyPress(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                // Unlike the mouse handler, this only clears the current reference and does not
                // call CloseWindow. Any key other than Return passes through untouched.
                if (!(ReferencesListBox.SelectedItem is ReferenceViewModel))
                {
                    _selectorViewModel.CurrentReference = null;
                }
                e.Handled = true;
            }
        }

        /// <summary>
        /// Recursive method to search for child objects of the DependencyObject.
        /// </summary>
        /// <typeparam name="childItem">The type of item to search for.</typeparam>
        /// <param name="obj">The parent object to search within.</param>
        /// <returns>Returns the child object if it is found. Otherwise, return null.</returns>
        private childItem FindVisualChild<childItem>(DependencyObject obj)
    where childItem : DependencyObject
        {
            // This is a depth-first, pre-order search. Each child is tested before its own
            // descendants, and the first match found is returned.
            for (var i = 0; i < VisualTreeHelper.GetChildrenCount(obj); i++)
            {
                var child = VisualTreeHelper.GetChild(obj, i);
                if (child != null && child is childItem)
                {
                    return (childItem)child;
                }

                // A child's subtree is searched fully before its next sibling is looked at.
                var childOfChild = FindVisualChild<childItem>(child);
                if (childOfChild != null)
                {
                    return childOfChild;
                }
            }

            return null;
        }
    }
}
