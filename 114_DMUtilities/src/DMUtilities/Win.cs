/*
 * Declares the Windows functions, structures and constants used to read and send keys, hook the
 * keyboard, find and enable windows, reach a window's object model, read locales and registry
 * roots, convert variants and list network resources. PathIsURL and PathIsUNC are worked out in
 * managed code, and the FindWindow and GetWindowThreadProcessId overloads wrap their native forms.
 * Keys are sent by filling INPUT records for SendInput; hooks go through SetWindowsHookEx,
 * CallNextHookEx and UnhookWindowsHookEx in that order; network lists go through WNetOpenEnum,
 * WNetEnumResource and WNetCloseEnum.
 */
using System;
using System.Runtime.InteropServices;

namespace DMUtilities
{
    /// <summary>
    /// The Windows functions and structures that keyboard input and window enumeration call.
    /// </summary>
    public static class Win
    {
        /// <summary>
        /// With a null name this gives the handle of the program's own executable; the handle is
        /// not counted, so it is never freed.
        /// </summary>
        [DllImport("kernel32.dll", CharSet = CharSet.Unicode)]
        public static extern IntPtr GetModuleHandle(string lpModuleName);

        /// <summary>
        /// Answers the focused window only when it belongs to the calling thread's message queue,
        /// otherwise zero.
        /// </summary>
        [DllImport("user32.dll", EntryPoint = "GetFocus")]
        public static extern IntPtr GetFocusHandle();

        /// <summary>
        /// Return true to go on to the next window, false to stop; lParam comes back by reference,
        /// so a callback can store a found handle in it.
        /// </summary>
        public delegate bool EnumWindowCallback(IntPtr hWnd, ref IntPtr lParam);

        public enum InputType
        {
            INPUT_MOUSE = 0,
            INPUT_KEYBOARD = 1,
            INPUT_HARDWARE = 2
        }

        [Flags]
        public enum EventFlags
        {
            KEYEVENTF_EXTENDEDKEY = 0x0001,
            KEYEVENTF_KEYUP = 0x0002,
            KEYEVENTF_UNICODE = 0x0004,
            KEYEVENTF_SCANCODE = 0x0008
        }

