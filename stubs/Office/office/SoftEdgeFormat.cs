// Stands in for Office: the soft edges of a shape, and the class behind it; a new one has none.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("000C03BC-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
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
