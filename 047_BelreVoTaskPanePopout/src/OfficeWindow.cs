/*
 * Base for hooking an Office window. The derived InternalWndProc sees each message before default
 * processing, and exceptions from either are logged instead of leaving the window procedure.
 * Visibility is a single document-area-hidden flag held in CurrentVisibility, with
 * _visibilityStates keyed by handle so derived classes can reuse states. ModifyHandle only swaps
 * the hooked handle; switching CurrentVisibility is left to derived classes such as
 * OfficeDocumentArea.Reset.
 */
#region Imports

using System;
using System.Collections.Generic;
using System.Windows.Forms;

using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

#endregion Imports

namespace BelreVo.TaskPane.Popout
{
	public abstract class OfficeWindow : NativeWindow
	{
		protected class VisibilityState
		{
			public bool IsDocumentAreaHidden { private get; set; }

			public bool ShouldBeVisible { get { return !IsDocumentAreaHidden; } }
		}

		protected VisibilityState CurrentVisibility;

		public bool ShouldBeVisible { get { return CurrentVisibility.ShouldBeVisible; } }

		protected Dictionary<IntPtr, VisibilityState> _visibilityStates = new Dictionary<IntPtr, VisibilityState>();

		public OfficeWindow(IntPtr windowHandle)
		{
			try
			{
				AssignHandle(windowHandle);

				CurrentVisibility = new VisibilityState();

				_visibilityStates[windowHandle] = CurrentVisibility;
			}
			catch (Exception e) { TPLogger.Error("Exception assigning handle: " + e.Message); }
		}

		~OfficeWindow()
		{
			this.ReleaseHandle();
		}

		public void ModifyHandle(IntPtr newHwnd)
		{
			ReleaseHandle();

			AssignHandle(newHwnd);
		}

		protected override void WndProc(ref Message m)
		{
			try
			{
				InternalWndProc(ref m);
				base.WndProc(ref m);
			}
			catch (Exception e)
			{
				TPLogger.Error(e);
			}
		}

		protected abstract void InternalWndProc(ref Message m);
	}
}
