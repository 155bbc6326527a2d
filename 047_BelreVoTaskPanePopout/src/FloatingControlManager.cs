/*
 * Manages a WinForms container that floats above an Office window, showing or hiding it as that
 * window changes. Setup fixes the order: the container is configured, an OfficeMainWindow starts
 * listening to MainWindowHandle, subclasses pick the document area and load settings, the
 * container is parented, and then subclasses build and finish their controls. Visibility rests on
 * two inputs, the stored Visible flag and the live ShouldBeVisible. PositionContainer checks both
 * before it shows or hides the container, and the message hooks call it back when Office changes.
 * ScreenLoseLock is shared by the native-window helpers, so positioning skips its on-screen
 * correction while they run.
 */
#region Imports

using System;
using System.Drawing;
using System.Windows.Forms;

using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;
using OfficeAppInfo = BelreVo.Utilities.Office.OfficeAppInfo;

#endregion Imports

namespace BelreVo.TaskPane.Popout
{
    public abstract class FloatingControlManager
    {
		// initial popped-out container location
		protected const int DefaultStartingPos = 320;

        /// <summary>
        /// Raised only through OnWindowPositionChanged, and nothing in this class calls that
        /// method, so subclasses decide when it fires.
        /// </summary>
        public event WindowPositionChangedEventHandler WindowPositionChanged;

        protected virtual void OnWindowPositionChanged()
        {
            // The null check covers the case where no handler is subscribed, because invoking a
            // null delegate would throw.
            if (WindowPositionChanged != null)
            {
                WindowPositionChanged(this, EventArgs.Empty);
            }
        }

        public virtual Form Container { get; set; }

		// initially main office window is set as MainWindowHandle, but can be updated to a pane, document, etc
		private IntPtr _mainWindowHandle = Globals.OfficeApplication.Hwnd;
        /// <summary>
        /// Setup uses this handle for parenting and FloatContainer uses it as the owner.
        /// ReparentContainerToCurrentWindow swaps it. Its first value is read when the object is
        /// constructed, before Setup runs.
        /// </summary>
        public IntPtr MainWindowHandle { get { return _mainWindowHandle; } set { _mainWindowHandle = value; } }

        /// <summary>
        /// Always true here. An override returning false stops resize saving and SetLocation, keeps
        /// WM_ACTIVATE from hiding the container, and makes OfficeMainWindow ignore modal dialogs.
        /// </summary>
        public virtual bool IsFloating
        {
            get { return true; }
        }

        public virtual bool Visible
        {
            get
            {
				// This is false until PopoutWindowSettings exists, so a manager without loaded
				// settings always counts as hidden.
				return PopoutWindowSettings != null && PopoutWindowSettings.Visible;
            }
            set
            {
                // A set that arrives before settings exist is logged and ignored.
                if (PopoutWindowSettings == null)
                {
                    TPLogger.Error("Attempt to enable whilst not properly loaded.");
                    return;
                }
                // Assigning the current value does nothing, so repeated sets neither reposition
                // nor re-show the window.
                if (PopoutWindowSettings.Visible == value)
                    return;

                try
                {
					// store value
					PopoutWindowSettings.Visible = value;
                    
                    // update based on where our office window is located
					PositionContainer();
				}
                catch (Exception ex)
                {
                    TPLogger.Error(ex);
                }
            }
        }

		// this is the true visibility indicator, it determines what control should be doing when office becomes deactivated, minimized, etc
		public virtual bool ShouldBeVisible
		{
			get
			{
				// Full screen is only checked when the Office application reports itself valid,
				// and the embedded-workbook state only when an Excel application is present. The
				// container is wanted only when neither applies and both the main window and the
				// document area allow it.
				bool isFullScreen = Globals.OfficeApplication.AppIsValid() && Globals.OfficeApplication.DisplayFullScreen;
				bool isEmbedded = Globals.ExcelApplication != null && (Globals.ExcelApplication as Utilities.Office.Excel.ExcelApplication).IsActiveWorkbookEmbedded;
				return !isFullScreen && OfficeMainWindow.ShouldBeVisible && DocumentArea.ShouldBeVisible && !isEmbedded;
			}
		}

        //Use floating dimensions for width and height
        public virtual Point FloatLocation
        {
            // These pass straight through to PopoutWindowSettings, so they fail if settings have
            // not been loaded yet.
            get { return PopoutWindowSettings.FloatLocation; }
            set { PopoutWindowSettings.FloatLocation = value; }
        }

