/*
 * Describes one document property through a helper entry element: its name, its kind as a core
 * DocumentPropertyType, and five typed value members. Each value is nullable and is read through a
 * TryGet method with a bool result and an out parameter, or through a property.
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
    public interface ICachedDocumentProperty
    {
        /// <summary>
        /// Element is a DocumentPropertyEntry from the helpers namespace rather than an interop
        /// type.
        /// </summary>
        PowerPointInteropHelpers.DocumentPropertyEntry Element { get; }

        bool TryGetName(out string? value);

        string? Name { get; }

        /// <summary>
        /// Type is the core DocumentPropertyType enum, read separately from the value members.
        /// </summary>
        bool TryGetType(out PowerPointCoreEnums.DocumentPropertyType? value);

        PowerPointCoreEnums.DocumentPropertyType? Type { get; }

        /// <summary>
        /// StringValue, FloatValue, NumberValue, BooleanValue and DateValue each have their own
        /// type. Which of them holds data for a given Type is left to the implementing class.
        /// </summary>
        bool TryGetStringValue(out string? value);

        string? StringValue { get; }

        /// <summary>
        /// FloatValue is declared as a nullable double.
        /// </summary>
        bool TryGetFloatValue(out double? value);

        double? FloatValue { get; }

        bool TryGetNumberValue(out int? value);

        int? NumberValue { get; }

        bool TryGetBooleanValue(out bool? value);

        bool? BooleanValue { get; }

        bool TryGetDateValue(out System.DateTime? value);

        System.DateTime? DateValue { get; }
    }
}
