/*
 * Describes bullet settings as nullable values, each reachable through a TryGet method returning
 * bool with an out parameter, or through a property of the same type. Enumerated values come typed
 * as core enums such as BulletType and NumberedBulletStyle. There is no Element property, so the
 * underlying interop object cannot be reached through this interface.
 */
using PowerPointCore = global::BelreVo.OfficeExtractor.PowerPoint.Core;
using PowerPointCoreEnums = global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using PowerPointCoreHelpers = global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Helpers;
using PowerPointInterop = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop;
using PowerPointInteropInterfaces = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    public interface ICachedBulletFormat
    {
        bool TryGetType(out PowerPointCoreEnums.BulletType? value);

        PowerPointCoreEnums.BulletType? Type { get; }

        /// <summary>
        /// Character and CharacterString are separate members, typed int and string, so the two
        /// forms are read independently.
        /// </summary>
        bool TryGetCharacter(out int? value);

        int? Character { get; }

        bool TryGetCharacterString(out string? value);

        string? CharacterString { get; }

        bool TryGetRelativeSize(out float? value);

        float? RelativeSize { get; }

        bool TryGetUseTextColor(out bool? value);

        bool? UseTextColor { get; }

        bool TryGetUseTextFont(out bool? value);

        bool? UseTextFont { get; }

        bool TryGetStartValue(out int? value);

        int? StartValue { get; }

        bool TryGetNumber(out int? value);

        int? Number { get; }

        /// <summary>
        /// Style uses the core NumberedBulletStyle enum, next to StartValue and Number, which are
        /// plain ints.
        /// </summary>
        bool TryGetStyle(out PowerPointCoreEnums.NumberedBulletStyle? value);

        PowerPointCoreEnums.NumberedBulletStyle? Style { get; }

        bool TryGetVisible(out bool? value);

        bool? Visible { get; }

        /// <summary>
        /// Font is the only member without a TryGet counterpart, and it is declared non-nullable.
        /// </summary>
        PowerPointInteropInterfaces.ICachedFont Font { get; }
    }
}
