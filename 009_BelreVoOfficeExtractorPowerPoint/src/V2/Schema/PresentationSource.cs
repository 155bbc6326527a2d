/*
 * Where the presentation came from: a full name and a path.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class PresentationSource
{
    public string FullName { get; set; }

    public string Path { get; set; }
}
