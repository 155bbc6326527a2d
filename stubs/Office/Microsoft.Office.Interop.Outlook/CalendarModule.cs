// Stands in for Office (Outlook): the calendar module of the navigation pane.
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    [ComImport, Guid("6249529C-EBE2-41F8-90B2-6993D7598AA9")]
    public interface CalendarModule
    {
        NavigationGroups NavigationGroups { get; }
    }
}
