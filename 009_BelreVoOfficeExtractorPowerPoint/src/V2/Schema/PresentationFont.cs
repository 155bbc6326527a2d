/*
 * A font used by the presentation and whether it is embedded.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class PresentationFont
{
    public string Name { get; set; }

    public bool? Embedded { get; set; }
}
