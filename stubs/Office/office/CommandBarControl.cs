// Stands in for Office: a command bar control, as _CommandBars.FindControl returns it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("000C0308-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface CommandBarControl : _IMsoDispObj
    {
        bool Enabled { get; set; }
        void Execute();
    }
}
