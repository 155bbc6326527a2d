/*
 * Control that only stores four window commands (minimize, maximize, restore, close) and a
 * maximized flag as dependency properties, so a template or binding can wire buttons to them. The
 * class itself executes no command and reads no window state.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace BelreVo.SDM.WPF.Controls.General
{
    public class WindowStateController : Control
    {
        /// <summary>
        /// Each command property defaults to null, so a button bound to an unset command has
        /// nothing to run.
        /// </summary>
        public static readonly DependencyProperty MinimizeCommandProperty = DependencyProperty.Register(
            "MinimizeCommand", typeof (ICommand), typeof (WindowStateController), new PropertyMetadata(default(ICommand)));

        public static readonly DependencyProperty MaximizeCommandProperty = DependencyProperty.Register(
            "MaximizeCommand", typeof (ICommand), typeof (WindowStateController), new PropertyMetadata(default(ICommand)));

        public static readonly DependencyProperty RestoreCommandProperty = DependencyProperty.Register(
            "RestoreCommand", typeof (ICommand), typeof (WindowStateController), new PropertyMetadata(default(ICommand)));

        public static readonly DependencyProperty CloseCommandProperty = DependencyProperty.Register(
            "CloseCommand", typeof (ICommand), typeof (WindowStateController), new PropertyMetadata(default(ICommand)));

        /// <summary>
        /// Defaults to false and is never set by this class; the value has to come from a binding
        /// or from the caller.
        /// </summary>
        public static readonly DependencyProperty IsWindowMaximizedProperty = DependencyProperty.Register(
            "IsWindowMaximized", typeof (bool), typeof (WindowStateController), new PropertyMetadata(default(bool)));

        public ICommand MinimizeCommand
        {
            get { return (ICommand) GetValue(MinimizeCommandProperty); }
            set { SetValue(MinimizeCommandProperty, value); }
        }

        public ICommand MaximizeCommand
        {
            get { return (ICommand) GetValue(MaximizeCommandProperty); }
            set { SetValue(MaximizeCommandProperty, value); }
        }

        public ICommand RestoreCommand
        {
            get { return (ICommand) GetValue(RestoreCommandProperty); }
            set { SetValue(RestoreCommandProperty, value); }
        }

        public ICommand CloseCommand
        {
            get { return (ICommand) GetValue(CloseCommandProperty); }
            set { SetValue(CloseCommandProperty, value); }
        }

        /// <summary>
        /// Plain wrapper over GetValue and SetValue; a binding updates the dependency property
        /// directly without passing through this setter.
        /// </summary>
        public bool IsWindowMaximized
        {
            get { return (bool) GetValue(IsWindowMaximizedProperty); }
            set { SetValue(IsWindowMaximizedProperty, value); }
        }
    }
}
