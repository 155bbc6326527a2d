/*
 * Calls the Win32 GetKeyState in user32.dll for Shift (16) or Control (17); a negative short
 * result means the key is down.
 */
using System.Runtime.InteropServices;

namespace BelreVo.Platform.Application.ICS.General
{
    public static class KeyboardUtilities
    {
        [DllImport("user32.dll")]
        public static extern short GetKeyState(Keys key);

        public enum Keys
        {
            Shift = 16,
            Control = 17        // CTRL key
        }
    }
}
