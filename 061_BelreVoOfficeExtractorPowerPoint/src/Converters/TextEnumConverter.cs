/*
 * Translates enumeration values read through the Office and PowerPoint COM interop libraries into
 * the extractor's own schema enumerations. Each converter is a static switch from one interop
 * member to one schema member, with no shared state, so calls may come in any order. Most
 * properties have two overloads: one takes the Office core Mso enumeration and one takes the
 * PowerPoint Pp enumeration, and each pair maps matching members to the same schema value. Values
 * without a case fall back to a fixed member of each target type. The language converter returns a
 * culture name string, or null.
 */
using System.Globalization;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using Office = Microsoft.Office.Core;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters
{
    /// <summary>
    /// Holds only static methods and no fields, so it needs no instance. Each method reads nothing
    /// but the enum value passed in and returns a schema value or a string.
    /// </summary>
    internal static class TextEnumConverter
    {
        /// <summary>
        /// Maps where text sits vertically within its frame. The five positions and the Mixed
        /// marker each get their own schema member, so a caller can tell a range that spans several
        /// anchors apart from a value the switch does not recognize.
        /// </summary>
        internal static VerticalAnchor ConvertVerticalAnchor(Office.MsoVerticalAnchor msoAnchor)
        {
            // Duplicate case values would not compile, so each source member reaches at most one
            // result and the order of the cases has no effect.
            switch (msoAnchor)
            {
                case Office.MsoVerticalAnchor.msoAnchorTop:
                    return VerticalAnchor.Top;
                case Office.MsoVerticalAnchor.msoAnchorMiddle:
                    return VerticalAnchor.Middle;
                case Office.MsoVerticalAnchor.msoAnchorBottom:
                    return VerticalAnchor.Bottom;
                case Office.MsoVerticalAnchor.msoAnchorBottomBaseLine:
                    return VerticalAnchor.BottomBaseline;
                case Office.MsoVerticalAnchor.msoAnchorTopBaseline:
                    return VerticalAnchor.TopBaseline;
                // Mixed is kept as its own result rather than folded into the fallback, because
                // the Office object model reports it when the queried text covers more than one
                // setting.
                case Office.MsoVerticalAnchor.msoVerticalAnchorMixed:
                    return VerticalAnchor.Mixed;
                // Any member without a case lands here and yields None instead of throwing, so the
                // surrounding extraction keeps going. This includes an integer cast to the enum
                // that matches no named member.
                default:
                    return VerticalAnchor.None;
            }
        }

        /// <summary>
        /// Maps text orientation. Seven interop members have cases, Mixed among them, and anything
        /// else becomes None.
        /// </summary>
        internal static TextOrientation ConvertOrientation(Office.MsoTextOrientation msoOrientation)
        {
            switch (msoOrientation)
            {
                case Office.MsoTextOrientation.msoTextOrientationHorizontal:
                    return TextOrientation.Horizontal;
                case Office.MsoTextOrientation.msoTextOrientationVertical:
                    return TextOrientation.Vertical;
                // The FarEast variants keep their own schema members instead of being folded into
                // Vertical or Horizontal, so output can still distinguish them.
                case Office.MsoTextOrientation.msoTextOrientationVerticalFarEast:
                    return TextOrientation.VerticalFarEast;
                case Office.MsoTextOrientation.msoTextOrientationUpward:
                    return TextOrientation.Upward;
                case Office.MsoTextOrientation.msoTextOrientationMixed:
                    return TextOrientation.Mixed;
                case Office.MsoTextOrientation.msoTextOrientationDownward:
                    return TextOrientation.Downward;
                case Office.MsoTextOrientation.msoTextOrientationHorizontalRotatedFarEast:
                    return TextOrientation.HorizontalRotatedFarEast;
                default:
                    return TextOrientation.None;
            }
        }

        /// <summary>
        /// Office core overload for paragraph alignment, taking the Mso enumeration. Its twin below
        /// takes the PowerPoint Pp enumeration, and the two must stay in step because they feed the
        /// same schema type.
        /// </summary>
        internal static ParagraphAlignment ConvertParagraphAlignment(Office.MsoParagraphAlignment msoParagraphAlignment)
        {
            switch (msoParagraphAlignment)
            {
                case Office.MsoParagraphAlignment.msoAlignMixed:
                    return ParagraphAlignment.Mixed;
                case Office.MsoParagraphAlignment.msoAlignLeft:
                    return ParagraphAlignment.Left;
                // Center maps to the schema member Centered, because schema member names do not
                // always repeat the interop names; look up the target member itself rather than
                // assuming it mirrors the source.
                case Office.MsoParagraphAlignment.msoAlignCenter:
                    return ParagraphAlignment.Centered;
                case Office.MsoParagraphAlignment.msoAlignRight:
                    return ParagraphAlignment.Right;
                case Office.MsoParagraphAlignment.msoAlignJustify:
                    return ParagraphAlignment.Justify;
                case Office.MsoParagraphAlignment.msoAlignDistribute:
                    return ParagraphAlignment.Distribute;
                // Thai distribution has its own schema member, ThaiDistubute, and is not merged
                // with Distribute, so the two modes stay distinguishable downstream.
                case Office.MsoParagraphAlignment.msoAlignThaiDistribute:
                    return ParagraphAlignment.ThaiDistubute;
                case Office.MsoParagraphAlignment.msoAlignJustifyLow:
                    return ParagraphAlignment.JustifyLow;
                // Unrecognized alignments become None. Mixed is handled above, so None here means
                // the value had no case at all, not that the alignments differ.
                default:
                    return ParagraphAlignment.None;
            }
        }

        /// <summary>
        /// PowerPoint-specific overload, which the compiler picks when the argument is a
        /// PpParagraphAlignment. It yields the same schema member as the Office overload for each
        /// matching alignment; for example, ppAlignCenter and msoAlignCenter both give Centered.
        /// </summary>
        internal static ParagraphAlignment ConvertParagraphAlignment(Microsoft.Office.Interop.PowerPoint.PpParagraphAlignment ppParagraphAlignment)
        {
            switch (ppParagraphAlignment)
            {
                case Microsoft.Office.Interop.PowerPoint.PpParagraphAlignment.ppAlignmentMixed:
                    return ParagraphAlignment.Mixed;
                case Microsoft.Office.Interop.PowerPoint.PpParagraphAlignment.ppAlignLeft:
                    return ParagraphAlignment.Left;
                case Microsoft.Office.Interop.PowerPoint.PpParagraphAlignment.ppAlignCenter:
                    return ParagraphAlignment.Centered;
                case Microsoft.Office.Interop.PowerPoint.PpParagraphAlignment.ppAlignRight:
                    return ParagraphAlignment.Right;
                case Microsoft.Office.Interop.PowerPoint.PpParagraphAlignment.ppAlignJustify:
                    return ParagraphAlignment.Justify;
                case Microsoft.Office.Interop.PowerPoint.PpParagraphAlignment.ppAlignDistribute:
                    return ParagraphAlignment.Distribute;
                case Microsoft.Office.Interop.PowerPoint.PpParagraphAlignment.ppAlignThaiDistribute:
                    return ParagraphAlignment.ThaiDistubute;
                case Microsoft.Office.Interop.PowerPoint.PpParagraphAlignment.ppAlignJustifyLow:
                    return ParagraphAlignment.JustifyLow;
                // Same None fallback as the Office overload, so results from either source can be
                // compared without special cases.
                default:
                    return ParagraphAlignment.None;
            }
        }

        /// <summary>
        /// Maps baseline alignment from the Office core enum. Unlike most converters here, its
        /// fallback is Unknown rather than None, so a check for an unrecognized result must test
        /// for Unknown with this type.
        /// </summary>
        internal static BaselineAlignment ConvertBaseLineAlignment(Office.MsoBaselineAlignment msoBaselineAlignment)
        {
            switch (msoBaselineAlignment)
            {
                case Office.MsoBaselineAlignment.msoBaselineAlignTop:
                    return BaselineAlignment.BaselineAlignTop;
                case Office.MsoBaselineAlignment.msoBaselineAlignBaseline:
                    return BaselineAlignment.BaselineAlignBaseline;
                case Office.MsoBaselineAlignment.msoBaselineAlignCenter:
                    return BaselineAlignment.BaselineAlignCenter;
                case Office.MsoBaselineAlignment.msoBaselineAlignAuto:
                    return BaselineAlignment.BaselineAlignAuto;
                case Office.MsoBaselineAlignment.msoBaselineAlignFarEast50:
                    return BaselineAlignment.BaselineAlignFarEast50;
                // Mixed stays distinct from Unknown: it is a definite report that the range holds
                // several baseline settings.
                case Office.MsoBaselineAlignment.msoBaselineAlignMixed:
                    return BaselineAlignment.BaselineAlignMixed;
                default:
                    return BaselineAlignment.Unknown;
            }
        }

        /// <summary>
        /// The Pp overload lists the same six members in a different order, which is harmless in a
        /// switch. Adding a member to one overload without the other would make the two sources
        /// disagree for that value.
        /// </summary>
        internal static BaselineAlignment ConvertBaseLineAlignment(Microsoft.Office.Interop.PowerPoint.PpBaselineAlignment ppBaselineAlignment)
        {
            switch (ppBaselineAlignment)
            {
                case Microsoft.Office.Interop.PowerPoint.PpBaselineAlignment.ppBaselineAlignMixed:
                    return BaselineAlignment.BaselineAlignMixed;
                case Microsoft.Office.Interop.PowerPoint.PpBaselineAlignment.ppBaselineAlignBaseline:
                    return BaselineAlignment.BaselineAlignBaseline;
                case Microsoft.Office.Interop.PowerPoint.PpBaselineAlignment.ppBaselineAlignTop:
                    return BaselineAlignment.BaselineAlignTop;
                case Microsoft.Office.Interop.PowerPoint.PpBaselineAlignment.ppBaselineAlignCenter:
                    return BaselineAlignment.BaselineAlignCenter;
                case Microsoft.Office.Interop.PowerPoint.PpBaselineAlignment.ppBaselineAlignFarEast50:
                    return BaselineAlignment.BaselineAlignFarEast50;
                case Microsoft.Office.Interop.PowerPoint.PpBaselineAlignment.ppBaselineAlignAuto:
                    return BaselineAlignment.BaselineAlignAuto;
                default:
                    return BaselineAlignment.Unknown;
            }
        }

        /// <summary>
        /// Maps the kind of bullet. BulletNone is a real answer meaning the paragraph shows no
        /// bullet, while Unknown from the default branch means the value had no case, so the two
        /// must not be treated alike.
        /// </summary>
        internal static BulletType ConvertBulletType(Office.MsoBulletType msoBulletType)
        {
            switch (msoBulletType)
            {
                case Office.MsoBulletType.msoBulletPicture:
                    return BulletType.BulletPicture;
                case Office.MsoBulletType.msoBulletMixed:
                    return BulletType.BulletMixed;
                case Office.MsoBulletType.msoBulletNumbered:
                    return BulletType.BulletNumbered;
                case Office.MsoBulletType.msoBulletNone:
                    return BulletType.BulletNone;
                case Office.MsoBulletType.msoBulletUnnumbered:
                    return BulletType.BulletUnnumbered;
                default:
                    return BulletType.Unknown;
            }
        }

        /// <summary>
        /// Pp twin of the bullet type converter. Each ppBullet member maps to the same schema
        /// member as its msoBullet counterpart, and the fallback is again Unknown.
        /// </summary>
        internal static BulletType ConvertBulletType(Microsoft.Office.Interop.PowerPoint.PpBulletType ppBulletType)
        {
            switch (ppBulletType)
            {
                case Microsoft.Office.Interop.PowerPoint.PpBulletType.ppBulletPicture:
                    return BulletType.BulletPicture;
                case Microsoft.Office.Interop.PowerPoint.PpBulletType.ppBulletMixed:
                    return BulletType.BulletMixed;
                case Microsoft.Office.Interop.PowerPoint.PpBulletType.ppBulletNumbered:
                    return BulletType.BulletNumbered;
                case Microsoft.Office.Interop.PowerPoint.PpBulletType.ppBulletNone:
                    return BulletType.BulletNone;
                case Microsoft.Office.Interop.PowerPoint.PpBulletType.ppBulletUnnumbered:
                    return BulletType.BulletUnnumbered;
                default:
                    return BulletType.Unknown;
            }
        }

        /// <summary>
        /// Turns a language identifier into a culture name by treating the enum's integer value as
        /// a Windows LCID. For example, msoLanguageIDEnglishUS casts to 1033, which CultureInfo
        /// resolves to en-US. It returns null instead of throwing, both for markers that name no
        /// single language and for identifiers the runtime does not know.
        /// </summary>
        internal static string ConvertLanguageID(Office.MsoLanguageID languageID)
        {
            // https://docs.microsoft.com/en-us/visualstudio/vsto/mso-languageid-enumeration?view=visual-studio-for-mac-2022
            // https://stackoverflow.com/questions/9099062/c-sharp-get-language-iso-code-from-msolcid

            try
            {
                // Mixed, None and NoProofing are markers rather than languages, so they are turned
                // away before the lookup. They are reported as null, the same result as an
                // unsupported culture.
                if (languageID == Office.MsoLanguageID.msoLanguageIDMixed ||
                    languageID == Office.MsoLanguageID.msoLanguageIDNone ||
                    languageID == Office.MsoLanguageID.msoLanguageIDNoProofing)
                {
                    return null;
                }

                // GetCultureInfo reads its int argument as a culture identifier and returns a
                // cached read-only instance. It throws CultureNotFoundException when the runtime
                // does not know the identifier, and the catch below turns that into null.
                var culture = CultureInfo.GetCultureInfo((int)languageID);
                // Name is the culture's language tag, such as en-US or de-DE, and is the form
                // callers receive.
                return culture.Name;
            }
            catch // if culture is not supported
            {
                // The bare catch takes every exception type, not only failed culture lookups, so
                // any failure inside the try block is reported as a missing language rather than
                // propagated.
                return null;
            }
        }

        /// <summary>
        /// Maps the numbering scheme of numbered bullets from the Office core enum. Apart from the
        /// Mixed marker, each case drops the mso prefix and keeps the rest of the name; for
        /// example, msoBulletRomanLCParenBoth becomes RomanLCParenBoth.
        /// </summary>
        internal static NumberedBulletStyle ConvertNumberedBulletStyle(Office.MsoNumberedBulletStyle style)
        {
            switch (style)
            {
                // The Mixed marker is msoBulletStyleMixed in the source but plain Mixed in the
                // schema, the one case that does not simply drop the prefix.
                case Office.MsoNumberedBulletStyle.msoBulletStyleMixed:
                    return NumberedBulletStyle.Mixed;
                case Office.MsoNumberedBulletStyle.msoBulletAlphaLCPeriod:
                    return NumberedBulletStyle.AlphaLCPeriod;
                case Office.MsoNumberedBulletStyle.msoBulletAlphaUCPeriod:
                    return NumberedBulletStyle.AlphaUCPeriod;
                case Office.MsoNumberedBulletStyle.msoBulletArabicParenRight:
                    return NumberedBulletStyle.ArabicParenRight;
                case Office.MsoNumberedBulletStyle.msoBulletArabicPeriod:
                    return NumberedBulletStyle.ArabicPeriod;
                case Office.MsoNumberedBulletStyle.msoBulletRomanLCParenBoth:
                    return NumberedBulletStyle.RomanLCParenBoth;
                case Office.MsoNumberedBulletStyle.msoBulletRomanLCParenRight:
                    return NumberedBulletStyle.RomanLCParenRight;
                case Office.MsoNumberedBulletStyle.msoBulletRomanLCPeriod:
                    return NumberedBulletStyle.RomanLCPeriod;
                case Office.MsoNumberedBulletStyle.msoBulletRomanUCPeriod:
                    return NumberedBulletStyle.RomanUCPeriod;
                case Office.MsoNumberedBulletStyle.msoBulletAlphaLCParenBoth:
                    return NumberedBulletStyle.AlphaLCParenBoth;
                case Office.MsoNumberedBulletStyle.msoBulletAlphaLCParenRight:
                    return NumberedBulletStyle.AlphaLCParenRight;
                case Office.MsoNumberedBulletStyle.msoBulletAlphaUCParenBoth:
                    return NumberedBulletStyle.AlphaUCParenBoth;
                case Office.MsoNumberedBulletStyle.msoBulletAlphaUCParenRight:
                    return NumberedBulletStyle.AlphaUCParenRight;
                case Office.MsoNumberedBulletStyle.msoBulletArabicParenBoth:
                    return NumberedBulletStyle.ArabicParenBoth;
                case Office.MsoNumberedBulletStyle.msoBulletArabicPlain:
                    return NumberedBulletStyle.ArabicPlain;
                case Office.MsoNumberedBulletStyle.msoBulletRomanUCParenBoth:
                    return NumberedBulletStyle.RomanUCParenBoth;
                case Office.MsoNumberedBulletStyle.msoBulletRomanUCParenRight:
                    return NumberedBulletStyle.RomanUCParenRight;
                // The script-specific styles below are listed one by one. A style with no case
                // here, or none in the Pp overload, is reported as None rather than failing.
                case Office.MsoNumberedBulletStyle.msoBulletSimpChinPlain:
                    return NumberedBulletStyle.SimpChinPlain;
                case Office.MsoNumberedBulletStyle.msoBulletSimpChinPeriod:
                    return NumberedBulletStyle.SimpChinPeriod;
                case Office.MsoNumberedBulletStyle.msoBulletCircleNumDBPlain:
                    return NumberedBulletStyle.CircleNumDBPlain;
                case Office.MsoNumberedBulletStyle.msoBulletCircleNumWDWhitePlain:
                    return NumberedBulletStyle.CircleNumWDWhitePlain;
                case Office.MsoNumberedBulletStyle.msoBulletCircleNumWDBlackPlain:
                    return NumberedBulletStyle.CircleNumWDBlackPlain;
                case Office.MsoNumberedBulletStyle.msoBulletTradChinPlain:
                    return NumberedBulletStyle.TradChinPlain;
                case Office.MsoNumberedBulletStyle.msoBulletTradChinPeriod:
                    return NumberedBulletStyle.TradChinPeriod;
                case Office.MsoNumberedBulletStyle.msoBulletArabicAlphaDash:
                    return NumberedBulletStyle.ArabicAlphaDash;
                case Office.MsoNumberedBulletStyle.msoBulletArabicAbjadDash:
                    return NumberedBulletStyle.ArabicAbjadDash;
                case Office.MsoNumberedBulletStyle.msoBulletHebrewAlphaDash:
                    return NumberedBulletStyle.HebrewAlphaDash;
                case Office.MsoNumberedBulletStyle.msoBulletKanjiKoreanPlain:
                    return NumberedBulletStyle.KanjiKoreanPlain;
                case Office.MsoNumberedBulletStyle.msoBulletKanjiKoreanPeriod:
                    return NumberedBulletStyle.KanjiKoreanPeriod;
                case Office.MsoNumberedBulletStyle.msoBulletArabicDBPlain:
                    return NumberedBulletStyle.ArabicDBPlain;
                case Office.MsoNumberedBulletStyle.msoBulletArabicDBPeriod:
                    return NumberedBulletStyle.ArabicDBPeriod;
                case Office.MsoNumberedBulletStyle.msoBulletThaiAlphaPeriod:
                    return NumberedBulletStyle.ThaiAlphaPeriod;
                case Office.MsoNumberedBulletStyle.msoBulletThaiAlphaParenRight:
                    return NumberedBulletStyle.ThaiAlphaParenRight;
                case Office.MsoNumberedBulletStyle.msoBulletThaiAlphaParenBoth:
                    return NumberedBulletStyle.ThaiAlphaParenBoth;
                case Office.MsoNumberedBulletStyle.msoBulletThaiNumPeriod:
                    return NumberedBulletStyle.ThaiNumPeriod;
                case Office.MsoNumberedBulletStyle.msoBulletThaiNumParenRight:
                    return NumberedBulletStyle.ThaiNumParenRight;
                case Office.MsoNumberedBulletStyle.msoBulletThaiNumParenBoth:
                    return NumberedBulletStyle.ThaiNumParenBoth;
                case Office.MsoNumberedBulletStyle.msoBulletHindiAlphaPeriod:
                    return NumberedBulletStyle.HindiAlphaPeriod;
                case Office.MsoNumberedBulletStyle.msoBulletHindiNumPeriod:
                    return NumberedBulletStyle.HindiNumPeriod;
                case Office.MsoNumberedBulletStyle.msoBulletKanjiSimpChinDBPeriod:
                    return NumberedBulletStyle.KanjiSimpChinDBPeriod;
                case Office.MsoNumberedBulletStyle.msoBulletHindiNumParenRight:
                    return NumberedBulletStyle.HindiNumParenRight;
                case Office.MsoNumberedBulletStyle.msoBulletHindiAlpha1Period:
                    return NumberedBulletStyle.HindiAlpha1Period;
                // None is only the fallback: no source member maps to it explicitly, so it never
                // stands for a named style.
                default:
                    return NumberedBulletStyle.None;
            }
        }

        /// <summary>
        /// Pp twin with the same case list, member for member. ppBulletStyleMixed likewise becomes
        /// Mixed and ppBulletHindiAlpha1Period becomes HindiAlpha1Period, so either object model
        /// gives identical output.
        /// </summary>
        internal static NumberedBulletStyle ConvertNumberedBulletStyle(Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle style)
        {
            switch (style)
            {
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletStyleMixed:
                    return NumberedBulletStyle.Mixed;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletAlphaLCPeriod:
                    return NumberedBulletStyle.AlphaLCPeriod;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletAlphaUCPeriod:
                    return NumberedBulletStyle.AlphaUCPeriod;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletArabicParenRight:
                    return NumberedBulletStyle.ArabicParenRight;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletArabicPeriod:
                    return NumberedBulletStyle.ArabicPeriod;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletRomanLCParenBoth:
                    return NumberedBulletStyle.RomanLCParenBoth;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletRomanLCParenRight:
                    return NumberedBulletStyle.RomanLCParenRight;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletRomanLCPeriod:
                    return NumberedBulletStyle.RomanLCPeriod;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletRomanUCPeriod:
                    return NumberedBulletStyle.RomanUCPeriod;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletAlphaLCParenBoth:
                    return NumberedBulletStyle.AlphaLCParenBoth;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletAlphaLCParenRight:
                    return NumberedBulletStyle.AlphaLCParenRight;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletAlphaUCParenBoth:
                    return NumberedBulletStyle.AlphaUCParenBoth;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletAlphaUCParenRight:
                    return NumberedBulletStyle.AlphaUCParenRight;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletArabicParenBoth:
                    return NumberedBulletStyle.ArabicParenBoth;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletArabicPlain:
                    return NumberedBulletStyle.ArabicPlain;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletRomanUCParenBoth:
                    return NumberedBulletStyle.RomanUCParenBoth;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletRomanUCParenRight:
                    return NumberedBulletStyle.RomanUCParenRight;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletSimpChinPlain:
                    return NumberedBulletStyle.SimpChinPlain;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletSimpChinPeriod:
                    return NumberedBulletStyle.SimpChinPeriod;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletCircleNumDBPlain:
                    return NumberedBulletStyle.CircleNumDBPlain;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletCircleNumWDWhitePlain:
                    return NumberedBulletStyle.CircleNumWDWhitePlain;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletCircleNumWDBlackPlain:
                    return NumberedBulletStyle.CircleNumWDBlackPlain;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletTradChinPlain:
                    return NumberedBulletStyle.TradChinPlain;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletTradChinPeriod:
                    return NumberedBulletStyle.TradChinPeriod;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletArabicAlphaDash:
                    return NumberedBulletStyle.ArabicAlphaDash;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletArabicAbjadDash:
                    return NumberedBulletStyle.ArabicAbjadDash;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletHebrewAlphaDash:
                    return NumberedBulletStyle.HebrewAlphaDash;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletKanjiKoreanPlain:
                    return NumberedBulletStyle.KanjiKoreanPlain;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletKanjiKoreanPeriod:
                    return NumberedBulletStyle.KanjiKoreanPeriod;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletArabicDBPlain:
                    return NumberedBulletStyle.ArabicDBPlain;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletArabicDBPeriod:
                    return NumberedBulletStyle.ArabicDBPeriod;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletThaiAlphaPeriod:
                    return NumberedBulletStyle.ThaiAlphaPeriod;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletThaiAlphaParenRight:
                    return NumberedBulletStyle.ThaiAlphaParenRight;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletThaiAlphaParenBoth:
                    return NumberedBulletStyle.ThaiAlphaParenBoth;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletThaiNumPeriod:
                    return NumberedBulletStyle.ThaiNumPeriod;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletThaiNumParenRight:
                    return NumberedBulletStyle.ThaiNumParenRight;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletThaiNumParenBoth:
                    return NumberedBulletStyle.ThaiNumParenBoth;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletHindiAlphaPeriod:
                    return NumberedBulletStyle.HindiAlphaPeriod;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletHindiNumPeriod:
                    return NumberedBulletStyle.HindiNumPeriod;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletKanjiSimpChinDBPeriod:
                    return NumberedBulletStyle.KanjiSimpChinDBPeriod;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletHindiNumParenRight:
                    return NumberedBulletStyle.HindiNumParenRight;
                case Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletHindiAlpha1Period:
                    return NumberedBulletStyle.HindiAlpha1Period;
                // Same fallback as the Office overload, so None from either source means an
                // unlisted style.
                default:
                    return NumberedBulletStyle.None;
            }
        }

        /// <summary>
        /// Maps paragraph reading direction from the Office core enum. Only left-to-right,
        /// right-to-left and Mixed have cases, so any other member yields None.
        /// </summary>
        internal static TextDirection ConvertTextDirection(Office.MsoTextDirection paragraphFormatTextDirection)
        {
            switch (paragraphFormatTextDirection)
            {
                case Office.MsoTextDirection.msoTextDirectionMixed:
                    return TextDirection.Mixed;
                case Office.MsoTextDirection.msoTextDirectionLeftToRight:
                    return TextDirection.LeftToRight;
                case Office.MsoTextDirection.msoTextDirectionRightToLeft:
                    return TextDirection.RightToLeft;
                default:
                    return TextDirection.None;
            }
        }

        /// <summary>
        /// Pp overload for the same schema type. Its three cases mirror the Office overload, with
        /// the same None fallback.
        /// </summary>
        internal static TextDirection ConvertTextDirection(Microsoft.Office.Interop.PowerPoint.PpDirection ppDirection)
        {
            switch (ppDirection)
            {
                // ppDirectionMixed and msoTextDirectionMixed both give Mixed, so a paragraph range
                // with both directions reads the same through either object model.
                case Microsoft.Office.Interop.PowerPoint.PpDirection.ppDirectionMixed:
                    return TextDirection.Mixed;
                case Microsoft.Office.Interop.PowerPoint.PpDirection.ppDirectionLeftToRight:
                    return TextDirection.LeftToRight;
                case Microsoft.Office.Interop.PowerPoint.PpDirection.ppDirectionRightToLeft:
                    return TextDirection.RightToLeft;
                default:
                    return TextDirection.None;
            }
        }

        /// <summary>
        /// Maps the underline type and accepts only the Office core enum. Eighteen named members
        /// have cases, each with its own schema member, and anything else falls to None.
        /// </summary>
        internal static UnderlineStyle ConvertUnderlineStyle(Office.MsoTextUnderlineType msoUnderlineType)
        {
            switch (msoUnderlineType)
            {
                // msoNoUnderline maps to Never, not None. Never is a definite answer that the text
                // has no underline, while None is kept for the default branch and means the value
                // had no case.
                case Office.MsoTextUnderlineType.msoNoUnderline:
                    return UnderlineStyle.Never;

                case Office.MsoTextUnderlineType.msoUnderlineWords:
                    return UnderlineStyle.Words;

                case Office.MsoTextUnderlineType.msoUnderlineSingleLine:
                    return UnderlineStyle.Single;

                case Office.MsoTextUnderlineType.msoUnderlineDoubleLine:
                    return UnderlineStyle.Double;

                case Office.MsoTextUnderlineType.msoUnderlineHeavyLine:
                    return UnderlineStyle.Heavy;

                case Office.MsoTextUnderlineType.msoUnderlineDottedLine:
                    return UnderlineStyle.Dotted;

                // Heavy variants have their own schema members, so a dotted heavy line stays
                // DottedHeavy and is not reduced to Dotted.
                case Office.MsoTextUnderlineType.msoUnderlineDottedHeavyLine:
                    return UnderlineStyle.DottedHeavy;

                case Office.MsoTextUnderlineType.msoUnderlineDashLine:
                    return UnderlineStyle.Dash;

                case Office.MsoTextUnderlineType.msoUnderlineDashHeavyLine:
                    return UnderlineStyle.DashHeavy;

                case Office.MsoTextUnderlineType.msoUnderlineDashLongLine:
                    return UnderlineStyle.DashLong;

                case Office.MsoTextUnderlineType.msoUnderlineDashLongHeavyLine:
                    return UnderlineStyle.DashLongHeavy;

                case Office.MsoTextUnderlineType.msoUnderlineDotDashLine:
                    return UnderlineStyle.DotDash;

                case Office.MsoTextUnderlineType.msoUnderlineDotDashHeavyLine:
                    return UnderlineStyle.DotDashHeavy;

                case Office.MsoTextUnderlineType.msoUnderlineDotDotDashLine:
                    return UnderlineStyle.DotDotDash;

                case Office.MsoTextUnderlineType.msoUnderlineDotDotDashHeavyLine:
                    return UnderlineStyle.DotDotDashHeavy;

                case Office.MsoTextUnderlineType.msoUnderlineWavyLine:
                    return UnderlineStyle.Wavy;

                case Office.MsoTextUnderlineType.msoUnderlineWavyHeavyLine:
                    return UnderlineStyle.WavyHeavy;

                case Office.MsoTextUnderlineType.msoUnderlineWavyDoubleLine:
                    return UnderlineStyle.WavyDouble;

                // Mixed is reported when the range holds more than one underline type. It is kept
                // apart from both Never and None.
                case Office.MsoTextUnderlineType.msoUnderlineMixed:
                    return UnderlineStyle.Mixed;

                default:
                    return UnderlineStyle.None;
            }
        }

        /// <summary>
        /// Maps the text frame's autosize mode. As with baseline and bullet type, the fallback is
        /// Unknown rather than None, and AutoSizeNone is a real mode meaning no automatic sizing,
        /// not the fallback.
        /// </summary>
        internal static AutoSize ConvertAutoSize(Office.MsoAutoSize textFrame2AutoSize)
        {
            switch (textFrame2AutoSize)
            {
                case Office.MsoAutoSize.msoAutoSizeMixed:
                    return AutoSize.AutoSizeMixed;
                case Office.MsoAutoSize.msoAutoSizeNone:
                    return AutoSize.AutoSizeNone;
                // ShapeToFitText grows the shape to fit its text, while TextToFitShape shrinks the
                // text to fit its shape. Each keeps its own schema member.
                case Office.MsoAutoSize.msoAutoSizeShapeToFitText:
                    return AutoSize.AutoSizeShapeToFitText;
                case Office.MsoAutoSize.msoAutoSizeTextToFitShape:
                    return AutoSize.AutoSizeTextToFitShape;
                default:
                    return AutoSize.Unknown;
            }
        }
    }
}
