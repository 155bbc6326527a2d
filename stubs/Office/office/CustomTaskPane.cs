// Stands in for Office: a custom task pane, as its VisibleStateChange event hands it on.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("000C033B-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface CustomTaskPane
    {
    }
}