        /// <summary>
        /// With KEYEVENTF_UNICODE, wScan holds the UTF-16 character and wVk is 0; otherwise wVk
        /// names the key, e.g. VK_NUMLOCK.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct KEYBDINPUT
        {
            public short wVk;
            public short wScan;
            public int dwFlags;
            public int time;
            public IntPtr dwExtraInfo;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct MOUSEINPUT
        {
            public int dx;
            public int dy;
            public int mouseData;
            public int dwFlags;
            public int time;
            public IntPtr dwExtraInfo;
        }

        /// <summary>
        /// Both members start at offset 0, so the union is as large as MOUSEINPUT, the larger one,
        /// and INPUT's size depends on it.
        /// </summary>
        [StructLayout(LayoutKind.Explicit)]
        public struct INPUTUNION
        {
            [FieldOffset(0)] public MOUSEINPUT mi;
            [FieldOffset(0)] public KEYBDINPUT ki;
        }

        /// <summary>
        /// type picks which member Windows reads: INPUT_KEYBOARD for ki, INPUT_MOUSE for mi.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct INPUT
        {
            public int type;
            public INPUTUNION inputUnion;
        }

        /// <summary>
        /// The low bit is the toggle (1 while NumLock is on); the high bit is set while the key is
        /// down, which makes the short negative.
        /// </summary>
        [DllImport("user32.dll")]
        public static extern short GetKeyState(int nVirtKey);

        /// <summary>
        /// cbSize must be Marshal.SizeOf of INPUT: 40 in a 64-bit process (4 for type, 4 padding,
        /// 32 for the union), 28 in a 32-bit one. A key press takes two records, the second with
        /// KEYEVENTF_KEYUP; without it the key stays down.
        /// </summary>
        [DllImport("user32.dll", SetLastError = true)]
        public static extern uint SendInput(uint nInputs, INPUT[] pInputs, int cbSize);

        [DllImport("user32.dll", SetLastError = true)]
        public static extern bool BlockInput(bool fBlockIt);

        /// <summary>
        /// Children of children are enumerated too; the delegate must stay referenced until the
        /// call returns.
        /// </summary>
        [DllImport("user32.dll")]
        public static extern bool EnumChildWindows(IntPtr hWndParent, EnumWindowCallback lpEnumFunc, ref IntPtr lParam);

        public const int GWL_HWNDPARENT = -8;
        /// <summary>
        /// Passed to AccessibleObjectFromWindow, this asks for the window's native object model.
        /// </summary>
        public const uint OBJID_NATIVEOM = 0xFFFFFFF0;

        [StructLayout(LayoutKind.Sequential)]
        public struct RECT
        {
            public int Left;
            public int Top;
            public int Right;
            public int Bottom;
        }

        /// <summary>
        /// Enumerates only top-level windows; with GetCurrentThreadId, those of the calling thread.
        /// </summary>
        [DllImport("user32.dll")]
        public static extern bool EnumThreadWindows(int dwThreadId, EnumWindowCallback lpfn, ref IntPtr lParam);

        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        public static extern IntPtr FindWindow(string lpClassName, string lpWindowName);

        /// <summary>The top window of a class, whatever its title.</summary>
        public static IntPtr FindWindow(string lpClassName) => FindWindow(lpClassName, null);

        /// <summary>A hook procedure (keyboard hook: the key's virtual code and its flags).</summary>
        public delegate int HookProc(int nCode, IntPtr wParam, IntPtr lParam);

        /// <summary>The hook code of a message the hook procedure acts on.</summary>
        public const int HC_ACTION = 0;

        /// <summary>
        /// The HookProc must stay referenced while the hook is set, since Windows keeps only a
        /// pointer to it.
        /// </summary>
        [DllImport("user32.dll")]
        public static extern IntPtr SetWindowsHookEx(int idHook, HookProc lpfn, IntPtr hMod, int dwThreadId);

        [DllImport("user32.dll")]
        public static extern bool UnhookWindowsHookEx(IntPtr hhk);

        /// <summary>
        /// A hook procedure passes every message with nCode below 0 on here unprocessed.
        /// </summary>
        [DllImport("user32.dll")]
        public static extern int CallNextHookEx(IntPtr hhk, int nCode, IntPtr wParam, IntPtr lParam);

        [DllImport("user32.dll")]
        public static extern bool PostMessage(int hWnd, int Msg, int wParam, int lParam);

        [DllImport("user32.dll")]
        public static extern bool IsChild(IntPtr hWndParent, IntPtr hWnd);

        /// <summary>
        /// Zero for hwndChildAfter starts at the first child; passing the last result finds the
        /// next match.
        /// </summary>
        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        public static extern IntPtr FindWindowEx(IntPtr hwndParent, IntPtr hwndChildAfter, string lpszClass, string lpszWindow);

        /// <summary>
        /// nMaxCount is the builder's capacity; longer names are cut, and 0 means failure.
        /// </summary>
        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        public static extern int GetClassName(IntPtr hWnd, System.Text.StringBuilder lpClassName, int nMaxCount);

        [DllImport("user32.dll")]
        public static extern IntPtr GetParent(IntPtr hWnd);

        [DllImport("user32.dll")]
        public static extern IntPtr GetForegroundWindow();

        [DllImport("user32.dll")]
        public static extern bool SetForegroundWindow(IntPtr hWnd);

        [DllImport("user32.dll")]
        public static extern bool IsWindowVisible(IntPtr hWnd);

        [DllImport("user32.dll")]
        public static extern bool IsWindowEnabled(IntPtr hWnd);

        [DllImport("user32.dll")]
        public static extern bool IsWindow(IntPtr hWnd);

        [DllImport("kernel32.dll")]
        public static extern int GetCurrentThreadId();

        /// <summary>
        /// Returns true when the window was disabled before the call, not whether the call worked.
        /// </summary>
        [DllImport("user32.dll")]
        public static extern bool EnableWindow(IntPtr hWnd, bool bEnable);

        /// <summary>
        /// HandleRef keeps the window's owning object alive until the call returns.
        /// </summary>
        [DllImport("user32.dll")]
        public static extern bool GetWindowRect(HandleRef hWnd, out RECT lpRect);

        [DllImport("user32.dll", EntryPoint = "GetWindowLongPtrW")]
        public static extern IntPtr GetWindowLongPtr(IntPtr hWnd, int nIndex);

        [DllImport("user32.dll", EntryPoint = "SetWindowLongPtrW")]
        public static extern IntPtr SetWindowLongPtr(IntPtr hWnd, int nIndex, IntPtr dwNewLong);

        [DllImport("user32.dll")]
        private static extern uint GetWindowThreadProcessId(IntPtr hWnd, out uint lpdwProcessId);

        /// <summary>The id of the process that made the window.</summary>
        public static uint GetWindowThreadProcessId(IntPtr hWnd)
        {
            // The thread id that the native call returns is dropped; only the process id is kept.
            GetWindowThreadProcessId(hWnd, out uint processId);
            return processId;
        }

        /// <summary>
        /// Returns an HRESULT, 0 on success; riid names the interface wanted.
        /// </summary>
        [DllImport("oleacc.dll")]
        public static extern int AccessibleObjectFromWindow(IntPtr hwnd, uint dwObjectID, ref Guid riid, [MarshalAs(UnmanagedType.IDispatch)] ref object ppvObject);

        // The registry roots and the results of the Windows calls that 030's registry, locale
        // and window helpers name.
        public static readonly IntPtr HKEY_CLASSES_ROOT = new IntPtr(unchecked((int)0x80000000));
        /// <summary>
        /// Each unchecked cast yields a negative int, so in a 64-bit process the IntPtr is
        /// sign-extended, as Windows defines these roots.
        /// </summary>
        public static readonly IntPtr HKEY_CURRENT_USER = new IntPtr(unchecked((int)0x80000001));
        public static readonly IntPtr HKEY_LOCAL_MACHINE = new IntPtr(unchecked((int)0x80000002));
        public static readonly IntPtr HKEY_USERS = new IntPtr(unchecked((int)0x80000003));
        public static readonly IntPtr HKEY_CURRENT_CONFIG = new IntPtr(unchecked((int)0x80000005));
        public const int GWL_STYLE = -16;
        /// <summary>
        /// Written unchecked because each hex value is above int.MaxValue.
        /// </summary>
        public const int E_INVALIDARG = unchecked((int)0x80070057);
        public const int E_OUTOFMEMORY = unchecked((int)0x8007000E);
        public const int DISP_E_BADVARTYPE = unchecked((int)0x80020008);
        public const int DISP_E_OVERFLOW = unchecked((int)0x8002000A);
        public const int DISP_E_TYPEMISMATCH = unchecked((int)0x80020005);

        /// <summary>True for a path that names a URL scheme, e.g. "https://host/a.xlsx" (shlwapi's PathIsURL).</summary>
        public static bool PathIsURL(string pszPath) =>
            Uri.TryCreate(pszPath, UriKind.Absolute, out var uri) && !uri.IsFile;

        /// <summary>True for a UNC path, "\\server\share..." (shlwapi's PathIsUNC).</summary>
        public static bool PathIsUNC(string pszPath) =>
            pszPath != null && pszPath.StartsWith(@"\\") && !pszPath.StartsWith(@"\\?\");

        /// <summary>
        /// Passing 0 unlocks; only one window can be locked at a time.
        /// </summary>
        [DllImport("user32.dll")]
        public static extern int LockWindowUpdate(int hWndLock);

        [DllImport("user32.dll")]
        public static extern int GetDesktopWindow();

        [DllImport("user32.dll")]
        public static extern int GetWindow(int hWnd, int wCmd);

        [DllImport("user32.dll")]
        public static extern bool SystemParametersInfo(int uiAction, int uiParam, ref RECT pvParam, int fWinIni);

        /// <summary>
        /// Returns the characters written including the closing null, 0 on failure.
        /// </summary>
        [DllImport("kernel32.dll", CharSet = CharSet.Unicode)]
        public static extern int GetUserDefaultLocaleName(System.Text.StringBuilder lpLocaleName, int cchLocaleName);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode)]
        public static extern int GetLocaleInfoEx(string lpLocaleName, int LCType, System.Text.StringBuilder lpLCData, int cchData);

