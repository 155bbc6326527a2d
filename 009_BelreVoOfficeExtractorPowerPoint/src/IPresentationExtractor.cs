/*
 * Defines the extraction contract: its single method turns optional filter options into a
 * Presentation.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;

namespace BelreVo.OfficeExtractor.PowerPoint.Core
{

    public interface IPresentationExtractor
    {
        Presentation Extract(ExtractorFilterOptions options = null);
    }

}
