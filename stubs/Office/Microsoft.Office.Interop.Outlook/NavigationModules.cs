// Stands in for Office (Outlook): the modules of the navigation pane.
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    [ComImport, Guid("A034C1E2-9D70-4B94-9FD8-DC6364EB43BA")]
    public interface NavigationModules : System.Collections.IEnumerable
    {
        int Count { get; }

        dynamic GetNavigationModule(OlNavigationModuleType ModuleType);
    }
}
