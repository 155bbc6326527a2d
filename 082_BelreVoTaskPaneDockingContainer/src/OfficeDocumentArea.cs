using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Text;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Popout;
using BelreVo.Utilities.Atlas;
using BelreVo.TaskPane.Popout.Model;

namespace BelreVo.TaskPane.DockingContainer
{
	/// <summary>
	/// This subclasses OfficeWindow to provide specialized behavior when used as a document/document area
	/// for a sidebar control
	/// </summary>
	internal class OfficeDocumentArea : OfficeWindow, IDockingDocumentArea
	{
		#region Constants
		/// <summary>
		/// Message sent to a parent window when a child window is created or destroyed
		/// </summary>
		private const int WmParentNotify = 0x0210;

		/// <summary>
		/// Window position flag which keeps the owner window's z-order unchanged
		/// </summary>
		private const uint SwpNoOwnerZOrder = 0x0200;
		#endregion

		#region Properties

        public bool ListenForPosChange { get; set; }

		/// <summary>
		/// Convenience property which returns the 
		/// <see cref="DockingManager"/> which owns us
		/// </summary>
		public DockingManager DockMngr
		{
			get;
			protected set;
		}

		/// <summary>
		/// Returns our owning FloatingControlManager
		/// </summary>
		public FloatingControlManager PopoutWindow
		{
			get
			{
				return DockMngr;
			}
		}

		/// <summary>
		/// Convenience method which returns the rectangle of our
		/// handle
		/// </summary>
		public WinApi.RECT Rect
		{
			get
			{
				return Handle.GetWindowRect();
			}
		}

		/// <summary>
		/// Returns the handle of the window which owns us
		/// </summary>
		public IntPtr OwnerHandle
		{
			get
			{
				return Handle;
			}
		}

		#endregion
		#region Constructors
		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="dockMngr">The DockingManager to associate with this object</param>
		/// <param name="windowHandle">The windowhandle with which this object is to be associated</param>
		public OfficeDocumentArea(DockingManager dockMngr, IntPtr windowHandle) : base(windowHandle)
		{
			DockMngr = dockMngr;
            ListenForPosChange = true;
		}
		#endregion

		#region Methods

		/// <summary>
		/// Moves this object's window
		/// </summary>
		/// <param name="x">New x</param>
		/// <param name="y">New y </param>
		/// <param name="nWidth">New width</param>
		/// <param name="nHeight">New height</param>
		/// <param name="bRepaint">Should we repain</param>
		public void Move(int x, int y, int nWidth, int nHeight, bool bRepaint)
		{
			Handle.MoveWindow(x,
			                    y,
			                    nWidth,
			                    nHeight,
			                    bRepaint);
		}



		/// <summary>
		/// Resets the handle of this document area with a new handle
		/// </summary>
		/// <param name="ownerHandle">The new owner of our container</param>
		public void Reset(IntPtr ownerHandle)
		{
            // The handle is swapped before looking up its state so later messages come from the
            // new window.
            ModifyHandle(ownerHandle);
			if (_visibilityStates.ContainsKey(ownerHandle))
			{
				CurrentVisibility = _visibilityStates[ownerHandle];
				// A handle seen before gets its saved state back, but the hidden flag is refreshed
				// from the window's actual visibility.
				CurrentVisibility.IsDocumentAreaHidden = !ownerHandle.IsWindowVisible();
			}
			else
			{
				CurrentVisibility = new VisibilityState();
				
				// A handle first seen while the backstage view is open starts hidden.
				if (isBackStageViewOpen())
				{
					CurrentVisibility.IsDocumentAreaHidden = true;
				}

				_visibilityStates[ownerHandle] = CurrentVisibility;
			}
		}

