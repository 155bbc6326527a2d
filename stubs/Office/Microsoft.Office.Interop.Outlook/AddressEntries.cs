// Stands in for Office (Outlook): the entries of an address list or distribution list.
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    [ComImport, Guid("F738C4CB-B1B1-47ED-BFF2-3E3C6543D40B")]
    public interface AddressEntries : System.Collections.IEnumerable
    {
        int Count { get; }

        [IndexerName("_Default")]
        AddressEntry this[object Index] { get; }
    }
}
