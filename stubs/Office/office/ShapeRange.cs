// Stands in for Office: shapes of the shared drawing layer, as 061's fill extractor takes them. The stand-in's
// shapes are PowerPoint's own, so nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("000C031D-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ShapeRange : _IMsoDispObj
    {
        FillFormat Fill { get; }
    }
}
