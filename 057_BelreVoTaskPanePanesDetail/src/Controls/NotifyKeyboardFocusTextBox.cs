using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace BelreVo.TaskPane.Panes.Detail.Controls
{
    /// <summary>
    /// Allows exposure of whether this control has keyboard focus to the outer context (i.e. if
    /// this textbox is used inside of a datagrid, this will expose whether the textbox is focused
    /// inside the datagrid).
    /// </summary>
    public class NotifyKeyboardFocusTextBox : TextBox
    {
        /// <summary>
        /// Exposes keyboard focus to outer context via IsKeyboardFocusWithin
        /// </summary>
        public static readonly DependencyProperty ExposedIsKeyBoardFocusWithinProperty =
            DependencyProperty.Register(
                "ExposedIsKeyBoardFocusWithin",
                typeof(bool),
                typeof(NotifyKeyboardFocusTextBox),
                new PropertyMetadata(false));

        /// <summary>
        /// Mirrors IsKeyboardFocusWithin, which is read-only, so it can be used as a binding source
        /// or target from outside.
        /// </summary>
        public bool ExposedIsKeyBoardFocusWithin
        {
            get { return (bool)this.GetValue(ExposedIsKeyBoardFocusWithinProperty); }
            set { this.SetValue(ExposedIsKeyBoardFocusWithinProperty, value); }
        }

        /// <summary>
        /// Command run with the current text each time keyboard focus leaves the text box; null
        /// disables it.
        /// </summary>
        public static readonly DependencyProperty LostFocusCommandProperty =
            DependencyProperty.Register(
                "LostFocusCommand",
                typeof(ICommand),
                typeof(NotifyKeyboardFocusTextBox),
                new PropertyMetadata(null));

        public ICommand LostFocusCommand
        {
            get { return (ICommand)this.GetValue(LostFocusCommandProperty); }
            set { this.SetValue(LostFocusCommandProperty, value); }
        }

        /// <summary>
        /// When a property of this control is changed, check if it was the keyboard focus property change. If so, notify the parent controls that the keyboard focus has changed.
        /// </summary>
        protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            // The base call runs first so WPF's own handling of the change is done before the
            // mirror is updated.
            base.OnPropertyChanged(e);

            if (e.Property == UIElement.IsKeyboardFocusWithinProperty)
            {
                // This runs on every change in either direction, so the exposed value never lags
                // the real focus state.
                this.ExposedIsKeyBoardFocusWithin = this.IsKeyboardFocusWithin;

                // Fires only when focus is lost, never when it is gained, and passes the text as
                // it is at that moment.
                if (!this.IsKeyboardFocusWithin && this.LostFocusCommand != null)
                {
                    this.LostFocusCommand.Execute(this.Text);
                }
            }
        }
    }
}
