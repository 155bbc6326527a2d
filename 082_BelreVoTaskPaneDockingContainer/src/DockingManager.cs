using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Microsoft.Win32;
using BelreVo.TaskPane.DockingContainer.Properties;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Popout;
using BelreVo.TaskPane.Popout.Model;
using BelreVo.Utilities.Atlas;
using Point = System.Drawing.Point;
using Screen = System.Windows.Forms.Screen;

namespace BelreVo.TaskPane.DockingContainer {
	/// <summary>
	/// Places the container beside the document area, shrinking that area by the docked width, or
	/// floats it as its own window. Width, position and visibility come from DockingSettings.
	/// </summary>
	public abstract class DockingManager : FloatingControlManager {
		public event DockPositionChangedEventHandler DockPositionChanged;

		public const string SettingsRegistryKey = "DockSettings";
		private DockingDragLabel _dragLabel;
		private DockingSettings _dockSettings;
		private DockedSizer _sizer;
		private MouseoverHighlighter _closeHighlighter;
		private bool _isCurrentlyVisible;

		protected virtual void OnDockPositionChanged() {
			DockPositionChanged?.Invoke(this, EventArgs.Empty);
		}

		public override bool IsFloating {
			get { return _dockSettings.DockPos == DockPosition.Undocked; }
		}

		protected IDockingDocumentArea DocumentAreaDockable { get; set; }

		public override bool Visible {
			get { return PopoutWindowSettings != null && PopoutWindowSettings.Visible; }
			set {
				if (PopoutWindowSettings == null) {
					TPLogger.Error("Attempt to enable whilst not properly loaded.");
					return;
				}
				// Returning early on an unchanged value keeps the document area from being shrunk
				// or restored twice.
				if (PopoutWindowSettings.Visible == value) return;

				try {
					PopoutWindowSettings.Visible = value;

					// Let the document area handle autohide, etc.
					DocumentAreaDockable.VisibilityChange();

					// Show or hide the docking container depending on visibility
					PositionContainer();
				} catch (Exception err) {
					TPLogger.Error(err);
				}
			}
		}

		public DockPosition DockPos {
			get { return _dockSettings.DockPos; }
			set {
				if (_dockSettings.DockPos == value) return;
				TPLogger.Info("Changing Dock Position to " + value.ToString());

				try {
					// The old position must be read before it is overwritten, because
					// HandleDockPosChange works out what to undo from it.
					DockPosition oldDockPos = _dockSettings.DockPos;
					_dockSettings.DockPos = value;
					// The manager runs before the sizer, so the bar moves only after the container
					// has moved.
					this.HandleDockPosChange(oldDockPos);
					this._sizer.HandleDockPosChange(value);

					TPLogger.Info("After docking, form hwnd = " + string.Format("{0:X}", (int)Container.Handle));
					this.OnDockPositionChanged();
				}
				catch (Exception err) {
					TPLogger.Error(err);
				}
			}
		}

		internal int DockedWidth {
			get {
				// Widths below the DPI-adjusted minimum are raised to it when read, and the stored
				// value is updated to match.
				if (_dockSettings.DockedWidth < DpiAdjustedMinimumWidth) _dockSettings.DockedWidth = DpiAdjustedMinimumWidth;
				return _dockSettings.DockedWidth;
			}
			set {
				int newWidth = value < DpiAdjustedMinimumWidth ? DpiAdjustedMinimumWidth : value;
				// Positive when the pane shrinks, negative when it grows; the document area
				// changes by the same amount. Example: 300 to 250 gives 50 back to the document.
				var shortFall = _dockSettings.DockedWidth - newWidth;
				//Don't go any further if we don't need to
				if (shortFall == 0) return;

				_dockSettings.DockedWidth = newWidth;

				// Adjust document area only when visible. Else it will already be adjusted.
				if (Visible) ResizeDocumentArea(shortFall, DockPos);

				switch (DockPos) {
					case DockPosition.Right:
						//Move the container
						var containerRect = WinApi.GetWindowRect(Container.Handle);
						var containerPoint = new Point(containerRect.Left, containerRect.Top);
						WinApi.ScreenToClient(MainWindowHandle, ref containerPoint);
						Container.SetBounds(containerPoint.X + shortFall, 
							containerPoint.Y, 
							value, 
							Container.Height);
						break;
					case DockPosition.Left:
						//Easy as pie!
						Container.Width = value;
						break;
				}
			}
		}

