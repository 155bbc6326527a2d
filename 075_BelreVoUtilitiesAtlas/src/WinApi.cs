using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Interop;

namespace BelreVo.Utilities.Atlas
{
	/// <summary>
	/// SetWindowPos's flags, as the docking container passes them.
	/// </summary>
	public static class SWP
	{
		public const uint NOSIZE = 0x0001;
		public const uint NOMOVE = 0x0002;
		public const uint NOZORDER = 0x0004;
		public const uint NOACTIVATE = 0x0010;
	}

	/// <summary>
	/// The Windows functions the utilities call, and the process checks built on them.
	/// </summary>
	public static class WinApi
	{
		[DllImport("user32.dll", SetLastError = true)]
		public static extern bool AllowSetForegroundWindow(int dwProcessId);

		[DllImport("user32.dll")]
		public static extern IntPtr GetFocus();

		[DllImport("user32.dll")]
		public static extern IntPtr SetFocus(IntPtr hWnd);

		[DllImport("user32.dll")]
		public static extern IntPtr GetForegroundWindow();

		[DllImport("user32.dll")]
		public static extern bool IsWindowEnabled(IntPtr hWnd);

		[DllImport("user32.dll", SetLastError = true)]
		public static extern uint GetWindowThreadProcessId(IntPtr hWnd, out uint lpdwProcessId);

		[DllImport("user32.dll")]
		public static extern bool SetForegroundWindow(IntPtr hWnd);

		/// <summary>
		/// Makes the native window (an Office window) the owner of the WPF window; zero clears it.
		/// </summary>
		public static void SetWindowOwner(Window window, IntPtr owner)
		{
			new WindowInteropHelper(window).Owner = owner;
		}

		/// <summary>
		/// Closing handler of a WPF window that has a Win32 owner: brings the owner to the front, so
		/// the caller's window gets the focus back when the window goes.
		/// </summary>
		public static void SetOwnerAsForegroundOnClosing(object sender, CancelEventArgs e)
		{
			var owner = new WindowInteropHelper((Window)sender).Owner;
			if (owner != IntPtr.Zero)
			{
				SetForegroundWindow(owner);
			}
		}

		/// <summary>
		/// Virtual-key codes of the keys the callers test.
		/// </summary>
		public enum VirtualKeyCodes
		{
			VK_BACK = 0x08,
			VK_RETURN = 0x0D,
			VK_SHIFT = 0x10,
			VK_CONTROL = 0x11,
			VK_CAPITAL = 0x14,
			VK_ESCAPE = 0x1B,
			VK_LEFT = 0x25,
			VK_UP = 0x26,
			VK_RIGHT = 0x27,
			VK_DELETE = 0x2E,
			VK_DIVIDE = 0x6F,
			VK_F4 = 0x73,
			VK_OEM_1 = 0xBA,
			VK_OEM_3 = 0xC0
		}

		[DllImport("user32.dll", CharSet = CharSet.Unicode)]
		public static extern IntPtr FindWindow(string lpClassName, string lpWindowName);

		[DllImport("user32.dll", CharSet = CharSet.Unicode)]
		public static extern IntPtr FindWindowEx(IntPtr hwndParent, IntPtr hwndChildAfter, string lpszClass, string lpszWindow);

		[DllImport("user32.dll", CharSet = CharSet.Unicode)]
		public static extern IntPtr FindWindowEx(this IntPtr hwndParent, IntPtr hwndChildAfter, string lpszClass, IntPtr lpszWindow);

		[DllImport("user32.dll")]
		public static extern bool IsWindow(IntPtr hWnd);

		[DllImport("user32.dll")]
		public static extern bool IsWindowVisible(this IntPtr hWnd);

		/// <summary>
		/// Frees an icon made from a bitmap's handle (Bitmap.GetHicon), once the Icon copied from it is made.
		/// </summary>
		[DllImport("user32.dll")]
		public static extern bool DestroyIcon(IntPtr hIcon);

		[DllImport("user32.dll")]
		public static extern bool BringWindowToTop(IntPtr hWnd);

		[DllImport("user32.dll")]
		public static extern IntPtr GetLastActivePopup(IntPtr hWnd);

		public delegate bool EnumWindowsProc(IntPtr hWnd, IntPtr lParam);

		[DllImport("user32.dll")]
		public static extern bool EnumWindows(EnumWindowsProc lpEnumFunc, IntPtr lParam);

		/// <summary>
		/// Brings the top-level window with the caption, if there is one, to the front.
		/// </summary>
		public static void BringWindowToFront(string caption)
		{
			var hwnd = FindWindow(null, caption);
			if (hwnd != IntPtr.Zero)
			{
				BringWindowToTop(hwnd);
				SetForegroundWindow(hwnd);
			}
		}

		/// <summary>
		/// The system's ANSI code page, as kernel32's GetACP gives it: that of the installed culture.
		/// </summary>
		public static uint GetACP()
		{
			return (uint)System.Globalization.CultureInfo.InstalledUICulture.TextInfo.ANSICodePage;
		}

		[DllImport("user32.dll")]
		public static extern IntPtr GetDesktopWindow();

