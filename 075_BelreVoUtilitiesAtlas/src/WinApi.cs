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
		public static extern IntPtr FindWindowEx(IntPtr hwndParent, IntPtr hwndChildAfter, string lpszClass, IntPtr lpszWindow);

		[DllImport("user32.dll")]
		public static extern bool IsWindow(IntPtr hWnd);

		[DllImport("user32.dll")]
		public static extern bool IsWindowVisible(IntPtr hWnd);

		[DllImport("user32.dll")]
		public static extern bool BringWindowToTop(IntPtr hWnd);

		[DllImport("user32.dll")]
		public static extern IntPtr GetDesktopWindow();

		[DllImport("user32.dll")]
		public static extern IntPtr GetParent(IntPtr hWnd);

		[DllImport("user32.dll")]
		public static extern IntPtr GetDlgItem(IntPtr hDlg, int nIDDlgItem);

		[DllImport("user32.dll", CharSet = CharSet.Unicode)]
		public static extern int GetClassName(IntPtr hWnd, System.Text.StringBuilder lpClassName, int nMaxCount);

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
