/*
 * Converts PowerPoint Font and Office Font2 objects into Core.Schema.Font. The entry points accept
 * a PowerPoint.Font, a Font2, or a TextRange2, whose Font is read and sent down the Font2 path.
 * Each property is read separately through ComSafeAccessor, so one property that yields nothing
 * does not stop the others. The Font2 path reads the richer properties and hands fill, colors,
 * glow and shadow to the other extractors. The PowerPoint.Font path builds a solid fill from the
 * font color and fixes the strike and caps flags to false.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using Microsoft.Office.Core;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    using PowerPoint = Microsoft.Office.Interop.PowerPoint;

    internal static class FontExtractor
    {
        /// <summary>
        /// The null guard here matters because CreateFontFromOfficeInteropFont has no null check of
        /// its own.
        /// </summary>
        public static Core.Schema.Font Extract(PowerPoint.Font font)
        {
            if (font != null)
            {
                return CreateFontFromOfficeInteropFont(font);
            }

            return null;
        }

        public static Core.Schema.Font Extract(Font2 font)
        {
            if (font != null)
            {
                return CreateFontFromOfficeInteropFont2(font);
            }

            return null;
        }

        public static Core.Schema.Font Extract(TextRange2 textRange2)
        {
            if (textRange2 == null)
            {
                return null;
            }
            // The Font read goes to the Font2 overload, whose null check covers a read that
            // returned null.
            return Extract(ComSafeAccessor.TryGet(() => textRange2.Font));
        }

        private static Core.Schema.Font CreateFontFromOfficeInteropFont2(Font2 font)
        {
            if (font == null)
            {
                return null;
            }

            // The names are read up front but assigned only near the end. Name is set in the
            // initializer.
            string fontName = ComSafeAccessor.TryGet(() => font.Name);
            string nameComplexScript = ComSafeAccessor.TryGet(() => font.NameComplexScript);
            string nameFarEast = ComSafeAccessor.TryGet(() => font.NameFarEast);

            var extractedFont = new Core.Schema.Font()
            {
                Name = fontName,
                Size = ComSafeAccessor.TryGetAsNullable(() => font.Size)
            };

            var boldMsoTriState = ComSafeAccessor.TryGetAsNullable(() => font.Bold);
            // Only msoTrue maps to true. Any other value, such as msoFalse or msoTriStateMixed,
            // maps to false, and only a read with no value gives null. The same rule applies to
            // each tri-state flag below.
            extractedFont.Bold = boldMsoTriState == null ? null : (bool?)boldMsoTriState.Value.Equals(MsoTriState.msoTrue);

            var italicMsoTriState = ComSafeAccessor.TryGetAsNullable(() => font.Italic);
            extractedFont.Italic = italicMsoTriState == null ? null : (bool?)italicMsoTriState.Value.Equals(MsoTriState.msoTrue);

            // Font2 has no tri-state underline, so Underline is derived from the style. Any style
            // other than msoNoUnderline, for example msoUnderlineDoubleLine, gives true. The style
            // is read again below for UnderlineStyle itself.
            var underlineMsoTriState = ComSafeAccessor.TryGetAsNullable(() => font.UnderlineStyle);
            extractedFont.Underline = underlineMsoTriState == null ? null : (bool?)!underlineMsoTriState.Value.Equals(MsoTextUnderlineType.msoNoUnderline);

            var superScriptMsoTriState = ComSafeAccessor.TryGetAsNullable(() => font.Superscript);
            extractedFont.Superscript = superScriptMsoTriState == null ? null : (bool?)superScriptMsoTriState.Value.Equals(MsoTriState.msoTrue);

            var subScriptMsoTriState = ComSafeAccessor.TryGetAsNullable(() => font.Subscript);
            extractedFont.Subscript = subScriptMsoTriState == null ? null : (bool?)subScriptMsoTriState.Value.Equals(MsoTriState.msoTrue);

            var strikeThroughMsoTriState = ComSafeAccessor.TryGetAsNullable(() => font.StrikeThrough);
            extractedFont.StrikeThrough = strikeThroughMsoTriState == null ? null : (bool?)strikeThroughMsoTriState.Value.Equals(MsoTriState.msoTrue);

            var doubleStrikeThroughMsoTriState = ComSafeAccessor.TryGetAsNullable(() => font.DoubleStrikeThrough);
            extractedFont.DoubleStrikeThrough = doubleStrikeThroughMsoTriState == null ? null : (bool?)doubleStrikeThroughMsoTriState.Value.Equals(MsoTriState.msoTrue);

            var smallCapsMsoTriState = ComSafeAccessor.TryGetAsNullable(() => font.Smallcaps);
            extractedFont.SmallCaps = smallCapsMsoTriState == null ? null : (bool?)smallCapsMsoTriState.Value.Equals(MsoTriState.msoTrue);

            var allCapsMsoTriState = ComSafeAccessor.TryGetAsNullable(() => font.Allcaps);
            extractedFont.AllCaps = allCapsMsoTriState == null ? null : (bool?)allCapsMsoTriState.Value.Equals(MsoTriState.msoTrue);

            extractedFont.NameComplexScript = nameComplexScript;
            extractedFont.NameFarEast = nameFarEast;

            // FillFormatExtractor receives the Font2 itself rather than a fill object read from
            // it.
            extractedFont.Fill = FillFormatExtractor.Extract(font);
            extractedFont.UnderlineColor = ColorExtractor.ExtractColorFormat(ComSafeAccessor.TryGet(() => font.UnderlineColor));
            // The underline style is converted through TextEnumConverter only when the read
            // produced a value, and stays null otherwise.
            extractedFont.UnderlineStyle = ComSafeAccessor.TryGetAsNullable(() => font.UnderlineStyle).ConvertIfHasValue(TextEnumConverter.ConvertUnderlineStyle);
            extractedFont.Highlight = ColorExtractor.ExtractColorFormat(ComSafeAccessor.TryGet(() => font.Highlight));
            extractedFont.Glow = GlowFormatExtractor.Extract(ComSafeAccessor.TryGet(() => font.Glow));
            extractedFont.Shadow = ShadowExtractor.Extract(ComSafeAccessor.TryGet(() => font.Shadow));
            return extractedFont;
        }

        /// <summary>
        /// Callers must pass a non-null font; Extract(PowerPoint.Font) ensures this.
        /// </summary>
        private static Core.Schema.Font CreateFontFromOfficeInteropFont(PowerPoint.Font font)
        {
            string fontName = ComSafeAccessor.TryGet(() => font.Name);
            string nameComplexScript = ComSafeAccessor.TryGet(() => font.NameComplexScript);
            string nameFarEast = ComSafeAccessor.TryGet(() => font.NameFarEast);

            var extractedFont = new Core.Schema.Font
            {
                Name = fontName,
                Size = ComSafeAccessor.TryGetAsNullable(() => font.Size)
            };

            var boldMsoTriState = ComSafeAccessor.TryGetAsNullable(() => font.Bold);
            extractedFont.Bold = boldMsoTriState == null
                ? null
                : (bool?)boldMsoTriState.Value.Equals(MsoTriState.msoTrue);

            var italicMsoTriState = ComSafeAccessor.TryGetAsNullable(() => font.Italic);
            extractedFont.Italic = italicMsoTriState == null
                ? null
                : (bool?)italicMsoTriState.Value.Equals(MsoTriState.msoTrue);

            // PowerPoint.Font exposes Underline as a tri-state, unlike Font2's UnderlineStyle, so
            // here it is compared with msoTrue.
            var underlineMsoTriState = ComSafeAccessor.TryGetAsNullable(() => font.Underline);
            extractedFont.Underline = underlineMsoTriState == null
                ? null
                : (bool?)underlineMsoTriState.Value.Equals(MsoTriState.msoTrue);

            var superScriptMsoTriState = ComSafeAccessor.TryGetAsNullable(() => font.Superscript);
            extractedFont.Superscript = superScriptMsoTriState == null
                ? null
                : (bool?)superScriptMsoTriState.Value.Equals(MsoTriState.msoTrue);

            var subScriptMsoTriState = ComSafeAccessor.TryGetAsNullable(() => font.Subscript);
            extractedFont.Subscript = subScriptMsoTriState == null
                ? null
                : (bool?)subScriptMsoTriState.Value.Equals(MsoTriState.msoTrue);

            extractedFont.NameComplexScript = nameComplexScript;
            extractedFont.NameFarEast = nameFarEast;

            // The fill is always a visible solid fill built from font.Color. ForeColor can still
            // be null when CreateColorFormat finds neither an RGB value nor a theme index, but
            // Fill itself is never null on this path.
            extractedFont.Fill = new Core.Schema.FillFormat
            {
                Type = Core.Schema.Enums.FillType.Solid,
                ForeColor = ColorExtractor.ExtractColorFormat(ComSafeAccessor.TryGet(() => font.Color)),
                Visible = true
            };
            // These four flags are not read from PowerPoint.Font. They are set to constant false,
            // whereas on the Font2 path a read with no value leaves them null.
            extractedFont.StrikeThrough = false;
            extractedFont.DoubleStrikeThrough = false;
            extractedFont.SmallCaps = false;
            extractedFont.AllCaps = false;
            return extractedFont;
        }
    }
}
