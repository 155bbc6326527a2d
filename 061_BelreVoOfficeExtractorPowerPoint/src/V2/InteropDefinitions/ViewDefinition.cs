/*
 * Reads a document window view's type, zoom and active slide into the V2 schema View, paired with
 * ViewQuery. Only the schema namespace is imported, so the attribute's View is the schema type and
 * the parameters name the interop View in full; ActiveSlide hands the current slide to
 * SlideDefinition.
 */
using System.Diagnostics.CodeAnalysis;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(View), typeof(ViewQuery))]
    public static class ViewDefinition
    {
        public static ViewType? Type(Microsoft.Office.Interop.PowerPoint.View v)
        {
            // A failed read of the view type returns null; otherwise WindowEnumConverter maps it
            // to the schema's ViewType.
            if (!SafeAccessor.TryGet(() => v.Type, out var raw))
                return null;

            return WindowEnumConverter.ConvertViewType(raw);
        }

        /// <summary>
        /// Reads the ID of the view's current slide; the same Slide object is what ActiveSlide
        /// navigates to.
        /// </summary>
        public static int? ActiveSlideId(Microsoft.Office.Interop.PowerPoint.View v) => (int?)v.Slide.SlideID;
        public static int? Zoom(Microsoft.Office.Interop.PowerPoint.View v) => v.Zoom;

        [InteropNavigation(typeof(SlideDefinition))]
        public static Microsoft.Office.Interop.PowerPoint.Slide ActiveSlide(Microsoft.Office.Interop.PowerPoint.View v) => v.Slide;
    }
}