		protected override FloatingControlSettings PopoutWindowSettings {
			get { return _dockSettings; }
		}

		protected override FloatingDragLabel DragLabel {
			get { return _dragLabel; }
		}

		private Bitmap _closeButtonBitmap {
			get {
				var bitmap = Resources.xCloseBtnImage;
				// Pixels of this exact gray are made see-through so the button's back color shows
				// behind the glyph.
				bitmap.MakeTransparent(Color.FromArgb(212, 212, 212));
				return bitmap;
			}
		}

		protected override IDocumentArea DocumentArea {
			get { return DocumentAreaDockable; }
			// The setter never swaps the object; it only points the existing docking area at the
			// new owner window.
			set { DocumentAreaDockable.Reset(value.OwnerHandle); }
		}

		public virtual void Setup(Form containerToDock) {
			try {
				base.Setup(SettingsRegistryKey, containerToDock);
			} catch (Exception ex) {
				TPLogger.Error("Error constructing DockingManager", ex);
				throw;
			}
		}

		protected override void FinishSetup() {
			// A docked container has no border; a floating one gets the frame from FloatContainer.
			if (DockPos == DockPosition.Undocked)
				base.FloatContainer();
			else
				Container.FormBorderStyle = FormBorderStyle.None;

			Container.Activated += ContainerActivated;
			Container.Deactivate += ContainerDeactivate;
			Container.ResizeEnd += ContainerResizeEnd;
			Container.FormClosing += ContainerClosing;

			if (ShouldBeVisible) {
				// Make the title bar the correct color
				UpdateTitleBarColors();
				// The document area is shrunk before positioning because the docked container is
				// placed against its new edge.
				ResizeDocumentAreaForContainer();
				// Show or hide the docking container depending on visibility
				PositionContainer();
			}
		}

		protected override void LoadWindowSettings() {
			DockingSettings fc = DockingSettings.FetchExisting(SettingsRegistryKey);
			if (fc != null) {
				// We loaded our settings from memory. 
				_dockSettings = fc;

			} else {
				//Load new settings with appropriate defaults
				Rectangle r = DocumentArea.Rect;
				_dockSettings = new DockingSettings(SettingsRegistryKey);
				_dockSettings.FloatLocation = new Point(r.Right - DockedWidth, r.Top);
			}

			// Default to not being visible. Will be displayed when a pane is chosen
			_dockSettings.Visible = false;

			// Enable auto-persist after initial load
			_dockSettings.AutoPersist = true;
		}