        public virtual Size FloatSize
        {
            get { return PopoutWindowSettings.FloatSize; }
            set { PopoutWindowSettings.FloatSize = value; }
        }

		/// <summary>
		/// This is true only while SafeMoveWindow or SafeSetParent is running, and
		/// PositionContainer skips its working-area correction while it is set.
		/// </summary>
		protected bool ScreenLoseLock { get; set; }

		public virtual bool IsBehindSomething
		{
			get { return false; }
		}

		public int DpiAdjustedMinimumWidth
		{
			get
			{
				try
				{
					// If the adjusted value is 255, the minimum is 255. If it comes back as 150,
					// it is raised to 170. Any failure falls back to 170, so the floor never drops
					// below 170.
					int dpiAdjustedWidth = FloatingControlSettings.DpiAdjustedValue(170);
					return Math.Max(170, dpiAdjustedWidth);
				}
				catch (Exception e)
				{
					TPLogger.Error(e);
					return 170;
				}
			}
		}

		protected string KeyName;
		
		protected virtual FloatingDragLabel DragLabel { get; set; }

        protected Panel Panel;

		/// <summary>
		/// Supplied by subclasses. Visible, FloatLocation, FloatSize and SaveSettings all read it
		/// directly.
		/// </summary>
		protected virtual FloatingControlSettings PopoutWindowSettings { get; set; }

		protected virtual IDocumentArea DocumentArea { get; set; }
		
		/// <summary>
		/// These two flags are set by the activation and title-bar handlers, and they alone pick
		/// the colors in UpdateTitleBarColors.
		/// </summary>
		protected bool _containerIsActive;
		protected bool _mouseInTitleArea;

		protected OfficeMainWindow OfficeMainWindow;

		protected bool IsSingleDocumentInterface;

		#region Initialization/Uninitialization

		/// <summary>
		/// Order matters here. The minimum size needs DpiAdjustedMinimumWidth, OfficeMainWindow is
		/// created before the document area and settings, and SafeSetParent reads Container.Handle,
		/// which creates the form's window. Any exception is logged and rethrown to the caller.
		/// </summary>
		public virtual void Setup(string keyName, Form control)
		{
			try
			{
				KeyName = keyName;

				Container = control;
				Container.MinimumSize = new Size(DpiAdjustedMinimumWidth, 120);
				// A manual start position stops WinForms from placing the form itself, so the
				// Location set later is the one used.
				Container.StartPosition = FormStartPosition.Manual;

				ScreenLoseLock = false;

				// make sure we are subscribed to main window so that we can float/hide/etc
				OfficeMainWindow = CreateOfficeMainWindow();

				// Subclasses choose DocumentArea and load their window settings before the
				// container is parented to MainWindowHandle and its controls are built.
				SetDocumentArea();
				LoadWindowSettings();

				SafeSetParent(MainWindowHandle);

				InitializeControls();

				FinishSetup();
			}
			catch (Exception e)
			{
				TPLogger.Error("Error constructing WindowManager", e);
				throw;
			}
		}

		/// <summary>
		/// An overridable factory, so a subclass can supply its own OfficeMainWindow type. The
		/// instance hooks MainWindowHandle in its constructor.
		/// </summary>
		protected virtual OfficeMainWindow CreateOfficeMainWindow()
		{
			return new OfficeMainWindow(this);
		}

        protected abstract void SetDocumentArea();

        protected abstract void InitializeControls();

        protected abstract void LoadWindowSettings();

        protected abstract void FinishSetup();

		#endregion Initialization/Uninitialization

		#region Container Callbacks

