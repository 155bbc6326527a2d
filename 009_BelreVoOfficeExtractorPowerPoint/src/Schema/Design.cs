/*
 * A design pairs a name with its slide master.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
    public class Design
    {
        public string Name { get; set; }
        public Master SlideMaster { get; set; }
    }
}
