/*
 * Lists baseline alignment options for text styles and text frame styles. Members are numbered
 * implicitly from zero, so BaselineAlignMixed is the default value and Unknown is six.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// TextStyle.BaselineAlignment / TextFrameStyle.CalculatedBaseLineAlignment.
    /// </summary>
    public enum BaselineAlignment
    {
        BaselineAlignMixed,
        BaselineAlignBaseline,
        BaselineAlignTop,
        BaselineAlignCenter,
        BaselineAlignFarEast50,
        BaselineAlignAuto,
        Unknown
    }
}
