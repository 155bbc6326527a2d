using System.Collections.Generic;

using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.PowerPoint;

using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.OiRemote.PowerPoint
{
    /// <inheritdoc />
    public class PowerPointApplicationWrapper : IPowerPointApplicationWrapper
    {
        /// <summary>
        /// Every member simply passes through to this object; the wrapper exists so callers can be
        /// given an interface in its place.
        /// </summary>
        private readonly PowerPointApplication _pptApp;

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="pptApp">Original application being wrapped.</param>
        public PowerPointApplicationWrapper(PowerPointApplication pptApp)
        {
            _pptApp = pptApp;
        }

        /// <inheritdoc />
        public Presentation ActivePresentation => _pptApp.ActivePresentation;

        /// <inheritdoc />
        public bool HasActivePresentation => _pptApp.HasActivePresentation;

        /// <inheritdoc />
        public bool HasActiveSlide => _pptApp.HasActiveSlide;

        /// <inheritdoc />
        public Slide ActiveSlide => _pptApp.ActiveWindow?.View?.Slide;

        /// <inheritdoc />
        public Selection TryGetActiveSelection => _pptApp.TryGetActiveSelection;

        /// <inheritdoc />
        public Slide TryGetActiveSlide()
        {
            try
            {
                // Both checks come before any view access. In slide show mode, or when there is no
                // window, there is no editing view to read.
                if (_pptApp.InSlideShowMode || !_pptApp.HasActiveWindow)
                {
                    return null;
                }

                OfficeApplication.ConfirmMainThread();

                // Active slide is only set when there are no slides selected, such as when viewing the slide master.
                dynamic activeSlide = _pptApp.ActiveWindow?.View?.Slide;
                // A dynamic value is used here; returning it converts it back to Slide.
                if (activeSlide != null)
                {
                    return activeSlide;
                }

                // For all other types of views, use the selected slide.
                var selection = _pptApp.ActiveWindow?.Selection;
                if (selection?.SlideRange != null && selection.SlideRange.Count > 0)
                {
                    // SlideRange is 1-based, so this is the first slide of the selection.
                    return selection.SlideRange[1]; // First selected slide for the range
                }

                return null;
            }
            catch (System.Exception)
            {
                // It is possible we do not have an active slide (e.g. the app is being opened).
                return null;
            }
        }

        /// <inheritdoc />
        public DocumentWindow ActiveWindow => _pptApp.ActiveWindow;

        /// <inheritdoc />
        public bool HasActiveWindow => _pptApp.HasActiveWindow;

        /// <inheritdoc />
        public IList<Presentation> GetOpenPresentations => _pptApp.GetOpenPresentations;

        /// <inheritdoc />
        public Presentation OpenPresentation(string fileName, MsoTriState readOnly, MsoTriState untitled, MsoTriState withWindow)
        {
            return _pptApp.OpenPresentation(fileName, readOnly, untitled, withWindow);
        }

        /// <inheritdoc />
        public Presentation AddPresentation(MsoTriState withWindow)
        {
            return _pptApp.AddPresentation(withWindow);
        }
    }
}
