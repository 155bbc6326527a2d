using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using SyneTia;
using BelreVo.Utilities.Office.ReferenceManagerWrapper;
using BelreVo.Platform.Presentation;

namespace BelreVo.Utilities.Office.ReferenceManagerFlyout
{
    /// <summary>
    /// Interaction logic for ReferenceCreatorControl.xaml
    /// </summary>
    public partial class ReferenceCreatorControl
    {

        #region Methods
        
        public ReferenceCreatorControl()
        {
            InitializeComponent();
            // A host sets markup properties after this constructor returns, so this view model
            // sees only defaults. The view model rebuilt in OnLoaded sees the host's values.
            SetDataContext();
            Loaded += OnLoaded;
        }

        protected override void OnLoaded(object sender, RoutedEventArgs routedEventArgs)
        {
            SetDataContext();
            
            // Base OnLoaded is not called. For Typeahead, editor setup is deferred to
            // ReferenceControl_OnOpened.
            if (ReferenceValueInputType != ReferenceValueInputTypes.Typeahead)
            {
                SetValueInputMethod(_creatorControlViewModel);
            }
        }

        /// <summary>
        /// Set creator control's datacontext.
        /// </summary>
        protected override void SetDataContext()
        {
            // ReSharper disable once ExplicitCallerInfoArgument
            _creatorControlViewModel = new CreatorControlViewModel(
                ReferenceManagerWrapperInstance, ReferenceName, ReferenceValue, CustomDisplays, CustomOutputs, CustomCommand, 
                CreateCommand, CanCreateBlankReferences);

            // Set on the drop-down, not this control, so a host's DataContext on the control is
            // left alone. The header binds by ElementName instead. Each call replaces the view
            // model, which discards any edits and warnings.
            ReferenceCreatorDropDown.DataContext = _creatorControlViewModel;
        }

        /// <summary>
        /// Refreshes the current reference value and focuses the name field whenever
        /// the control opens.
        /// </summary>
        /// <param name="sender">The Sender object.</param>
        /// <param name="e">The EventArgs object.</param>
        protected override void ReferenceControl_OnOpened(object sender, RoutedEventArgs e)
        {
                if (_creatorControlViewModel != null)
                {
                    // Every opening resets the value to ReferenceValue, discarding text the user
                    // left unsaved.
                    _creatorControlViewModel.CurrentReferenceValue = ReferenceValue;
                } 
                
                if (ReferenceValueInputType == ReferenceValueInputTypes.Typeahead)
                {
                    // Typeahead setup runs on every opening. Once the host holds a widget, later
                    // calls keep that first one.
                    SetValueInputMethod(_creatorControlViewModel);
                }
                var typeaheadControl = GetTypeaheadControl();
                if (typeaheadControl != null)
                {
                    // The widget is not bound to the view model, so its edit box is seeded from
                    // ReferenceValue here.
                    typeaheadControl.SetEditBoxText(ReferenceValue);
                }
                
                // Must do this after ui thread has updated the controls to the correct visibility
                Dispatcher.BeginInvoke(DispatcherPriority.Input, new Action(() =>
                                                                                {
                                                                                    ReferenceNameField.Focus();
                                                                                    Keyboard.Focus(ReferenceNameField);
                                                                                }
                ));

            base.ReferenceControl_OnOpened(sender, e);
        }
        
        /// <summary>
        /// Hides the warning message when the control closes.
        /// </summary>
        /// <param name="sender">The Sender object.</param>
        /// <param name="e">The EventArgs object.</param>
        protected override void ReferenceControl_OnClosed(object sender, RoutedEventArgs e)
        {
            if (_creatorControlViewModel != null)
            {
                _creatorControlViewModel.TurnOffWarningMessage();
            }

            base.ReferenceControl_OnClosed(sender, e);
        }

        /// <summary>
        /// Calls the creator control's viewmodel's 'CreateReference' method when a user
        /// finalizes the creation of a reference with an add button.
        /// </summary>
        /// <param name="sender">The Sender object.</param>
        /// <param name="e">The EventArgs object.</param>
        private void AddNewReference(object sender, RoutedEventArgs e)
        {
            if (_creatorControlViewModel == null)
            {
                OfficeLogger.Error("CreatorControlViewModel doesn't exist during create operation.");
                return;
            }

            // Input types not listed here do nothing on Add.
            switch (ReferenceValueInputType)
            {
                case ReferenceValueInputTypes.RawText:
                case ReferenceValueInputTypes.List:
                    _creatorControlViewModel.CreateReference();
                    break;
                case ReferenceValueInputTypes.Typeahead:
                    var typeahead = GetTypeaheadControl();
                    if (typeahead != null)
                    {
                        // The widget is not bound, so its text is read at click time. If the
                        // widget is absent, nothing is created and no warning is shown.
                        _creatorControlViewModel.CurrentReferenceValue = typeahead.GetCurrentText();
                        _creatorControlViewModel.CreateReference();
                    }
                    break;
            }
        }

