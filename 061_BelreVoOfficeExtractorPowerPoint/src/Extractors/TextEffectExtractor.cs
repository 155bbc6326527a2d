/*
 * Maps an interop TextEffectFormat to the core schema, returning null for null input. Each
 * tri-state flag becomes true only for msoTrue and false for any other readable value, so mixed
 * counts as false. A flag that can't be read stays null. FontName, FontSize and Tracking are
 * copied as read.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    internal static class TextEffectExtractor
    {
        public static Core.Schema.TextEffectFormat Extract(Microsoft.Office.Interop.PowerPoint.TextEffectFormat textEffectFormat)
        {
            if (textEffectFormat == null)
            {
                return null;
            }

            return new Core.Schema.TextEffectFormat
            {
                FontBold = ComSafeAccessor.TryGetAsNullable(() => textEffectFormat.FontBold)?.Equals(MsoTriState.msoTrue),
                FontItalic = ComSafeAccessor.TryGetAsNullable(() => textEffectFormat.FontItalic)?.Equals(MsoTriState.msoTrue),
                FontName = ComSafeAccessor.TryGet(() => textEffectFormat.FontName),
                FontSize = ComSafeAccessor.TryGetAsNullable(() => textEffectFormat.FontSize),
                KernedPairs = ComSafeAccessor.TryGetAsNullable(() => textEffectFormat.KernedPairs)?.Equals(MsoTriState.msoTrue),
                NormalizedHeight = ComSafeAccessor.TryGetAsNullable(() => textEffectFormat.NormalizedHeight)?.Equals(MsoTriState.msoTrue),
                RotatedChars = ComSafeAccessor.TryGetAsNullable(() => textEffectFormat.RotatedChars)?.Equals(MsoTriState.msoTrue),
                Tracking = ComSafeAccessor.TryGetAsNullable(() => textEffectFormat.Tracking),
            };
        }
    }
}
