/*
 * Reads page setup values: the first slide number, the slide width and height as the getter
 * reports them, and the slide size and two orientations mapped through their own enum converters.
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
    [InteropDefinition(typeof(PageSetup), typeof(PageSetupQuery))]
    public static class PageSetupDefinition
    {
        /// <summary>
        /// The number and the two dimensions are read without TryGet, so these results are never
        /// null, and an exception from the getter reaches the caller.
        /// </summary>
        public static int? FirstSlideNumber(PowerPoint.PageSetup ps) => ps.FirstSlideNumber;

        public static float? SlideWidth(PowerPoint.PageSetup ps) => ps.SlideWidth;

        public static float? SlideHeight(PowerPoint.PageSetup ps) => ps.SlideHeight;

        public static SlideSizeType? SlideSize(PowerPoint.PageSetup ps) =>
            SafeAccessor.TryGet(() => ps.SlideSize, out PowerPoint.PpSlideSizeType sst)
            ? SlideSizeTypeEnumConverter.ConvertSlideSizeType(sst)
            : (SlideSizeType?)null;

        /// <summary>
        /// Slide and notes orientation both read an MsoOrientation and share ConvertOrientation.
        /// Each returns null on its own failed read.
        /// </summary>
        public static Orientation? SlideOrientation(PowerPoint.PageSetup ps) =>
            SafeAccessor.TryGet(() => ps.SlideOrientation, out MsoOrientation o)
            ? OrientationEnumConverter.ConvertOrientation(o)
            : (Orientation?)null;

        public static Orientation? NotesOrientation(PowerPoint.PageSetup ps) =>
            SafeAccessor.TryGet(() => ps.NotesOrientation, out MsoOrientation o)
            ? OrientationEnumConverter.ConvertOrientation(o)
            : (Orientation?)null;
    }
}
