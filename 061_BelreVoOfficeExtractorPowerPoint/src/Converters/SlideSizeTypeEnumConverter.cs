/*
 * Converts a PowerPoint interop slide size value into the Core schema's SlideSizeType through one
 * stateless switch, and unlisted values fall back to UnkownSize. The class is public but its only
 * method is internal, so only code in this assembly can call it.
 */
using ppt = Microsoft.Office.Interop.PowerPoint;
using core = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters
{
    public static class SlideSizeTypeEnumConverter
    {
        /// <summary>
        /// Each call depends only on its argument. For example, ppSlideSizeOnScreen16x9 returns
        /// OnScreen16x9, while the plain ppSlideSizeOnScreen returns FourInThree, so the three
        /// on-screen sizes stay distinct in the Core enum.
        /// </summary>
        internal static core.SlideSizeType ConvertSlideSizeType(ppt.PpSlideSizeType ppSlideSizeType)
        {
            switch (ppSlideSizeType)
            {
                case ppt.PpSlideSizeType.ppSlideSizeOnScreen:
                    return core.SlideSizeType.FourInThree;
                case ppt.PpSlideSizeType.ppSlideSizeLetterPaper:
                    return core.SlideSizeType.LetterPaper;
                case ppt.PpSlideSizeType.ppSlideSizeA4Paper:
                    return core.SlideSizeType.A4Paper;
                // The Core member puts the letters first (MM35), because a C# identifier cannot
                // begin with a digit.
                case ppt.PpSlideSizeType.ppSlideSize35MM:
                    return core.SlideSizeType.MM35;
                case ppt.PpSlideSizeType.ppSlideSizeOverhead:
                    return core.SlideSizeType.Overhead;
                case ppt.PpSlideSizeType.ppSlideSizeBanner:
                    return core.SlideSizeType.Banner;
                case ppt.PpSlideSizeType.ppSlideSizeCustom:
                    return core.SlideSizeType.Custom;
                case ppt.PpSlideSizeType.ppSlideSizeLedgerPaper:
                    return core.SlideSizeType.LedgerPaper;
                case ppt.PpSlideSizeType.ppSlideSizeA3Paper:
                    return core.SlideSizeType.A3Paper;
                // ISO becomes International and JIS becomes Jis in the Core names, so B4 and B5
                // each have two separate Core members.
                case ppt.PpSlideSizeType.ppSlideSizeB4ISOPaper:
                    return core.SlideSizeType.B4International;
                case ppt.PpSlideSizeType.ppSlideSizeB5ISOPaper:
                    return core.SlideSizeType.B5International;
                case ppt.PpSlideSizeType.ppSlideSizeB4JISPaper:
                    return core.SlideSizeType.B4Jis;
                case ppt.PpSlideSizeType.ppSlideSizeB5JISPaper:
                    return core.SlideSizeType.B5Jis;
                case ppt.PpSlideSizeType.ppSlideSizeHagakiCard:
                    return core.SlideSizeType.HagakiCards;
                case ppt.PpSlideSizeType.ppSlideSizeOnScreen16x9:
                    return core.SlideSizeType.OnScreen16x9;
                case ppt.PpSlideSizeType.ppSlideSizeOnScreen16x10:
                    return core.SlideSizeType.OnScreen16x10;
                // Any other value returns UnkownSize, spelled as the Core enum declares it,
                // instead of throwing. This includes an integer cast that names no interop member.
                default:
                    return core.SlideSizeType.UnkownSize;
            }
        }
    }
}
