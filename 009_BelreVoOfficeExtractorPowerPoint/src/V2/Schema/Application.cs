/*
 * Holds a host application's version plus references to its active and open presentations.
 */
using System.Collections.Generic;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class Application
{
    public string Version { get; set; }

    public ExtractedPresentationRef ActivePresentation { get; set; }

    public IList<ExtractedPresentationRef> Presentations { get; set; }
}
