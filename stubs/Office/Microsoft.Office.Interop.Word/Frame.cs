// Stands in for Office (Word): a text frame and a range's frames. The stand-in's documents hold none.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("9D925601-E455-460B-ADF5-BB1020FF955D")]
    public interface Frame
    {
        Range Range { get; }
    }

    [ComImport, Guid("4D0655BA-BA6E-4AF6-B0E5-D43153DEE988")]
    public interface Frames
    {
        int Count { get; }
        Frame this[int Index] { get; }
    }

    public class FramesClass : Frames
    {
        public int Count => 0;
        public Frame this[int Index] => throw new COMException("The requested member of the collection does not exist.");
    }
}
