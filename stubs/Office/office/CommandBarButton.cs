// Stands in for Office: a button on a command bar.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("1BA09902-04D7-481F-B759-48DD6BBC14F7"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface CommandBarButton : CommandBarControl
    {
        /// <summary>Puts the button back as Office built it.</summary>
        void Reset();
    }
}