		[DllImport("user32.dll")]
		public static extern IntPtr GetParent(IntPtr hWnd);

		[DllImport("user32.dll")]
		public static extern IntPtr GetDlgItem(IntPtr hDlg, int nIDDlgItem);

		[DllImport("user32.dll", CharSet = CharSet.Unicode)]
		public static extern int GetClassName(this IntPtr hWnd, System.Text.StringBuilder lpClassName, int nMaxCount);

		[DllImport("user32.dll", EntryPoint = "GetWindowLongPtrW")]
		public static extern IntPtr GetWindowLongPtr(IntPtr hWnd, int nIndex);

		[DllImport("user32.dll")]
		public static extern short GetKeyState(VirtualKeyCodes nVirtKey);

		[DllImport("user32.dll")]
		public static extern short GetAsyncKeyState(int vKey);

		[DllImport("user32.dll")]
		public static extern bool PostMessage(IntPtr hWnd, uint Msg, IntPtr wParam, IntPtr lParam);

		[DllImport("oleacc.dll")]
		public static extern int AccessibleObjectFromWindow(IntPtr hwnd, uint dwObjectID, ref Guid riid, [MarshalAs(UnmanagedType.IDispatch)] ref object ppvObject);

		// Windows' window placement, styles and messages, as the task pane docks, pops out and
		// highlights its windows.

		public const int GWL_STYLE = -16;
		public const int GWL_HWNDPARENT = -8;
		public static readonly IntPtr HWND_TOP = IntPtr.Zero;
		public const int ASFW_ANY = -1;

		public const int WM_CREATE = 0x0001;
		public const int WM_DESTROY = 0x0002;
		public const int WM_ENABLE = 0x000A;
		public const int WM_PAINT = 0x000F;
		public const int WM_WINDOWPOSCHANGING = 0x0046;
		public const int WM_WINDOWPOSCHANGED = 0x0047;
		public const int WM_TIMER = 0x0113;
		public const int WM_LBUTTONDOWN = 0x0201;
		public const int WM_PARENTNOTIFY = 0x0210;
		public const int WM_USER = 0x0400;
		public const int WA_ACTIVE = 1;
		public const int WA_CLICKACTIVE = 2;
		public const uint SWP_SHOWWINDOW = 0x0040;
		public const uint SWP_HIDEWINDOW = 0x0080;

		[Flags]
		public enum SetWindowPosFlags : uint
		{
			SWP_NOSIZE = 0x0001,
			SWP_NOMOVE = 0x0002,
			SWP_NOZORDER = 0x0004,
			SWP_NOACTIVATE = 0x0010,
		}

		[Flags]
		public enum WindowPosFlags : uint
		{
			DoNotChangeSize = 0x0001,
			DoNotChangePosition = 0x0002,
			DoNotActivate = 0x0010,
			ShowWindow = 0x0040,
			HideWindow = 0x0080,
		}

		public enum ShowWindowCmd
		{
			SW_HIDE = 0,
			Hide = SW_HIDE,
			SW_SHOWNOACTIVATE = 4,
			ShowNoActivate = SW_SHOWNOACTIVATE,
			SW_RESTORE = 9,
		}

		[Flags]
		public enum RedrawWindowFlags : uint
		{
			RDW_INVALIDATE = 0x0001,
			Invalidate = RDW_INVALIDATE,
			RDW_ALLCHILDREN = 0x0080,
			AllChildren = RDW_ALLCHILDREN,
		}

		[Flags]
		public enum WindowStyles : uint
		{
			WS_CHILD = 0x40000000,
			WS_POPUP = 0x80000000,
		}

		[Flags]
		public enum WindowStylesEx : uint
		{
			WS_EX_LEFT = 0x00000000,
			WS_EX_TRANSPARENT = 0x00000020,
			WS_EX_TOOLWINDOW = 0x00000080,
			WS_EX_LAYERED = 0x00080000,
			WS_EX_NOACTIVATE = 0x08000000,
		}

		[Flags]
		public enum LayeredWindowAttributes : uint
		{
			LWA_COLORKEY = 0x1,
			LWA_ALPHA = 0x2,
		}

		public enum LayeredWindowMode : uint
		{
			LWA_ALPHA = 0x2,
		}

		[StructLayout(LayoutKind.Sequential)]
		public struct RECT
		{
			public int Left;
			public int Top;
			public int Right;
			public int Bottom;

			public int Width => Right - Left;
			public int Height => Bottom - Top;

			/// <summary>Whether the point lies inside: the left and top edges are in, the right and bottom out.</summary>
			public bool ContainsPoint(System.Drawing.Point point)
			{
				return point.X >= Left && point.X < Right && point.Y >= Top && point.Y < Bottom;
			}

			public static implicit operator System.Drawing.Rectangle(RECT rect)
			{
				return System.Drawing.Rectangle.FromLTRB(rect.Left, rect.Top, rect.Right, rect.Bottom);
			}
		}

		[StructLayout(LayoutKind.Sequential)]
		public struct WindowPos
		{
			public IntPtr hwnd;
			public IntPtr hwndInsertAfter;
			public int x;
			public int y;
			public int cx;
			public int cy;
			public uint flags;
		}

