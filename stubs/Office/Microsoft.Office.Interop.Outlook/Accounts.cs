// Stands in for Office (Outlook): the accounts of the profile. The stand-in's profile has none.
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    [ComImport, Guid("A10F0CEA-62D6-449C-BB0E-FEDAD94FC70A")]
    public interface Accounts : System.Collections.IEnumerable
    {
        int Count { get; }

        [IndexerName("_Default")]
        dynamic this[object Index] { get; }
    }
}
