/*
 * Builds the schema ParagraphFormat from one of two PowerPoint paragraph sources: a TextRange2, or
 * the PowerPoint interop ParagraphFormat interface. Every property is read through ComSafeAccessor
 * as a nullable value, so each output field is filled or left null on its own. Enum values are
 * mapped with TextEnumConverter, and bullets are handed to BulletFormatExtractor. Office tri-state
 * flags become nullable booleans. Only the TextRange2 overload fills the bounding box and indent
 * fields.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using InteropPowerPoint = Microsoft.Office.Interop.PowerPoint;
using Microsoft.Office.Core;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    internal static class ParagraphFormatExtractor
    {
        /// <summary>
        /// Extract ParagraphFormat from TextRange2.
        /// </summary>
        /// <param name="textRange"></param>
        /// <returns></returns>
        public static ParagraphFormat Extract(TextRange2 textRange)
        {
            // A null range gives a null result rather than an empty ParagraphFormat, so callers
            // can tell "no source" apart from "source with no readable values".
            if (textRange == null)
            {
                return null;
            }

            // Bounds come from the range itself, while alignment, baseline and bullet come from
            // its ParagraphFormat. Each enum is passed to TextEnumConverter only when the read
            // produced a value, so a failed read stays null instead of becoming a default enum
            // member.
            ParagraphFormat paragraphFormat = new ParagraphFormat
            {
                BoundLeft = ComSafeAccessor.TryGetAsNullable(() => textRange.BoundLeft),
                BoundTop = ComSafeAccessor.TryGetAsNullable(() => textRange.BoundTop),
                BoundWidth = ComSafeAccessor.TryGetAsNullable(() => textRange.BoundWidth),
                BoundHeight = ComSafeAccessor.TryGetAsNullable(() => textRange.BoundHeight),
                Alignment = ComSafeAccessor
                    .TryGetAsNullable(() => textRange.ParagraphFormat.Alignment)
                    .ConvertIfHasValue(TextEnumConverter.ConvertParagraphAlignment),
                BaseLineAlignment = ComSafeAccessor
                    .TryGetAsNullable(() => textRange.ParagraphFormat.BaselineAlignment)
                    .ConvertIfHasValue(TextEnumConverter.ConvertBaseLineAlignment),
                BulletFormat = BulletFormatExtractor.Extract(ComSafeAccessor.TryGet(() => textRange.ParagraphFormat.Bullet))
            };

            // The tri-state rule used here and below: a null read stays null, msoTrue becomes
            // true, and every other state becomes false. For example, msoMixed across several
            // paragraphs yields false, not null. This flag is read from FarEastLineBreakLevel and
            // stored in FarEastLineBreakControl.
            MsoTriState? farEastLineBreakControl = ComSafeAccessor.TryGetAsNullable(() => textRange.ParagraphFormat.FarEastLineBreakLevel);
            paragraphFormat.FarEastLineBreakControl = farEastLineBreakControl?.Equals(MsoTriState.msoTrue);

            MsoTriState? hangingPunctuation = ComSafeAccessor.TryGetAsNullable(() => textRange.ParagraphFormat.HangingPunctuation);
            paragraphFormat.HangingPunctuation = hangingPunctuation?.Equals(MsoTriState.msoTrue);

            MsoTriState? lineRuleAfter = ComSafeAccessor.TryGetAsNullable(() => textRange.ParagraphFormat.LineRuleAfter);
            paragraphFormat.LineRuleAfter = lineRuleAfter?.Equals(MsoTriState.msoTrue);

            MsoTriState? lineRuleBefore = ComSafeAccessor.TryGetAsNullable(() => textRange.ParagraphFormat.LineRuleBefore);
            paragraphFormat.LineRuleBefore = lineRuleBefore?.Equals(MsoTriState.msoTrue);

            MsoTriState? lineRuleWithin = ComSafeAccessor.TryGetAsNullable(() => textRange.ParagraphFormat.LineRuleWithin);
            paragraphFormat.LineRuleWithin = lineRuleWithin?.Equals(MsoTriState.msoTrue);

            // Spacing values are copied as Office returns them, with no unit conversion. The
            // LineRule flags above are stored separately and are not applied to these numbers.
            paragraphFormat.SpaceAfter = ComSafeAccessor.TryGetAsNullable(() => textRange.ParagraphFormat.SpaceAfter);
            paragraphFormat.SpaceBefore = ComSafeAccessor.TryGetAsNullable(() => textRange.ParagraphFormat.SpaceBefore);
            paragraphFormat.SpaceWithin = ComSafeAccessor.TryGetAsNullable(() => textRange.ParagraphFormat.SpaceWithin);
            // Text direction follows the same pattern as alignment: the converter runs only when
            // the read returned a value.
            paragraphFormat.TextDirection = ComSafeAccessor
                .TryGetAsNullable(() => textRange.ParagraphFormat.TextDirection)
                .ConvertIfHasValue(TextEnumConverter.ConvertTextDirection);

            MsoTriState? wordWrap = ComSafeAccessor.TryGetAsNullable(() => textRange.ParagraphFormat.WordWrap);
            paragraphFormat.WordWrap = wordWrap?.Equals(MsoTriState.msoTrue);

            // The indent level and the three indent measures are read only in this overload.
            // Results from the interop overload leave these fields unset.
            paragraphFormat.IndentLevel = ComSafeAccessor.TryGetAsNullable(() => textRange.ParagraphFormat.IndentLevel);
            paragraphFormat.FirstLineIndent = ComSafeAccessor.TryGetAsNullable(() => textRange.ParagraphFormat.FirstLineIndent);
            paragraphFormat.LeftIndent = ComSafeAccessor.TryGetAsNullable(() => textRange.ParagraphFormat.LeftIndent);
            paragraphFormat.RightIndent = ComSafeAccessor.TryGetAsNullable(() => textRange.ParagraphFormat.RightIndent);

            // Fields whose reads produced nothing are still null here. Callers must handle a
            // partially filled object.
            return paragraphFormat;
        }

        /// <summary>
        /// Extract ParagraphFormat from Office's ParagraphFormat interface.
        /// </summary>
        /// <param name="interopParagraphFormat"></param>
        /// <returns></returns>
        public static ParagraphFormat Extract(InteropPowerPoint.ParagraphFormat interopParagraphFormat)
        {
            // Same null contract as the TextRange2 overload.
            if (interopParagraphFormat == null)
            {
                return null;
            }

            // There are no Bound values in this overload. Property names follow the interop
            // interface, for example BaseLineAlignment with a capital L, but they map to the same
            // schema fields.
            ParagraphFormat paragraphFormat = new ParagraphFormat
            {
                Alignment = ComSafeAccessor
                    .TryGetAsNullable(() => interopParagraphFormat.Alignment)
                    .ConvertIfHasValue(TextEnumConverter.ConvertParagraphAlignment),
                BaseLineAlignment = ComSafeAccessor
                    .TryGetAsNullable(() => interopParagraphFormat.BaseLineAlignment)
                    .ConvertIfHasValue(TextEnumConverter.ConvertBaseLineAlignment),
                BulletFormat = BulletFormatExtractor.Extract(ComSafeAccessor.TryGet(() => interopParagraphFormat.Bullet))
            };

            // Uses the same tri-state mapping: null stays null, msoTrue gives true, and any other
            // state gives false. Here the source property is FarEastLineBreakControl itself.
            MsoTriState? farEastLineBreakControl = ComSafeAccessor.TryGetAsNullable(() => interopParagraphFormat.FarEastLineBreakControl);
            paragraphFormat.FarEastLineBreakControl = farEastLineBreakControl?.Equals(MsoTriState.msoTrue);

            MsoTriState? hangingPunctuation = ComSafeAccessor.TryGetAsNullable(() => interopParagraphFormat.HangingPunctuation);
            paragraphFormat.HangingPunctuation = hangingPunctuation?.Equals(MsoTriState.msoTrue);

            MsoTriState? lineRuleAfter = ComSafeAccessor.TryGetAsNullable(() => interopParagraphFormat.LineRuleAfter);
            paragraphFormat.LineRuleAfter = lineRuleAfter?.Equals(MsoTriState.msoTrue);

            MsoTriState? lineRuleBefore = ComSafeAccessor.TryGetAsNullable(() => interopParagraphFormat.LineRuleBefore);
            paragraphFormat.LineRuleBefore = lineRuleBefore?.Equals(MsoTriState.msoTrue);

            MsoTriState? lineRuleWithin = ComSafeAccessor.TryGetAsNullable(() => interopParagraphFormat.LineRuleWithin);
            paragraphFormat.LineRuleWithin = lineRuleWithin?.Equals(MsoTriState.msoTrue);

            // Spacing is copied unchanged, as in the TextRange2 overload.
            paragraphFormat.SpaceAfter = ComSafeAccessor.TryGetAsNullable(() => interopParagraphFormat.SpaceAfter);
            paragraphFormat.SpaceBefore = ComSafeAccessor.TryGetAsNullable(() => interopParagraphFormat.SpaceBefore);
            paragraphFormat.SpaceWithin = ComSafeAccessor.TryGetAsNullable(() => interopParagraphFormat.SpaceWithin);
            paragraphFormat.TextDirection = ComSafeAccessor
                .TryGetAsNullable(() => interopParagraphFormat.TextDirection)
                .ConvertIfHasValue(TextEnumConverter.ConvertTextDirection);

            MsoTriState? wordWrap = ComSafeAccessor.TryGetAsNullable(() => interopParagraphFormat.WordWrap);
            paragraphFormat.WordWrap = wordWrap?.Equals(MsoTriState.msoTrue);

            // IndentLevel, FirstLineIndent, LeftIndent, RightIndent and the Bound fields are never
            // assigned on this path.
            return paragraphFormat;
        }
    }
}
