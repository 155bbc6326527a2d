/*
 * Translates PowerPoint interop enumeration values for window state, view type and slide show
 * state into the library's own core enum types, so the returned values belong to the core schema
 * rather than to the interop assembly. Each method is a single switch expression with no shared
 * state, so the methods may be called in any order and the result depends only on the argument.
 * Any input that matches no named arm maps to the core type's UknownValue member instead of
 * throwing. This includes an integer cast into the interop enum that has no named member.
 */
using PowerPointCore = global::BelreVo.OfficeExtractor.PowerPoint.Core;
using PowerPointCoreEnums = global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using PowerPointCoreHelpers = global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Helpers;
using PowerPointInterop = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters
{
    /// <summary>
    /// A static holder with no fields for the three mapping methods.
    /// </summary>
    public static class WindowEnumConverter
    {
        /// <summary>
        /// Maps the three named window states one to one. For example, ppWindowMaximized yields
        /// WindowState.Maximized. Any other value, such as an integer cast to PpWindowState outside
        /// the named members, reaches the discard arm and yields UknownValue, so the method does
        /// not throw for an unexpected input.
        /// </summary>
        public static PowerPointCoreEnums.WindowState ConvertWindowState(Microsoft.Office.Interop.PowerPoint.PpWindowState value) =>
            value switch
            {
                Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowNormal => PowerPointCoreEnums.WindowState.Normal,
                Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMinimized => PowerPointCoreEnums.WindowState.Minimized,
                Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized => PowerPointCoreEnums.WindowState.Maximized,

                _ => PowerPointCoreEnums.WindowState.UknownValue,
            };

        /// <summary>
        /// Maps twelve interop view types to core members with matching names. For example,
        /// ppViewSlideSorter yields ViewType.SlideSorter. Any interop value without an arm here
        /// becomes UknownValue, so a core member added later stays unreachable until an arm for it
        /// is also added.
        /// </summary>
        public static PowerPointCoreEnums.ViewType ConvertViewType(Microsoft.Office.Interop.PowerPoint.PpViewType value) =>
            value switch
            {
                Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewSlide => PowerPointCoreEnums.ViewType.Slide,
                Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewSlideMaster => PowerPointCoreEnums.ViewType.SlideMaster,
                Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNotesPage => PowerPointCoreEnums.ViewType.NotesPage,
                Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewHandoutMaster => PowerPointCoreEnums.ViewType.HandoutMaster,
                Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNotesMaster => PowerPointCoreEnums.ViewType.NotesMaster,
                Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewOutline => PowerPointCoreEnums.ViewType.Outline,
                Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewSlideSorter => PowerPointCoreEnums.ViewType.SlideSorter,
                Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewTitleMaster => PowerPointCoreEnums.ViewType.TitleMaster,
                Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal => PowerPointCoreEnums.ViewType.Normal,
                Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewPrintPreview => PowerPointCoreEnums.ViewType.PrintPreview,
                Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewThumbnails => PowerPointCoreEnums.ViewType.Thumbnails,
                Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewMasterThumbnails => PowerPointCoreEnums.ViewType.MasterThumbnails,

                _ => PowerPointCoreEnums.ViewType.UknownValue,
            };

        /// <summary>
        /// Maps the five named slide show states one to one. For example, ppSlideShowPaused yields
        /// SlideShowState.Paused, and any unmatched value yields UknownValue.
        /// </summary>
        public static PowerPointCoreEnums.SlideShowState ConvertSlideShowState(Microsoft.Office.Interop.PowerPoint.PpSlideShowState value) =>
            value switch
            {
                Microsoft.Office.Interop.PowerPoint.PpSlideShowState.ppSlideShowRunning => PowerPointCoreEnums.SlideShowState.Running,
                Microsoft.Office.Interop.PowerPoint.PpSlideShowState.ppSlideShowPaused => PowerPointCoreEnums.SlideShowState.Paused,
                Microsoft.Office.Interop.PowerPoint.PpSlideShowState.ppSlideShowBlackScreen => PowerPointCoreEnums.SlideShowState.BlackScreen,
                Microsoft.Office.Interop.PowerPoint.PpSlideShowState.ppSlideShowWhiteScreen => PowerPointCoreEnums.SlideShowState.WhiteScreen,
                Microsoft.Office.Interop.PowerPoint.PpSlideShowState.ppSlideShowDone => PowerPointCoreEnums.SlideShowState.Done,

                _ => PowerPointCoreEnums.SlideShowState.UknownValue,
            };
    }
}
