/*
 * Gathers the user32 entry points and constants for installing and removing a low-level keyboard
 * hook, reading key and keyboard state, turning a key into characters and bringing a window to the
 * front, along with the layout of the record the hook receives for each key.
 */
using System;
using System.Runtime.InteropServices;

namespace BelreVo.SDM.Lib.Models
{
    /// <summary>
    /// The Windows functions and constants the manager calls: its low-level keyboard hook, window
    /// activation and the browser host's command group.
    /// </summary>
    public static class Import
    {
        /// <summary>
        /// The hook type to pass as SetWindowsHookEx's idHook. The two key-down message values
        /// arrive as wParam in the hook procedure.
        /// </summary>
        public const int LowLevelKeyHookId = 13;
        public const int WmKeyDown = 0x0100;
        public const int WmSystemKeyDown = 0x0104;
        public const int VkeyShift = 0x10;
        public const int VkeyCapsLock = 0x14;
        public const int VkeyLWin = 0x5B;
        public const int VkeyRWin = 0x5C;

        /// <summary>The browser host's command group (CGID_DocHostCommandHandler).</summary>
        public static readonly Guid ClsidCgidDocHostCommandHandler = new Guid("f38bc242-b950-11d1-8918-00c04fc2c836");

        /// <summary>
        /// The delegate passed to SetWindowsHookEx must stay referenced for as long as the hook is
        /// installed. Once it is garbage-collected, the native callback points at freed code.
        /// </summary>
        public delegate int HookProc(int nCode, IntPtr wParam, IntPtr lParam);

        /// <summary>
        /// SetLastError lets Marshal.GetLastWin32Error report why installing or removing the hook
        /// failed. A zero handle means installation failed.
        /// </summary>
        [DllImport("user32.dll", SetLastError = true)]
        public static extern IntPtr SetWindowsHookEx(int idHook, HookProc lpfn, IntPtr hMod, uint dwThreadId);

        [DllImport("user32.dll", SetLastError = true)]
        public static extern bool UnhookWindowsHookEx(IntPtr hhk);

        [DllImport("user32.dll")]
        public static extern int CallNextHookEx(IntPtr hhk, int nCode, IntPtr wParam, IntPtr lParam);

        [DllImport("user32.dll")]
        public static extern short GetKeyState(int nVirtKey);

        /// <summary>
        /// lpKeyState must hold 256 bytes, one per virtual key, and the same array is what ToAscii
        /// reads. ToAscii returns the number of characters it wrote to lpChar.
        /// </summary>
        [DllImport("user32.dll")]
        public static extern bool GetKeyboardState(byte[] lpKeyState);

        [DllImport("user32.dll")]
        public static extern int ToAscii(int uVirtKey, int uScanCode, byte[] lpKeyState, byte[] lpChar, int uFlags);

        [DllImport("user32.dll")]
        public static extern bool SetForegroundWindow(IntPtr hWnd);

        [DllImport("user32.dll")]
        public static extern bool IsIconic(IntPtr hWnd);

        [DllImport("user32.dll")]
        public static extern bool ShowWindowAsync(IntPtr hWnd, int nCmdShow);
    }

    /// <summary>What the low-level keyboard hook hands over for a key.</summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct KeyboardHookStruct
    {
        /// <summary>
        /// The sequential layout, with fields in this order, matches the native record that lParam
        /// points to, so Marshal.PtrToStructure can read it. Reordering the fields breaks that
        /// read.
        /// </summary>
        public int VirtualKeyCode;
        public int ScanCode;
        public int Flags;
        public int Time;
        public IntPtr ExtraInfo;
    }
}
