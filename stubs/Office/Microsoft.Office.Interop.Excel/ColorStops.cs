// Stands in for Office (Excel): the colour stops of a gradient. The stand-in draws no gradients, so nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("B68A7647-5330-4AAE-A20F-D71A1E164910")]
    public interface ColorStops : System.Collections.IEnumerable
    {
        int Count { get; }
        ColorStop Add(double Position);
        void Clear();
    }
}
