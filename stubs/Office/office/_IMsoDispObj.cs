// Stands in for Office: the base interface of Office's shared objects, which the parts' copies derive from.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("24E87D1E-9A48-401B-9106-BCFD1C382B2E"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface _IMsoDispObj
    {
    }
}
