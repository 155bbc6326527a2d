/*
 * Names the numbering schemes a paragraph's bullet can take. Mixed is first, so
 * default(NumberedBulletStyle), the value of any unset field, is Mixed (0) rather than a real
 * scheme.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// BulletFormat.Style.
    /// </summary>
    public enum NumberedBulletStyle
    {
        /// <summary>
        /// Default numbering starting at 0; values are mapped by name rather than by the host's
        /// numbers.
        /// </summary>
        Mixed,
        /// <summary>
        /// Each member's number is its position: AlphaLCPeriod is 1 and ArabicPeriod is 4.
        /// Inserting or reordering members shifts every later value and changes any integer already
        /// stored.
        /// </summary>
        AlphaLCPeriod,
        AlphaUCPeriod,
        ArabicParenRight,
        ArabicPeriod,
        RomanLCParenBoth,
        RomanLCParenRight,
        RomanLCPeriod,
        RomanUCPeriod,
        AlphaLCParenBoth,
        AlphaLCParenRight,
        AlphaUCParenBoth,
        AlphaUCParenRight,
        ArabicParenBoth,
        ArabicPlain,
        RomanUCParenBoth,
        RomanUCParenRight,
        SimpChinPlain,
        SimpChinPeriod,
        CircleNumDBPlain,
        CircleNumWDWhitePlain,
        CircleNumWDBlackPlain,
        TradChinPlain,
        TradChinPeriod,
        ArabicAlphaDash,
        ArabicAbjadDash,
        HebrewAlphaDash,
        KanjiKoreanPlain,
        KanjiKoreanPeriod,
        ArabicDBPlain,
        ArabicDBPeriod,
        ThaiAlphaPeriod,
        ThaiAlphaParenRight,
        ThaiAlphaParenBoth,
        ThaiNumPeriod,
        ThaiNumParenRight,
        ThaiNumParenBoth,
        HindiAlphaPeriod,
        HindiNumPeriod,
        KanjiSimpChinDBPeriod,
        HindiNumParenRight,
        HindiAlpha1Period,
        /// <summary>
        /// None comes last at 42, one past HindiAlpha1Period at 41.
        /// </summary>
        None
    }
}
