// Stands in for Office (Outlook): the navigation pane of an explorer. The stand-in's explorers show none.
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    [ComImport, Guid("BA11CCB6-9DC2-4F44-AB94-4630E86D9D78")]
    public interface NavigationPane
    {
        NavigationModules Modules { get; }

        /// <summary>The module the pane shows.</summary>
        NavigationModule CurrentModule { get; set; }
    }
}
