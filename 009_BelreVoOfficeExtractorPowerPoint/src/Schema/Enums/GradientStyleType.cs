/*
 * Lists gradient directions with explicit values: Mixed is -2, the real styles run 1 to 7, and
 * Unknown is zero.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
  /// <summary>
  /// FillFormat.GradientStyle (MsoGradientStyle).
  /// </summary>
  public enum GradientStyleType
  {
    Mixed = -2,
    Horizontal = 1,
    Vertical = 2,
    DiagonalUp = 3,
    DiagonalDown = 4,
    FromCorner = 5,
    FromTitle = 6,
    FromCenter = 7,
    Unknown = 0
  }
}
