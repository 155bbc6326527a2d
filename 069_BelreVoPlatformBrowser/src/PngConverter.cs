/*
 * Turns a base64 string into a System.Drawing Bitmap image.
 */
using System.Drawing;

namespace BelreVo.Platform.Browser
{
    public interface PngConverter
    {
        Bitmap FromBase64String(string data); //throws exception
    }
}
