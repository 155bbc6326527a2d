// Stands in for Office: a command bar control, as _CommandBars.FindControl returns it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("3C009732-045D-4225-AFA9-151CEA54F7B9"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface CommandBarControl : _IMsoDispObj
    {
        bool Enabled { get; set; }
        void Execute();
    }
}
