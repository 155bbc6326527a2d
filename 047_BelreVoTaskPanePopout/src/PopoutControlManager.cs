/*
 * Hosts a WPF user control inside a floating WinForms window. Setup wraps the control with
 * WinFormWrapper and passes the wrapper's form to the base Setup. The overrides here build the
 * title bar, hook container events, and load per-key settings from the pop-out registry. The
 * Escape key, the pop-in button, the close button and a user close of the form all lead to
 * PopInControl. It detaches the control, hands it to the pop-in delegate registered for its key,
 * and shuts the window down. The sealed subclasses differ only in the child window class searched
 * for to find the document area, and in IsSingleDocumentInterface.
 */
using BelreVo.Utilities.Atlas;
using System;
using System.Windows.Controls;
using System.Windows.Forms;
using System.Windows.Input;

using Form = System.Windows.Forms.Form;
using Panel = System.Windows.Forms.Panel;
using PictureBox = System.Windows.Forms.PictureBox;
using UserControl = System.Windows.Controls.UserControl;
using BelreVo.TaskPane.Lib;
using System.Drawing;

namespace BelreVo.TaskPane.Popout
{
    public abstract class PopoutControlManager : FloatingControlManager
    {

        #region Fields



        public UserControl Control;

        private PopoutControlSettings _popSettings;
        private string _title;
        #endregion

        #region Properties

        /// <summary>
        /// Each read calls MakeTransparent on the resource bitmap, so pixels of that gray become
        /// transparent against the button's background color.
        /// </summary>
        private Bitmap _closeButtonBitmap
        {
            get
            {
                var btm = Properties.Resources.xclosebtnimage;
                btm.MakeTransparent(System.Drawing.Color.FromArgb(212, 212, 212));
                return btm;
            }
        }
        protected override FloatingControlSettings PopoutWindowSettings { get { return _popSettings; } }
        #endregion

        #region Behaviors

        /// <summary>
        /// _title is stored before the base Setup so that InitializeControls can use it. The key
        /// handler is attached to the WPF control, and the control is focused so that key presses
        /// reach ControlKeyDown.
        /// </summary>
        internal void Setup(string keyName, UserControl control, string title = "")
        {
            Control = control;
            _title = title;
            var wrapper = new WinFormWrapper(control);
            wrapper.Load();

            Setup(keyName, wrapper.FormContainer);

            Control.KeyDown += ControlKeyDown;
            Control.Focus();
        }

        /// <summary>
        /// The closing, resize and activation handlers are attached here, after the container is
        /// floated. ContainerClosing is what turns a user close into a pop-in.
        /// </summary>
        protected override void FinishSetup()
        {
            FloatContainer();

            //Set common form properties
            UpdateDragLabelMaximumSize();
            Container.Activated += ContainerActivated;
            Container.Deactivate += ContainerDeactivate;
            Container.Resize += ContainerResize;
            Container.ResizeEnd += ContainerResizeEnd;
            Container.FormClosing += ContainerClosing;
            SaveSettings();
            PositionContainer();
        }

        public void TakeFocus()
        {
            Control.Focus();
        }

        public void PopInControl(bool enabledInSidebar = true)
        {

            // Focus goes back to the main window before the floating form is emptied and closed.
            WinApi.SetFocus(this.MainWindowHandle);
            // A WPF element can have only one parent. Clearing each ElementHost's Child frees the
            // control so the pop-in delegate can place it elsewhere.
            foreach (var control in Container.Controls)
            {
                var ehost = control as System.Windows.Forms.Integration.ElementHost;
                if (ehost != null)
                    ehost.Child = null;
            }
            Container.Controls.Clear();
            // Popped is cleared and the pane manager prepared only when the pane manager is alive
            // and the control should be enabled in the sidebar. Otherwise the delegate is told
            // false. Shutdown runs in both cases.
            if (!Globals.PaneManager.IsDisposed && enabledInSidebar)
            {
                _popSettings.Popped = false;
                PopoutManager.ReadyPaneManagerForPopIn();
                PopoutManager.ExecutePopInDelegate(KeyName, Control, true);
            }
            else
            {
                PopoutManager.ExecutePopInDelegate(KeyName, Control, false);
            }
            Shutdown();
        }

        private void ControlKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            // Escape behaves like the close button: the control returns to the sidebar without
            // being enabled there.
            if (e.Key == Key.Escape)
            {
                PopInControl(false);
                e.Handled = true;
            }
        }


        private void PopIntoSidebar(Object sender, EventArgs e)
        {
            PopInControl(true);
        }

        private void CloseIntoSidebar(Object sender, EventArgs e)
        {
            PopInControl(false);
        }

