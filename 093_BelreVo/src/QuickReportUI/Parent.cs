/*
 * Keeps a native owner handle and, once SetDialog receives the WPF dialog, makes that handle the
 * dialog's owner; Dispose does nothing.
 */
using System;
using System.Windows;
using System.Windows.Interop;

namespace QuickReportUI
{
    class Parent : IDisposable
    {
        Window dialog;
        WindowInteropHelper wih;

        IntPtr hParent = System.IntPtr.Zero;

        public Parent(IntPtr hParent_)
        {
            hParent = hParent_;
        }

        void IDisposable.Dispose()
        { }

        public void SetDialog(Window dlg)
        {
            dialog = dlg;
            wih = new WindowInteropHelper(dialog);

            // A zero handle leaves the dialog without a native owner.
            if (hParent != System.IntPtr.Zero)
            {
                wih.Owner = hParent;
            }
        }

        public Window Dialog()
        {
            return (dialog);
        }
    }
}
