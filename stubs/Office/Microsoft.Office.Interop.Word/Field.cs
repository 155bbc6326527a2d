// Stands in for Office (Word): a field, its code and the result it shows.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("165FC7E0-4CCC-49BC-8AD8-DC1E06A4D1A8")]
    public interface Field
    {
        Range Code { get; }
        Range Result { get; }
    }
}
