/*
 * Reads a slide show window's flags and bounds into the V2 schema SlideShowWindow, paired with
 * SlideShowWindowQuery, and navigates to its view for SlideShowViewDefinition. Only the schema
 * namespace is imported, so the bare name SlideShowWindow in the attribute is the schema type, and
 * every parameter spells out the interop type in full.
 */
using System.Diagnostics.CodeAnalysis;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(SlideShowWindow), typeof(SlideShowWindowQuery))]
    public static class SlideShowWindowDefinition
    {
        /// <summary>
        /// A failed read gives null; otherwise only msoTrue counts as true and any other tri-state
        /// value as false.
        /// </summary>
        public static bool? Active(Microsoft.Office.Interop.PowerPoint.SlideShowWindow w)
        {
            if (!SafeAccessor.TryGet(() => w.Active, out var raw))
                return null;

            return raw == Microsoft.Office.Core.MsoTriState.msoTrue;
        }

        /// <summary>
        /// Same mapping as Active: null when unreadable, true only for msoTrue.
        /// </summary>
        public static bool? IsFullScreen(Microsoft.Office.Interop.PowerPoint.SlideShowWindow w)
        {
            if (!SafeAccessor.TryGet(() => w.IsFullScreen, out var raw))
                return null;

            return raw == Microsoft.Office.Core.MsoTriState.msoTrue;
        }

        /// <summary>
        /// Position and size are read straight from the COM window, with no failure handling.
        /// </summary>
        public static float? Width(Microsoft.Office.Interop.PowerPoint.SlideShowWindow w) => w.Width;

        public static float? Height(Microsoft.Office.Interop.PowerPoint.SlideShowWindow w) => w.Height;

        public static float? Top(Microsoft.Office.Interop.PowerPoint.SlideShowWindow w) => w.Top;

        public static float? Left(Microsoft.Office.Interop.PowerPoint.SlideShowWindow w) => w.Left;

        /// <summary>
        /// Hands the window's COM view to SlideShowViewDefinition.
        /// </summary>
        [InteropNavigation(typeof(SlideShowViewDefinition))]
        public static Microsoft.Office.Interop.PowerPoint.SlideShowView View(Microsoft.Office.Interop.PowerPoint.SlideShowWindow w) => w.View;
    }
}
