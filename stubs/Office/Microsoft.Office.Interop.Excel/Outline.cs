// Stands in for Office (Excel): a worksheet's outline, and the class behind it.
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("7129E91A-F7CF-41F5-AD19-7DD2D9654E4A")]
    public interface Outline
    {
        /// <summary>Shows the rows (columns) up to that outline level and hides the deeper ones; a level not given leaves them.</summary>
        object ShowLevels([Optional] object RowLevels, [Optional] object ColumnLevels);
    }

    public class OutlineClass : Outline
    {
        private readonly WorksheetClass _sheet;

        internal OutlineClass(WorksheetClass sheet) => _sheet = sheet;

        public object ShowLevels([Optional] object RowLevels, [Optional] object ColumnLevels)
        {
            Show(_sheet.RowLevels, _sheet.HiddenRows, RowLevels);
            Show(_sheet.ColumnLevels, _sheet.HiddenColumns, ColumnLevels);
            return true;
        }

        /// <summary>A line grouped n times has outline level n + 1.</summary>
        private static void Show(Dictionary<int, int> levels, HashSet<int> hidden, object shownLevels)
        {
            if (A1.Given(shownLevels) == null)
                return;
            int shown = A1.ToInt(shownLevels, 8);
            foreach (var pair in levels)
            {
                if (pair.Value + 1 > shown)
                    hidden.Add(pair.Key);
                else
                    hidden.Remove(pair.Key);
            }
        }
    }
}
