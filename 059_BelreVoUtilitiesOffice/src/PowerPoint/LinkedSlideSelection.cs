using System;
using System.Diagnostics;
using System.Drawing;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.PowerPoint
{
    /// <summary>
    /// This class represents a linked slide selection that has been made.
    /// </summary>
    public class LinkedSlideSelection : IActiveObjectSelection
    {
        #region Private Members

        private readonly Slide _slide;
        private PowerPointHighlighter _highlighter;

        #endregion

        /// <summary>
        /// Initializes a new instance of the <see cref="LinkedSlideSelection"/> class.
        /// </summary>
        /// <param name="slide">The linked slide.</param>
        public LinkedSlideSelection(Slide slide)
        {
            _slide = slide;
        }

        /// <summary>
        /// Gets the parent linked <see cref="Slide"/>.
        /// </summary>        
        public Slide LinkedSlide => _slide;

        /// <summary>
        /// Gets the descriptive name for the <see cref="LinkedSlideSelection"/>.
        /// </summary>        
        public string DescriptiveName => "Slide";

        /// <summary>
        /// Returns the SlideId of the contained slide.
        /// </summary>        
        public int SlideId => _slide.SlideID;

        /// <summary>
        /// Determines whether this instance is a linked slide.
        /// </summary>
        public static bool IsTaggedAsLinkedSlide(Slide slide)
        {
            try
            {
                int slideId;
                // When a tag is missing or not numeric, TryParse sets the value to 0, which then
                // fails the > 0 test below.
                int.TryParse(slide.Tags["SlideIDOfSource"], out slideId);
                int slideIndex;
                int.TryParse(slide.Tags["SlideIndexOfSource"], out slideIndex);
                var sourceFile = slide.Tags["SlideSourceFile"];
                // A slide counts as linked only if all three source tags are present: a positive
                // source id, a positive source index and a non-empty source file.
                return (slideId > 0 && slideIndex > 0 && !string.IsNullOrEmpty(sourceFile));
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
                return false;
            }
        }

        /// <summary>
        /// Gets a value indicating whether the two slide selections are identcle.
        /// </summary>        
        [DebuggerStepThrough]
        private static bool IsEqual(LinkedSlideSelection one, LinkedSlideSelection two)
        {
            try
            {
                // When exactly one argument is null, the member access below throws and the catch
                // returns false.
                if (one == null && two == null)
                {
                    return true;
                }

                // Id, name and position must all match, so the same slide counts as different once
                // it has been moved or renamed.
                return (one.LinkedSlide.SlideID == two.LinkedSlide.SlideID) && 
                    (one.LinkedSlide.Name == two.LinkedSlide.Name) && 
                    (one.LinkedSlide.SlideIndex == two.LinkedSlide.SlideIndex);
            }
            catch (Exception)
            {
                return false;
            }
        }
        
        #region IPowerPointSlideSelection Members

        /// <summary>
        /// Gets the name of the linked slide.
        /// </summary>        
        public string Name => _slide.Name;

        /// <summary>
        /// Highlights the specified color.
        /// </summary>
        /// <param name="color">The color.</param>
        public void Highlight(Color color)
        {
            try
            {
                // Any earlier highlight is removed first, so that only one outline exists on the
                // slide at a time.
                UnHighlight();

                // The outline is drawn around the whole slide.
                var bounds = new PowerPointHighlighter.Bounds(_slide, 0);
                _highlighter = new PowerPointHighlighter(_slide, new System.Collections.Generic.List<PowerPointHighlighter.Bounds> { bounds }, color, PowerPointHighlighter.Modes.Outline, 10);   
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        /// <summary>
        /// Gets the location.
        /// </summary>
        /// <value>
        /// The location.
        /// </value>
        public int Index => _slide.SlideIndex;

        /// <summary>
        /// Gets the left coordinate.
        /// </summary>
        public float Left { get; private set; }

        /// <summary>
        /// Gets the top coordinate.
        /// </summary>
        public float Top { get; private set; }

        /// <summary>
        /// UnHighlights this instance.
        /// </summary>
        public void UnHighlight()
        {
            try
            {
                if (_highlighter != null)
                {
                    _highlighter.Dispose();
                    _highlighter = null;
                }    
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        /// <summary>
        /// Gets the type of the <see cref="IActiveObjectSelection"/>.
        /// </summary>        
        public ActiveObjectSelectionType Type => ActiveObjectSelectionType.LinkedSlide;

        /// <summary>
        /// Determines whether the specified <see cref="LinkedSlideSelection"/> is equal
        /// to the current <see cref="LinkedSlideSelection"/>.
        /// </summary>        
        public bool IsSameAs(IActiveObjectSelection other)
        {
            try
            {
                // Checking Type first skips the cast for other kinds of selection; the cast still
                // guards against other classes that report LinkedSlide.
                if (other == null || other.Type != ActiveObjectSelectionType.LinkedSlide) return false;
                var that = other as LinkedSlideSelection;
                if (that == null) return false;
                return IsEqual(this, that);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
                return false;
            }
        }

        public bool IsSameSelectedObject(IActiveObjectSelection other)
        {
            return IsSameAs(other);
        }

        #endregion IActiveObject Members

    }
}
