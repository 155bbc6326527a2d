// Stands in for Office (Outlook): the groups of a navigation module.
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    [ComImport, Guid("2F586799-4963-4853-B810-F906426232D2")]
    public interface NavigationGroups : System.Collections.IEnumerable
    {
        int Count { get; }

        [IndexerName("_Default")]
        NavigationGroup this[object Index] { get; }
    }
}
