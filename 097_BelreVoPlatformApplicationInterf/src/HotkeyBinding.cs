using System.Windows.Input;

namespace BelreVo.Platform.ApplicationInterface
{
    /// <summary>
    /// A key of a component's window that runs a command: the window tries its bindings before it
    /// passes a key on (WpfComponentApplication.HotkeyBindings).
    /// </summary>
    public class HotkeyBinding
    {
        public HotkeyBinding(ICommand command, KeyGesture gesture)
        {
            Command = command;
            Gesture = gesture;
        }

        public ICommand Command { get; private set; }

        public KeyGesture Gesture { get; private set; }

        /// <summary>
        /// Runs the command when the key and modifiers are the binding's and the command can run.
        /// </summary>
        public bool TryExecute(Key key, ModifierKeys modifiers)
        {
            if (key != Gesture.Key || modifiers != Gesture.Modifiers || !Command.CanExecute(null))
                return false;
            Command.Execute(null);
            return true;
        }
    }
}
