/*
 * Abstract ComboBox base for typeahead controls that works through two template parts, PART_Popup
 * and PART_EditableTextBox, which are looked up in OnApplyTemplate. Edits in the text box are
 * mirrored into the internal Text property, passed to the OnTextChanged hook and re-raised as this
 * control's own TextChanged routed event. A class-level PreviewKeyDown handler uses Up and Down to
 * open the list and jump the selection. While the popup is open, other keys return focus to the
 * text box. OnItemsChanged keeps keyboard focus in the text box.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using ComboBox = System.Windows.Controls.ComboBox;
using TextBox = System.Windows.Controls.TextBox;

namespace BelreVo.Platform.Presentation
{
    #region TypeaheadControl

    public abstract class TypeaheadControl : ComboBox
    {
        #region Fields

        // Static constructor

        internal static readonly DependencyProperty TextProperty;
        public static readonly DependencyProperty ArrowKeysOpenProperty;

        internal static readonly RoutedEvent TextChangedEvent;

        #endregion Fields

        #region TypeaheadControl - Static Constructor

        static TypeaheadControl()
        {
            // AddOwner reuses the TextBox.TextProperty identity for this type, with an
            // empty-string default and a change callback that does nothing.
            TextProperty = TextBox.TextProperty.AddOwner(typeof(TypeaheadControl),
                                                new FrameworkPropertyMetadata("", OnTextPropertyChanged));
            // Defaults to true; when false, Up and Down still move the selection but no longer
            // open a closed list.
            ArrowKeysOpenProperty = DependencyProperty.Register("ArrowKeysOpen", typeof(bool), typeof(TypeaheadControl),
                                                new FrameworkPropertyMetadata(true));

            // AddOwner makes this control an owner of the existing TextBoxBase TextChanged event
            // instead of defining a new one.
            TextChangedEvent = TextBoxBase.TextChangedEvent.AddOwner(typeof(TypeaheadControl));

            // Registered once for the class, so OnPreviewKeyDown runs for every instance.
            EventManager.RegisterClassHandler(typeof(TypeaheadControl), Keyboard.PreviewKeyDownEvent,
                                              new RoutedEventHandler(OnPreviewKeyDown));
        }

        #endregion TypeaheadControl - Static Constructor

        #region Constructor

        protected TypeaheadControl()
        {
        }

        #endregion TypeaheadControl - Constructor

        #region WonderControl - Text Property

        private static void OnTextPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
        }

        internal string Text
        {
            get { return (string)GetValue(TextProperty); }
            set { SetValue(TextProperty, value); }
        }

        #endregion WonderControl - Text Property

        #region WonderControl - ArrowKeysOpen Property

        public bool ArrowKeysOpen
        {
            get { return (bool)GetValue(ArrowKeysOpenProperty); }
            set { SetValue(ArrowKeysOpenProperty, value); }
        }

        #endregion WonderControl - ArrowKeysOpen Property

        #region WonderControl - TextChanged Event

        internal event TextChangedEventHandler TextChanged
        {
            add { AddHandler(TextChangedEvent, value); }
            remove { RemoveHandler(TextChangedEvent, value); }
        }

        private void RaiseTextChangedEvent(TextChangedEventArgs e)
        {
            RaiseEvent(e);
        }

        #endregion WonderControl - TextChanged Event

        #region WonderControl - Protected Properties

        /// <summary>
        /// Reference to PART_Popup's Popup instance.
        /// </summary>
        protected internal Popup PopupPart { get; set; }

        /// <summary>
        /// Reference to PART_EditableTextBox's TextBox instance.
        /// </summary>
        protected internal TextBox EditableTextBoxPart { get; set; }

        /// <summary>
        /// Returns if the PopupPart was found in the current template.
        /// </summary>
        bool HasPopupPart { get { return PopupPart != null; } }

        /// <summary>
        /// Returns if the EditableTextBoxPart was found in the current template.
        /// </summary>
        bool HasEditableTextBoxPart
        {
            get { return EditableTextBoxPart != null; }
        }

        #endregion WonderControl - Protected Properties

        #region WonderControl - Template Methods

        /// <summary>
        /// Handlers come off the previous text box before the parts are looked up again, so
        /// re-applying a template leaves no subscription on the old part and no second one on the
        /// same part. A part missing from the template, or of another type, becomes null.
        /// </summary>
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();

            DetachPartHandlers();

            // Button dropdown popup
            const string popupDownDropPartName = "PART_Popup";
            PopupPart = GetTemplateChild(popupDownDropPartName) as Popup;

            // Editable text part
            const string editableTextBoxPartName = "PART_EditableTextBox";
            EditableTextBoxPart = GetTemplateChild(editableTextBoxPartName) as TextBox;

            AttachPartHandlers();
        }

        /// <summary>
        /// Virtual so subclasses can handle their own parts; an override that skips the base call
        /// leaves the text box handlers in their old state.
        /// </summary>
        internal virtual void DetachPartHandlers()
        {
            DetachEditableTextBoxPartHandlers();
        }

        internal virtual void AttachPartHandlers()
        {
            AttachEditableTextBoxPartHandlers();
        }

        #endregion WonderControl - Template Methods

        #region WonderControl - Part Events Handlers

        #region WonderControl - EditableTextBoxPart Events

        void DetachEditableTextBoxPartHandlers()
        {
            if (EditableTextBoxPart != null)
            {
                EditableTextBoxPart.TextChanged -= OnEditableTextBoxTextChanged;
            }
        }

        void AttachEditableTextBoxPartHandlers()
        {
            if (EditableTextBoxPart != null)
            {
                EditableTextBoxPart.TextChanged += OnEditableTextBoxTextChanged;
            }
        }

        #endregion WonderControl - EditableTextBoxPart Events

        #region WonderControl - EditableTextBoxPart Event Handlers

        /// <summary>
        /// The sender is taken to be a TextBox, which holds because this handler is only attached
        /// to EditableTextBoxPart.
        /// </summary>
        private void OnEditableTextBoxTextChanged(object sender, TextChangedEventArgs e)
        {
            TextBox textBox = sender as TextBox;

            // We also have to create our own RoutedEvent so that we're the only one responding to this event

            // Update our Text property in response to changes to the EditableTextBoxPart's text
            Text = textBox.Text;

            // The new args carry this control's TextChanged event together with the original undo
            // action and change list; the OnTextChanged hook still receives the original args.
            var newEventArgs = new TextChangedEventArgs(TextChangedEvent, e.UndoAction, e.Changes);
            OnTextChanged(sender, e);
            RaiseTextChangedEvent(newEventArgs);

            // Marking the text box's event handled stops it bubbling past this control, so outer
            // listeners see only the re-raised event.
            e.Handled = true;
        }

        #endregion WonderControl - EditableTextBoxPart Event Handlers

        #endregion WonderControl - Part Events Handlers

        #region WonderControl - Overridden Methods

        protected virtual void OnTextChanged(object sender, TextChangedEventArgs e)
        {
        }

        /// <summary>
        /// Moves keyboard focus into the text box on every change to the items, so replacing the
        /// list does not take focus off the text.
        /// </summary>
        protected override void OnItemsChanged(System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            // Keep keyboard focus on the editable text part
            if (HasEditableTextBoxPart)
            {
                Keyboard.Focus(EditableTextBoxPart);
            }
        }

        /// <summary>
        /// The casts rely on the class registration: sender is always a TypeaheadControl and the
        /// preview key event always carries KeyEventArgs.
        /// </summary>
        static void OnPreviewKeyDown(object sender, RoutedEventArgs evt)
        {
            KeyEventArgs e = evt as KeyEventArgs;
            TypeaheadControl source = sender as TypeaheadControl;

            //----------------------------------
            // Refs
            //----------------------------------
            TextBox editableTextBox = source.EditableTextBoxPart;
            Popup popup = source.PopupPart;
            bool isDropDownOpen = source.IsDropDownOpen;

            if (e.Key == Key.Down
                || e.Key == Key.Up
                )
            {
                // Arrow keys act only while focus is within the control, a popup part exists and
                // the text box holds keyboard focus.
                if (source.IsKeyboardFocusWithin)
                {
                    if (e.Key == Key.Down)
                    {
                        if (popup != null
                            && editableTextBox.IsKeyboardFocusWithin)
                        {
                            // Opening needs a closed list, more than one item and ArrowKeysOpen;
                            // example: with two items and the list closed, Down opens it, while
                            // with one item it stays closed.
                            if (!isDropDownOpen
                                && source.Items.Count > 1
                                && source.ArrowKeysOpen)
                            {
                                source.IsDropDownOpen = true;
                            }

                            // Setting -1 first forces a selection change even when index 1 is
                            // already selected, so OnSelectionChanged runs again. Down always
                            // selects index 1, the second item, rather than index 0.
                            source.SelectedIndex = -1;
                            source.SelectedIndex = 1;
                            // Handled in the preview phase, so the key reaches neither the text
                            // box nor the ComboBox's own arrow handling.
                            e.Handled = true;
                        }
                    }
                    else if (e.Key == Key.Up)
                    {
                        if (popup != null
                            && editableTextBox.IsKeyboardFocusWithin)
                        {
                            if (!isDropDownOpen
                                && source.Items.Count > 1
                                && source.ArrowKeysOpen)
                            {
                                source.IsDropDownOpen = true;
                            }

                            source.SelectedIndex = -1;
                            // Up selects the last item; example: five items give index 4, and an
                            // empty list gives -1, which leaves nothing selected.
                            source.SelectedIndex = source.Items.Count - 1;
                            e.Handled = true;
                        }
                    }
                }
            }
            else
            {
                // Forward this KeyDown event to the editable TextBox
                if (editableTextBox != null
                    && popup.IsOpen
                    && !editableTextBox.IsKeyboardFocused)
                {
                    // The selection range is saved before Focus and restored afterwards, so moving
                    // focus does not change what is selected in the text.
                    int selectionStart = editableTextBox.SelectionStart;
                    int selectionLength = editableTextBox.SelectionLength;

                    editableTextBox.Focus();
                    editableTextBox.Select(selectionStart, selectionLength);
                }
            }
        }

        #endregion WonderControl - Overridden Methods
    }

    #endregion
}
