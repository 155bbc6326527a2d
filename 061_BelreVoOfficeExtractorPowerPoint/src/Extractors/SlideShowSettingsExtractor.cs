/*
 * Copies a PowerPoint interop slideshow settings object into the schema SlideShowSettings, or
 * returns null when none is given. Each property is read through ComSafeAccessor, tri-state flags
 * become bool? and interop enums are mapped by PresentationEnumConverter.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using Microsoft.Office.Core;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    /// <summary>
    ///     Object for extracting slideshow settings.
    /// </summary>
    internal static class SlideShowSettingsExtractor
    {
        /// <summary>
        ///		Extracts a schema slideshow settings from an interop slideshow settings.
        /// </summary>
        /// <param name="settings">The interop slideshow settings to extract.</param>
        /// <returns>The schema slideshow settings, or null if no interop settings were given.</returns>
        public static SlideShowSettings Extract(Microsoft.Office.Interop.PowerPoint.SlideShowSettings settings)
        {
            // A null argument yields null rather than an empty settings object, so callers must
            // handle a missing value.
            if (settings == null) return null;

            // Example: LoopUntilStopped msoTrue gives true, msoFalse gives false, and a read with
            // no value gives null. AdvanceMode, ShowType and RangeType are converted only when a
            // value was read, so a missing value stays null instead of becoming a default.
            // StartingSlide and EndingSlide are kept as read.
            var schemaSettings = new SlideShowSettings()
            {
                AdvanceMode = ComSafeAccessor.TryGetAsNullable(() => settings.AdvanceMode)
                    .ConvertIfHasValue(PresentationEnumConverter.ConvertSlideShowAdvanceMode),
                LoopUntilStopped = ComSafeAccessor.TryGetAsNullable(() => settings.LoopUntilStopped)?.Equals(MsoTriState.msoTrue),
                ShowType = ComSafeAccessor.TryGetAsNullable(() => settings.ShowType)
                    .ConvertIfHasValue(PresentationEnumConverter.ConvertSlideShowType),
                ShowWithAnimation = ComSafeAccessor.TryGetAsNullable(() => settings.ShowWithAnimation)?.Equals(MsoTriState.msoTrue),
                ShowWithNarration = ComSafeAccessor.TryGetAsNullable(() => settings.ShowWithNarration)?.Equals(MsoTriState.msoTrue),
                StartingSlide = ComSafeAccessor.TryGetAsNullable(() => settings.StartingSlide),
                EndingSlide = ComSafeAccessor.TryGetAsNullable(() => settings.EndingSlide),
                RangeType = ComSafeAccessor.TryGetAsNullable(() => settings.RangeType)
                    .ConvertIfHasValue(PresentationEnumConverter.ConvertSlideShowRangeType),
            };

            return schemaSettings;
        }
    }
}
