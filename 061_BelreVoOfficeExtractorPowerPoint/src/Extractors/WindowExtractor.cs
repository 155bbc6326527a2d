using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using System.Collections.Generic;
using View = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.View;
using Slide = Microsoft.Office.Interop.PowerPoint.Slide;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    /// <summary>
    /// Contains a collection of extraction methods for extracting <see cref="Window"/> objects.
    /// </summary>
    internal static class WindowExtractor
    {
        /// <summary>
        /// Gets a collection of <see cref="Window"/> extraction items that come from a given slide.
        /// </summary>
        /// <param name="windows">
        /// The <see cref="Window"/> objects from which the extraction should pull.
        /// </param>
        /// <returns>
        /// A collection of extracted <see cref="Window"/> items.
        /// </returns>
        public static IList<Window> ExtractWindows(DocumentWindows windows)
        {
            if (windows == null)
            {
                return null;
            }

            // An unreadable count gives null, while a count of zero gives an empty list.
            int? count = ComSafeAccessor.TryGet(() => windows?.Count);
            if (!count.HasValue)
            {
                return null;
            }

            List<Window> results = new List<Window>();
            // Window indexes are 1-based, from 1 up to Count inclusive.
            for (int i = 1; i <= count; i++)
            {
                int index = i;
                DocumentWindow value = ComSafeAccessor.TryGet(() => windows[index]);
                // Windows that cannot be fetched are dropped, so the list may be shorter than
                // Count.
                if (value != null)
                {
                    results.Add(ExtractWindow(value));
                }
            }

            return results;
        }

        /// <summary>
        /// Converts the given <paramref name="documentWindow"/> object into a <see cref="Window"/> object.
        /// </summary>
        /// <param name="documentWindow">
        /// The document window to convert.
        /// </param>
        /// <returns>
        /// The converted <see cref="Window"/> object.
        /// </returns>
        private static Window ExtractWindow(DocumentWindow documentWindow)
        {
            Window information = new Window();

            MsoTriState? isActive = ComSafeAccessor.TryGetAsNullable(() => documentWindow.Active);
            // Only msoTrue counts as active; an unreadable state leaves Active null.
            information.Active = isActive?.Equals(MsoTriState.msoTrue);
            information.Caption = ComSafeAccessor.TryGet(() => documentWindow.Caption);
            information.WindowState = ComSafeAccessor.TryGetAsNullable(() => documentWindow.WindowState)
                .ConvertIfHasValue(WindowEnumConverter.ConvertWindowState);
            information.Width = ComSafeAccessor.TryGetAsNullable(() => documentWindow.Width);
            information.Height = ComSafeAccessor.TryGetAsNullable(() => documentWindow.Height);
            information.Top = ComSafeAccessor.TryGetAsNullable(() => documentWindow.Top);
            information.Left = ComSafeAccessor.TryGetAsNullable(() => documentWindow.Left);
            information.View = ExtractView(ComSafeAccessor.TryGet(() => documentWindow.View));

            return information;
        }

        /// <summary>
        /// Converts the given interop <paramref name="interopView"/> object into a
        /// <see cref="View"/> object.
        /// </summary>
        /// <param name="interopView">
        /// The interop view to convert.
        /// </param>
        /// <returns>
        /// The converted <see cref="View"/> object.
        /// </returns>
        private static View ExtractView(Microsoft.Office.Interop.PowerPoint.View interopView)
        {
            if (interopView == null)
            {
                return null;
            }

            // The view's slide is cast to Slide, so anything else gives a null ActiveSlideId
            // rather than an error.
            Slide slide = ComSafeAccessor.TryGet(() => interopView.Slide as Slide);
            return new View
            {
                Type = ComSafeAccessor.TryGetAsNullable(() => interopView.Type)
                    .ConvertIfHasValue(WindowEnumConverter.ConvertViewType),
                ActiveSlideId = slide != null ? ComSafeAccessor.TryGetAsNullable(() => slide.SlideID) : null,
                Zoom = ComSafeAccessor.TryGetAsNullable(() => interopView.Zoom)
            };
        }
    }
}
