// Stands in for Office: the reflection of a shape, and the class behind it; a new one has none.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("000C03BE-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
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
