/*
 * Slide size presets, numbered from 0 in the listed order.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// PageSetup.SlideSize.
    /// </summary>
    public enum SlideSizeType
    {
        /// <summary>
        /// FourInThree is 0, so a default value reads as this preset rather than UnkownSize, which
        /// is 16.
        /// </summary>
        FourInThree,
        LetterPaper,
        A4Paper,
        MM35,
        Overhead,
        Banner,
        Custom,
        LedgerPaper,
        A3Paper,
        B4International,
        B5International,
        B4Jis,
        B5Jis,
        HagakiCards,
        OnScreen16x9,
        OnScreen16x10,
        UnkownSize
    }
}
