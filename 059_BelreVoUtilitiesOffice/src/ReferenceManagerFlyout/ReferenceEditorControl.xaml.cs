using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using BelreVo.Utilities.Office.ReferenceManagerWrapper.ViewModels;
using SyneTia;

namespace BelreVo.Utilities.Office.ReferenceManagerFlyout
{
    /// <summary>
    /// Interaction logic for ReferenceEditorControl.xaml
    /// </summary>
    public partial class ReferenceEditorControl : ReferenceControlBase
    {
        /// <summary>
        /// Selects which flags Edit passes to the view model: CreateNew sets createNew,
        /// EditAndUpdate sets editAndUpdate, Edit sets neither.
        /// </summary>
        private enum EditMode
        {
            Edit,
            CreateNew,
            EditAndUpdate
        }

        public static readonly DependencyProperty EditCommandProperty =
            DependencyProperty.Register("EditCommand", typeof (ICommand), typeof(ReferenceEditorControl), new PropertyMetadata(null));

        public static readonly DependencyProperty DeleteCommandProperty =
            DependencyProperty.Register("DeleteCommand", typeof(ICommand), typeof(ReferenceEditorControl), new PropertyMetadata(null));

        public static readonly DependencyProperty CanModifyAndUpdateProperty =
           DependencyProperty.Register("CanModifyAndUpdate", typeof(bool), typeof(ReferenceEditorControl), new PropertyMetadata(false));

        public static readonly DependencyProperty CanHideDeleteButtonProperty =
            DependencyProperty.Register("CanHideDeleteButton", typeof(bool), typeof(ReferenceEditorControl), new PropertyMetadata(false));

        public static readonly DependencyProperty CanCreateBlankReferenceProperty =
            DependencyProperty.Register("CanCreateBlankReference", typeof(bool), typeof(ReferenceEditorControl), new PropertyMetadata(false));

        /// <summary>
        /// Assigning null is ignored, so once a command is set a binding or caller cannot clear it
        /// back to null through this property.
        /// </summary>
        public ICommand EditCommand
        {
            get { return (ICommand)GetValue(EditCommandProperty); }
            set
            {
                if (value != null)
                {
                    SetValue(EditCommandProperty, value);
                }
            }
        }

        /// <summary>
        /// Like EditCommand, a null assignment is dropped and the previous command stays in place.
        /// </summary>
        public ICommand DeleteCommand
        {
            get { return (ICommand)GetValue(DeleteCommandProperty); }
            set
            {
                if (value != null)
                {
                    SetValue(DeleteCommandProperty, value);
                }
            }
        }

        public bool CanModifyAndUpdate
        {
            get { return (bool)GetValue(CanModifyAndUpdateProperty); }
            set
            {
                SetValue(CanModifyAndUpdateProperty, value);
            }
        }

        public bool CanHideDeleteButton
        {
            get { return (bool)GetValue(CanHideDeleteButtonProperty); }
            set
            {
                SetValue(CanHideDeleteButtonProperty, value);
            }
        }

        public bool CanCreateBlankReference
        {
            get { return (bool)GetValue(CanCreateBlankReferenceProperty); }
            set
            {
                SetValue(CanCreateBlankReferenceProperty, value);
            }
        }

        private EditorControlViewModel _editorControlViewModel;

        /// <summary>
        /// The view model is built here with whatever property values exist at construction and
        /// rebuilt on Loaded, so values bound after construction reach it only through the second
        /// call.
        /// </summary>
        public ReferenceEditorControl()
        {
            InitializeComponent();
            SetDataContext();

            // Fires after the parent window has fully loaded. Ensures that the type ahead control has a valid IIDManager instance to work with
            Loaded += OnLoaded;
        }

        /// <summary>
        /// Typeahead input is not set up here but on each open, because the typeahead control needs
        /// its host to be ready; other input types are set once per load.
        /// </summary>
        protected override void OnLoaded(object sender, RoutedEventArgs routedEventArgs)
        {
            // If the window is closed but not destroyed, reopening the window means it will revert to using the static default values with no parameters specified.
            // This sets it back to the non-default values of the current context control.
            SetDataContext();

            if (ReferenceValueInputType != ReferenceValueInputTypes.Typeahead)
            {
                SetValueInputMethod(_editorControlViewModel);
            }
        }

        /// <summary>
        /// Every call replaces the view model with a new one, so any state held by the previous
        /// instance, such as a shown warning, is discarded.
        /// </summary>
        protected override void SetDataContext()
        {
            _editorControlViewModel = new EditorControlViewModel(ReferenceManagerWrapperInstance, ReferenceName, ReferenceDescription,
                CustomDisplays, CustomOutputs, CustomCommand, EditCommand, DeleteCommand, CanModifyAndUpdate, CanCreateBlankReference);
            ReferenceEditorDropDown.DataContext = _editorControlViewModel;
        }

