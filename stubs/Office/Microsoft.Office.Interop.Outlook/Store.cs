// Stands in for Office (Outlook): a store of folders.
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    [ComImport, Guid("B73908AE-1979-44DC-BDE9-D21E8575E098")]
    public interface Store
    {
        string StoreID { get; }
        string DisplayName { get; }
        OlExchangeStoreType ExchangeStoreType { get; }
        PropertyAccessor PropertyAccessor { get; }
    }
}