        /// <summary>
        /// The objects marshal as VARIANTs; failure comes back as an HRESULT such as
        /// DISP_E_TYPEMISMATCH or DISP_E_OVERFLOW.
        /// </summary>
        [DllImport("oleaut32.dll")]
        public static extern int VariantChangeTypeEx(ref object pvargDest, ref object pvarSrc, int lcid, int wFlags, short vt);

        public enum RESOURCE_SCOPE { CONNECTED = 1, GLOBALNET = 2, REMEMBERED = 3 }
        public enum RESOURCE_TYPE { ANY = 0, DISK = 1, PRINT = 2 }
        public enum RESOURCE_USAGE { UNKNOWN = 0, CONNECTABLE = 1, CONTAINER = 2 }

        /// <summary>
        /// Matches what WNetEnumResource writes: the strings point to text stored later in the same
        /// buffer, so entries are read with Marshal.PtrToStructure.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct NETRESOURCE
        {
            public RESOURCE_SCOPE dwScope;
            public RESOURCE_TYPE dwType;
            public int dwDisplayType;
            public RESOURCE_USAGE dwUsage;
            public string lpLocalName;
            public string lpRemoteName;
            public string lpComment;
            public string lpProvider;
        }

        /// <summary>
        /// IntPtr.Zero for lpNetResource starts at the network's root; the handle must be closed
        /// with WNetCloseEnum.
        /// </summary>
        [DllImport("mpr.dll", CharSet = CharSet.Unicode)]
        public static extern int WNetOpenEnum(RESOURCE_SCOPE dwScope, RESOURCE_TYPE dwType, RESOURCE_USAGE dwUsage, IntPtr lpNetResource, out IntPtr lphEnum);

        /// <summary>
        /// lpcCount goes in as the most entries wanted (-1 for as many as fit) and comes back as
        /// the number written.
        /// </summary>
        [DllImport("mpr.dll", CharSet = CharSet.Unicode)]
        public static extern int WNetEnumResource(IntPtr hEnum, ref int lpcCount, IntPtr lpBuffer, ref int lpBufferSize);

        [DllImport("mpr.dll")]
        public static extern int WNetCloseEnum(IntPtr hEnum);

        /// <summary>The last Windows error of the calling thread, as the error lines log it.</summary>
        public static string WinApiErrorInfo => "Windows error " + Marshal.GetLastWin32Error();
    }
}
