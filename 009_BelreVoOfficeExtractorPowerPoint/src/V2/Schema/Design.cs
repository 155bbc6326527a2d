/*
 * Names a design and points to the slide master it uses.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class Design
{
    public string Name { get; set; }

    public Master SlideMaster { get; set; }
}
