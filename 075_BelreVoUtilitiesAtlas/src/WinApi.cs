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
