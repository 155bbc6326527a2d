// The task pane manager's interop (BelreVo.Interop.TaskPaneManager), written from its callers: the
// interface of the WinForms control that a custom task pane hosts (050's WinformAxHost).
using System.Runtime.InteropServices;

namespace BelreVo.Interop.TaskPaneManager
{
    [Guid("E4C6AF32-6344-4773-99CF-FF18921D987D")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [ComVisible(true)]
    public interface IWinformAxHost
    {
        /// <summary>
        /// The id under which the host registered itself, by which the task pane finds it.
        /// </summary>
        int GetID();
    }
}
