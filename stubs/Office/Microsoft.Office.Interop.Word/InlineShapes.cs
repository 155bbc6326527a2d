// Stands in for Office (Word): the inline shapes of a range or document.
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("FEA6A5F1-1F10-42EA-ABF8-4A94A5EF4741")]
    public interface InlineShapes : System.Collections.IEnumerable
    {
        int Count { get; }

        [IndexerName("_Default")]
        InlineShape this[int Index] { get; }

        InlineShape AddPicture(string FileName, [Optional] object LinkToFile, [Optional] object SaveWithDocument, [Optional] object Range);

        /// <summary>An object embedded from the file, of the class named (else the file type's), at the start of the
        /// range; the stand-in draws none, so it takes a default size.</summary>
        InlineShape AddOLEObject([Optional] object ClassType, [Optional] object FileName, [Optional] object LinkToFile, [Optional] object DisplayAsIcon,
            [Optional] object IconFileName, [Optional] object IconIndex, [Optional] object IconLabel, [Optional] object Range);
    }
}
