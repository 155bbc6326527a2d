using System;
using System.Windows.Input;

namespace BelreVo.Platform.ApplicationInterface
{
    /// <summary>
    /// A key of a component's window that runs a command: the window tries its bindings before it
    /// passes a key on (WpfComponentApplication.HotkeyBindings).
    /// </summary>
    public class HotkeyBinding
    {
        /// <summary>
        /// A binding made in markup: it raises Fired instead of running a command.
        /// </summary>
        public HotkeyBinding()
        {
        }

        public HotkeyBinding(ICommand command, KeyGesture gesture)
        {
            Command = command;
            Gesture = gesture;
        }

        public ICommand Command { get; private set; }

        public KeyGesture Gesture { get; set; }

        /// <summary>
        /// Raised when the binding's key runs it.
        /// </summary>
        public event EventHandler Fired;

        /// <summary>
        /// Runs the command when the key and modifiers are the binding's and the command can run.
        /// </summary>
        public bool TryExecute(Key key, ModifierKeys modifiers)
        {
            if (Gesture == null || key != Gesture.Key || modifiers != Gesture.Modifiers || (Command != null && !Command.CanExecute(null)))
                return false;
            Command?.Execute(null);
            Fired?.Invoke(this, EventArgs.Empty);
            return true;
        }
    }
}
