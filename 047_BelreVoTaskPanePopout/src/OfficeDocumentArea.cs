#region Imports

using System;
using System.Windows.Forms;

using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

#endregion Imports

namespace BelreVo.TaskPane.Popout
{
	/// <summary>
	/// Tracks one host window that sits under the document content, and per owner handle remembers
	/// whether the document area is hidden so switching documents restores the last known state.
	/// </summary>
	public class OfficeDocumentArea : OfficeWindow, IDocumentArea, IDisposable
	{
		private const int WM_WINDOWPOSCHANGED = 0x0047;

		public FloatingControlManager PopoutWindow { get; protected set; }

		public WinApi.RECT Rect { get { return WinApi.GetWindowRect(Handle); } }

		public IntPtr OwnerHandle { get { return Handle; } }

		public OfficeDocumentArea(FloatingControlManager windowManager, IntPtr windowHandle) : base(windowHandle)
		{
			PopoutWindow = windowManager;
		}

		/// <summary>
		/// Reattaches to a new owner window; a handle seen before reuses its stored state but
		/// re-reads visibility, since messages for it were missed while it was not attached.
		/// </summary>
		public void Reset(IntPtr ownerHandle)
		{
			ModifyHandle(ownerHandle);

			if (_visibilityStates.ContainsKey(ownerHandle))
			{
				// already setup when this document was last active
				CurrentVisibility = _visibilityStates[ownerHandle];

				// sometimes (Office 2010) the document area is shown while something else is up (resetup when app is minimized/restored)
				var topPaneWindow = WinApi.FindWindowEx(PopoutWindow.MainWindowHandle, IntPtr.Zero, "fullPageUIHost", IntPtr.Zero);
				// Any fullPageUIHost child of the main window means a full page view covers the
				// document, so the area counts as hidden.
				bool topPaneAreaVisible = !topPaneWindow.Equals(IntPtr.Zero);
				CurrentVisibility.IsDocumentAreaHidden = !WinApi.IsWindowVisible(ownerHandle) || topPaneAreaVisible;
			}
			else
			{
				CurrentVisibility = new VisibilityState();
				_visibilityStates[ownerHandle] = CurrentVisibility;
			}
		}

		protected override void InternalWndProc(ref Message m)
		{
			switch (m.Msg)
			{
				// will always show under area that contents are drawn to, so use as a way to detect document area visibility
				default: break;

				// Only the show and hide flags change state; plain moves and resizes still
				// reposition the popout so it tracks the window.
				case WM_WINDOWPOSCHANGED:
				{
					var wp = (WinApi.WindowPos)System.Runtime.InteropServices.Marshal.PtrToStructure(m.LParam, typeof(WinApi.WindowPos));
					if ((wp.flags & (uint)WinApi.WindowPosFlags.HideWindow) != 0)
					{
						// this window is hidden, the document area must be hidden as well (word 2010 gets confused about this)
						CurrentVisibility.IsDocumentAreaHidden = true;
					}
					else if ((wp.flags & (uint)WinApi.WindowPosFlags.ShowWindow) != 0)
					{
						// this window is visible, the document area (exists or) is active
						CurrentVisibility.IsDocumentAreaHidden = false;
					}

					// Runs for every position change, not just show and hide, so the container
					// follows moves of the document area.
					PopoutWindow.PositionContainer();
					break;
				}
			}
		}

		/// <summary>
		/// Clears the manager so later messages cannot reach a disposed popout; the handle is
		/// released first to stop the messages.
		/// </summary>
		public virtual void Dispose()
		{
			ReleaseHandle();

			PopoutWindow = null;
		}
	}
}
