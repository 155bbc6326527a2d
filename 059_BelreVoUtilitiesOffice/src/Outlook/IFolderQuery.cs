/*
 * Supplies a query string and derives an id string from an interop AppointmentItem.
 */
namespace BelreVo.Utilities.Office.Outlook
{
    public interface IFolderQuery
    {
        string QueryString { get; }
        string DetermineId(Microsoft.Office.Interop.Outlook.AppointmentItem oomApptItem);
    }
}
