using System.Diagnostics.CodeAnalysis;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using OEIPPTEnums = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using OEIPPT = BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using OEIPPTV2 = BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using PlaceholderFormat = Microsoft.Office.Interop.PowerPoint.PlaceholderFormat;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    /// <summary>
    /// The placeholder format definition.
    /// </summary>
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(OEIPPTV2.PlaceholderFormat), typeof(PlaceholderFormatQuery))]
    public static class PlaceholderFormatDefinition
    {
        /// <summary>
        /// Gets a value that represents the type of the specified placeholder.
        /// </summary>
        /// <param name="pf">The pf.</param>
        /// <returns>The placeholder type.</returns>
        public static OEIPPTEnums.PlaceholderType? Type(PlaceholderFormat pf)
            => OEIPPT.ShapeEnumConverter.ConvertPlaceholderType(pf.Type);

        /// <summary>
        /// Gets the name of the specified object.
        /// </summary>
        /// <param name="pf">The pf.</param>
        /// <returns>The name.</returns>
        public static string Name(PlaceholderFormat pf)
            => pf.Name;

        /// <summary>
        /// Gets the type of the Shape object that an OLE object is using.
        /// </summary>
        /// <param name="pf">The pf.</param>
        /// <returns>The shape type.</returns>
        public static OEIPPTEnums.ShapeType? ContainedType(PlaceholderFormat pf)
        {
            // ContainedType is guarded because it may not apply to every placeholder; a failed
            // read gives null. Type and Name above are read directly, so an error there propagates
            // to the caller.
            if (!SafeAccessor.TryGet(() => pf.ContainedType, out Microsoft.Office.Core.MsoShapeType val))
                return null;
            // The value is converted from the core MsoShapeType into the product's shape type
            // through the shape converter, the same converter used for the placeholder type.
            return OEIPPT.ShapeEnumConverter.ConvertShapeType(val);
        }
    }
}
