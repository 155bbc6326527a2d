/*
 * Wraps a raw window handle as an IWin32Window, so it can be passed where WinForms expects an
 * owner window.
 */
using System;
using System.Windows.Forms;

namespace BelreVo.BralaFen.CoiHook
{
    class ExcelWindow : IWin32Window
    {
        public ExcelWindow(IntPtr handle)
        {
            Handle = handle;
        }

        public IntPtr Handle { get; }
    }
}
