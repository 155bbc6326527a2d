using System;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Windows.Forms;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Popout;
using BelreVo.Utilities.Atlas;
using BelreVo.TaskPane.Popout.Model;

namespace BelreVo.TaskPane.DockingContainer
{
	/// <summary>
	/// This control provides the drag label used by DockingManager to provide the popout/redocking
	/// functionality.
	/// </summary>
	internal class DockingDragLabel : FloatingDragLabel
	{

		#region Members
		/// <summary>
		/// The rectangle which defines the boundary for the right hand side
		/// of the owner's document area
		/// </summary>
		private WinApi.RECT _dockRightRect;
		/// <summary>
		/// The rectangle which defines the boundary for the left hand side
		/// of the owner's document area
		/// </summary>
		private WinApi.RECT _dockLeftRect;
		/// <summary>
		/// Represents the tolerance of the rectangles which determine whether
		/// or not our drag label should re-dock
		/// </summary>
		private const int RedockTolerance = 20;
		/// <summary>
		/// Represents the tolerance of the rectangles which determine whether
		/// or not our drag label should pop out
		/// </summary>
		private const int FloatTolerance = 20;
		#endregion

		#region Properties
		/// <summary>
		/// Convenience property to return our DockingManager
		/// </summary>
		private DockingManager DockManager { get; set; }
		#endregion

		#region Constructors
		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="dockManager">The docking manager</param>
		public DockingDragLabel(DockingManager dockManager)
			: base(dockManager)
		{
			DockManager = dockManager;
			DoubleClick += DragLabelDoubleClick;
		}
		#endregion

		#region Methods
		protected override void DragLabelMouseMove(object sender, MouseEventArgs e)
		{
			try
			{
				// Mouse moves are ignored unless a drag began in DragLabelMouseDown.
				if (!Dragging)
				{
					return;
				}

				var containerForm = DockManager.Container;
				var clientOrigin = e.Location;
				// Both the edge rectangles and the container bounds are in screen coordinates, so
				// the cursor is converted first.
				Handle.ClientToScreen(ref clientOrigin);

				switch(DockManager.DockPos)
				{
					case DockPosition.DockRight:
					case DockPosition.DockLeft:
						// While docked, a cursor inside either edge strip keeps the panel docked.
						if (!_dockLeftRect.ContainsPoint(clientOrigin) && !_dockRightRect.ContainsPoint(clientOrigin))
                        {
                            // if the cursor is within this rect, don't allow drag (since any change in position only bounces back to where the mouse is)
                        
                            Rectangle ownerWindowRectangle = new Rectangle(
                                containerForm.Left - RedockTolerance,
                                _dockLeftRect.Top - RedockTolerance,
                                containerForm.Right - containerForm.Left + (RedockTolerance * 2),
                                _dockLeftRect.Bottom - _dockLeftRect.Top + (RedockTolerance * 2));
                        
                            // The panel floats only once the cursor leaves the container's column
                            // widened by RedockTolerance, 20 pixels, on each side.
                            if (!ownerWindowRectangle.Contains(clientOrigin))
                            {
                                    // Subtracting the grab offset keeps the point under the cursor
                                    // fixed, so the form's top-left follows the drag.
                                    clientOrigin.X = clientOrigin.X - OffsetX;
                                    clientOrigin.Y = clientOrigin.Y - OffsetY;

                                    DockManager.FloatLocation = clientOrigin;
                                    DockManager.DockPos = DockPosition.Floating;
                                    Capture = true;
                            }
                        }
						break;
					case DockPosition.Floating:
						// While floating, entering an edge strip docks to that side, with the
						// right edge checked first.
						if (_dockRightRect.ContainsPoint(clientOrigin))
						{
							DockManager.DockPos = DockPosition.DockRight;
							Capture = true;
						}
						else if (_dockLeftRect.ContainsPoint(clientOrigin))
						{
							DockManager.DockPos = DockPosition.DockLeft;
							Capture = true;
						}
						else
						{
							clientOrigin.X = clientOrigin.X - OffsetX;
							clientOrigin.Y = clientOrigin.Y - OffsetY;
							containerForm.Location = clientOrigin;
							_locationChanged = true;
						}
						break;
				}
			}
			catch (Exception ex)
			{
				TPLogger.Error(ex);
			}
		}
		[SuppressMessage("Microsoft.Reliability", "CA2001:AvoidCallingProblematicMethods", MessageId = "System.IntPtr.ToInt32")]
		protected override void DragLabelMouseDown(object sender, MouseEventArgs e)
		{
			try
			{
				Dragging = true;
				var containerForm = DockManager.Container;
				var dragLabelRect = Handle.GetWindowRect();
				var containerFormRect = containerForm.Handle.GetWindowRect();
				// Offset of the grab point from the container's top-left, e.g. label at 10 inside
				// the form plus a click at 5 gives 15.
				OffsetX = dragLabelRect.Left - containerFormRect.Left + e.X;
				OffsetY = dragLabelRect.Top - containerFormRect.Top + e.Y;
				// The edge strips are taken once per drag from the main window's position at
				// mouse-down.
				UpdateDockRects();
			}
			catch (Exception ex)
			{
				TPLogger.Error(ex);
			}
		}
		/// <summary>
		/// Method which updates the dock rectangles of this drag label
		/// </summary>
		internal void UpdateDockRects()
		{
			var mainWindowRect = DockManager.MainWindowHandle.GetWindowRect(); 
			_dockRightRect = mainWindowRect;
			// Right strip: the last 20 pixels of the main window, e.g. Right 1000 gives 980 to
			// 1000.
			_dockRightRect.Left = mainWindowRect.Right - RedockTolerance;
			_dockLeftRect = mainWindowRect;
			// Left strip: the first 20 pixels from the main window's left edge.
			_dockLeftRect.Right = mainWindowRect.Left + FloatTolerance; 
		}
	
		/// <summary>
		/// Event handler for when the user double-clicks on our drag label
		/// </summary>
		/// <param name="sender">The event sender</param>
		/// <param name="e">The event args</param>
		private void DragLabelDoubleClick(object sender, EventArgs e)
		{
			try
			{
				DockManager.ToggleDockState();
			}
			catch (Exception ex)
			{
				TPLogger.Error(ex);
			}
		}
		#endregion
	}
}
