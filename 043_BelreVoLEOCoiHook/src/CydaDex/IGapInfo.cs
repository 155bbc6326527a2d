/*
 * Exposes a table's row and column gap positions as integer arrays.
 */
using Excel = Microsoft.Office.Interop.Excel;
using NumberStyles = System.Globalization.NumberStyles;

namespace BelreVo.LEO.CoiHook.CydaDex
{
  public interface IGapInfo
  {
    int[] RowGaps { get; }
    int[] ColGaps { get; }
  }
}
