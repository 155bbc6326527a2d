/*
 * A hint text box that runs EnterCommand with its current Text when Return is released, and
 * optionally when keyboard focus leaves. Both triggers go through ExecuteEnterCommand, which can
 * then select all the text. The first click into an unfocused box selects everything instead of
 * placing the caret. Subclasses turn that click behaviour off by overriding
 * ShouldSelectAllWhenGotFocus.
 */
using System.Windows;
using System.Windows.Input;

namespace BelreVo.SDM.WPF.Controls.General
{
    public class EnterToExecuteCommandTextBox : HintTextBox
    {
        #region Public Properties

        public static readonly DependencyProperty ShouldExecuteCommandWhenLostFocusProperty =
            DependencyProperty.Register("ShouldExecuteCommandWhenLostFocus",
                typeof(bool), typeof(EnterToExecuteCommandTextBox), new PropertyMetadata(false));

        /// <summary>
        /// Whether to execute command when text box lost focus
        /// </summary>
        public bool ShouldExecuteCommandWhenLostFocus
        {
            get { return (bool) GetValue(ShouldExecuteCommandWhenLostFocusProperty); }
            set { SetValue(ShouldExecuteCommandWhenLostFocusProperty, value); }
        }

        public static readonly DependencyProperty ShouldSelectOnExecuteProperty =
            DependencyProperty.Register("ShouldSelectOnExecute",
                typeof(bool), typeof(EnterToExecuteCommandTextBox), new PropertyMetadata(false));

        /// <summary>
        /// Whether to select the text box text on enter command.
        /// </summary>
        public bool ShouldSelectOnExecute
        {
            get { return (bool)GetValue(ShouldSelectOnExecuteProperty); }
            set { SetValue(ShouldSelectOnExecuteProperty, value); }
        }

        /// <summary>
        /// Read on every preview mouse-down. An override that returns false lets clicks position
        /// the caret normally.
        /// </summary>
        public virtual bool ShouldSelectAllWhenGotFocus
        {
            get
            {
                return true;
            }
        }

        public static readonly DependencyProperty EnterCommandProperty =
            DependencyProperty.Register("EnterCommand",
                typeof(ICommand), typeof(EnterToExecuteCommandTextBox), new PropertyMetadata(default(ICommand)));

        public ICommand EnterCommand
        {
            get { return (ICommand)GetValue(EnterCommandProperty); }
            set { SetValue(EnterCommandProperty, value); }
        }
        #endregion
        #region Overrides

        /// <summary>
        /// Runs on key release, not key press, so holding Return down executes once, when it is let
        /// go.
        /// </summary>
        protected override void OnKeyUp(KeyEventArgs e)
        {
            base.OnKeyUp(e);
            if (e.Key == Key.Return)
            {
                if (EnterCommand != null)
                {
                    ExecuteEnterCommand();
                }
            }
        }

        #endregion

        protected virtual void ExecuteEnterCommand()
        {
            if (EnterCommand != null)
            {
                // The command parameter is Text at this moment, for example "abc" after typing
                // those three letters.
                EnterCommand.Execute(Text);
            }

            if (ShouldSelectOnExecute)
            {
                SelectAll();
            }
        }

        protected override void OnLostKeyboardFocus(KeyboardFocusChangedEventArgs e)
        {
            base.OnLostKeyboardFocus(e);
            // Unlike the Return path, this calls ExecuteEnterCommand even when no EnterCommand is
            // set, so ShouldSelectOnExecute still selects all the text.
            if (ShouldExecuteCommandWhenLostFocus)
            {
                ExecuteEnterCommand();
            }
        }

        protected override void OnPreviewMouseDown(MouseButtonEventArgs e)
        {
            base.OnPreviewMouseDown(e);

            if (ShouldSelectAllWhenGotFocus && !IsKeyboardFocusWithin)
            {
                Focus();
                SelectAll();
                // Marking the event handled stops the text box's own mouse handling, which would
                // otherwise place the caret at the click and drop the selection just made.
                e.Handled = true;
            }
        }
    }
}
