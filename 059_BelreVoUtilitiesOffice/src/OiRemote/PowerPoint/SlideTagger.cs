/*
 * Reads and writes string tags on slides, finding each slide by id through the slide selector.
 * Writing uses the presentation passed in, or falls back to the wrapper's active one. Reading by
 * id always uses the active presentation and throws specific exceptions when there is none or when
 * the slide is missing.
 */
using System.Collections.Generic;

using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.PowerPoint;
using BelreVo.Utilities.Office.PowerPoint.Exceptions;
using PowerPointNoActivePresentationException = BelreVo.Utilities.Office.PowerPoint.Exceptions.PowerPointNoActivePresentationException;
using BelreVo.Utilities.Office.PowerPoint.Interfaces;

using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.OiRemote.PowerPoint
{
    /// <inheritdoc />
    public class SlideTagger : ISlideTagger
    {
        /// <summary>
        /// Accessed through the wrapper interface, so the active presentation is read again on
        /// every call.
        /// </summary>
        private readonly IPowerPointApplicationWrapper _pptApplication;
        private readonly IPowerPointSlideSelector _slideSelector;

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="pptApplication">A reference to the PowerPointApplication being used for powerpoint interaction.</param>
        public SlideTagger(IPowerPointApplicationWrapper pptApplication)
            : this(pptApplication, new PowerPointSlideSelector())
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="pptApplication">A reference to the PowerPointApplication being used for powerpoint interaction.</param>
        /// <param name="slideSelector">An instance of an IPowerPointSlideSelector.</param>
        public SlideTagger(IPowerPointApplicationWrapper pptApplication, IPowerPointSlideSelector slideSelector)
        {
            _pptApplication = pptApplication;
            _slideSelector = slideSelector;
        }

        /// <inheritdoc />
        public void AddSlideTags(string slideId, IReadOnlyDictionary<string, string> tags, Presentation presentation = null)
        {
            // The fallback applies only when no presentation is passed; GetActivePresentation
            // throws when the wrapper reports none.
            presentation = presentation ?? GetActivePresentation();

            var slide = _slideSelector.FindSlideById(presentation, slideId);
            try
            {
                foreach (var tag in tags)
                {
                    // Tags added before a failing one stay on the slide, and the failure is
                    // wrapped with the slide id.
                    slide.Tags.Add(tag.Key, tag.Value);
                }
            }
            catch (System.Exception e)
            {
                throw new PowerPointAddTagFailedException($"Error adding tags to slide (slide id: {slideId})", e);
            }
        }

        /// <inheritdoc />
        public IReadOnlyDictionary<string, string> GetSlideTags(string slideId)
        {
            var targetSlide = GetSlide(slideId);
            return GetSlideTags(targetSlide);
        }

        /// <inheritdoc />
        public IReadOnlyDictionary<string, string> GetSlideTags(Slide targetSlide)
        {
            var tags = new Dictionary<string, string>();
            // Count is read again on each pass, and the indices run from 1 to Count.
            for (var i = 1; i <= targetSlide.Tags.Count; i++) // Tag.Name and Tag.Value are 1 index based.
            {
                var name = targetSlide.Tags.Name(i);
                var value = targetSlide.Tags.Value(i);

                // If a name repeats, the last value is kept.
                tags[name] = value;
            }

            return tags;
        }

        private Slide GetSlide(string slideId)
        {
            // HasActivePresentation is checked first, so having no open presentation raises a
            // specific exception instead of failing inside the selector.
            if (!_pptApplication.HasActivePresentation)
            {
                throw new PowerPointNoActivePresentationException();
            }

            var targetSlide = _slideSelector.FindSlideById(_pptApplication.ActivePresentation, slideId);

            // The exception carries the parsed id, which is null when slideId cannot be parsed.
            return targetSlide ?? throw new PowerPointSlideNotFoundException(PowerPointId.ParseOrNull(slideId));
        }

        private Presentation GetActivePresentation()
        {
            return _pptApplication.ActivePresentation ?? throw new PowerPointNoActivePresentationException();
        }
    }
}
