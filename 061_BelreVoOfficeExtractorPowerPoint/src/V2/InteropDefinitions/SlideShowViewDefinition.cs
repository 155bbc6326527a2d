/*
 * Reads state from a running slide show's COM view into the V2 schema SlideShowView, paired with
 * SlideShowViewQuery. State, CurrentShowPosition and MediaControlsVisible read through
 * SafeAccessor and give null when the read fails, while the other members read the COM properties
 * directly.
 */
using System.Diagnostics.CodeAnalysis;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using Microsoft.Office.Interop.PowerPoint;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema.SlideShowView), typeof(SlideShowViewQuery))]
    public static class SlideShowViewDefinition
    {
        public static SlideShowState? State(SlideShowView v)
        {
            // A failed read returns null; otherwise WindowEnumConverter maps the interop state to
            // the schema enum.
            if (!SafeAccessor.TryGet(() => v.State, out var raw))
                return null;

            return WindowEnumConverter.ConvertSlideShowState(raw);
        }

        public static int? CurrentShowPosition(SlideShowView v)
        {
            // A failed read returns null.
            if (!SafeAccessor.TryGet(() => v.CurrentShowPosition, out var raw))
                return null;

            // Shifts the 1-based COM position to 0-based: position 3 in the show becomes 2.
            return raw - 1;
        }

        public static int? ActiveSlideId(SlideShowView v) => v.Slide.SlideID;

        public static int? Zoom(SlideShowView v) => v.Zoom;

        public static string SlideShowName(SlideShowView v) => v.SlideShowName;

        public static bool? MediaControlsVisible(SlideShowView v)
        {
            // A failed read gives null; only msoTrue maps to true.
            if (!SafeAccessor.TryGet(() => v.MediaControlsVisible, out var raw))
                return null;

            return raw == Microsoft.Office.Core.MsoTriState.msoTrue;
        }
    }
}
