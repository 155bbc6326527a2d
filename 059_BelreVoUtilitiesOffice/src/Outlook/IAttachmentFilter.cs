/*
 * Predicate over one OutlookAttachment, returning true when it matches.
 */
namespace BelreVo.Utilities.Office.Outlook
{
    public interface IAttachmentFilter
    {
        bool IsMatch(OutlookAttachment attachment);
    }
}
