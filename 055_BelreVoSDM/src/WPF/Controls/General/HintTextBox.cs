/*
 * A text box that shows a hint while it is empty and unfocused, tracked in ShouldShowHint for a
 * template to use. Gaining focus hides the hint and selects all text. Losing focus with blank
 * text, or a text change while unfocused, shows the hint again. Each text change also raises
 * PropertyChanged for "MaskedString" through the class's own INotifyPropertyChanged event,
 * alongside the normal dependency property notifications.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace BelreVo.SDM.WPF.Controls.General
{
    public class HintTextBox : TextBox, INotifyPropertyChanged
    {
        #region Public Properties

        /// <summary>
        /// The default placeholder is the literal text "Hint".
        /// </summary>
        public static readonly DependencyProperty HintProperty =
            DependencyProperty.Register("Hint"
                , typeof(string)
                , typeof(HintTextBox)
                , new PropertyMetadata("Hint")
                );

        /// <summary>
        /// Greyed out rendering when the textbox is empty and not focuses
        /// </summary>
        public string Hint
        {
            get { return (string)GetValue(HintProperty); }
            set { SetValue(HintProperty, value); }
        }

        public static readonly DependencyProperty ShouldShowHintProperty =
            DependencyProperty.Register("ShouldShowHint"
                , typeof(bool)
                , typeof(HintTextBox)
                , new PropertyMetadata(true)
                );

        public bool ShouldShowHint
        {
            get { return (bool)GetValue(ShouldShowHintProperty); }
            set { SetValue(ShouldShowHintProperty, value); }
        }

        public static readonly DependencyProperty CommentProperty =
            DependencyProperty.Register("Comment",typeof(string),typeof(HintTextBox));

        public string Comment
        {
            get { return (string)GetValue(CommentProperty); }
            set { SetValue(CommentProperty, value); }
        }

        #endregion

        #region Overrides

        protected override void OnGotKeyboardFocus(KeyboardFocusChangedEventArgs e)
        {
            base.OnGotKeyboardFocus(e);
            ShouldShowHint = false;
            // Runs on every focus gain, whether by Tab, by click or from code.
            SelectAll();
        }

        protected override void OnLostKeyboardFocus(KeyboardFocusChangedEventArgs e)
        {
            base.OnLostKeyboardFocus(e);
            // Whitespace counts as empty, so text of three spaces brings the hint back.
            if (string.IsNullOrWhiteSpace(Text))
            {
                ShouldShowHint = true;
            }
        }

        protected override void OnTextChanged(TextChangedEventArgs e)
        {
            base.OnTextChanged(e);

            // Recomputed here so that text set from code or a binding while unfocused hides or
            // shows the hint. While focus is inside, the hint stays hidden.
            ShouldShowHint = string.IsNullOrWhiteSpace(Text) && ! IsKeyboardFocusWithin;

            NotifyPropertyChanged("MaskedString");
        }

        #endregion

        #region INotifyPropertyChanged

        public event PropertyChangedEventHandler PropertyChanged;

        public void NotifyPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        #endregion
    }
}
