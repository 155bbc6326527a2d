/*
 * Declares access to a PowerPoint application's active presentation, slide, window and selection,
 * each paired with a Has flag for its presence. The open presentations are listed, and
 * presentations are opened or added with MsoTriState flags.
 */
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.OiRemote.Interfaces
{
    public interface IPowerPointApplicationWrapper
    {
        Presentation ActivePresentation { get; }
        Slide ActiveSlide { get; }
        DocumentWindow ActiveWindow { get; }
        bool HasActivePresentation { get; }
        bool HasActiveSlide { get; }
        bool HasActiveWindow { get; }
        Selection TryGetActiveSelection { get; }
        /// <summary>
        /// Unlike TryGetActiveSelection above it, which is a property, this member is a method.
        /// </summary>
        Slide TryGetActiveSlide();
        IList<Presentation> GetOpenPresentations { get; }
        Presentation OpenPresentation(string fileName, MsoTriState readOnly, MsoTriState untitled, MsoTriState withWindow);
        Presentation AddPresentation(MsoTriState withWindow);
    }
}
