/*
 * Subclasses the Office main window to track the states that should hide a floating container: a
 * disabled window, taken as a modal dialog, and a print preview child window. Each hooked handle
 * keeps its own VisibilityState in visibilityStates, and ModifyHandle switches the hooked handle
 * and the current state together. Messages are acted on only while the manager's Visible is true,
 * and handled messages may call back into the manager to show, hide or reposition the container.
 */
#region Imports

using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Windows.Forms;

using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

#endregion Imports

namespace BelreVo.TaskPane.Popout
{
	public class OfficeMainWindow : NativeWindow
	{
		private const int WM_ACTIVATE = 0x0006;

		protected class VisibilityState
		{
			public bool IsModalDialogOpen { get; set; }
			public bool IsPrintPreviewOpen { get; set; }
		}

		public FloatingControlManager WindowManager { get; private set; }

		protected VisibilityState CurrentVisibility;

		/// <summary>
		/// Modal dialogs only hide a floating container, while print preview hides it in any mode.
		/// Floating with a modal open gives false; not floating with a modal open gives true.
		/// </summary>
		public bool ShouldBeVisible { get { return (!WindowManager.IsFloating || !CurrentVisibility.IsModalDialogOpen) && !CurrentVisibility.IsPrintPreviewOpen; } }

		#region IDisposable

		/// <summary>
		/// States are kept per handle, so returning to a window restores its modal and print
		/// preview flags.
		/// </summary>
		private Dictionary<IntPtr, VisibilityState> visibilityStates = new Dictionary<IntPtr, VisibilityState>();

		public OfficeMainWindow(FloatingControlManager windowManager)
		{
			WindowManager = windowManager;
			try
			{
				CurrentVisibility = new VisibilityState();

				// In an unsupported PowerPoint view, no handle is hooked, so no messages arrive
				// until ModifyHandle assigns one. CurrentVisibility still exists, so
				// ShouldBeVisible can be read.
				if (Globals.PowerPointApplication != null && !Globals.PowerPointApplication.IsSidebarSupportedView)
				{
					TPLogger.Debug("Skipping AssignHandle for unsupported window");
					return;
				}

				AssignHandle(windowManager.MainWindowHandle);
				visibilityStates[windowManager.MainWindowHandle] = CurrentVisibility;
			}
			catch (Exception e) { TPLogger.Error("Exception assigning handle: " + e.Message); }
		}

		~OfficeMainWindow()
		{
			this.ReleaseHandle();
		}

		#endregion IDisposable

		public void ModifyHandle(IntPtr newHwnd)
		{
			// The previous window's hook is released before the new handle is assigned.
			ReleaseHandle();

			AssignHandle(newHwnd);

			if (visibilityStates.ContainsKey(newHwnd))
			{
				// already setup when this window was last active
				CurrentVisibility = visibilityStates[newHwnd];
			}
			else
			{
				// should be visible until we receive our first disable notice
				CurrentVisibility = new VisibilityState();
				visibilityStates[newHwnd] = CurrentVisibility;
			}
		}

		protected override void WndProc(ref Message m)
		{
			try
			{
				if (WindowManager.Visible)
				{
					switch (m.Msg)
					{
						default:
						{
							break;
						}
						case WM_ACTIVATE:
						{
							// The low word of wParam is the activation kind, and the high word is
							// nonzero when the window is minimized.
							var wParam = (UInt16)((IntPtr)m.WParam);
							bool minimized = ((int)m.WParam >> 16) != 0;
							switch (wParam)
							{
								default: break;
								case WinApi.WA_ACTIVE:
								case WinApi.WA_CLICKACTIVE:
								{
									if (WindowManager.IsFloating)
									{
										// only allow popout to hide when we are floating
										if (!minimized && WindowManager.ShouldBeVisible)
											WindowManager.PositionContainer();
										else
											WindowManager.Container.Hide();
									}
									break;
								}
							}
							break;
						}
						case WinApi.WM_PARENTNOTIFY:
						{
							var wParam = (UInt16)((IntPtr)m.WParam);
							if (wParam == WinApi.WM_CREATE || wParam == WinApi.WM_DESTROY)
							{
								var lParam = m.LParam;

								StringBuilder sb = new StringBuilder(256);
								// For create and destroy notices, lParam carries the child
								// window's handle, and its class name is compared without regard
								// to case.
								int res = WinApi.GetClassName(lParam, sb, sb.Capacity);
								if (res != 0 &&
									string.Compare(sb.ToString(), "EXCELB", true, CultureInfo.InvariantCulture) == 0)
								{
									// this is the window created when print preview is toggled
									WinApi.ShowWindow(WindowManager.Container.Handle, wParam == WinApi.WM_CREATE ? WinApi.ShowWindowCmd.SW_HIDE : WinApi.ShowWindowCmd.SW_SHOWNOACTIVATE);

									CurrentVisibility.IsPrintPreviewOpen = (wParam == WinApi.WM_CREATE) ? true : false;
								}
							}

							break;
						}
						case WinApi.WM_ENABLE:
						{
							// A disabled main window is taken to mean a modal dialog is open. The
							// container is repositioned in both cases, so it hides or returns at
							// once.
							bool enabled = ((int)m.WParam) != 0;
							if (enabled)
								CurrentVisibility.IsModalDialogOpen = false;
							else
								CurrentVisibility.IsModalDialogOpen = true;

							WindowManager.PositionContainer();
							break;
						}
					}
				}
				// Default processing runs for every message, whether or not the manager is
				// visible.
				base.WndProc(ref m);
			}
			catch (Exception e)
			{
				TPLogger.Error(e);
			}
		}
	}
}
