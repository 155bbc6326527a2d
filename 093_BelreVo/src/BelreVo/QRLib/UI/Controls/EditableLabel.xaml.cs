/*
 * A WPF label that turns into an edit box on double-click and writes typed text back to its
 * bindable Text property. The named elements tbLabel and tbEditBox swap visibility through the
 * bIsEditMode setter. Text flows both ways: a new Text value is copied into the box, and non-blank
 * box text is copied into Text while typing. Editing ends on loss of focus or of keyboard focus,
 * and an emptied box is then refilled with the value captured when editing began.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;


namespace BelreVo.QRLib.UI.Controls
{
    /// <summary>
    /// Interaction logic for EditableLabel.xaml
    /// </summary>
    public partial class EditableLabel : UserControl
    {
        /// <summary>
        /// Defaults to ""; its change callback keeps tbEditBox in step, so the box always opens
        /// showing the current value.
        /// </summary>
        public static readonly DependencyProperty TextProperty =
            DependencyProperty.Register("Text", typeof(string), typeof(EditableLabel),
            new FrameworkPropertyMetadata(""
                , new PropertyChangedCallback(TextChangedHandler)));

        public static readonly DependencyProperty DefaultTextProperty =
            DependencyProperty.Register("DefaultText", typeof(string), typeof(EditableLabel), new FrameworkPropertyMetadata(""));

        public static readonly DependencyProperty ToolTipProperty =
            DependencyProperty.Register("ToolTip", typeof(string), typeof(EditableLabel), new FrameworkPropertyMetadata(null));

        public static readonly DependencyProperty TextWrappingProperty =
            DependencyProperty.Register("TextWrapping", typeof(TextWrapping), typeof(EditableLabel),
                new FrameworkPropertyMetadata(TextWrapping.Wrap));

        public static readonly DependencyProperty TextAlignmentProperty =
            DependencyProperty.Register("TextAlignment", typeof(TextAlignment), typeof(EditableLabel),
                new FrameworkPropertyMetadata(TextAlignment.Center));

        public static readonly DependencyProperty EditEnabledProperty =
            DependencyProperty.Register("EditEnabled", typeof(bool), typeof(EditableLabel),
                new FrameworkPropertyMetadata(true));
        
        /// <summary>
        /// Text as it was when the current edit started; it is put back into the box if the user
        /// leaves the box empty.
        /// </summary>
        private string sInitialValue;
        private bool _bIsEditMode;

        private bool bIsEditMode
        {
            get { return _bIsEditMode; }
            set
            {
                // Hidden rather than Collapsed keeps both elements' layout space, so the control
                // does not resize when switching modes.
                tbLabel.Visibility = (!value ? Visibility.Visible : Visibility.Hidden);
                tbEditBox.Visibility = (value ? Visibility.Visible : Visibility.Hidden);
                _bIsEditMode = value;
            }
        }
        
        /// <summary>
        /// Writing the box raises tbEditBox_TextChanged, which sets Text to the value it already
        /// has. WPF raises no change for an equal value, so this does not loop.
        /// </summary>
        public static void TextChangedHandler(DependencyObject sender, DependencyPropertyChangedEventArgs e)
        { ((EditableLabel)sender).tbEditBox.Text = e.NewValue.ToString(); }

        public string Text
        {
            get { return (string)GetValue(TextProperty); }
            set { SetValue(TextProperty, value); }
        }

        public string DefaultText
        {
            get { return (string)GetValue(DefaultTextProperty); }
            set { SetValue(DefaultTextProperty, value); }
        }

        public string ToolTip
        {
            get { return (string)GetValue(ToolTipProperty); }
            set { SetValue(ToolTipProperty, value); }
        }

        public TextWrapping TextWrapping
        {
            get { return (TextWrapping)GetValue(TextWrappingProperty); }
            set { SetValue(TextWrappingProperty, value); }
        }

        public TextAlignment TextAlignment
        {
            get { return (TextAlignment)GetValue(TextAlignmentProperty); }
            set { SetValue(TextAlignmentProperty, value); }
        }

        public bool EditEnabled
        {
            get { return (bool)GetValue(EditEnabledProperty); }
            set {  SetValue(EditEnabledProperty, value); }
        }

        public EditableLabel()
        {
            InitializeComponent();
            // Starts in display mode; the setter touches named elements, so it must run after
            // InitializeComponent.
            bIsEditMode = false;
        }

        private void EditableLabel_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // Double-click toggles the mode: while editing it returns to display, and with
            // EditEnabled false the result is always display.
            bIsEditMode = EditEnabled && !bIsEditMode;
            if (bIsEditMode)
            {
                sInitialValue = Text;

                // When the label is showing the placeholder DefaultText, the box is cleared so the
                // user starts from empty. Text keeps the placeholder because blank box text is
                // never copied back.
                if (Text == DefaultText)
                    tbEditBox.Text = "";

                Keyboard.Focus(tbEditBox);
                // Marking the event handled stops the double-click from bubbling to parent
                // elements.
                e.Handled = true;
            }
        }
        private void OnEditEnd()
        {
            // For example, with Text "Sales", clearing the box and clicking away puts "Sales" back
            // in the box; Text itself never changed, because blank text was not copied.
            if (string.IsNullOrEmpty(tbEditBox.Text))
                tbEditBox.Text = sInitialValue;

            bIsEditMode = false;
        }

        /// <summary>
        /// Both focus-loss routes call OnEditEnd, and running it twice is harmless: it only refills
        /// an empty box and returns to display mode.
        /// </summary>
        private void EditableLabel_LostFocus(object sender, RoutedEventArgs e)
        {
            OnEditEnd();
        }

        private void EditableLabel_LostKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            OnEditEnd();
        }

        private void tbEditBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Whitespace-only input is not pushed, so typing can never make Text blank.
            if (!string.IsNullOrWhiteSpace(tbEditBox.Text))
                Text = tbEditBox.Text;
        }
    }
}
