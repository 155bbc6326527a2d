/*
 * State of a presentation while open: id, name, saved and read-only flags, the host Application,
 * windows and the slide-show window.
 */
using System.Collections.Generic;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class PresentationRuntime
{
    public string OpenPresentationId { get; set; }

    public string Name { get; set; }

    public bool? Saved { get; set; }

    public bool? ReadOnly { get; set; }

    public Application Application { get; set; }

    public IList<Window> Windows { get; set; }

    public SlideShowWindow SlideShowWindow { get; set; }
}
