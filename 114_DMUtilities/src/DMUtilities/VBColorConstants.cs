/*
 * Holds Visual Basic colour values in 0xBBGGRR order, so vbRed is 255 and vbBlue is 16711680
 * (0xFF0000); UnknownColor, -1, lies outside that range.
 */
namespace DMUtilities
{
  /// <summary>
  /// VB Color constants
  /// </summary>
  /// <remarks></remarks>
  public static class VBColorConstants
  {
    public const int vbBlack = 0;
    public const int vbBlue = 16711680;
    public const int vbCyan = 16776960;
    public const int vbGreen = 65280;
    public const int vbMagenta = 16711935;
    public const int vbRed = 255;
    public const int vbWhite = 16777215;
    public const int vbYellow = 65535;

    public const int UnknownColor = -1;
  }
}
