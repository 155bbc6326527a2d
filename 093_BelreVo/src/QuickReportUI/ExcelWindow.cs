using System;
using System.Windows;
using System.Windows.Forms;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;

namespace QuickReportUI
{
    /// <summary>
    /// Subclasses a host window so that activating or closing it brings the dialog back to the
    /// front.
    /// </summary>
    class ExcelWindow : NativeWindow
    {
        Window dialog;

        public ExcelWindow(IntPtr hwnd, Window dialog_)
        {
            dialog = dialog_;
            this.AssignHandle(hwnd);
        }

        protected override void WndProc(ref Message m)
        {
            switch (m.Msg)
            {
                case WinApi.WM_ACTIVATE:
                    //message sent to a window when it is being activated or deactivated.
                    if (m.WParam != System.IntPtr.Zero)
                    {
                        // WM_ACTIVATE message (if the HIWORD is non-zero, the window was minimized when the 
                        // activation state changed)
                        RefocusDialog();
                        m.Result = IntPtr.Zero;
                    }
                    break;

                case WinApi.WM_SYSCOMMAND:
                    // The low four bits of the system command are reserved, so they are masked off
                    // before comparing with SC_CLOSE.
                    if ((m.WParam.ToInt32() & 0xFFF0) == WinApi.SC_CLOSE)
                    {
                        // User clicked on the close (X) form button
                        m.Result = IntPtr.Zero;
                        RefocusDialog();
                        break;
                    }
                    break;
            }
            // Still passed on to the host window, so it keeps its default handling, including the
            // close command.
            base.WndProc(ref m);
        }

        void RefocusDialog()
        {
            if (dialog != null)
            {
                dialog.Activate();
                dialog.Show();
                // Toggling Topmost raises the dialog above the other windows without leaving it
                // always on top.
                dialog.Topmost = true;
                dialog.Topmost = false;
                dialog.Focus();
            }
        }
    }
}
