// Stands in for Office: a command bar control that opens a menu (003's menu holds one).
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("000C030A-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface CommandBarPopup : CommandBarControl
    {
    }
}
