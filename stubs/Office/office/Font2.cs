// Stands in for Office: the shared font object, as BulletFormat2.Font returns it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("000C0397-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface Font2 : _IMsoDispObj
    {
    }
}
