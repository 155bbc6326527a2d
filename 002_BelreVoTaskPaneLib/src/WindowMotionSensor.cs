using System;
using System.Windows.Forms;
using Constants = BelreVo.Utilities.Atlas.WinApi;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// Class for detecting window motion events.  Classic example of "subclassing"
    /// </summary>
    public class WindowMotionSensor : NativeWindow, IDisposable
    {
        /// <summary>
        /// Both the changing and changed position messages raise WindowMoved, so one move usually
        /// fires the event twice.
        /// </summary>
        private const int WM_WINDOWPOSCHANGING = 0x0046;

        /// <summary>
        /// Tells the caller when the sensed window moves within the host.  May not detect
        /// moves to or from another monitor.
        /// </summary>
        public event EventHandler WindowMoved;

        /// <summary>
        /// Simple windows constructor.  Creates a sensor for the specified window.
        /// </summary>
        /// <param name="handle">The window to sense.</param>
        public WindowMotionSensor(IntPtr handle)
        {
            this.AssignHandle(handle);
        }

        public void Dispose()
        {
            this.ReleaseHandle();
        }

        /// <summary>
        /// Releases first because a NativeWindow can be attached to only one handle at a time.
        /// </summary>
        public void ModifyHandle(IntPtr handle)
        {
            this.ReleaseHandle();
            this.AssignHandle(handle);
        }

        /// <summary>
        /// The message processing routine.
        /// </summary>
        /// <param name="m">The message received.</param>
        protected override void WndProc(ref Message m)
        {
            try
            {
                switch (m.Msg)
                {
                    case WM_WINDOWPOSCHANGING:
                    case Constants.WM_WINDOWPOSCHANGED:
                        WindowMoved?.Invoke(this, EventArgs.Empty);
                        break;
                }

                // The message always goes on to the default procedure; the sensor only observes
                // it.
                base.WndProc(ref m);
            }
            catch (Exception ex)
            {
                // An exception is logged rather than rethrown, because letting it escape a window
                // procedure would reach the host's message loop.
                TPLogger.Error(ex);
            }
        }
    }

    /// <summary>
    ///    Wrapper class that implements IWin32Window.  Essentially serves as a link
    ///    between a Window and a Window Handle (HWND).  It is used in places where an 
    ///    IWin32Window is required instead of an HWND (messages that are both HWND and Window-based, for example).  
    /// </summary>
    public class WindowWrapper : IWin32Window
    {
        #region IWin32Window Members

        public IntPtr Handle { get; private set; }

        #endregion

        /// <summary>
        /// Constructor that takes an HWND and stores it in the wrapper class.
        /// </summary>
        /// <param name="hwnd"> 
        /// HWND (window handle) to store.
        /// </param>
        public WindowWrapper(IntPtr hwnd)
        {
            this.Handle = hwnd;
        }
    }
}
