/*
 * Names the change a sync applies to a single calendar item: create, update or delete.
 */
namespace BelreVo.Chronos.Services.Sync
{
    internal enum CalendarItemActionType
    {
        CreateItem,
        UpdateItem,
        DeleteItem
    }
}
