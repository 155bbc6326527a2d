/*
 * Contract for raising hot-key actions and taking a form's window handle, set-only, and disposed
 * when no longer needed.
 */
using System;

namespace BelreVo.TaskPane.Lib
{
    public interface IHotKeyConnector : IDisposable
    {
        event HotKeyConnector.HotKeyEventHandler HotKeyAction;
        IntPtr FormHWnd { set; }

        void ShowHotKeyManager();
        void AddWindowForDMHotkeys(IntPtr hWnd);
    }
}
