using System;
using System.Collections.Generic;
using System.Linq;

namespace EvtaTra.MessageHandlers
{
	/// <summary>
	/// A window message hook that swallows the accelerator keys (Alt+key: WM_SYSCHAR) of the given
	/// characters, whatever their case, so a non-blocking modal does not pass them on; every other
	/// message goes through.
	/// </summary>
	public class AcceleratorKeyFilter
	{
		private const int WM_SYSCHAR = 0x0106;

		private readonly HashSet<char> _ignoredKeys;

		public AcceleratorKeyFilter(IEnumerable<char> ignoredKeys)
		{
			_ignoredKeys = new HashSet<char>((ignoredKeys ?? Enumerable.Empty<char>()).Select(char.ToUpperInvariant));
		}

		public IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
		{
			if (msg == WM_SYSCHAR && _ignoredKeys.Contains(char.ToUpperInvariant((char)wParam.ToInt32())))
			{
				handled = true;
			}
			return IntPtr.Zero;
		}
	}
}
