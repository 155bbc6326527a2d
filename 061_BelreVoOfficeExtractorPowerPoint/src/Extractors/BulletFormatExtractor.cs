/*
 * Turns a PowerPoint bullet format COM object into the schema BulletFormat DTO. There are two
 * overloads: one takes the Office core BulletFormat2, and the other takes the PowerPoint interop
 * BulletFormat. Both read each property on its own through ComSafeAccessor. They pass style and
 * type through TextEnumConverter, and hand the font object to FontExtractor. Tri-state flags are
 * reduced to nullable booleans. The two overloads share the same steps, so a change to one
 * normally has to be mirrored in the other.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using MsoTriState = Microsoft.Office.Core.MsoTriState;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    /// <summary>
    /// Class to extract information from BulletFormat2 and convert into a BulletFormat object
    /// </summary>
    internal static class BulletFormatExtractor
    {
        /// <summary>
        /// Extracts information from the supplied Office Interop BulletFormat2
        /// </summary>
        /// <param name="interopBulletFormat">The BulletFormat2 object we want to convert into a BulletFormat DTO</param>
        /// <returns>A BulletFormat object if interopBulletFormat is not null, otherwise null</returns>
        public static BulletFormat Extract(Microsoft.Office.Core.BulletFormat2 interopBulletFormat)
        {
            // A null input gives a null result rather than an empty DTO, so callers can tell that
            // no bullet format was present.
            if (interopBulletFormat == null)
            {
                return null;
            }

            // Each property is read through its own lambda, so every property gets a separate
            // ComSafeAccessor call. Style and Type are converted only through ConvertIfHasValue on
            // the nullable read result, and FontExtractor receives whatever TryGet returns for
            // Font.
            var bulletFormat = new BulletFormat
                               {
                                   Character = ComSafeAccessor.TryGetAsNullable(() => interopBulletFormat.Character),
                                   Font = FontExtractor.Extract(
                                       ComSafeAccessor.TryGet(() => interopBulletFormat.Font)
                                   ),
                                   Number = ComSafeAccessor.TryGetAsNullable(() => interopBulletFormat.Number),
                                   RelativeSize = ComSafeAccessor.TryGetAsNullable(() => interopBulletFormat.RelativeSize),
                                   StartValue = ComSafeAccessor.TryGetAsNullable(() => interopBulletFormat.StartValue),
                                   Style = ComSafeAccessor
                                       .TryGetAsNullable(() => interopBulletFormat.Style)
                                       .ConvertIfHasValue(TextEnumConverter.ConvertNumberedBulletStyle),
                                   Type = ComSafeAccessor
                                       .TryGetAsNullable(() => interopBulletFormat.Type)
                                       .ConvertIfHasValue(TextEnumConverter.ConvertBulletType)
                               };

            // MsoTriState has more values than true and false, and the equality test maps only
            // msoTrue to true. For example, msoMixed, msoCTrue and msoFalse all become false. The
            // ?. operator keeps a null read as null instead of false.
            MsoTriState? useTextColor = ComSafeAccessor.TryGetAsNullable(() => interopBulletFormat.UseTextColor);
            bulletFormat.UseTextColor = useTextColor?.Equals(MsoTriState.msoTrue);

            MsoTriState? useTextFont = ComSafeAccessor.TryGetAsNullable(() => interopBulletFormat.UseTextFont);
            bulletFormat.UseTextFont = useTextFont?.Equals(MsoTriState.msoTrue);

            // Visible uses the same mapping, so a bullet reported as msoMixed is recorded as not
            // visible rather than unknown.
            MsoTriState? visible = ComSafeAccessor.TryGetAsNullable(() => interopBulletFormat.Visible);
            bulletFormat.Visible = visible?.Equals(MsoTriState.msoTrue);

            // The DTO is returned even when every property read came back null.
            return bulletFormat;
        }

        /// <summary>
        /// Extracts information from the supplied Office Interop BulletFormat
        /// </summary>
        /// <param name="interopBulletFormat">The BulletFormat object we want to convert into a BulletFormat DTO</param>
        /// <returns>A BulletFormat object if interopBulletFormat is not null, otherwise null</returns>
        public static BulletFormat Extract(Microsoft.Office.Interop.PowerPoint.BulletFormat interopBulletFormat)
        {
            // This overload mirrors the BulletFormat2 version, including returning null for a null
            // input.
            if (interopBulletFormat == null)
            {
                return null;
            }

            // Property reads and enum conversions are the same as in the BulletFormat2 overload,
            // with each value read through its own ComSafeAccessor lambda.
            var bulletFormat = new BulletFormat
                               {
                                   Character = ComSafeAccessor.TryGetAsNullable(() => interopBulletFormat.Character),
                                   Font = FontExtractor.Extract(
                                       ComSafeAccessor.TryGet(() => interopBulletFormat.Font)
                                   ),
                                   Number = ComSafeAccessor.TryGetAsNullable(() => interopBulletFormat.Number),
                                   RelativeSize = ComSafeAccessor.TryGetAsNullable(() => interopBulletFormat.RelativeSize),
                                   StartValue = ComSafeAccessor.TryGetAsNullable(() => interopBulletFormat.StartValue),
                                   Style = ComSafeAccessor
                                       .TryGetAsNullable(() => interopBulletFormat.Style)
                                       .ConvertIfHasValue(TextEnumConverter.ConvertNumberedBulletStyle),
                                   Type = ComSafeAccessor
                                       .TryGetAsNullable(() => interopBulletFormat.Type)
                                       .ConvertIfHasValue(TextEnumConverter.ConvertBulletType)
                               };

            // As in the other overload, only msoTrue becomes true, and a null read stays null.
            MsoTriState? useTextColor = ComSafeAccessor.TryGetAsNullable(() => interopBulletFormat.UseTextColor);
            bulletFormat.UseTextColor = useTextColor?.Equals(MsoTriState.msoTrue);

            MsoTriState? useTextFont = ComSafeAccessor.TryGetAsNullable(() => interopBulletFormat.UseTextFont);
            bulletFormat.UseTextFont = useTextFont?.Equals(MsoTriState.msoTrue);

            MsoTriState? visible = ComSafeAccessor.TryGetAsNullable(() => interopBulletFormat.Visible);
            bulletFormat.Visible = visible?.Equals(MsoTriState.msoTrue);

            // The caller gets a DTO whose fields are null wherever the corresponding read produced
            // no value.
            return bulletFormat;
        }
    }
}
