using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using Microsoft.Office.Core;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    /// <summary>
    ///     Object for extracting slideshow windows.
    /// </summary>
    internal static class SlideShowWindowExtractor
    {
        /// <summary>
        ///		Extracts a schema slideshow window from an interop slideshow window.
        /// </summary>
        /// <param name="interopWindow">The interop slideshow window to extract.</param>
        /// <returns>The schema slideshow window, or null if no interop window was given.</returns>
        public static SlideShowWindow Extract(Microsoft.Office.Interop.PowerPoint.SlideShowWindow interopWindow)
		{
			// A null window gives a null result, for example when no slideshow is running.
			if (interopWindow == null) return null;

            // Each field is read on its own; a COM failure on one leaves it null without affecting
            // the others. Tri-states map to true only for msoTrue.
            var schemaWindow = new SlideShowWindow
            {
                Active = ComSafeAccessor.TryGetAsNullable(() => interopWindow.Active)?.Equals(MsoTriState.msoTrue),
                IsFullScreen = ComSafeAccessor.TryGetAsNullable(() => interopWindow.IsFullScreen)?.Equals(MsoTriState.msoTrue),
                Width = ComSafeAccessor.TryGetAsNullable(() => interopWindow.Width),
                Height = ComSafeAccessor.TryGetAsNullable(() =>  interopWindow.Height),
                Top = ComSafeAccessor.TryGetAsNullable(() => interopWindow.Top),
                Left = ComSafeAccessor.TryGetAsNullable(() => interopWindow.Left),
                View = ExtractView(ComSafeAccessor.TryGet(() => interopWindow.View)),
            };

            return schemaWindow;
		}

        /// <summary>
        ///		Extracts a schema slideshow window view from an interop slideshow window view.
        /// </summary>
        /// <param name="interopView">The interop slideshow window view to extract.</param>
        /// <returns>The schema slideshow window view, or null if no interop window view was given.</returns>
        private static SlideShowView ExtractView(Microsoft.Office.Interop.PowerPoint.SlideShowView interopView)
		{
            if (interopView == null) return null;

            // The current slide is read once, up front, so that a failed read (for example while
            // the show is not on a slide) can be checked for null before its ID is read.
            var interopSlide = ComSafeAccessor.TryGet(() => interopView.Slide);

			var schemaView = new SlideShowView()
			{
				State = ComSafeAccessor.TryGetAsNullable(() => interopView.State)
                    .ConvertIfHasValue(WindowEnumConverter.ConvertSlideShowState),
                CurrentShowPosition = ComSafeAccessor.TryGetAsNullable(() => interopView.CurrentShowPosition),
                ActiveSlideId = interopSlide != null ? ComSafeAccessor.TryGetAsNullable(() => interopSlide.SlideID) : null,
                Zoom = ComSafeAccessor.TryGetAsNullable(() => interopView.Zoom),
                SlideShowName = ComSafeAccessor.TryGet(() => interopView.SlideShowName),
                MediaControlsVisible = ComSafeAccessor.TryGetAsNullable(() => interopView.MediaControlsVisible)?.Equals(MsoTriState.msoTrue),
            };

			return schemaView;
		}
	}
}
