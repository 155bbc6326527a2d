/*
 * Keeps a slide selection so it can be put back after the linked slide has been selected alone.
 * The constructor records the names of every selected slide except the linked one, then selects
 * the linked slide. Restore calls the base restore first. It then reselects the active slide plus
 * the recorded names in one range selection. All this happens only when the selection was a slide
 * selection and the active object is a LinkedSlideSelection; otherwise the name list stays null
 * and Restore does nothing beyond the base call.
 */
using System;
using System.Collections.Generic;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.PowerPoint;
using Microsoft.Office.Interop.PowerPoint;
using Pane = Microsoft.Office.Interop.PowerPoint.Pane;

namespace BelreVo.TaskPane.Lib.PowerPoint
{
    public class LinkedSlideRestorer : LinkedObjectRestorer
    {
        #region Constructors

        public LinkedSlideRestorer(Pane originalActivePane, IActiveObjectSelection activeObject, Selection selection) : base(originalActivePane, selection.Type)
        {
            if (LinkedObjectType == PpSelectionType.ppSelectionSlides)
            {
                // The range is stored even when the active object turns out not to be a linked
                // slide, but without the name list Restore never uses it.
                OriginalSelectionRange = selection.SlideRange;

                if (!(activeObject is LinkedSlideSelection linkedItemSelection))
                {
                    return;
                }
                // The names must be recorded before the linked slide is selected on the next line,
                // because that call replaces the selection that OriginalSelectionRange refers to.
                _slidesSelectRestore = GetAllSlideNamesExceptOne(linkedItemSelection.LinkedSlide, (SlideRange)OriginalSelectionRange);
                linkedItemSelection.LinkedSlide.Select();
            }
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// Restores the originally selected slides by name.
        /// The name of the slide to keep in view is placed at the foremost position in the list
        /// before the slide range is selected.
        /// </summary>
        private void RestoreSlidesSelection(Slide slideToKeepInView)
        {
            try
            {
                // Example: selected slides "S2", "S3", "S5" with S3 linked give the list ["S2",
                // "S5"]; if S3 is the active slide, this makes ["S3", "S2", "S5"] before the range
                // is selected. The insert changes the stored list itself.
                _slidesSelectRestore.Insert(0, slideToKeepInView.Name);
                Globals.PowerPointApplication.ActivePresentation.Slides.Range(_slidesSelectRestore.ToArray()).Select();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex, "RestoreSlidesSelection");
            }
        }

        /// <summary>
        /// Returns the names of the slides in the range, skipping the slide to exclude. A null
        /// argument throws inside the try, and the catch logs it, so the caller gets an empty list
        /// rather than an exception.
        /// </summary>
        private static List<string> GetAllSlideNamesExceptOne(Slide slideToExclude, SlideRange slideRange)
        {
            var slideNames = new List<string>();

            try
            {
                if(slideToExclude == null)
                {
                    throw new ApplicationException("No slide parameter is being passed in.");
                }
                if(slideRange == null)
                {
                    throw new ApplicationException("No slide range parameter is being passed in.");
                }
                foreach (Slide slide in slideRange)
                {
                    // Slides are matched with IsComEquivalent rather than with ==, and any slide
                    // it reports as equivalent to the excluded one is left out.
                    if (!DisableLinkedObjectSelectionContext.IsComEquivalent(slide, slideToExclude))
                    {
                        slideNames.Add(slide.Name);
                    }
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex, "GetAllSlideNamesExceptOne");
            }

            return slideNames;
        }
        #endregion

        #region Overrides

        public override void Restore()
        {
            try
            {
                base.Restore();

                // A null list means the constructor returned early or the selection was not of
                // slides, so there is nothing to restore.
                if (_slidesSelectRestore == null)
                {
                    return;
                }

                switch (LinkedObjectType)
                {
                    case PpSelectionType.ppSelectionNone:
                        Globals.PowerPointApplication.ActiveWindow.Selection.Unselect();
                        break;
                    case PpSelectionType.ppSelectionSlides:
                        // The slide now shown in the view goes to the front of the name list, so
                        // it stays the one in view after reselection.
                        var activeSlide = Globals.PowerPointApplication.ActiveWindow.View.Slide;
                        RestoreSlidesSelection(activeSlide);
                        break;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex, "Restore");
            }
        }

        #endregion

        #region Private Fields

        private readonly List<string> _slidesSelectRestore;

        #endregion
    }
}
