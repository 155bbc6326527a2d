/*
 * Points to a presentation by full name and open-presentation id.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class ExtractedPresentationRef
{
    public string FullName { get; set; }

    public string OpenPresentationId { get; set; }
}
