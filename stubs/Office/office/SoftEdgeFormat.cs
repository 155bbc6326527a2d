// Stands in for Office: the soft edges of a shape, and the class behind it; a new one has none.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("C27FED57-070D-491D-A09A-F4A8A88C8B46"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface SoftEdgeFormat : _IMsoDispObj
    {
        MsoSoftEdgeType Type { get; set; }
        float Radius { get; set; }
    }

    public class SoftEdgeFormatClass : SoftEdgeFormat
    {
        public MsoSoftEdgeType Type { get; set; } = MsoSoftEdgeType.msoSoftEdgeTypeNone;
        public float Radius { get; set; }
    }
}
