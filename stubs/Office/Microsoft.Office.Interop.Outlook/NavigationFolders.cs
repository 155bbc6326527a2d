// Stands in for Office (Outlook): the folders of a navigation group.
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    [ComImport, Guid("E53469A4-7050-45FF-806E-6977AFCB31CF")]
    public interface NavigationFolders : System.Collections.IEnumerable
    {
        int Count { get; }

        [IndexerName("_Default")]
        NavigationFolder this[object Index] { get; }
    }
}
