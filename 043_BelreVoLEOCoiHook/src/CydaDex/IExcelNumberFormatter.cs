/*
 * Applies number formats to an Excel range, starting from a given point offset.
 */
using System.Drawing;
using Excel = Microsoft.Office.Interop.Excel;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    public interface IExcelNumberFormatter
    {
      void ApplyFormatsToRange(Excel.Range range, Point startOffset);
    }
}