        /// <summary>
        /// Calls the creator control's viewmodel's 'TurnOffWarningMessage' method when a user
        /// closes the warning message with an 'X' button.
        /// </summary>
        /// <param name="sender">The Sender object.</param>
        /// <param name="e">The EventArgs object.</param>
        private void CloseWarningMessage(object sender, RoutedEventArgs e)
        {
            if (_creatorControlViewModel != null)
            {
                _creatorControlViewModel.TurnOffWarningMessage();
            }
        }

        /// <summary>
        /// Completely handles and overrides mouse clicks within the flyout so that they
        /// will never exit the flyout and raise a 'closed' event.
        /// </summary>
        /// <param name="sender">The Sender object.</param>
        /// <param name="e">The EventArgs object.</param>
        private void HandleMouseClick(object sender, MouseButtonEventArgs e)
        {
            e.Handled = true;
        }

        private void HandleEnterKeyPress(object sender, KeyEventArgs e)
        {
            // Handling the preview event suppresses the KeyDown that would follow, so Enter
            // reaches neither the field nor the drop-down and never submits.
            if (e.Key == Key.Return)
            {
                e.Handled = true;
            }
        }
        
        #endregion Methods
        
        #region Delegates

        /// <summary>
        /// These values are copied into the view model when SetDataContext runs. Later changes
        /// reach it only at the next SetDataContext.
        /// </summary>
        public static readonly DependencyProperty CreateCommandProperty = DependencyProperty.Register("CreateCommand", typeof(ICommand), typeof(ReferenceCreatorControl), new PropertyMetadata(null));
        public static readonly DependencyProperty HeaderContentHorizontalAlignmentProperty = DependencyProperty.Register("HeaderContentHorizontalAlignment", typeof(HorizontalAlignment), typeof(ReferenceCreatorControl), new PropertyMetadata(HorizontalAlignment.Center));
        public static readonly DependencyProperty CanCreateBlankReferencesProperty = DependencyProperty.Register("CanCreateBlankReferences", typeof(bool), typeof(ReferenceCreatorControl), new PropertyMetadata(false));

        /// <summary>
        /// The default reference value.
        /// Will show up as default reference value if input type is RawText or List.
        /// </summary>
        public override string ReferenceValue
        {
            get { return (string) GetValue(ReferenceValueProperty); }
            set
            {
                if (value != null)
                {
                    base.ReferenceValue = value;
                    // Bindings and markup set the dependency property directly and skip this
                    // setter, so only code assignments update the view model here.
                    _creatorControlViewModel.CurrentReferenceValue = value;
                }
            }
        }

        /// <summary>
        /// Scenario specific callback to execute when a reference is created.
        /// Optional.
        /// </summary>
        public ICommand CreateCommand
        {
            get { return (ICommand)GetValue(CreateCommandProperty); }
            set
            {
                if (value != null)
                    SetValue(CreateCommandProperty, value);
            }
        }

        /// <summary>
        /// Alignment of the Header content.
        /// Optional - Defaults to Center.
        /// </summary>
        public HorizontalAlignment HeaderContentHorizontalAlignment
        {
            get { return (HorizontalAlignment)GetValue(HeaderContentHorizontalAlignmentProperty); }
            set { SetValue(HeaderContentHorizontalAlignmentProperty, value); }
        }

        /// <summary>
        /// Enables blank references to be created when 'Add' is pressed with empty fields.
        /// Optional - Defaults to false.
        /// </summary>
        public bool CanCreateBlankReferences
        {
            get { return (bool) GetValue(CanCreateBlankReferencesProperty); }
            set { SetValue(CanCreateBlankReferencesProperty, value); }
        }

        /// <summary>
        /// Contains all logic specific to the creator control floater.
        /// </summary>
        private CreatorControlViewModel _creatorControlViewModel;

        #endregion Delegates
    }

}
