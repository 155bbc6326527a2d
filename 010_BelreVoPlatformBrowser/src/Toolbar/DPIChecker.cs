using System.Windows.Media.Imaging;
using ArithmeticUtilities;

namespace BelreVo.Platform.Browser.Toolbar
{
    /// <summary>
    /// Returns true only when both the horizontal and vertical DPI equal DPIConstant.CorrectDPI
    /// according to FloatMath.Compare.
    /// </summary>
    public class DPIChecker : IDPIChecker
    {
        public bool IsCorrectDPI(BitmapImage bitmapImage)
        {
            return FloatMath.Compare(bitmapImage.DpiX, DPIConstant.CorrectDPI) &&
                   FloatMath.Compare(bitmapImage.DpiY, DPIConstant.CorrectDPI);
        }
    }
}
