// Stands in for Office (Office): a property of a document's content type (a document library's column).
// The stand-in's documents are in no library, so nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("4DE11DCB-39A7-42F4-B355-7510678E1094")]
    public interface MetaProperty
    {
        string Name { get; }
        object Value { get; set; }
    }
}
