// Stands in for Office: the crop of a picture. The stand-in holds no pictures, so nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("C6811A91-1171-4303-9FDC-7AA6E4F63C2E"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface Crop
    {
        float PictureHeight { get; set; }
        float PictureWidth { get; set; }
        float PictureOffsetX { get; set; }
        float PictureOffsetY { get; set; }
        float ShapeHeight { get; set; }
        float ShapeWidth { get; set; }
        float ShapeLeft { get; set; }
        float ShapeTop { get; set; }
    }
}
