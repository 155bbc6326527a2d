/*
 * Wraps a single RGB string; Presentation keeps a list of these.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class ExtraColor
{
    public string Rgb { get; set; }
}
