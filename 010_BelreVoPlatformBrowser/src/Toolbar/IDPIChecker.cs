using System.Windows.Media.Imaging;

namespace BelreVo.Platform.Browser.Toolbar
{
   //used by customizable toolbar buttons to determine if the given image matched the browser's screen DPI
   public interface IDPIChecker
   {
      /// <summary>
      /// Returns whether the image matches the browser's screen DPI.
      /// </summary>
      bool IsCorrectDPI(BitmapImage bitmapImage);
   }
}
