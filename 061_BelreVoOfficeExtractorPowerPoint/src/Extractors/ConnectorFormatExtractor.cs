/*
 * Turns a PowerPoint connector's COM format into a ConnectorFormat record: each end's connection
 * state, attached shape and connection site, plus the connector type. Every COM read goes through
 * ComSafeAccessor, so a failing getter leaves only that field null and the rest of the extraction
 * goes on. Extract decides for each end whether the shape and site are worth reading.
 * BuildShapeRef then turns a connected COM shape into a slide-scoped reference keyed by its
 * numeric shape Id.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using Microsoft.Office.Core;
using PowerPointInterop = Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors;

internal static class ConnectorFormatExtractor
{
    /// <summary>
    /// Extracts ConnectorFormat information from a PowerPoint ConnectorFormat object.
    /// </summary>
    /// <param name="connectorFormat">The PowerPoint ConnectorFormat COM object.</param>
    /// <param name="slideId">Slide identifier for resolving shape references, or null to omit shape references.</param>
    /// <returns>A ConnectorFormat instance with extracted values, or null if input is null.</returns>
    internal static ConnectorFormat? Extract(PowerPointInterop.ConnectorFormat? connectorFormat, string? slideId)
    {
        if (connectorFormat == null)
        {
            return null;
        }

        // Null when the read fails; otherwise true only for msoTrue and false for any other
        // tri-state value.
        var beginConnected = ComSafeAccessor.TryGetAsNullable(
            () => connectorFormat.BeginConnected)?.Equals(MsoTriState.msoTrue);

        var endConnected = ComSafeAccessor.TryGetAsNullable(
            () => connectorFormat.EndConnected)?.Equals(MsoTriState.msoTrue);

        // Shape and site are read only for an end whose state came back true. A false or
        // unreadable state leaves both null, and a null slideId also leaves the shape reference
        // null.
        var output = new ConnectorFormat
        {
            BeginConnected = beginConnected,

            BeginConnectedShape = beginConnected == true && slideId != null
                ? BuildShapeRef(ComSafeAccessor.TryGet(() => connectorFormat.BeginConnectedShape), slideId)
                : null,

            BeginConnectionSite = beginConnected == true
                ? ComSafeAccessor.TryGetAsNullable(() => connectorFormat.BeginConnectionSite)
                : null,

            EndConnected = endConnected,

            EndConnectedShape = endConnected == true && slideId != null
                ? BuildShapeRef(ComSafeAccessor.TryGet(() => connectorFormat.EndConnectedShape), slideId)
                : null,

            EndConnectionSite = endConnected == true
                ? ComSafeAccessor.TryGetAsNullable(() => connectorFormat.EndConnectionSite)
                : null,

            Type = ComSafeAccessor.TryGetAsNullable(() => connectorFormat.Type)
                .ConvertIfHasValue(source => source.ConvertConnectorType())
        };

        return output;
    }

    /// <summary>Builds a <see cref="OfficeExtractorShapeRef"/> from a COM shape and slide id; returns null if identity is unavailable.</summary>
    private static OfficeExtractorShapeRef? BuildShapeRef(Microsoft.Office.Interop.PowerPoint.Shape? connectedShape, string slideId)
    {
        if (connectedShape == null)
        {
            return null;
        }

        var shapeId = ComSafeAccessor.TryGetAsNullable(() => connectedShape.Id);
        // Without an Id there is nothing to key the reference on, so a name alone is not returned.
        if (shapeId == null)
        {
            return null;
        }

        var shapeName = ComSafeAccessor.TryGet(() => connectedShape.Name);
        // The name may be null; the Id becomes a string, e.g. Id 7 gives "7".
        return new OfficeExtractorShapeRef(slideId, shapeId.Value.ToString(), shapeName);
    }
}
