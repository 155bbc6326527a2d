/*
 * Maps a PowerPoint connector's type, its two connection flags and sites, and the shapes at each
 * end into schema values, with no state shared between methods. Guarded reads return null when
 * SafeAccessor.TryGet fails, and the rest are read straight from the COM object.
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

    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(ConnectorFormat), typeof(ConnectorFormatQuery))]
    public static class ConnectorFormatDefinition
    {
        public static ConnectorType? Type(PowerPoint.ConnectorFormat cf) =>
            SafeAccessor.TryGet(() => cf.Type, out MsoConnectorType t)
            ? ShapeEnumConverter.ConvertConnectorType(t)
            : (ConnectorType?)null;

        public static bool? BeginConnected(PowerPoint.ConnectorFormat cf) =>
            SafeAccessor.TryGet(() => cf.BeginConnected, out MsoTriState state)
            ? state == MsoTriState.msoTrue
            : (bool?)null;

        /// <summary>
        /// Connection sites come back as plain ints without a guard, so the result is never null,
        /// and any exception from the getter is not caught here.
        /// </summary>
        public static int? BeginConnectionSite(PowerPoint.ConnectorFormat cf) =>
            cf.BeginConnectionSite;

        public static bool? EndConnected(PowerPoint.ConnectorFormat cf) =>
            SafeAccessor.TryGet(() => cf.EndConnected, out MsoTriState state)
            ? state == MsoTriState.msoTrue
            : (bool?)null;

        public static int? EndConnectionSite(PowerPoint.ConnectorFormat cf) =>
            cf.EndConnectionSite;

        /// <summary>
        /// The end shapes are returned as live interop objects, and the navigation attribute names
        /// ShapeDefinition as the definition that reads them.
        /// </summary>
        [InteropNavigation(typeof(ShapeDefinition))]
        public static PowerPoint.Shape BeginConnectedShape(PowerPoint.ConnectorFormat cf) =>
            cf.BeginConnectedShape;

        [InteropNavigation(typeof(ShapeDefinition))]
        public static PowerPoint.Shape EndConnectedShape(PowerPoint.ConnectorFormat cf) =>
            cf.EndConnectedShape;
    }
}