		protected override void InitializeControls() {
			_sizer = new DockedSizer(this) { BackColor = Globals.UI.TitleBarColor };

			Panel = new Panel {
				Name = "mainPanel",
				Dock = DockStyle.Top,
				Location = new Point(3, 0),
				Padding = new Padding(Globals.UI.CloseButtonInset),
				BackColor = Globals.UI.TitleBarColor,
				TabStop = false,
				AutoSize = true
			};
			
			Panel.MouseEnter += HighlightTitleBar;
			Panel.MouseLeave += UnhighlightTitleBar;

			_dragLabel = new DockingDragLabel(this) {
				Name = "Drag Me",
				Text = Globals.UI.TaskPaneTitle,
				Font = Globals.UI.TitleBarFont,
				TextAlign = ContentAlignment.MiddleLeft,
				ForeColor = Globals.UI.TitleBarTextColor,
				AutoSize = true,
				Location = new Point(0, 2),
				Cursor = Cursors.SizeAll
			};
			DragLabel.MouseEnter += HighlightTitleBar;
			DragLabel.MouseLeave += UnhighlightTitleBar;
            Panel.Controls.Add(DragLabel);

            // Fills the space between the title and the close button so the whole title bar can be
            // dragged.
            var dragLabel2 = new DockingDragLabel(this)
            {
                Name = "Drag Me2",
                AutoSize = false,
                Cursor = _dragLabel.Cursor,
                Dock = DockStyle.Fill
            };
            dragLabel2.MouseEnter += HighlightTitleBar;
            dragLabel2.MouseLeave += UnhighlightTitleBar;

            Panel.Controls.Add(dragLabel2);

            var closeButton = new PictureBox {
				Size = Globals.UI.CloseButtonSize,
				Name = "closeButton",
				Image = _closeButtonBitmap,
				SizeMode = PictureBoxSizeMode.StretchImage,
				Padding = new Padding(Globals.UI.CloseButtonPadding),
				BackColor = Globals.UI.CloseButtonColor,
				Dock = DockStyle.Right
			};

			// The highlighter hooks the button's mouse events itself; the field keeps a reference
			// to it.
			_closeHighlighter = new MouseoverHighlighter(closeButton, Globals.UI.CloseButtonHoverColor);

			closeButton.Click += CloseButtonClick;
			closeButton.SizeChanged += this.closeButton_SizeChanged;
			Panel.Controls.Add(closeButton);
			
			Container.Controls.Add(Panel);
		}

		private void closeButton_SizeChanged(object sender, EventArgs e) {
			//Since the close button is square, keep the width always equal to the height
			try {
				var control = sender as PictureBox;
				if (control != null) {
					control.Width = control.Height;
				}
			}
			catch (Exception err) {
				TPLogger.Error(err);
			}
		}

		private void CloseButtonClick(object sender, EventArgs e) {
			try {
				UpdatePaneManagerVisibility(false);
				WinApi.SetFocus(MainWindowHandle);
			} catch (Exception err) {
				TPLogger.Error(err);
			}
		}

		/// <summary>
		/// Closing goes through the pane manager rather than setting Visible here, so the pane
		/// manager's state follows.
		/// </summary>
		protected static void UpdatePaneManagerVisibility(bool visible) {
			var pm = Globals.PaneManager;
			if (pm != null) pm.Visible = visible;
		}

		private void ContainerClosing(object sender, FormClosingEventArgs e) {
			try {
				if (e.CloseReason == CloseReason.UserClosing) {
					// A user close only hides the pane; the form stays alive to be shown again.
					e.Cancel = true;
					UpdatePaneManagerVisibility(false);
					WinApi.SetFocus(MainWindowHandle);
				}
			} catch (Exception err) {
				TPLogger.Error(err);
			}
		}

		protected void ResizeDocumentAreaToOriginalSize() {
			// Remove effect of docking container on the doc area
			if (DockPos != DockPosition.Undocked) ResizeDocumentArea(Container.Width, DockPos);
		}

		public override void ReparentContainerToCurrentWindow(IntPtr newWindowHandle) {
            if (newWindowHandle == IntPtr.Zero) {
                //The sidebar is closing - re-position the container
                PositionContainer();
            } else if (IsSingleDocumentInterface) {
				// Single document interface apps give each document its own window,
				// so the container has to follow the new window
				if (newWindowHandle != MainWindowHandle) {
					// We've moved to a new window. Move the container for docking
					if (_isCurrentlyVisible) ResizeDocumentAreaToOriginalSize();
					_isCurrentlyVisible = false;

					if (!IsFloating) SafeSetParent(newWindowHandle);
					else SetOwner(newWindowHandle);

					// Set main window to the new handle
					MainWindowHandle = newWindowHandle;
					SetDocumentArea();
				}
				UpdateListeners(newWindowHandle);

				PositionContainer();
            }
        }

