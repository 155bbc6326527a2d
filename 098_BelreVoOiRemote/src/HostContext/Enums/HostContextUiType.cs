/*
 * Kind of window the add-in runs in: a dialog or the sidebar.
 */
namespace BelreVo.OiRemote.HostContext.Enums
{
    public enum HostContextUiType
    {
        Dialog,
        Sidebar
    }
}
