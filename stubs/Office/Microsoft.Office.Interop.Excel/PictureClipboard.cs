// Stands in for Office: the clipboard that the stand-in applications share, for the picture that Excel's
// CopyPicture puts there and Excel, PowerPoint and Word paste. The stand-ins draw nothing: the picture is a
// plain white PNG of the object's size, a pixel a point. Windows Forms' clipboard can't carry it here (Mono's
// keeps no bitmaps), so it is kept for the whole process, with the time it was copied. The file builds into the Excel, PowerPoint
// and Word stand-ins.
using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;

namespace Microsoft.Office.Core
{
    internal static class PictureClipboard
    {
        private const string PictureKey = "Microsoft.Office.Core.PictureClipboard.Picture";
        private const string CopiedAtKey = "Microsoft.Office.Core.PictureClipboard.CopiedAt";

        /// <summary>A plain picture of the size in points, a pixel a point.</summary>
        internal static Bitmap Picture(double width, double height)
        {
            var picture = new Bitmap(Math.Max(1, (int)Math.Round(width)), Math.Max(1, (int)Math.Round(height)));
            using (var graphics = Graphics.FromImage(picture))
                graphics.Clear(Color.White);
            return picture;
        }

        /// <summary>Puts a picture of the size in points on the clipboard, in place of what it held.</summary>
        internal static void Copy(double width, double height)
        {
            var png = new MemoryStream();
            using (var picture = Picture(width, height))
                picture.Save(png, System.Drawing.Imaging.ImageFormat.Png);
            AppDomain.CurrentDomain.SetData(PictureKey, png.ToArray());
            AppDomain.CurrentDomain.SetData(CopiedAtKey, Stopwatch.GetTimestamp());
        }

        /// <summary>The size in points of the picture on the clipboard, or null when it holds none or none was
        /// copied after copiedBefore (a Stopwatch time: what an application copied of its own then).</summary>
        internal static SizeF? Pasted(long copiedBefore = 0)
        {
            if (!(AppDomain.CurrentDomain.GetData(PictureKey) is byte[] png) || (long)AppDomain.CurrentDomain.GetData(CopiedAtKey) < copiedBefore)
                return null;
            using (var picture = Image.FromStream(new MemoryStream(png)))
                return new SizeF(picture.Width, picture.Height);
        }
    }
}
