/*
 * Filter DTO with a nullable Include flag, so the flag may be left unset.
 */
namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation.OfficeExtractor
{
    public interface IRunOfficeExtractorFilterDto
    {
        bool? Include {
            get;
            set;
        }
    }
}
