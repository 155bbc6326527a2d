/*
 * Top-level snapshot: a version string plus the active presentation and all listed presentations,
 * each held as an ExtractedPresentationRef.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
    using System.Collections.Generic;
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;

    public class Application
    {
        public string Version { get; set; }
        public ExtractedPresentationRef ActivePresentation { get; set; }
        public IList<ExtractedPresentationRef> Presentations { get; set; }
    }
}