		/// <summary>
		/// A colour as Windows keeps it: 0x00BBGGRR.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public struct COLORREF
		{
			public uint dwValue;

			public COLORREF(System.Drawing.Color color)
			{
				dwValue = color.R | ((uint)color.G << 8) | ((uint)color.B << 16);
			}
		}

		[DllImport("user32.dll", SetLastError = true)]
		public static extern bool GetWindowRect(IntPtr hWnd, ref RECT lpRect);

		/// <summary>
		/// The window's bounds on the screen.
		/// </summary>
		public static RECT GetWindowRect(this IntPtr hWnd)
		{
			var rect = new RECT();
			GetWindowRect(hWnd, ref rect);
			return rect;
		}

		[DllImport("user32.dll", EntryPoint = "GetClientRect")]
		private static extern bool GetClientRectNative(IntPtr hWnd, ref RECT lpRect);

		public static RECT GetClientRect(IntPtr hWnd)
		{
			var rect = new RECT();
			GetClientRectNative(hWnd, ref rect);
			return rect;
		}

		[DllImport("user32.dll")]
		public static extern bool ScreenToClient(IntPtr hWnd, ref System.Drawing.Point lpPoint);

		/// <summary>
		/// Both corners of a rectangle in screen coordinates, made client coordinates of the window.
		/// </summary>
		public static void ScreenToClient(IntPtr hWnd, ref RECT rect)
		{
			var topLeft = new System.Drawing.Point(rect.Left, rect.Top);
			var bottomRight = new System.Drawing.Point(rect.Right, rect.Bottom);
			ScreenToClient(hWnd, ref topLeft);
			ScreenToClient(hWnd, ref bottomRight);
			rect = new RECT { Left = topLeft.X, Top = topLeft.Y, Right = bottomRight.X, Bottom = bottomRight.Y };
		}

		[DllImport("user32.dll")]
		public static extern bool ClientToScreen(this IntPtr hWnd, ref System.Drawing.Point lpPoint);

		[DllImport("user32.dll")]
		public static extern bool ShowWindow(IntPtr hWnd, ShowWindowCmd nCmdShow);

		[DllImport("user32.dll", SetLastError = true)]
		public static extern bool SetWindowPos(this IntPtr hWnd, IntPtr hWndInsertAfter, int X, int Y, int cx, int cy, uint uFlags);

		[DllImport("user32.dll", EntryPoint = "SetWindowLongPtrW")]
		public static extern IntPtr SetWindowLongPtr(HandleRef hWnd, int nIndex, IntPtr dwNewLong);

		[DllImport("user32.dll")]
		public static extern bool RedrawWindow(IntPtr hWnd, IntPtr lprcUpdate, IntPtr hrgnUpdate, RedrawWindowFlags flags);

		[DllImport("user32.dll", SetLastError = true)]
		public static extern bool MoveWindow(this IntPtr hWnd, int X, int Y, int nWidth, int nHeight, bool bRepaint);

		[DllImport("user32.dll")]
		public static extern bool SetLayeredWindowAttributes(IntPtr hwnd, uint crKey, byte bAlpha, uint dwFlags);

		[DllImport("user32.dll")]
		public static extern int GetScrollPos(IntPtr hWnd, System.Windows.Forms.Orientation nBar);

		[DllImport("user32.dll")]
		public static extern IntPtr SetTimer(IntPtr hWnd, IntPtr nIDEvent, uint uElapse, IntPtr lpTimerFunc);

		[DllImport("user32.dll", SetLastError = true)]
		public static extern IntPtr SetParent(IntPtr hWndChild, IntPtr hWndNewParent);

		[DllImport("user32.dll")]
		public static extern bool IsIconic(IntPtr hWnd);

		[DllImport("user32.dll", CharSet = CharSet.Unicode)]
		private static extern int GetWindowText(IntPtr hWnd, System.Text.StringBuilder lpString, int nMaxCount);

		[DllImport("user32.dll", CharSet = CharSet.Unicode)]
		private static extern int GetWindowTextLength(IntPtr hWnd);

		/// <summary>
		/// The window's caption.
		/// </summary>
		public static string GetWindowTitle(IntPtr hWnd)
		{
			var title = new System.Text.StringBuilder(GetWindowTextLength(hWnd) + 1);
			GetWindowText(hWnd, title, title.Capacity);
			return title.ToString();
		}

		/// <summary>
		/// Whether the rectangle lies wholly on one of the screens.
		/// </summary>
		public static bool IsRectangleWithinScreenBounds(System.Drawing.Rectangle rectangle)
		{
			foreach (var screen in System.Windows.Forms.Screen.AllScreens)
			{
				if (screen.Bounds.Contains(rectangle))
				{
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Whether a process of the given executable name ("name.exe") runs on this machine.
		/// </summary>
		public static bool IsProcessRunning(string executableName)
		{
			var processes = Process.GetProcessesByName(Path.GetFileNameWithoutExtension(executableName));
			foreach (var process in processes)
			{
				process.Dispose();
			}
			return processes.Length > 0;
		}
	}
}