		public override void PositionContainer() {
			// True only when the shown state flips, so the document area is shrunk or restored
			// once per change, never again on a repeat call.
			bool sizeChanged = _isCurrentlyVisible != (Visible && ShouldBeVisible);

			if (Visible && ShouldBeVisible) {
				_isCurrentlyVisible = true;

				if (sizeChanged) ResizeDocumentAreaForContainer();

				if (DockPos != DockPosition.Undocked) PositionDockedContainer();
				else {
					// If container has been hidden for ScreenLoseLock, it will not be positioned correctly
					// We need to check for this and reposition to the center.
					if (!ScreenLoseLock) {
						// See if form can be seen on any screen
						Screen screen = Screen.FromRectangle(Container.DesktopBounds);
						// If not, move it to the center screen
						if (!screen.WorkingArea.IntersectsWith(Container.DesktopBounds)) {
							Rectangle screenArea = Screen.GetWorkingArea(Container);
							// Centers in the working area's size without adding its origin, so the
							// result is relative to the primary screen's origin.
							Container.Location = new Point( (screenArea.Width - Container.Width) /2, (screenArea.Height - Container.Height) /2);

							if (screen.WorkingArea.Width < Container.DesktopBounds.Width ) Container.Width = screen.WorkingArea.Width;
							if (screen.WorkingArea.Height < Container.DesktopBounds.Height) Container.Height = screen.WorkingArea.Height;
						}
					}
				}

				// Shows and raises without taking focus, so the document keeps the keyboard.
				WinApi.ShowWindow(Container.Handle, WinApi.ShowWindowCmd.SW_SHOWNOACTIVATE);
				WinApi.SetWindowPos(Container.Handle, WinApi.HWND_TOP, 0, 0, 0, 0,
					(uint)(WinApi.SetWindowPosFlags.SWP_NOMOVE | WinApi.SetWindowPosFlags.SWP_NOSIZE |
					WinApi.SetWindowPosFlags.SWP_NOACTIVATE));
			} else {
				_isCurrentlyVisible = false;

				if (sizeChanged) {
					//Makes sure the original size of the structure is retained
					ResizeDocumentAreaToOriginalSize();
				}

				// _isCurrentlyVisible changed or else it hasn't been initialized
				Container.Hide();
			}
		}

		internal void ToggleDockState() {
			if (_dockSettings.DockPos == DockPosition.Undocked) Dock();
			else UnDock();
		}

		public void Dock() {
			// Goes back to the side last docked to before floating.
			DockPos = _dockSettings.PositionWhenLastDocked;
		}

		public void UnDock() {
			DockPos = DockPosition.Undocked;
		}

		public void UnDock(Point newLocation) {
			if (DockPos == DockPosition.Undocked) return;

			// Set before undocking so the floating window opens at this point.
			FloatLocation = newLocation;

			UnDock(); // So we call the full undocking logic (moves doc. area, etc)
		}

		public override void Shutdown() {
			// Since we don't move our container the same as with 
			// all the other popouts, we need to have custom code
			// for saving our settings
			if (_dockSettings.DockPos == DockPosition.Undocked) {
				// We're floating. Update position to our form location
				FloatLocation = Container.Location;
				FloatSize = Container.Size;
			}

			SaveSettings();
		}

		protected override void SaveSettings() {
			TPLogger.Info("Saving dock settings");
			// We don't call the base method as it does fancier stuff than we need
			_dockSettings.Persist();
		}

		private void MoveDocumentAreaHelper(int x, int y, int width, int height) {
			IDockingDocumentArea doc = DocumentAreaDockable;
			// Turned off for the move so the window's own position change is not handled as an
			// outside move.
			doc.ListenForPosChange = false;
			SafeMoveWindow(ref doc, x, y, width, height, true);
			doc.ListenForPosChange = true;
		}

		private void ConvertToMainWndClientCoord(ref Point p) {
			// Need to use point in client coordinates based on main window
			WinApi.ScreenToClient(MainWindowHandle, ref p);
		}

