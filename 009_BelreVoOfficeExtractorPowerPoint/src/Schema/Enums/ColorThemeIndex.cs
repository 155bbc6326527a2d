/*
 * Lists theme color slots with explicit numbers: the dark, light, accent, hyperlink, text and
 * background slots run 1 to 16, and zero marks a color that is not a theme color.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// ColorFormat.ObjectThemeColor.
    /// </summary>
    public enum ColorThemeIndex
    {
        /// <summary>
        /// The only negative member, sitting outside the 0 to 16 slot range.
        /// </summary>
        ColorMixed = -2,      // MsoColorType.msoColorTypeMixed
        NotThemeColor = 0,
        Dark1 = 1,
        Light1 = 2,
        Dark2 = 3,
        Light2 = 4,
        Accent1 = 5,
        Accent2 = 6,
        Accent3 = 7,
        Accent4 = 8,
        Accent5 = 9,
        Accent6 = 10,
        Hyperlink = 11,
        FollowedHyperlink = 12,
        Text1 = 13,
        Background1 = 14,
        Text2 = 15,
        Background2 = 16
    }
}
