// Stands in for Office (Outlook): an entry of an address book.
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    [ComImport, Guid("9AB911BC-25EE-4CF5-B979-DFE6D143E1AC")]
    public interface AddressEntry
    {
        string Name { get; }
        string Address { get; }
        string Type { get; }
        OlAddressEntryUserType AddressEntryUserType { get; }
        dynamic Members { get; }

        /// <summary>The Exchange user behind the entry; null for an entry that is no Exchange user.</summary>
        dynamic GetExchangeUser();
    }
}
