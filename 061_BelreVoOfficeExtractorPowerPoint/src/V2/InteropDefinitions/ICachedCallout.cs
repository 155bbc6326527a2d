/*
 * Describes a read view over an interop CalloutFormat, exposing its flags, measurements and kinds
 * as nullable values. Every value appears twice: as a TryGet method returning bool with the value
 * in an out parameter, and as a property of the same nullable type. Interop enumerations surface
 * as core enums such as CalloutAngleType, CalloutDropType and CalloutType.
 */
using PowerPointCore = global::BelreVo.OfficeExtractor.PowerPoint.Core;
using PowerPointCoreEnums = global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using PowerPointCoreHelpers = global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Helpers;
using PowerPointInterop = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop;
using PowerPointInteropInterfaces = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using PowerPointInteropQuerying = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using PowerPointInteropQueries = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using PowerPointInteropHelpers = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    public interface ICachedCallout
    {
        /// <summary>
        /// Element is the only member typed as an interop object. The others return nullable
        /// primitives or core enums.
        /// </summary>
        Microsoft.Office.Interop.PowerPoint.CalloutFormat Element { get; }

        bool TryGetAccent(out bool? value);

        bool? Accent { get; }

        bool TryGetAngle(out PowerPointCoreEnums.CalloutAngleType? value);

        PowerPointCoreEnums.CalloutAngleType? Angle { get; }

        bool TryGetAutoAttach(out bool? value);

        bool? AutoAttach { get; }

        bool TryGetAutoLength(out bool? value);

        bool? AutoLength { get; }

        bool TryGetBorder(out bool? value);

        bool? Border { get; }

        /// <summary>
        /// Drop is a float measurement, while DropType is a separate core enum, so the two are read
        /// through different members.
        /// </summary>
        bool TryGetDrop(out float? value);

        float? Drop { get; }

        bool TryGetDropType(out PowerPointCoreEnums.CalloutDropType? value);

        PowerPointCoreEnums.CalloutDropType? DropType { get; }

        bool TryGetGap(out float? value);

        float? Gap { get; }

        /// <summary>
        /// Gap and Length are nullable floats like Drop, and AutoLength is a separate flag member.
        /// </summary>
        bool TryGetLength(out float? value);

        float? Length { get; }

        bool TryGetType(out PowerPointCoreEnums.CalloutType? value);

        PowerPointCoreEnums.CalloutType? Type { get; }
    }
}