		/// <summary>
		/// Convenience method for updating container position on ownerhandle visibility changed event
		/// </summary>
		public void VisibilityChange()
		{
		}
		/// <summary>
		/// This method defines what we do when we receive messages to our managed handle
		/// </summary>
		/// <param name="m">The intercepted message</param>
		[SuppressMessage("Microsoft.Interoperability", "CA1405:ComVisibleTypeBaseTypesShouldBeComVisible")]
		[SuppressMessage("Microsoft.Interoperability", "CA1404:CallGetLastErrorImmediatelyAfterPInvoke")]
		protected override void InternalWndProc(ref Message m)
		{
            // While disabled, every message is ignored here, not only position changes.
            if (!ListenForPosChange)
            {
                //ignore position change messages
                return;
            }
			switch(m.Msg)
			{
				case WinApi.WM_WINDOWPOSCHANGED:
					var pos = (WinApi.WindowPos)Marshal.PtrToStructure(m.LParam, typeof(WinApi.WindowPos));
					if ((pos.flags & WinApi.SWP_HIDEWINDOW) != 0)
					{
						CurrentVisibility.IsDocumentAreaHidden = true;
					}
					else if ((pos.flags & WinApi.SWP_SHOWWINDOW) != 0)
					{
						if (Globals.OfficeAppInfo.Name == "Microsoft Excel" && Globals.OfficeApplication.IsSingleDocumentInterface)
						{
							if (isBackStageViewOpen())
							{
								TPLogger.Debug("Ignoring WM_WINDOWPOSCHANGED");
								// In single-document Excel, a show while the backstage view is
								// open leaves the state unchanged, and the container is not
								// repositioned.
								break;//possibly ignore this situation since its invalid
							}
						}
						CurrentVisibility.IsDocumentAreaHidden = false;
					}
					DockMngr.PositionContainer();
					break;
				case WinApi.WM_WINDOWPOSCHANGING:
					var windowPos = (WinApi.WindowPos)Marshal.PtrToStructure(m.LParam, typeof(WinApi.WindowPos));
					// A visible docked panel shrinks the document area by the container width so
					// the two sit side by side.
					if (DockMngr.DockPos != DockPosition.Floating && DockMngr.Visible && DockMngr.ShouldBeVisible)
					{
						if (DockMngr.DockPos == DockPosition.DockLeft)
						{
							// Docking left also moves the document area right by the container
							// width; e.g. x 0, width 300 becomes x 300.
							windowPos.x += DockMngr.Container.Width;
						}
						windowPos.cx -= DockMngr.Container.Width;
						// The changed position is written back into the message so the window
						// applies the narrowed size.
						Marshal.StructureToPtr(windowPos, m.LParam, true);
					}

					if (Globals.OfficeAppInfo.Name == "Microsoft Excel" && Globals.OfficeApplication.IsSingleDocumentInterface)
					{
						// A show with no-owner-z-order during backstage in single-document Excel
						// marks the area visible again.
						if (isBackStageViewOpen() && (((windowPos.flags & WinApi.SWP_SHOWWINDOW) != 0) && ((windowPos.flags & SwpNoOwnerZOrder) != 0)))
						{
							CurrentVisibility.IsDocumentAreaHidden = false;
							DockMngr.PositionContainer();
						}
					}

					if (Globals.OfficeAppInfo.Name == "Microsoft Word")
					{
						DockMngr.PositionContainer();
					}
					break;
				case WmParentNotify:
					var param = (ushort)m.WParam.ToInt32();
					// Wparam 1 and 2 are the create and destroy notifications; only the low 16
					// bits are compared.
					if (param == 1 || param == 2)
					{
						var handle = m.LParam;
						var builder = new StringBuilder(256);
						var length = handle.GetClassName(builder, builder.Capacity);

						if (length != 0)
						{
							// Creating or destroying an "mdiClass" child repositions the
							// container.
							if (string.Compare(builder.ToString(), "mdiClass", true, System.Globalization.CultureInfo.InvariantCulture) == 0)
							{
								DockMngr.PositionContainer();
							}
						}
					}

					if (param == 2)
					{
						var hwnd = m.LParam;
						var builder = new StringBuilder(256);
						var length = hwnd.GetClassName(builder, builder.Capacity);

						if (length != 0)
						{
							// When a "_WwB" child is destroyed, the saved visibility state for the
							// current handle is dropped.
							if (string.Compare(builder.ToString(), "_WwB", true, System.Globalization.CultureInfo.InvariantCulture) == 0)
							{
								var handle = OwnerHandle;
								_visibilityStates.Remove(handle);
							}
						}
					}
					break;
			}
		}

		/// <summary>
		/// Disposes of this object
		/// </summary>
		public virtual void Dispose()
		{
			//dispose of the handle
			ReleaseHandle();
			// Cleared after releasing the handle so this object no longer refers to its manager.
			DockMngr = null;
		}

		/// <summary>
		/// Returns true if the backstage view is open.  This is useful for determining how to position, or if to 
		/// position to begin with.  Currently this is meaningless unless the owning app is Excel, but could easily
		/// be extended to be used with a Word or PowerPoint backstage view.
		/// </summary>
		/// <returns>True if the backstage view is open.</returns>
		private bool isBackStageViewOpen()
		{
			// The backstage view counts as open whenever the main window has a "fullPageUIHost"
			// child.
			return (!(this.PopoutWindow.MainWindowHandle.FindWindowEx(IntPtr.Zero, "fullPageUIHost", IntPtr.Zero).Equals(IntPtr.Zero)));
		}
		#endregion
	}
}
