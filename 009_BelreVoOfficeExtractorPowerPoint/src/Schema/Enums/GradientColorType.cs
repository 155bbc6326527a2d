/*
 * Lists gradient color kinds with explicit values from 0 to 5; Unknown is zero and so the default.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
  /// <summary>
  /// FillFormat.GradientColorType (MsoGradientColorType).
  /// </summary>
  public enum GradientColorType
  {
    Unknown = 0,
    GradientColorMixed = 1,
    GradientOneColor = 2,
    GradientTwoColors = 3,
    GradientPresetColors = 4,
    GradientMultiColor = 5
  }
}
