/*
 * Holds the presentation reference for a slide-list request.
 */
namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation
{
    public class GetSlideListOptions
    {
        public PresentationRef PresentationRef { get; set; }
    }
}
