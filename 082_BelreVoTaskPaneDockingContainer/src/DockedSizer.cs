/*
 * Lets the user drag a thin splitter on the inner edge of the docked container to change its
 * docked width. Mouse down suspends the container's layout and, when redraw during resize is on,
 * starts a timer. Mouse moves turn the cursor offset into a new DockMngr.DockedWidth, and mouse up
 * resumes layout and stops the timer. The timer and the mouse handlers share the cursor positions
 * and the layout-suspended flag.
 */
using BelreVo.TaskPane.Lib;
using System;
using System.Drawing;
using System.Windows.Forms;

namespace BelreVo.TaskPane.DockingContainer {

	internal class DockedSizer : Splitter {

		public DockingManager DockMngr { get; private set; }
		public bool RedrawWhileSizing => ReadOnlySettings.RedrawDuringResize;

		private int _lastCursorPosX;
		private int _currCursorPosX;
		private bool _isSplitterMoving;
		private bool _isLayoutSuspended;
		private Timer _redrawTimer;

		internal DockedSizer(DockingManager dockMngr) {
			this.DockMngr = dockMngr;
			// Starting at -1, unlike the current position of 0, makes the first timer tick of a
			// drag refresh the layout.
			this._lastCursorPosX = -1;
			this._currCursorPosX = 0;
			this._redrawTimer = new Timer();
			this._redrawTimer.Tick += this.RedrawTimer_Tick;
			this._redrawTimer.Interval = 1;

			this.BorderStyle = BorderStyle.Fixed3D;
			this.Cursor = Cursors.SizeWE;
			this.Location = new Point(0, 0);
			this.Name = "dockingSplitter";
			this.Size = new Size(3, 266);
			this.TabIndex = 0;
			this.TabStop = false;

			this.HandleDockPosChange(this.DockMngr.DockPos);
			this.MouseMove += this.SplitterMouseMove;
			this.MouseDown += this.SplitterMouseDown;
			this.MouseUp += this.SplitterMouseUp;

			dockMngr.Container.Controls.Add(this);
		}

		private void RedrawTimer_Tick(object sender, EventArgs e) {
			try {
				if (!this._redrawTimer.Enabled) {
					return;
				}

				this._redrawTimer.Stop();
				// Resuming and then re-suspending layout lets the container repaint at its new
				// width mid-drag, but only if the cursor moved since the last refresh.
				if (this._lastCursorPosX != this._currCursorPosX && this._isLayoutSuspended) {
					this.DockMngr.Container.ResumeLayout();
					this.DockMngr.Container.SuspendLayout();
					this._lastCursorPosX = this._currCursorPosX;
				}

				this._redrawTimer.Start();
			}
			catch (Exception err) {
				TPLogger.Error(err);
			}
		}

		private void SplitterMouseUp(object sender, MouseEventArgs e) {
			try {
				this._isSplitterMoving = false;

				if (this._isLayoutSuspended) {
					this.DockMngr.Container.ResumeLayout();
					this._isLayoutSuspended = false;
				}

				if (this._redrawTimer.Enabled) {
					this._redrawTimer.Stop();
				}
			}
			catch (Exception err) {
				TPLogger.Error(err);
			}
		}

		private void SplitterMouseDown(object sender, MouseEventArgs e) {
			try {
				this._isSplitterMoving = true;
				if (!this._isLayoutSuspended) {
					this.DockMngr.Container.SuspendLayout();
					this._isLayoutSuspended = true;
				}

				if (this.RedrawWhileSizing && !this._redrawTimer.Enabled) {
					this._redrawTimer.Start();
				}
			}
			catch (Exception err) {
				TPLogger.Error(err);
			}
		}

		private void SplitterMouseMove(object sender, MouseEventArgs e) {
			try {
				if (!this._isSplitterMoving) {
					return;
				}

				var xpos = e.X;
				// e.X is relative to the splitter, so 0 means there is no horizontal offset to
				// apply.
				if (xpos == 0) {
					return;
				}

				this._currCursorPosX = e.X;
				int newWidth;

				switch (this.DockMngr.DockPos) {
					case Popout.Model.DockPosition.Left:
						// With a container width of 300, an e.X of 20 gives 320, and an e.X of
						// -150 gives 150, which is then raised to the minimum if that is higher.
						newWidth = this.DockMngr.Container.Width + xpos;
						//keep us from going too small
						newWidth = newWidth < this.DockMngr.DpiAdjustedMinimumWidth ? this.DockMngr.DpiAdjustedMinimumWidth : newWidth;
						if (newWidth == this.DockMngr.DockedWidth) {
							return;
						}
						this.DockMngr.DockedWidth = newWidth;
						//Move the divider to keep in line with the new width
						this.Location = new Point(newWidth, 0);
						break;
					case Popout.Model.DockPosition.Right:
						// The splitter sits on the container's left edge here, so a positive
						// offset shrinks the pane: a width of 300 with an e.X of 20 gives 280.
						newWidth = this.DockMngr.Container.Width - xpos;
						//keep us from going too small
						newWidth = newWidth < this.DockMngr.DpiAdjustedMinimumWidth ? this.DockMngr.DpiAdjustedMinimumWidth : newWidth;
						this.DockMngr.DockedWidth = newWidth;
						break;
				}
			} catch (Exception err) {
				TPLogger.Error(err);
			}
		}

		/// <summary>
		/// Puts the splitter on the edge that faces the document area, or hides it when undocked.
		/// </summary>
		internal void HandleDockPosChange(BelreVo.TaskPane.Popout.Model.DockPosition dockPos) {

			switch (dockPos) {
				case Popout.Model.DockPosition.Right:
					//Move the divider to the correct side
					this.Dock = DockStyle.Left;
					this.Show();
					break;
				case Popout.Model.DockPosition.Left:
					//Move the divider to the correct side
					this.Location = new Point(this.DockMngr.Container.Right, 0);
					this.Dock = DockStyle.Right;
					this.Show();
					break;
				case Popout.Model.DockPosition.Undocked:
					this.Hide();
					break;
			}
		}
	}
}