		protected void ResizeDocumentAreaForContainer() {
			if (!Visible || DockPos == DockPosition.Undocked) return;

			var ddaRect = DocumentArea.Rect;
			
			int newX = 0;

			switch (DockPos) {
				case DockPosition.Left:
					//Move the DDA right so the dockedWIndow can take over the left portion
					newX = ddaRect.Left + DockedWidth;
					break;
				case DockPosition.Right:
					//The DDA stays in the same place.
					newX = ddaRect.Left;
					break;
			}
			//Move the DDA to its new position
			var ddaPoint = new Point(newX, ddaRect.Top);
			ConvertToMainWndClientCoord(ref ddaPoint);
			//And reduce its width
			var newWidth = ddaRect.Right - ddaRect.Left - DockedWidth;
			MoveDocumentAreaHelper(ddaPoint.X, ddaPoint.Y, newWidth, ddaRect.Height);
		}

		protected void SafeMoveWindow(ref IDockingDocumentArea window, int x, int y, int nWidth, int nHeight, bool bRepaint) {
			//Lose the lock while the document area is moved
			ScreenLoseLock = true;
			window.Move(x, y, nWidth, nHeight, bRepaint);

			//Single document interface apps need the move applied twice
			if (Globals.OfficeApplication.IsSingleDocumentInterface) {
				window.Move(x, y, nWidth, nHeight, bRepaint);
			}
			ScreenLoseLock = false;
		}

		protected void ResizeDocumentArea(int sizeChange, DockPosition dockPos) {
			var ddaRect = DocumentArea.Rect;

			//Determine where the document area's top left corner should be
			int newX = 0;
			switch (dockPos) {
				case DockPosition.Left:
					//Our shortfall - to reduce the width, actually moves the
					//document area to the left.
					newX = ddaRect.Left - sizeChange;
					break;
				case DockPosition.Right:
					//The document area keeps its left edge.
					newX = ddaRect.Left;
					break;
			}

			//Which is then converted to taskpane client coordinates
			var point = new Point(newX, ddaRect.Top);
			ConvertToMainWndClientCoord(ref point);

			MoveDocumentAreaHelper(point.X, point.Y, ddaRect.Width + sizeChange, ddaRect.Height);
		}

		protected void MoveDocumentArea(int shift) {
			var ddaRect = DocumentArea.Rect;

			var point = new Point(ddaRect.Left, ddaRect.Top);
			ConvertToMainWndClientCoord(ref point);
			//Shift positions the document area towards current docking location.
			MoveDocumentAreaHelper(point.X + shift, point.Y, ddaRect.Width, ddaRect.Height);
		}

		protected virtual void PositionDockedContainer() {
			switch (DockPos) {
				case DockPosition.Left:
					DockLeft();
					break;
				case DockPosition.Right:
					DockRight();
					break;
			}

			IntPtr hwndStyle = WinApi.GetWindowLongPtr(Container.Handle, -16);
			// The style word is read at pointer size, so the same code runs in 32 and 64 bit
			// processes.
			var style = IntPtr.Size == 8 ? hwndStyle.ToInt64() : hwndStyle.ToInt32();
			// Ensure WS_CLIPSIBLINGS is set on the container
			style |= 0x04000000L;
			WinApi.SetWindowLongPtr(new HandleRef(Container, Container.Handle), -16, new IntPtr(style));
		}

		private void DockLeft() {
			var r = DocumentArea.Rect;
			var p = new Point(r.Left - DockedWidth, r.Top);
			ConvertToMainWndClientCoord(ref p);
			SafeMoveWindow(Container.Handle, p.X, p.Y, DockedWidth, r.Height, true);
		}

		private void DockRight() {
			var r = DocumentArea.Rect;
			var p = new Point(r.Right, r.Top);
			ConvertToMainWndClientCoord(ref p);
			SafeMoveWindow(Container.Handle, p.X, p.Y, DockedWidth, r.Height, true);
		}

