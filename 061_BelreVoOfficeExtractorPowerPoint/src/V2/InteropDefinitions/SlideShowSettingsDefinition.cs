/*
 * Reads slide-show settings into schema values. PresentationEnumConverter maps the show type,
 * advance mode and range type, three tri-state flags become bool, and the starting and ending
 * slide numbers pass through. Guarded reads return null when SafeAccessor.TryGet fails, and the
 * methods share no state, so they can be called in any order.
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
    [InteropDefinition(typeof(SlideShowSettings), typeof(SlideShowSettingsQuery))]
    public static class SlideShowSettingsDefinition
    {
        public static SlideShowType? ShowType(PowerPoint.SlideShowSettings ss) =>
            SafeAccessor.TryGet(() => ss.ShowType, out PowerPoint.PpSlideShowType sst)
            ? PresentationEnumConverter.ConvertSlideShowType(sst)
            : (SlideShowType?)null;

        /// <summary>
        /// For each of the three flags, only msoTrue gives true; msoFalse or any other tri-state
        /// value gives false.
        /// </summary>
        public static bool? ShowWithAnimation(PowerPoint.SlideShowSettings ss) =>
            SafeAccessor.TryGet(() => ss.ShowWithAnimation, out MsoTriState state)
            ? state == MsoTriState.msoTrue
            : (bool?)null;

        public static bool? ShowWithNarration(PowerPoint.SlideShowSettings ss) =>
            SafeAccessor.TryGet(() => ss.ShowWithNarration, out MsoTriState state)
            ? state == MsoTriState.msoTrue
            : (bool?)null;

        public static bool? LoopUntilStopped(PowerPoint.SlideShowSettings ss) =>
            SafeAccessor.TryGet(() => ss.LoopUntilStopped, out MsoTriState state)
            ? state == MsoTriState.msoTrue
            : (bool?)null;

        /// <summary>
        /// Starting and ending slide are read without a guard, so the int? is never null, and the
        /// values pass through as the getter reports them, with no index shift.
        /// </summary>
        public static int? StartingSlide(PowerPoint.SlideShowSettings ss) => ss.StartingSlide;

        public static int? EndingSlide(PowerPoint.SlideShowSettings ss) => ss.EndingSlide;

        /// <summary>
        /// A failed read gives null rather than a default enum value.
        /// </summary>
        public static SlideShowAdvanceMode? AdvanceMode(PowerPoint.SlideShowSettings ss) =>
            SafeAccessor.TryGet(() => ss.AdvanceMode, out PowerPoint.PpSlideShowAdvanceMode sam)
            ? PresentationEnumConverter.ConvertSlideShowAdvanceMode(sam)
            : (SlideShowAdvanceMode?)null;

        public static SlideShowRangeType? RangeType(PowerPoint.SlideShowSettings ss) =>
            SafeAccessor.TryGet(() => ss.RangeType, out PowerPoint.PpSlideShowRangeType srt)
            ? PresentationEnumConverter.ConvertSlideShowRangeType(srt)
            : (SlideShowRangeType?)null;
    }
}
