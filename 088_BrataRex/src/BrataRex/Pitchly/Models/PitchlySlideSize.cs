using BelreVo.Interop.Browser;
using BelreVo.Platform.Browser;
using System;

namespace BrataRex.Pitchly.Models
{
    /// <summary>
    /// Wrapper class to abstract away how we determine the slide/placeholder size in terms of inches
    ///
    /// see: <see cref="ToJavaScriptObject(IJavaScriptObject)"/>
    /// </summary>
    internal class PitchlySlideSize
    {
        /// <summary>
        /// The width of the slide/placeholder
        /// </summary>
        public double Width { get; }

        /// <summary>
        /// The height of the slide/placeholder
        /// </summary>
        public double Height { get; }

        /// <summary>
        /// <inheritdoc cref="PitchlySlideSize"/>
        /// </summary>
        /// <param name="width">The width of the slide/placeholder</param>
        /// <param name="height">The height of the slide/placeholder</param>
        public PitchlySlideSize(double width, double height)
        {
            // Values are stored as given, in inches from the slide size service or the shape.
            Width = width;
            Height = height;
        }

        /// <summary>
        /// This method uses the <c>baseJsObject</c> if not null in order to create a new JS object that is used for a <c>JavaScriptCallback</c>.
        /// </summary>
        /// <param name="baseJsObject"><c>IJavaScriptObject</c> that we use as the base and return.</param>
        /// <returns><c>IJavaScriptObject</c> that <c>browser</c> can return as a JS payload.</returns>
        public IJavaScriptObject ToJavaScriptObject(IJavaScriptObject baseJsObject = null)
        {
            // A base object passed in is changed and returned as is, with no copy made.
            var payload = baseJsObject ?? new JavaScriptObjectClass();
            payload.SetValue("width", Width);
            payload.SetValue("height", Height);

            return payload;
        }

        /// <summary>
        /// Positional form for onSlideSizeUpdated, with width first and height second.
        /// </summary>
        public Array ToArguments()
        {
            return new object[] { Width, Height };
        }
    }
}
