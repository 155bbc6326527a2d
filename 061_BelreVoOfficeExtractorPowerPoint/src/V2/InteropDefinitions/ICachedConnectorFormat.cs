/*
 * Describes an interop ConnectorFormat: its connector type as a core enum, begin and end
 * connection flags and sites, and the shapes at each end. Scalar values are nullable, with TryGet
 * counterparts returning bool and an out parameter.
 */
using PowerPointCore = global::BelreVo.OfficeExtractor.PowerPoint.Core;
using PowerPointCoreEnums = global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using PowerPointCoreHelpers = global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Helpers;
using PowerPointInterop = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop;
using PowerPointInteropQuerying = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using PowerPointInteropQueries = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using PowerPointInteropHelpers = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    public interface ICachedConnectorFormat
    {
        /// <summary>
        /// Element is the raw interop ConnectorFormat.
        /// </summary>
        Microsoft.Office.Interop.PowerPoint.ConnectorFormat Element { get; }

        bool TryGetType(out PowerPointCoreEnums.ConnectorType? value);

        PowerPointCoreEnums.ConnectorType? Type { get; }

        bool TryGetBeginConnected(out bool? value);

        bool? BeginConnected { get; }

        /// <summary>
        /// Connection sites are nullable ints, kept separate from the BeginConnected and
        /// EndConnected flags.
        /// </summary>
        bool TryGetBeginConnectionSite(out int? value);

        int? BeginConnectionSite { get; }

        bool TryGetEndConnected(out bool? value);

        bool? EndConnected { get; }

        bool TryGetEndConnectionSite(out int? value);

        int? EndConnectionSite { get; }

        /// <summary>
        /// BeginConnectedShape and EndConnectedShape return the ICachedShape wrapper, while their
        /// TryGet methods give the raw interop Shape. Both properties are declared non-nullable.
        /// </summary>
        bool TryGetBeginConnectedShape(out Microsoft.Office.Interop.PowerPoint.Shape value);

        ICachedShape BeginConnectedShape { get; }

        bool TryGetEndConnectedShape(out Microsoft.Office.Interop.PowerPoint.Shape value);

        ICachedShape EndConnectedShape { get; }
    }
}
