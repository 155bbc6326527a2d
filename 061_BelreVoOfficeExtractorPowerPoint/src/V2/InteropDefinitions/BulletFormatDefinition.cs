/*
 * Reads bullet formatting from PowerPoint text into nullable schema values, with each property
 * defined twice: once for the Office core BulletFormat2 object and once for the PowerPoint interop
 * BulletFormat. Enum values go through TextEnumConverter and tri-state flags become bool. Reads
 * wrapped in SafeAccessor.TryGet come back null when TryGet reports failure. The class keeps no
 * state, and the Font methods pass the nested font object on to FontDefinition.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using Microsoft.Office.Core;
using System.Diagnostics.CodeAnalysis;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using PowerPoint = Microsoft.Office.Interop.PowerPoint;

    /// <summary>
    /// Tagged with the schema type BulletFormat and the query type BulletFormatQuery. Every method
    /// here is static, takes one interop object and returns one value.
    /// </summary>
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(BulletFormat), typeof(BulletFormatQuery))]
    public static class BulletFormatDefinition
    {
        public static BulletType? Type(BulletFormat2 bf) =>
            TextEnumConverter.ConvertBulletType(bf.Type);

        public static BulletType? Type(PowerPoint.BulletFormat bf) =>
            TextEnumConverter.ConvertBulletType(bf.Type);

        /// <summary>
        /// Character is read directly rather than through TryGet, so the int? result is never null
        /// here, and an exception from the getter reaches the caller.
        /// </summary>
        public static int? Character(BulletFormat2 bf) => bf.Character;

        public static int? Character(PowerPoint.BulletFormat bf) => bf.Character;

        /// <summary>
        /// Turns the bullet's code point into a string: 65 gives "A", and a code point above 0xFFFF
        /// gives a two-char surrogate pair. Only the read is guarded, so char.ConvertFromUtf32
        /// still throws for surrogate-range or out-of-range values.
        /// </summary>
        public static string CharacterString(BulletFormat2 bf)
        {
            if (SafeAccessor.TryGet(() => bf.Character, out int val))
            {
                return char.ConvertFromUtf32(val);
            }

            return null;
        }

        public static string CharacterString(PowerPoint.BulletFormat bf)
        {
            if (SafeAccessor.TryGet(() => bf.Character, out int val))
            {
                return char.ConvertFromUtf32(val);
            }

            return null;
        }

        public static float? RelativeSize(BulletFormat2 bf) => bf.RelativeSize;

        public static float? RelativeSize(PowerPoint.BulletFormat bf) => bf.RelativeSize;

        /// <summary>
        /// Only msoTrue maps to true. msoFalse or any other tri-state value maps to false, and a
        /// failed read maps to null.
        /// </summary>
        public static bool? UseTextColor(BulletFormat2 bf) =>
            SafeAccessor.TryGet(() => bf.UseTextColor, out MsoTriState state)
            ? state == MsoTriState.msoTrue
            : (bool?)null;

        public static bool? UseTextColor(PowerPoint.BulletFormat bf) =>
            SafeAccessor.TryGet(() => bf.UseTextColor, out MsoTriState state)
            ? state == MsoTriState.msoTrue
            : (bool?)null;

        public static bool? UseTextFont(BulletFormat2 bf) =>
            SafeAccessor.TryGet(() => bf.UseTextFont, out MsoTriState state)
            ? state == MsoTriState.msoTrue
            : (bool?)null;

        public static bool? UseTextFont(PowerPoint.BulletFormat bf) =>
            SafeAccessor.TryGet(() => bf.UseTextFont, out MsoTriState state)
            ? state == MsoTriState.msoTrue
            : (bool?)null;

        public static int? StartValue(BulletFormat2 bf) => bf.StartValue;

        public static int? StartValue(PowerPoint.BulletFormat bf) => bf.StartValue;

        public static int? Number(BulletFormat2 bf) => bf.Number;

        public static int? Number(PowerPoint.BulletFormat bf) => bf.Number;

        /// <summary>
        /// The two Style overloads read different enum types, MsoNumberedBulletStyle and
        /// PpNumberedBulletStyle, and each relies on its own ConvertNumberedBulletStyle overload.
        /// </summary>
        public static NumberedBulletStyle? Style(BulletFormat2 bf) =>
            SafeAccessor.TryGet(() => bf.Style, out MsoNumberedBulletStyle style)
            ? TextEnumConverter.ConvertNumberedBulletStyle(style)
            : (NumberedBulletStyle?)null;

        public static NumberedBulletStyle? Style(PowerPoint.BulletFormat bf) =>
            SafeAccessor.TryGet(() => bf.Style, out PowerPoint.PpNumberedBulletStyle style)
            ? TextEnumConverter.ConvertNumberedBulletStyle(style)
            : (NumberedBulletStyle?)null;

        public static bool? Visible(BulletFormat2 bf) =>
            SafeAccessor.TryGet(() => bf.Visible, out MsoTriState state)
            ? state == MsoTriState.msoTrue
            : (bool?)null;

        public static bool? Visible(PowerPoint.BulletFormat bf) =>
            SafeAccessor.TryGet(() => bf.Visible, out MsoTriState state)
            ? state == MsoTriState.msoTrue
            : (bool?)null;

        [InteropNavigation(typeof(FontDefinition))]
        public static Font2 Font(BulletFormat2 bf) => bf.Font;

        /// <summary>
        /// Unlike the BulletFormat2 overload above, this read is guarded, so a failed read yields
        /// null instead of a font object.
        /// </summary>
        [InteropNavigation(typeof(FontDefinition))]
        public static PowerPoint.Font Font(PowerPoint.BulletFormat bf) =>
            SafeAccessor.TryGet(() => bf.Font, out PowerPoint.Font font) ? font : null;
    }
}
