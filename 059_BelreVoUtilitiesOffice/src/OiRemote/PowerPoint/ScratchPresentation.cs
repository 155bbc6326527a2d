using System.Diagnostics.CodeAnalysis;

using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.OiRemote.PowerPoint
{
    /// <summary>
    ///     A class that hides away the "scratch" presentation/slide that can be used to render the necessary objects for
    ///     operations which require a PowerPoint associated context to render the output (e.g charting operations).
    /// </summary>
    /// <remarks>
    ///     A single scratch presentation is re-used as much as possible (e.g. a single presentation is created
    ///     per OIApp instance rather than one per OIRemote API request). We still need to re-create this presentation
    ///     in the event the user presses ALT+F4 which will close this hidden application as soon as the last open presentation
    ///     is closed.
    /// </remarks>
    internal sealed class ScratchPresentation : System.IDisposable
    {
        /// <summary>
        /// Supplies the application to create the scratch presentation in, and the page size to
        /// copy.
        /// </summary>
        private readonly Presentation _userPresentation;
        private Presentation _scratch;
        private Slide _scratchSlide;

        public ScratchPresentation(Presentation userPresentation)
        {
            _userPresentation = userPresentation;
        }

        [ExcludeFromCodeCoverage]
        public Slide Slide
        {
            get
            {
                // Created lazily on first use, and again after Dispose or a failed creation,
                // because both leave the slide null.
                if (_scratchSlide == null)
                {
                    EnsureScratchCreated();
                }

                return _scratchSlide;
            }
        }

        [ExcludeFromCodeCoverage]
        private void EnsureScratchCreated()
        {
            Presentation scratch = null;
            try
            {
                // msoFalse creates the presentation without a window, so it stays hidden from the
                // user.
                scratch = _userPresentation.Application.Presentations.Add(MsoTriState.msoFalse);
                try
                {
                    // Match the PPT in which the user selected the shape.
                    scratch.PageSetup.SlideWidth = _userPresentation.PageSetup.SlideWidth;
                    scratch.PageSetup.SlideHeight = _userPresentation.PageSetup.SlideHeight;
                }
                catch
                {
                    // Silently fail.
                }

                var slide = scratch.Slides.Add(1, PpSlideLayout.ppLayoutBlank);

                // The fields are assigned only after every step has succeeded, so a partial
                // failure never leaves half-set state.
                _scratch = scratch;
                _scratchSlide = slide;
            }
            catch
            {
                // A presentation that was created but failed later is closed before the exception
                // is rethrown, so it is not left open.
                if (scratch != null)
                {
                    try
                    {
                        scratch.Close();
                    }
                    catch
                    {
                        // Silently fail.
                    }
                }

                _scratch = null;
                _scratchSlide = null;
                throw;
            }
        }

        [ExcludeFromCodeCoverage]
        public void Dispose()
        {
            // Safe to call more than once, and before the slide was ever used.
            if (_scratch == null)
            {
                return;
            }

            // Ensure that we close this file without prompting to save. Since
            // we always want to close this on exit (and never save), this is the
            // most straight-forward method for doing this.
            try
            {
                _scratch.Saved = MsoTriState.msoTrue;
            }
            catch
            {
                // Silently fail.
            }

            try
            {
                _scratch.Close();
            }
            catch
            {
                // Silently fail.
            }

            // Clearing the fields lets Slide create a new scratch presentation if it is used after
            // disposal.
            _scratch = null;
            _scratchSlide = null;
        }
    }
}
