/*
 * Read-only view of the active cell's address, formula and contents.
 */
namespace BelreVo.Utilities.Office.Excel
{
    public interface IActiveCellInfo
    {
        string Address { get; }
        string Formula { get; }
        string CellContents { get; }
    }
}
