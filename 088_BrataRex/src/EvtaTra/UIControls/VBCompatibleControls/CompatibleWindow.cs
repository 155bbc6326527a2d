/*
 * Base window that adds owner handling, property shims and a show-mode switch on top of
 * TrackedWindow. With a non-zero parent handle, the constructor makes that handle the native owner
 * and centres the window on it; with none, it only logs a warning. Show() and ShowDialog() both go
 * through Show(FormShowConstants). That method sends Modeless, Modal and NonBlockingModal to
 * ShowModalDialogWithSdiMonitor and falls back to a plain modeless show if that throws. Once the
 * native handle exists, a message hook turns a system close command into an Escape access key.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using EvtaTra.Models;
using EvtaTra.Utilities;
using DMUtilities;
using BelreVo.Utilities.Atlas;
using Control = System.Windows.Controls.Control;
using Logger = EvtaTra.Utilities.Logger;
using UserControl = System.Windows.Controls.UserControl;

namespace EvtaTra.UIControls.VBCompatibleControls
{
    // This class is used for decoupling the WPF windows to VB reference of TrackedWindow class.
    public class CompatibleWindow : TrackedWindow
    {
        /// <summary>
        /// Non-null only when a non-zero parent handle was passed to the constructor.
        /// </summary>
        protected WindowInteropHelper Helper;
        private readonly WindowStartupLocationHelper _windowStartupLocationHelper;

        public CompatibleWindow() : this(IntPtr.Zero)
        {
            
        }

        public CompatibleWindow(IntPtr parentWindowHandle)
        {
            if (parentWindowHandle != IntPtr.Zero)
            {
                Helper = new WindowInteropHelper(this)
                {
                    Owner = parentWindowHandle
                };
                WindowStartupLocation = WindowStartupLocation.CenterOwner;
                _windowStartupLocationHelper = new WindowStartupLocationHelper(this, Helper.Owner);
            }
            else
            {
                Logger.LogWarning("Parent window handle is not being passed in.");
            }
        }

        public string Caption
        { get { return Title; } set { Title = value; } }

        public bool Cancelled { get; set; }

        /// <summary>
        /// MaximizeBox property emulation: without it the window can be minimized but not maximized or resized.
        /// </summary>
        public bool HasMaximizeBox
        {
            // CanResize and CanResizeWithGrip both read as true, but setting true always picks
            // CanResize, so a grip is lost after a round trip.
            get { return ResizeMode == ResizeMode.CanResize || ResizeMode == ResizeMode.CanResizeWithGrip; }
            set { ResizeMode = value ? ResizeMode.CanResize : ResizeMode.CanMinimize; }
        }

        /// <summary>
        /// Whether the window opens maximized (VB form's WindowState).
        /// </summary>
        public bool ShowMaximized
        {
            get { return WindowState == WindowState.Maximized; }
            set { WindowState = value ? WindowState.Maximized : WindowState.Normal; }
        }

        /// <summary>
        /// A new interop helper is made on each read, and the handle is zero until the native
        /// window has been created.
        /// </summary>
        public IntPtr HWnd => new WindowInteropHelper(this).Handle;

        public virtual void Show(FormShowConstants showMode)
        {
            try
            {
                // These three modes are cast by value to SupportedModal, so their numeric values
                // must line up between the two enums. Any other mode shows the window modeless.
                if (showMode == FormShowConstants.Modeless || showMode == FormShowConstants.Modal || showMode == FormShowConstants.NonBlockingModal)
                {
                    ShowModalDialogWithSdiMonitor((SupportedModal)showMode);
                    return;
                }

                base.Show();
            }
            catch (Exception ex)
            {
                // The fallback shows the window modeless so a failure in the chosen mode still
                // leaves it on screen; a second failure is only logged.
                Logger.LogError($"Failed to show {GetType().Name} as type {Enum.GetName(typeof(FormShowConstants), showMode)}", ex);
                Logger.LogDebug($"Trying to show {GetType().Name} as modeless form instead.");
                try
                {
                    base.Show();
                }
                catch (Exception ex2)
                {
                    Logger.LogError($"Failed to re-show {GetType().Name} as modeless form",
                        ex2);
                }
            }
        }

        /// <summary>
        /// Show and ShowDialog both map to Modeless here; SmartAuditingBase overrides both to use
        /// NonBlockingModal.
        /// </summary>
        public virtual void Show()
        {
            Show(FormShowConstants.Modeless);
        }

        public virtual void ShowDialog()
        {
            Show(FormShowConstants.Modeless);
        }

        public void ActiveForm()
        {
            Activate();
        }

        protected virtual Control DefaultControl
        {
            get { return null; }
        }

        /// <summary>
        /// Whether the window's place is kept between its uses (a window that says so tracks it).
        /// </summary>
        protected virtual bool RestoreLocation
        {
            get { return false; }
        }

        protected override void OnSourceInitialized(System.EventArgs e)
        {
            try
            {
                base.OnSourceInitialized(e);

                // The hook can only be added once the native window source exists, so it is added
                // here and not in the constructor.
                var source = PresentationSource.FromVisual(this) as HwndSource;

                if (source != null)
                {
                    source.AddHook(WndProc);
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        protected override void OnInitialized(System.EventArgs e)
        {
            base.OnInitialized(e);
            // The default icon is applied on initialization; subclasses can change it by
            // overriding SetDefaultIcon.
            SetDefaultIcon();
        }

        protected virtual void SetDefaultIcon()
        {
            this.SetDefaultBelreVoIcon();
        }

        private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            const int WMSYSCOMMAND = 0x0112;
            const int SCCLOSE = 0xF060;
            var intWParam = wParam.ToInt32();

            // Masking with 0xFFF0 drops the low four bits of the system command, so a close
            // request is recognised whatever those bits hold. It is acted on only while the window
            // is enabled.
            if (msg == WMSYSCOMMAND && (intWParam & 0xFFF0) == SCCLOSE && DMUtilities.Win.IsWindowEnabled(HWnd))
            {
                // The close is forwarded as an Escape access key, which invokes a button marked as
                // cancel. handled stays false and zero is returned, so the close message still
                // gets default processing.
                AccessKeyManager.ProcessKey(null, "\x1B", false);
            }

            return IntPtr.Zero;
        }

        /// <summary>
        /// Does nothing when DefaultControl is null, which is what the base class returns.
        /// </summary>
        protected virtual void FocusDefaultControl()
        {
            if (DefaultControl != null)
            {
                DefaultControl.Focus();
            }
        }
    }
}
