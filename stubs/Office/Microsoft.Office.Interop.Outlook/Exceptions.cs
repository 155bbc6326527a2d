// Stands in for Office (Outlook): the exceptions of a recurrence.
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    [ComImport, Guid("8FDD06DF-FAA3-4A54-B0BA-AD1FE313063E")]
    public interface Exceptions : System.Collections.IEnumerable
    {
        int Count { get; }

        [IndexerName("_Default")]
        Exception this[object Index] { get; }
    }
}
