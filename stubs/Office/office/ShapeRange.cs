// Stands in for Office: shapes of the shared drawing layer, as 061's fill extractor takes them. The stand-in's
// shapes are PowerPoint's own, so nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("1603ED50-02AE-4204-B64F-1D4D73A623FF"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ShapeRange : _IMsoDispObj
    {
        FillFormat Fill { get; }
    }
}
