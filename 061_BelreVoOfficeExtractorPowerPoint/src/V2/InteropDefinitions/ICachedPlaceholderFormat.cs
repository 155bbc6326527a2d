#pragma warning disable CS1591
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using System;
    using Microsoft.Office.Core;
    using Microsoft.Office.Interop.PowerPoint;
    using BelreVo.OfficeExtractor.Core.Schema.Attributes;
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using BelreVo.OfficeExtractor.Core.Utilities.Object;
    using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;

    /// <summary>
    /// ICachedPlaceholderFormat interface.
    /// </summary>
    public interface ICachedPlaceholderFormat
    {
        /// <summary>
        /// Element (readonly)
        /// Type: PlaceholderFormat (PowerPoint)
        /// </summary>
        PlaceholderFormat Element { get; }

        /// <summary>
        /// Checks if Type is not None.
        /// </summary>
        bool TryGetType(out Nullable<PlaceholderType> value);

        /// <summary>
        /// Type (readonly)
        /// Type: PlaceholderType
        /// </summary>
        Nullable<PlaceholderType> Type { get; }

        /// <summary>
        /// Checks if Name is not None.
        /// </summary>
        bool TryGetName(out string value);

        /// <summary>
        /// Name (readonly)
        /// Type: String
        /// </summary>
        string Name { get; }

        /// <summary>
        /// Checks if ContainedType is not None.
        /// </summary>
        bool TryGetContainedType(out Nullable<ShapeType> value);

        /// <summary>
        /// ContainedType (readonly)
        /// Type: ShapeType
        /// </summary>
        Nullable<ShapeType> ContainedType { get; }
    }
}
#pragma warning restore CS1591
