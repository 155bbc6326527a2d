/*
 * Lists what to do with placed data: insert, overwrite or report an error.
 */
namespace BelreVo.Utilities.Office.Excel
{
    public enum DataPlacementActions
    {
        INSERT = 0,
        OVERWRITE,
        ERROR
    }
}
