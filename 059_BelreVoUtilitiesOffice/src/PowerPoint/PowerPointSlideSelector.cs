using BelreVo.Utilities.Office.PowerPoint.Exceptions;
using BelreVo.Utilities.Office.PowerPoint.Interfaces;
using BelreVo.Utilities.Office.PowerPoint.Models;
using Microsoft.Office.Interop.PowerPoint;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Utilities.Office.PowerPoint
{
    /// <summary>
    /// Encapsulates the logic of finding a Slide within a PowerPoint Presentation.
    /// </summary>
    public class PowerPointSlideSelector : IPowerPointSlideSelector
    {
        /// <inheritdoc />
        /// <exception cref="PowerPointSlideNotFoundException">
        ///     Thrown when the slide could not be found given the specified id.
        /// </exception>
        public Slide FindSlideById(Presentation presentation, string slideIdStr)
        {
            // A non-numeric id still throws, with a null id passed to the exception.
            return FindSlideByIdOrNull(presentation, slideIdStr) ??
                throw new PowerPointSlideNotFoundException(PowerPointId.ParseOrNull(slideIdStr));
        }

        // Most of our Automation code works with SlideRanges (i.e. collections of slides), so this is our primary entry point
        // in Visual Basic, a SlideRange is a "ByRef" object -- it stores a SlideIndex and is used by ref. So, we can return the
        // SlideRange, without worrying that the slide RANGE will change.
        public SlideRangeLookupResult FindSlideRangeByIds(Presentation presentation, IEnumerable<string> slideIds)
        {
            // Collects slide indexes rather than ids, because Slides.Range takes indexes.
            var slideRange = new List<int>();
            var slidesNotFound = new List<(int, string)>();

            int i = 0;
            foreach (string currentId in slideIds)
            {
                var slide = FindSlideByIdOrNull(presentation, currentId);
                if (slide != null)
                {
                    slideRange.Add(slide.SlideIndex);
                }
                else
                {
                    // Records each miss with its position in the input sequence so the caller can
                    // match it back to the request.
                    slidesNotFound.Add((i, currentId));
                }
                i++;
            }

            // SlideRange will be null when the slideRange list is empty rather than raising Invalid Argument Exception
            SlideRange slideRangeResult = null;

            if (slideRange.Count > 0)
            {
                slideRangeResult = presentation.Slides.Range(slideRange.ToArray());
            }

            return new SlideRangeLookupResult(slideRangeResult, slidesNotFound);
        }

        private static Slide FindSlideByIdOrNull(Presentation presentation, string slideIdStr)
        {
            // Non-numeric ids count as not found rather than raising a parse error.
            if (!int.TryParse(slideIdStr, out int slideId))
            {
                return null;
            }

            try
            {
                return presentation.Slides.FindBySlideID(slideId);
            }
            catch (Exception)
            {
                // The PPT API doesn't have a Try-FindBySlideId method, so we use try/catch to detect when a slide is not found.
                return null;
            }
        }
    }
}
