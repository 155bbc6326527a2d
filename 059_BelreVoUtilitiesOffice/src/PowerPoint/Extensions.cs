using System;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;

// ReSharper disable once CheckNamespace
namespace BelreVo.Utilities.Office.PowerPoint
{
    public static class Extensions
    {
        public static bool HasTag(this Shape shape, string tagName)
        {
            // An absent tag reads as empty, so a tag set to an empty string also counts as
            // missing.
            return !string.IsNullOrEmpty(shape.Tags[tagName]);
        }

        /// <summary>
        /// Gets the last save date/time in a presentation or null if the property is not present.
        /// </summary>
        public static DateTime? GetLastSaveDateTimeOrNull(this Presentation presentation)
        {
            try
            {
                // The built-in property is looked up by its index 12; any failure or non-date
                // value gives null.
                return OfficeUtilities.GetDocumentPropertyObject((DocumentProperty)presentation.BuiltInDocumentProperties[12]) as DateTime?;
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("GetLastSaveTime failed", ex);
                return null;
            }
        }

        /// <summary>
        /// Adds a new blank slide to a target powerpoint and then copies all the shapes
        /// from an existing placeholder slide using the provided action.
        /// </summary>
        /// <param name="targetPresentation">The presentation to add the slide to</param>
        /// <param name="newSlideIndex">What index to insert the slide at</param>
        /// <param name="placeholderShape">The placeholder shape on the placeholder slide</param>
        /// <param name="duplicatePlaceholderAction">A delegate to copy and paste all the shapes of the placeholder slide over</param>
        /// <exception cref="ArgumentNullException"></exception>
        public static Slide AddBlankSlideWithPlaceholder(this Presentation targetPresentation, int newSlideIndex, Shape placeholderShape,
            DuplicateShapeDelegate duplicatePlaceholderAction)
        {
            // Arguments are checked before the presentation is changed, so a bad call adds no
            // slide.
            if (targetPresentation == null)
            {
                throw new ArgumentNullException(nameof(targetPresentation));
            }
            if (placeholderShape == null)
            {
                throw new ArgumentNullException(nameof(placeholderShape));
            }
            if (duplicatePlaceholderAction == null)
            {
                throw new ArgumentNullException(nameof(duplicatePlaceholderAction));
            }

            // If the slide index is out of bounds, set the index to the end of the presentation
            if (newSlideIndex > targetPresentation.Slides.Count + 1)
            {
                newSlideIndex = targetPresentation.Slides.Count + 1;
            }

            targetPresentation.Slides.Add(newSlideIndex, PpSlideLayout.ppLayoutBlank);
            // The slide is read back by index after adding it, which relies on Add placing it
            // exactly at newSlideIndex.
            Slide activeSlide = targetPresentation.Slides[newSlideIndex];

            // Copying the shapes is left to the caller's delegate, so this method does not define
            // how they are pasted.
            duplicatePlaceholderAction(placeholderShape, activeSlide);

            return activeSlide;
        }
    }
}