		protected void HandleDockPosChange(DockPosition oldDockPos) {
			//Don't do any kind of updating if the pane is supposed to be hidden
			if (!Visible)
				return;
			TPLogger.Debug($"Changing from {oldDockPos} to {_dockSettings.DockPos}");
			// Docking from the floating state.
			if (oldDockPos == DockPosition.Undocked) {
				Container.FormBorderStyle = FormBorderStyle.None;
				// The floating bounds are saved before reparenting, so floating again brings the
				// window back where it was.
				FloatLocation = Container.Location;
				FloatSize = Container.Size;
				SetOwner(IntPtr.Zero);
				SafeSetParent(MainWindowHandle);
				if (_isCurrentlyVisible) ResizeDocumentAreaForContainer();
				PositionContainer();
			}
			// Special case to move the doc area to the right.
			else if (oldDockPos == DockPosition.Left && DockPos == DockPosition.Right) {
				// The document area moves left by the container width, into the gap left docking
				// made; its width stays as is.
				if (_isCurrentlyVisible) MoveDocumentArea(-Container.Width);
				PositionContainer();
			} else if (oldDockPos == DockPosition.Right && DockPos == DockPosition.Left) {
				if (_isCurrentlyVisible) MoveDocumentArea(Container.Width);
				PositionContainer();
			} else {
				// Make sure we save the existing position before updating it
				_dockSettings.PositionWhenLastDocked = oldDockPos;

				if (_isCurrentlyVisible) {
					//Increase doc area size by width of our floating window
					ResizeDocumentArea(Container.Width, oldDockPos);
				}

				//Use the base float'er, we don't do anything special
				base.FloatContainer();

				// Move the label bar as well
				_dragLabel.UpdateDockRects();

			}
		}

		public void RevertToDefaults() {
			// Invoke to remove borders
			if (!Visible && DockPos == DockPosition.Undocked) {
				Container.FormBorderStyle = FormBorderStyle.None;
				this.SafeSetParent(this.MainWindowHandle);
			}

			// Default dock position
			// Also removes borders
			DockPos = DockPosition.Right;
			//Default width
			DockedWidth = DockingSettings.DpiAdjustedDefaultWidth;
			//Create new dockingsettings to replace our current settings

			bool savedVisiblility = Visible;
			var savedDockSettings = new DockingSettings(SettingsRegistryKey) {Visible = savedVisiblility, AutoPersist = true};			
			this._dockSettings = savedDockSettings;

			Rectangle savedRect = DocumentAreaDockable.Rect;
			Point point;
			// When hidden the document area is full width, so the floating spot is pulled in by
			// the width to stay on screen.
			if (!Visible) point = new Point(savedRect.Right - DockedWidth, savedRect.Top);
			else point = new Point(savedRect.Right, savedRect.Top);
			FloatLocation = point;
		}

		public void SetDockedWidth(string width) {
			if (string.IsNullOrWhiteSpace(width)) return;

			var screen = Screen.FromRectangle(Container.DesktopBounds);
			int newDockedWidth = CalculateNewWidthValue(width, screen);
			if (DockPos != Popout.Model.DockPosition.Undocked) {
				PositionDockedContainer();
			}
			this.DockedWidth = newDockedWidth;
			this.PositionContainer();
		}

		private static int CalculateNewWidthValue(string width, Screen closestScreen) {
			var cleanedWidth = width.Trim();
			// "25%" gives a share of the working area width and goes through DPI adjustment; a
			// plain number is used as pixels. Anything that fails to parse falls back to the
			// DPI-adjusted default.
			if (cleanedWidth.EndsWith("%")) {
				// Percentage
				var rawPercentage = cleanedWidth.TrimEnd(new []{'%'});
				if(!double.TryParse(rawPercentage, out var rawWidth)) return DockingSettings.DpiAdjustedDefaultWidth;
				// Convert percentage value to integer
				var rawNewWidth = (int)Math.Round(closestScreen.WorkingArea.Width * rawWidth / 100d);
				var newWidth = FloatingControlSettings.DpiAdjustedValue(rawNewWidth);
				// If DPI scaling would make the pane wider than the screen, the unscaled value is
				// used.
				return closestScreen.WorkingArea.Width >= newWidth ? newWidth : rawNewWidth;
			}
			//Straight value
			if (!double.TryParse(width, out var rawValue)) return DockingSettings.DpiAdjustedDefaultWidth;
			return (int)Math.Round(rawValue);
		}

		public bool IsHandleSidebarOwner(IntPtr windowHandle) {
			return DocumentAreaDockable.OwnerHandle == windowHandle;
		}
	}
}
