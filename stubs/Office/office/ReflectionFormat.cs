// Stands in for Office: the reflection of a shape, and the class behind it; a new one has none.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("5FC42C5D-1FC2-4FD1-845C-7EBE9AF129D2"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ReflectionFormat : _IMsoDispObj
    {
        MsoReflectionType Type { get; set; }
        float Transparency { get; set; }
        float Size { get; set; }
        float Offset { get; set; }
        float Blur { get; set; }
    }

    public class ReflectionFormatClass : ReflectionFormat
    {
        public MsoReflectionType Type { get; set; } = MsoReflectionType.msoReflectionTypeNone;
        public float Transparency { get; set; }
        public float Size { get; set; }
        public float Offset { get; set; }
        public float Blur { get; set; }
    }
}