        private void ContainerClosing(Object sender, FormClosingEventArgs e)
        {
            try
            {
                // Only closes started by the user are cancelled and turned into a pop-in. Closes
                // for any other reason go ahead.
                if (e.CloseReason == CloseReason.UserClosing)
                {
                    e.Cancel = true;
                    PopInControl(false);
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void ContainerResize(Object sender, EventArgs e)
        {
            UpdateDragLabelMaximumSize();
        }

        public override void Shutdown()
        {
            base.Shutdown();
            Control.KeyDown -= new System.Windows.Input.KeyEventHandler(ControlKeyDown);

            // FormClosing is unhooked first, so the Close call below is not cancelled by
            // ContainerClosing.
            Container.FormClosing -= ContainerClosing;
            // AutoPersist is switched off before Visible changes and the form closes.
            _popSettings.AutoPersist = false;
            Visible = false;
            Container.Close();
            PopoutManager.RemoveFromPopList(KeyName);
        }

        protected override void ContainerResizeEnd(Object sender, EventArgs e)
        {
            try
            {
                // Size and location are recorded only while the container is floating.
                if (!IsFloating)
                    return;

                //Persist the updated settings
                FloatSize = new System.Drawing.Size(Container.Size.Width,
                                                  Container.Size.Height + 20);
                FloatLocation = new System.Drawing.Point(Container.Location.X,
                                                  Container.Location.Y);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Starts from default settings. If stored settings exist for KeyName they replace the
        /// defaults, with Popped forced to true. Otherwise the default 420x300 size is centred on
        /// the main window. An exception is logged and leaves whatever was assigned before it.
        /// </summary>
        protected override void LoadWindowSettings()
        {
            _popSettings = new PopoutControlSettings();
            try
            {
                var popSettings = Globals.PopoutRegistry.ReadObject<PopoutControlSettings>(KeyName, new SizeConverter(), new PointConverter());
                if (popSettings != null)
                {
                    _popSettings = (PopoutControlSettings)popSettings;
                    _popSettings.Popped = true;
                }
                else
                {
                    _popSettings.FloatLocation = GetCentralTopLeftCoordinate();
                }
                // The key, AutoPersist and Visible are set on both paths, after Popped, so the
                // loaded object ends up keyed, persisting and visible.
                _popSettings.KeyName = KeyName;
                _popSettings.AutoPersist = true;
                _popSettings.Visible = true;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }



        /// <summary>
        /// Builds the title bar as a top-docked panel. The title label comes first, then a filler
        /// drag label that fills the free space so the whole bar can drag the window. Then come the
        /// pop-in and close picture buttons, each docked right and highlighted on hover.
        /// </summary>
        protected override void InitializeControls()
        {

            Panel = new Panel()
            {
                Name = "mainPanel",
                Dock = DockStyle.Top,
                Location = new System.Drawing.Point(3, 0),
                Padding = new System.Windows.Forms.Padding(Globals.UI.CloseButtonInset),
                BackColor = Globals.UI.TitleBarColor,
                TabStop = false,
                AutoSize = true
            };

            var title = Properties.Resources.BelreVoWindow;
            // The resource title is used when no title was passed to Setup, including when it was
            // left as an empty string.
            if (!string.IsNullOrEmpty(_title))
                title = _title;
            DragLabel = new FloatingDragLabel(this)
            {
                Name = "Drag Me",
                Text = title,
                Font = Globals.UI.TitleBarFont,
                TextAlign = System.Drawing.ContentAlignment.TopLeft,
                ForeColor = Globals.UI.TitleBarTextColor,
                AutoSize = true,
                Location = new System.Drawing.Point(0, 2),
                Cursor = System.Windows.Forms.Cursors.Arrow,
                AutoEllipsis = true
            };
            Panel.Controls.Add(DragLabel);
            var fillerLabel = new FloatingDragLabel(this)
            {
                AutoSize = false,
                Cursor = DragLabel.Cursor,
                Dock = DockStyle.Fill
            };
            Panel.Controls.Add(fillerLabel);

            var popInButton = new PictureBox
            {

                Size = Globals.UI.CloseButtonSize,
                Name = "popInButton",
                Image = Properties.Resources.pop_in,
                SizeMode = PictureBoxSizeMode.StretchImage,
                BackColor = Globals.UI.CloseButtonColor,
                Dock = DockStyle.Right
            };
            var tt = new System.Windows.Forms.ToolTip();
            tt.SetToolTip(popInButton, Properties.Resources.popinTT);

            var popInHighlighter = new MouseoverHighlighter(popInButton, Globals.UI.CloseButtonHoverColor);

            popInButton.Click += PopIntoSidebar;
            // ButtonResize keeps each button square by matching its width to its height.
            popInButton.Resize += ButtonResize;
            Panel.Controls.Add(popInButton);

            var startXbmp = new System.Windows.Forms.PictureBox
            {
                Size = Globals.UI.CloseButtonSize,
                Padding = new System.Windows.Forms.Padding(Globals.UI.CloseButtonPadding),
                Name = "closeButton",
                Image = _closeButtonBitmap,
                SizeMode = PictureBoxSizeMode.StretchImage,
                BackColor = Globals.UI.CloseButtonColor,
                Dock = DockStyle.Right
            };

            var closeXHighlighter = new MouseoverHighlighter(startXbmp, Globals.UI.CloseButtonHoverColor);

            startXbmp.Click += CloseIntoSidebar;
            startXbmp.Resize += ButtonResize;
            Panel.Controls.Add(startXbmp);
            Container.Controls.Add(Panel);
        }

        /// <summary>
        /// Builds a rectangle of the stored float size at the origin and lets the helper centre it
        /// on the main window. The top-left corner is returned; a 420x300 rectangle centred on a
        /// window becomes a point 210 and 150 back from that window's centre.
        /// </summary>
        private System.Drawing.Point GetCentralTopLeftCoordinate()
        {
            var size = _popSettings.FloatSize;
            var rect = new WinApi.RECT
            {
                Left = 0,
                Right = size.Width,
                Top = 0,
                Bottom = size.Height
            };
            WindowStartupLocationHelper.CenterRectangleOnParent(ref rect, MainWindowHandle);
            return new System.Drawing.Point(rect.Left, rect.Top);
        }

        private void ButtonResize(object sender, EventArgs e)
        {
            try
            {
                // The cast ignores any sender that is not a PictureBox.
                var pb = sender as PictureBox;
                if (pb != null)
                    pb.Width = pb.Height;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void UpdateDragLabelMaximumSize()
        {
            try
            {
                // The title's width is capped so the buttons keep their space, and AutoEllipsis
                // shortens longer titles. Example: a container 400 wide with a label 20 high gives
                // a maximum width of 400 - 58 = 342.
                DragLabel.MaximumSize = new Size(Container.Width - (int)(DragLabel.Height * 2.9), DragLabel.Height);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        #endregion
    }

    internal sealed class PPTPopoutWindow : PopoutControlManager
    {
        public PPTPopoutWindow()
        {
            IsSingleDocumentInterface = true;
        }

        protected override void SetDocumentArea()
        {
            // Looks up the MDIClient child of the main window. An existing DocumentArea is reset
            // to that handle rather than replaced.
            var documentAreaHwnd = WinApi.FindWindowEx(MainWindowHandle, IntPtr.Zero, "MDIClient", IntPtr.Zero);
            if (DocumentArea != null)
            {
                DocumentArea.Reset(documentAreaHwnd);
            }
            else
            {
                DocumentArea = new OfficeDocumentArea(this, documentAreaHwnd);
            }
        }
    }

    internal sealed class WordPopoutWindow : PopoutControlManager
    {
        public WordPopoutWindow()
        {
            IsSingleDocumentInterface = true;
        }

        protected override void SetDocumentArea()
        {
            // Looks for a _WwF child first and falls back to _WwB when none is found. If neither
            // exists the handle passed on is IntPtr.Zero.
            var documentAreaHwnd = WinApi.FindWindowEx(MainWindowHandle, IntPtr.Zero, "_WwF", IntPtr.Zero);

            if (documentAreaHwnd == IntPtr.Zero)
                documentAreaHwnd = WinApi.FindWindowEx(MainWindowHandle, IntPtr.Zero, "_WwB", IntPtr.Zero);

            if (DocumentArea != null)
            {
                DocumentArea.Reset(documentAreaHwnd);
            }
            else
            {
                DocumentArea = new OfficeDocumentArea(this, documentAreaHwnd);
            }
        }
    }

    internal sealed class Excel15PopoutWindow : PopoutControlManager
    {
        public Excel15PopoutWindow()
        {
            IsSingleDocumentInterface = true;
        }

        protected override void SetDocumentArea()
        {
            var documentAreaHwnd = WinApi.FindWindowEx(MainWindowHandle, IntPtr.Zero, "XLDesk", IntPtr.Zero);
            if (DocumentArea != null)
            {
                DocumentArea.Reset(documentAreaHwnd);
            }
            else
            {
                DocumentArea = new OfficeDocumentArea(this, documentAreaHwnd);
            }
        }
    }

    internal sealed class Excel11PopoutWindow : PopoutControlManager
    {
        public Excel11PopoutWindow()
        {
            // Uses the same XLDesk lookup as Excel15PopoutWindow; only IsSingleDocumentInterface
            // differs.
            IsSingleDocumentInterface = false;
        }

        protected override void SetDocumentArea()
        {
            var documentAreaHwnd = WinApi.FindWindowEx(MainWindowHandle, IntPtr.Zero, "XLDesk", IntPtr.Zero);
            if (DocumentArea != null)
            {
                DocumentArea.Reset(documentAreaHwnd);
            }
            else
            {
                DocumentArea = new OfficeDocumentArea(this, documentAreaHwnd);
            }
        }
    }
}
