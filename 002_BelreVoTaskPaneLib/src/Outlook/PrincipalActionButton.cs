/*
 * Subclasses an existing native button window so a left click raises Pressed instead of reaching
 * the button, provided the button is enabled, someone is listening and the optional delegate
 * allows it. On each such press, a short-lived highlight is shown. The highlight is a layered
 * popup over the button's screen rectangle, filled with the Office pressed colour for the given
 * version and drawn at partial alpha. It destroys itself on its first timer tick.
 */
namespace BelreVo.TaskPane.Lib.Outlook
{
    using System;
    using System.Drawing;
    using System.Windows.Forms;

    using BelreVo.Utilities.Atlas;

    internal sealed class PrincipalActionButtonHighlight : NativeWindow, IDisposable
    {
        /// <summary>
        /// Alpha out of 255 applied by the layered window to the whole highlight.
        /// </summary>
        private const Byte InitialAlpha = 112; // 255 * 0.44 is what Office puts as the alpha for the pressed rect
        /// <summary>
        /// Identifier for the timer whose single tick destroys the highlight.
        /// </summary>
        private const Int32 TimerId = 48879;
        private const Int32 TimerFreqInMs = 50;

        private const Int32 Office14PressRgb = 16767340; // 0xFF 0xD9 0x6C
        private const Int32 Office15PressRgb = 11981808; // 0xB6 0xD3 0xF0

        private readonly Int32 _pressButtonRgb;

        /// <summary>
        /// Office version 14 gets one pressed colour and every other version gets the other.
        /// </summary>
        internal PrincipalActionButtonHighlight(PrincipalActionButton actionButton, Int32 officeVersion)
        {
            var cp = new CreateParams();

            var wr = WinApi.GetWindowRect(actionButton.Handle);

            cp.X = wr.Left;
            cp.Y = wr.Top;
            cp.Width = wr.Width;
            cp.Height = wr.Height;
            if (officeVersion == 14)
            {
                _pressButtonRgb = Office14PressRgb;
            }
            else
            {
                _pressButtonRgb = Office15PressRgb;
            }

            cp.Style = unchecked((Int32)(WinApi.WindowStyles.WS_POPUP));
            // Layered allows the alpha, no-activate keeps focus where it was, transparent lets
            // mouse input fall through to the button, and tool window keeps the popup off the
            // taskbar.
            cp.ExStyle = ((Int32)(WinApi.WindowStylesEx.WS_EX_LAYERED | WinApi.WindowStylesEx.WS_EX_NOACTIVATE |
                                  WinApi.WindowStylesEx.WS_EX_TRANSPARENT | WinApi.WindowStylesEx.WS_EX_TOOLWINDOW));
            cp.Parent = actionButton.Handle;

            this.CreateHandle(cp);
            WinApi.SetLayeredWindowAttributes(
                this.Handle, 0, InitialAlpha, (UInt32)WinApi.LayeredWindowMode.LWA_ALPHA);

            WinApi.ShowWindow(this.Handle, WinApi.ShowWindowCmd.SW_SHOWNOACTIVATE);
            WinApi.SetWindowPos(
                this.Handle, actionButton.Handle, 0, 0, 0, 0, (UInt32)(WinApi.SetWindowPosFlags.SWP_NOMOVE |
                    WinApi.SetWindowPosFlags.SWP_NOSIZE | WinApi.SetWindowPosFlags.SWP_NOZORDER |
                    WinApi.SetWindowPosFlags.SWP_NOACTIVATE));
            // The first tick arrives after about 50 ms, and the WM_TIMER branch then destroys the
            // window, so the highlight is only a brief flash.
            WinApi.SetTimer(this.Handle, new IntPtr(TimerId), TimerFreqInMs, IntPtr.Zero);
        }

        protected override void WndProc(ref Message m)
        {
            try
            {
                switch (m.Msg)
                {
                    case WinApi.WM_PAINT:
                        var g = Graphics.FromHwnd(m.HWnd);
                        var winDims = WinApi.GetClientRect(this.Handle);

                        // Puts 0xFF in the top byte above the RGB value, making the brush opaque;
                        // the see-through effect comes only from the layered alpha.
                        var fillArgb = unchecked((Int32)(0xFF << 24)) + _pressButtonRgb;

                        var pen = new Pen(Color.Black, 2);
                        var fill = new SolidBrush(Color.FromArgb(fillArgb));

                        g.FillRectangle(fill, winDims.Left, winDims.Top, winDims.Width, winDims.Height);
                        g.DrawRectangle(pen, winDims.Left, winDims.Top, winDims.Width, winDims.Height);
                        pen.Dispose();
                        fill.Dispose();
                        g.Dispose();

                        break;
                    case WinApi.WM_TIMER:
                        // Destroys the highlight on the first tick, so the timer never fires twice
                        // for the same window.
                        this.Dispose();
                        break;
                }

                base.WndProc(ref m);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        public void Dispose()
        {
            if (this.Handle != IntPtr.Zero)
            {
                this.DestroyHandle();
            }
        }
    }

    /// <summary>
    /// Wraps a button window this code does not own; Dispose must run to detach from it.
    /// </summary>
    public class PrincipalActionButton : NativeWindow, IDisposable
    {
        private PrincipalActionButtonHighlight _highlight;
        private readonly Func<bool> _isEnabledDelegate;
        private readonly Int32 _officeVersion;

        public bool Enabled { get; private set; }

        public event EventHandler<EventArgs> Pressed;

        public PrincipalActionButton(IntPtr handle, Func<bool> isEnabledDelegate, Int32 officeVersion)
        {
            this.AssignHandle(handle);
            _isEnabledDelegate = isEnabledDelegate;
            // Initial state comes from the window itself; later changes arrive as WM_ENABLE.
            this.Enabled = WinApi.IsWindowEnabled(handle);
            _officeVersion = officeVersion;
        }

        protected override void WndProc(ref Message m)
        {
            try
            {
                var cancelBaseWndProc = false;
                switch (m.Msg)
                {
                    case WinApi.WM_ENABLE:
                        // A non-zero wParam means the window is being enabled.
                        this.Enabled = m.WParam != IntPtr.Zero;
                        break;
                    case WinApi.WM_LBUTTONDOWN:
                        // Without subscribers or while disabled, the click goes to the native
                        // button as usual.
                        if (this.Enabled && this.Pressed != null)
                        {
                            if (_isEnabledDelegate == null || _isEnabledDelegate())
                            {
                                // Each press replaces the reference, and an earlier highlight
                                // still removes itself on its own timer.
                                _highlight = new PrincipalActionButtonHighlight(this, _officeVersion);
                                this.OnPressed(EventArgs.Empty);
                                // Swallowing the message keeps the native button from also
                                // handling this click.
                                cancelBaseWndProc = true;
                            }
                        }

                        break;
                }

                if (!cancelBaseWndProc)
                {
                    base.WndProc(ref m);
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void OnPressed(EventArgs args)
        {
            if (this.Pressed != null)
            {
                this.Pressed(this, args);
            }
        }

        public void Dispose()
        {
            // Do NOT change the order of these two lines
            if (_highlight != null)
            {
                // The highlight popup was created with this window as its parent, so it is torn
                // down while this wrapper is still attached to that window.
                _highlight.Dispose();
            }

            this.ReleaseHandle();
        }
    }
}
