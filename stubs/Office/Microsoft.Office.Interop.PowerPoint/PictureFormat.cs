// Stands in for Office (PowerPoint): the format of a picture. The stand-in holds no pictures, so nothing implements it; a shape that is no picture refuses it.
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("E0B544AB-9F19-418C-9249-5CF3FF426F3D")]
    public interface PictureFormat
    {
        float Brightness { get; set; }
        MsoPictureColorType ColorType { get; set; }
        float Contrast { get; set; }
        Crop Crop { get; }
        float CropBottom { get; set; }
        float CropLeft { get; set; }
        float CropRight { get; set; }
        float CropTop { get; set; }
        int TransparencyColor { get; set; }
        MsoTriState TransparentBackground { get; set; }
    }
}
