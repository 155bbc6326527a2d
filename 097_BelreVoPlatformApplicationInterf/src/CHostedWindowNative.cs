/*
 * Adapts a managed IHostedWindow to the native IHostedWindowNative interface, so a native host can
 * size the window, route keyboard accelerators to it and get its handle. The constructor hooks the
 * window's Closed event so that closing the window also closes the owning ComponentApplication.
 */
using System;
using BelreVo.Interop.MelsaTor;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace BelreVo.Platform.ApplicationInterface
{
    [ClassInterface(ClassInterfaceType.None)]
    class CHostedWindowNative : IHostedWindowNative
    {
        ComponentApplication m_managedApp;
        IHostedWindow m_managedWindow;
        public CHostedWindowNative(ComponentApplication managedApp, IHostedWindow managedWindow)
        {
            m_managedApp = managedApp;
            m_managedWindow = managedWindow;
            m_managedWindow.Closed += this.OnClose;
        }

        public void SetExtent(int width, int height)
        {
            using(System.Drawing.Graphics graphics = System.Drawing.Graphics.FromHwnd(IntPtr.Zero))
            {
                double dpiX = graphics.DpiX;
                double dpiY = graphics.DpiY;
                // Host pixels are scaled to 96-DPI units: 1920 pixels at 144 DPI give 1920 × 96 /
                // 144 = 1280.
                double managedWidth = width * (96.0 /dpiX);
                double managedHeight = height * (96.0 / dpiY);

                m_managedWindow.SetExtent(managedWidth, managedHeight);
                // Passing false stores the size and raises PropertyChanged if it differs, but does
                // not report the change back to the host.
                m_managedApp.Set("Width", managedWidth, false);
                m_managedApp.Set("Height", managedHeight, false);
            }
        }

        /// <summary>
        /// PreserveSig makes the int the returned HRESULT: S_OK when the window handled the
        /// message, S_FALSE when it did not, and an exception becomes its HRESULT instead of
        /// crossing the COM boundary.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig)]
        public int TranslateAccelerator(ref Win32MSG pMsg)
        {
            try 
            {
                System.Windows.Interop.MSG msg = new System.Windows.Interop.MSG();
                msg.hwnd = pMsg.hwnd;
                msg.lParam = pMsg.lParam;
                msg.message = pMsg.message;
                msg.pt_x = pMsg.pt.x;
                msg.pt_y = pMsg.pt.y;
                msg.time = pMsg.time;
                msg.wParam = pMsg.wParam;

                if(m_managedWindow.TranslateAccelerator(msg))
                {
                    return ManagedHResult.S_OK;
                }
                else
                {
                    return ManagedHResult.S_FALSE;
                }
            }
            catch(Exception ex)
            {
                return System.Runtime.InteropServices.Marshal.GetHRForException(ex);
            }
        }

        public IntPtr GetWindow()
        {
            return m_managedWindow.GetWindow();
        }

        public void OnClose(object sender, EventArgs e)
        {
            // Close(false) skips the Closing event, so this close cannot be cancelled.
            m_managedApp.Close(false);
        }
    }
}
