/*
 * Lists the four actions a shape operation can be told to perform.
 */
namespace BelreVo.Utilities.Office.Finster.JsonTypes
{
    internal enum ActionType
    {
        modify,
        duplicate,
        create,
        delete
    }
}
