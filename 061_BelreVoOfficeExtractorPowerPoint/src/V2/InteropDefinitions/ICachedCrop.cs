/*
 * Describes an Office Crop as eight nullable floats in two groups by name, Picture and Shape. Each
 * value is read through a TryGet method with a bool result and an out parameter, or through a
 * property.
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
    public interface ICachedCrop
    {
        /// <summary>
        /// Element comes from Microsoft.Office.Core rather than the PowerPoint interop namespace.
        /// </summary>
        Microsoft.Office.Core.Crop Element { get; }

        /// <summary>
        /// PictureOffsetX, PictureOffsetY, PictureWidth and PictureHeight form the Picture group.
        /// </summary>
        bool TryGetPictureOffsetX(out float? value);

        float? PictureOffsetX { get; }

        bool TryGetPictureOffsetY(out float? value);

        float? PictureOffsetY { get; }

        bool TryGetPictureWidth(out float? value);

        float? PictureWidth { get; }

        bool TryGetPictureHeight(out float? value);

        float? PictureHeight { get; }

        /// <summary>
        /// ShapeLeft, ShapeTop, ShapeWidth and ShapeHeight form the Shape group, read independently
        /// of the Picture values.
        /// </summary>
        bool TryGetShapeLeft(out float? value);

        float? ShapeLeft { get; }

        bool TryGetShapeTop(out float? value);

        float? ShapeTop { get; }

        bool TryGetShapeWidth(out float? value);

        float? ShapeWidth { get; }

        bool TryGetShapeHeight(out float? value);

        float? ShapeHeight { get; }
    }
}
