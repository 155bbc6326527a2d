/*
 * Predicate over one OutlookFolder, returning true when it matches.
 */
namespace BelreVo.Utilities.Office.Outlook
{
    public interface IFolderFilter
    {
        bool IsMatch(OutlookFolder folder);
    }
}
