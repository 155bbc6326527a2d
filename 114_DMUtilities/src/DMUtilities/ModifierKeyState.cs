/*
 * Reports whether Shift, Alt or Control is down in WPF's keyboard state, treating left and right
 * keys alike, so RightCtrl alone counts as Control.
 */
using System.Windows.Input;

namespace DMUtilities
{
    public static class ModifierKeyState
    {
        public static bool IsShiftPressed()
        {
            return Keyboard.IsKeyDown(Key.LeftShift) || Keyboard.IsKeyDown(Key.RightShift) ? true : false;
        }
        public static bool IsAltPressed()
        {
            return Keyboard.IsKeyDown(Key.LeftAlt) || Keyboard.IsKeyDown(Key.RightAlt) ? true : false;
        }
        public static bool IsControlPressed()
        {
            return Keyboard.IsKeyDown(Key.LeftCtrl) || Keyboard.IsKeyDown(Key.RightCtrl) ? true : false;
        }
    }
}