        /// <summary>
        /// Order matters: reference properties are refreshed first, then the typeahead input is
        /// attached, and only then is its text seeded from the wrapper's stored value for
        /// ReferenceName.
        /// </summary>
        protected override void ReferenceControl_OnOpened(object sender, RoutedEventArgs e)
        {
            if (_editorControlViewModel != null)
            {
                _editorControlViewModel.UpdateReferenceProperties(ReferenceName);
            }

            if (ReferenceValueInputType == ReferenceValueInputTypes.Typeahead)
            {
                SetValueInputMethod(_editorControlViewModel);
            }

            var typeaheadControl = GetTypeaheadControl();
            if (typeaheadControl != null)
            {
                typeaheadControl.SetEditBoxText(ReferenceManagerWrapperInstance.GetReferenceValue(ReferenceName));
            }

            // Focus is deferred to Input priority so it runs after the drop-down has opened and
            // rendered; focusing synchronously can be lost while the popup is still being shown.
            Dispatcher.BeginInvoke(DispatcherPriority.Input,
                (Action)(() =>
                    {
                        ReferenceNameField.Focus();
                        Keyboard.Focus(ReferenceNameField);
                    }));
            base.ReferenceControl_OnOpened(sender, e);
        }

        /// <summary>
        /// Any open warning is cleared on close so the next open does not start with a stale
        /// prompt.
        /// </summary>
        protected override void ReferenceControl_OnClosed(object sender, RoutedEventArgs e)
        {
            if (_editorControlViewModel != null)
            {
                _editorControlViewModel.TurnOffWarningMessage();
            }
            base.ReferenceControl_OnClosed(sender, e);
        }

        /// <summary>
        /// Returns false for non-typeahead input or when no typeahead control is found; on true the
        /// view model value has been overwritten with the control's current text.
        /// </summary>
        private bool TryGetTypeaheadText()
        {
            if (ReferenceValueInputType != ReferenceValueInputTypes.Typeahead)
            {
                return false;
            }

            var typeaheadControl = GetTypeaheadControl();

            if (typeaheadControl == null)
            {
                return false;
            }

            _editorControlViewModel.CurrentReferenceValue = typeaheadControl.GetCurrentText();
            return true;
        }

        private void EditReference(object sender, RoutedEventArgs e)
        {
            Edit(EditMode.Edit);
        }

        private void CreateNewReference(object sender, RoutedEventArgs e)
        {
            Edit(EditMode.CreateNew);
        }

        private void EditAndUpdateReference(object sender, RoutedEventArgs e)
        {
            Edit(EditMode.EditAndUpdate);
        }

        /// <summary>
        /// Shared by every edit button in the panel and in the warning prompts; the clicked button
        /// decides the mode.
        /// </summary>
        private void Edit(EditMode editMode)
        {
            // Skipping WPF MVVM convention for speed of development
            if (_editorControlViewModel == null)
            {
                OfficeLogger.Error("EditorControlViewModel doesn't exist during edit operation.");
                return;
            }

            var createNew = false;
            var editAndUpdate = false;

            switch (editMode)
            {
                case EditMode.Edit:
                    createNew = false;
                    editAndUpdate = false;
                    break;
                case EditMode.CreateNew:
                    createNew = true;
                    editAndUpdate = false;
                    break;
                case EditMode.EditAndUpdate:
                    createNew = false;
                    editAndUpdate = true;
                    break;
            }

            // Raw text and list input are already bound to the view model, while typeahead text
            // has to be copied in first; any other input type does nothing.
            switch (ReferenceValueInputType)
            {
                case ReferenceValueInputTypes.RawText:
                case ReferenceValueInputTypes.List:
                    _editorControlViewModel.EditReference(createNew, editAndUpdate);
                    break;
                case ReferenceValueInputTypes.Typeahead:
                    if (TryGetTypeaheadText()) // only edit the reference if there's a valid typeahead entry
                    {
                        _editorControlViewModel.EditReference(createNew, editAndUpdate);
                    }
                    break;
            }
        }

        /// <summary>
        /// Shows the warning message associated with deleting a reference, as well as removing control focus from everything else.
        /// This ensures that the warning message embedded in the flyout is associated with the delete button and can receive keyboard events. (e.g. pressing enter to delete reference)
        /// </summary>
        private void PromptDeleteWarningMessage(object sender, RoutedEventArgs e)
        {
            // Unlike Edit, this and DeleteReference do not check for a missing view model.
            _editorControlViewModel.PromptDeleteWarningMessage();
        }

        private void DeleteReference(object sender, RoutedEventArgs e)
        {
            _editorControlViewModel.DeleteReference();
        }

        private void CloseWarningMessage(object sender, RoutedEventArgs e)
        {
            // Skipping WPF MVVM convention for speed of development
            if (_editorControlViewModel != null)
            {
                _editorControlViewModel.TurnOffWarningMessage();
            }
        }

        /// <summary>
        /// Event handler that takes the current FrameworkElement, and flags it as handled, such that, 
        /// subsequent event will not be raised during the current route.
        /// </summary>
        /// <remarks>
        /// For eg : The Main listbox that contains the reference items. 
        /// Should not raise mouse click events, when we click the single line textboxes for invalid reference name
        /// </remarks>
        private void HandleMouseClick(object sender, MouseButtonEventArgs e)
        {
            e.Handled = true;
        }

        /// <summary>
        /// Event handler that specifically looks for enter key presses and marks them as handled
        /// </summary>
        private void HandleEnterKeyPress(object sender, KeyEventArgs e)
        {
            // To prevent the default close reference control, when we hit enter on the textbox containing invalid inputs. 
            if (e.Key == Key.Return)
            {
                e.Handled = true;
            }
        }
    }
}