        /// <summary>
        /// Activation state only feeds title bar coloring, and errors are logged rather than thrown
        /// out of the event handler.
        /// </summary>
        protected void ContainerDeactivate(object sender, EventArgs e)
        {
            try
            {
				_containerIsActive = false;
                UpdateTitleBarColors();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        protected virtual void ContainerActivated(object sender, EventArgs e)
        {
            try
            {
				_containerIsActive = true;
                UpdateTitleBarColors();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Size and location are saved only when a resize or move ends, and only while floating, so
        /// intermediate drag positions are not written.
        /// </summary>
        protected virtual void ContainerResizeEnd(object sender, EventArgs e)
        {
            try
            {
                // save values
                if (IsFloating)
                {
                    FloatSize = Container.Size;
                    FloatLocation = Container.Location;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

		#endregion Container Callbacks

		#region Position Container

        public virtual void PositionContainer()
        {
			// The container is shown only when both the stored flag and the live Office state
			// allow it; otherwise it is hidden.
			if (Visible && ShouldBeVisible)
			{
				if (!ScreenLoseLock)
				{
					//Force screen within working area
					Screen screen = Screen.FromRectangle(Container.DesktopBounds);
					// If the container lies completely outside its nearest screen's working area,
					// it is centered and shrunk to fit. For a working area of 1920x1040 and a
					// container of 400x600, the new location is (760, 220).
					if (!screen.WorkingArea.IntersectsWith(Container.DesktopBounds))
					{
						Rectangle rectangle = Screen.GetWorkingArea(Container);
						Container.Location = new Point((rectangle.Width - Container.Width) / 2, (rectangle.Height - Container.Height) / 2);
						//Resize for screens smaller than container
						if (screen.WorkingArea.Width < Container.DesktopBounds.Width)
						{
							Container.Width = screen.WorkingArea.Width;
						}
						if (screen.WorkingArea.Height < Container.DesktopBounds.Height)
						{
							Container.Height = screen.WorkingArea.Height;
						}
					}
				}
				// show window, above most things
				WinApi.ShowWindow(Container.Handle, WinApi.ShowWindowCmd.SW_SHOWNOACTIVATE);
				// HWND_TOP with the no-size, no-move and no-activate flags only raises the
				// container in Z order, so focus stays in Office.
				WinApi.SetWindowPos(Container.Handle, WinApi.HWND_TOP, 0, 0, 0, 0, (uint)(WinApi.WindowPosFlags.DoNotChangeSize | WinApi.WindowPosFlags.DoNotChangePosition | WinApi.WindowPosFlags.DoNotActivate));
			}
			else
			{
				Container.Hide();
			}
        }
        
		#endregion Position Container

		/// <summary>
		/// Nothing happens for a zero handle or outside single-document mode. For the same handle,
		/// the container is only repositioned.
		/// </summary>
		public virtual void ReparentContainerToCurrentWindow(IntPtr newWindowHandle)
		{
			if (newWindowHandle == IntPtr.Zero)
				return;

			if (!IsSingleDocumentInterface)
				return;

			if (newWindowHandle == MainWindowHandle)
			{
				PositionContainer();
			}
			else
			{
				// The container becomes owned by the new window. MainWindowHandle is swapped
				// before SetDocumentArea, so the area is rebuilt against the new window, and the
				// OfficeMainWindow hook is moved so the new window's messages drive the container.
				this.SetOwner(newWindowHandle);

				MainWindowHandle = newWindowHandle;

				SetDocumentArea();

				UpdateListeners(newWindowHandle);

				PositionContainer();
			}
		}

		public void ReparentContainerToCurrentWindow(string newWindowHandle)
		{
			if (!IsSingleDocumentInterface)
				return;

			// The string is treated as a window caption. If the lookup yields a zero handle, the
			// IntPtr overload returns without changing anything.
			ReparentContainerToCurrentWindow(WindowFromCaption.FindWindowFromCaption(newWindowHandle));
		}

		#region Colors

        protected void HighlightTitleBar(object sender, EventArgs e)
        {
            try
            {
				_mouseInTitleArea = true;
                UpdateTitleBarColors();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        protected void UnhighlightTitleBar(object sender, EventArgs e)
        {
            try
            {
				_mouseInTitleArea = false;
                UpdateTitleBarColors();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Hover takes precedence over active, which takes precedence over the default colors.
        /// Panel and DragLabel must be assigned before any caller reaches this method.
        /// </summary>
        protected void UpdateTitleBarColors()
        {
			Color backColor, textColor;
			if (_mouseInTitleArea)
			{
				backColor = Globals.UI.TitleBarHoverColor;
				textColor = Globals.UI.TitleBarTextColor;
			}
			else if (_containerIsActive)
			{
				backColor = Globals.UI.TitleBarActivatedColor;
				textColor = Globals.UI.TitleBarActivatedTextColor;
			}
			else
			{
				backColor = Globals.UI.TitleBarColor;
				textColor = Globals.UI.TitleBarTextColor;
			}

			Panel.BackColor = backColor;
			DragLabel.ForeColor = textColor;
		}

		#endregion Colors

		#region Uninitialization

		/// <summary>
		/// This only persists settings. It calls Persist on PopoutWindowSettings directly, so
		/// settings must have been loaded.
		/// </summary>
		public virtual void Shutdown()
		{
			SaveSettings();
		}

		protected virtual void SaveSettings()
		{
			TPLogger.Info("Saving poppable window settings");

			PopoutWindowSettings.Persist();
		}

		#endregion Uninitialization

        /// <summary>
        /// Ignored when not floating.
        /// </summary>
        public void SetLocation(Point newScreenCoordinates)
        {
			if (IsFloating)
                Container.Location = newScreenCoordinates;
        }

		/// <summary>
		/// Retargets the message hook. ModifyHandle restores the visibility flags saved for that
		/// handle, or starts fresh ones.
		/// </summary>
		public void UpdateListeners(IntPtr mainHandle)
		{
			if (OfficeMainWindow != null)
				OfficeMainWindow.ModifyHandle(mainHandle);
		}

		/// <summary>
		/// Moves the container to the saved float rectangle and detaches it from any parent so it
		/// becomes top-level. MainWindowHandle then becomes its owner, which keeps it above that
		/// window and hides it when the owner is minimized. Layout is suspended while the border
		/// style and control box change.
		/// </summary>
		protected void FloatContainer()
		{
			Container.SuspendLayout();

			SafeMoveWindow(Container.Handle, FloatLocation.X, FloatLocation.Y, FloatSize.Width, FloatSize.Height, true);
            
			SafeSetParent(IntPtr.Zero);
			SetOwner(MainWindowHandle);

			Container.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable;
			Container.ControlBox = false;
			Container.ResumeLayout();
		}

		/// <summary>
		/// Wraps MoveWindow with ScreenLoseLock, so a PositionContainer reached during the move
		/// does not recenter the window.
		/// </summary>
		protected void SafeMoveWindow(IntPtr hWnd, int x, int y, int nWidth, int nHeight, bool bRepaint)
		{
			ScreenLoseLock = true;
			WinApi.MoveWindow(hWnd, x, y, nWidth, nHeight, bRepaint);
			ScreenLoseLock = false;
		}

        /// <summary>
        /// WS_CHILD is added before SetParent and removed after it, so the parent link is made
        /// while the window has the child style but the window ends up without it. The style word
        /// is read as 64-bit or 32-bit to match the process.
        /// </summary>
        public void SafeSetParent(IntPtr hWndNewParent)
		{
			ScreenLoseLock = true;

			IntPtr handle = Container.Handle;
			IntPtr ptrWinLong = WinApi.GetWindowLongPtr(Container.Handle, WinApi.GWL_STYLE);
			long winlong = IntPtr.Size == 8 ? ptrWinLong.ToInt64() : ptrWinLong.ToInt32();
			winlong |= (uint)WinApi.WindowStyles.WS_CHILD;
			WinApi.SetWindowLongPtr(new System.Runtime.InteropServices.HandleRef(Container, Container.Handle), WinApi.GWL_STYLE, new IntPtr(winlong));
			WinApi.SetParent(handle, hWndNewParent);
			ptrWinLong = WinApi.GetWindowLongPtr(Container.Handle, WinApi.GWL_STYLE);
			winlong = IntPtr.Size == 8 ? ptrWinLong.ToInt64() : ptrWinLong.ToInt32();
			winlong &= ~((long)(uint)WinApi.WindowStyles.WS_CHILD);
			WinApi.SetWindowLongPtr(new System.Runtime.InteropServices.HandleRef(Container, Container.Handle), WinApi.GWL_STYLE, new IntPtr(winlong));

			ScreenLoseLock = false;
		}

        /// <summary>
        /// GWL_HWNDPARENT on a top-level window sets its owner, which controls Z order and
        /// minimizing together, not its parent.
        /// </summary>
        public void SetOwner(IntPtr hWndNewOwner)
        {
            WinApi.SetWindowLongPtr(new System.Runtime.InteropServices.HandleRef(Container, Container.Handle), WinApi.GWL_HWNDPARENT, hWndNewOwner);
        }

        /// <summary>
        /// Invalidates the container and every child window so all of them repaint.
        /// </summary>
        public void RedrawContainer()
        {
            WinApi.RedrawWindow(Container.Handle, IntPtr.Zero, IntPtr.Zero, WinApi.RedrawWindowFlags.Invalidate | WinApi.RedrawWindowFlags.AllChildren);
        }
    }
}
