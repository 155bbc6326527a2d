/*
 * Holds an iDMTable, either newly created with given row and column counts or adopted from an
 * existing table. It forwards clean-up and context calls to that table and adds two cell-level
 * helpers that set or clear per-cell sources.
 */
using System;
using DMLinkLibB;

namespace BelreVo.SDM.BeldeRix
{
    public class DMTableWrapper : IDisposable
    {
        /// <summary>
        /// Internal so DMBHO can hand the raw table to the wrapped browser object; Dispose sets it
        /// to null.
        /// </summary>
        internal iDMTable DMTable;

        public DMTableWrapper(int row, int col)
        {
            // Each call creates a new LinkLibWrapper, and with it a newly unlocked library object,
            // just to create the table.
            var linkLibWrapper = new LinkLibWrapper();
            DMTable = linkLibWrapper.LinkLibPublic.NewDMTable(row, col);
        }

        public DMTableWrapper(iDMTable table)
        {
            DMTable = table;
        }

        public void Dispose()
        {
            DMTable = null;
        }

        public void ConsolidateFormatChars()
        {
            DMTable.ConsolidateFormatChars();
        }

        public void Clear()
        {
            DMTable.Clear();
        }

        public void DeleteBlankColumns()
        {
            DMTable.DeleteBlankColumns();
        }

        public void DeleteBlankRows()
        {
            DMTable.DeleteBlankRows();
        }

        /// <summary>
        /// Executes the Native analytics DLL to discover the context info for the current table
        /// </summary>
        public void StoreCellContextInfo() => DMTable.StoreCellContextInfo();

        /// <summary>
        /// Executes the Native analytics DLL to discover the context info for the current table
        /// with the specified headers set pre-computed
        /// </summary>
        /// <param name="rowHeaders"></param>
        /// <param name="columnHeaders"></param>
        public void StoreCellContextInfo(string[] rowHeaders, string[] columnHeaders) => DMTable.StoreCellContextInfo(rowHeaders, columnHeaders);

        public void AdjustTableCellSource(bool linkTableText)
        {
            // Clears a cell's source when its text is null or empty, or when linkTableText is
            // false and the cell is not numeric. For example, with linkTableText false a cell
            // holding "Revenue" loses its source while a numeric cell holding "12" keeps it; with
            // linkTableText true only empty cells lose theirs.
            foreach (iDMTableCell cell in DMTable.Cells())
            {
                if ((!linkTableText && !cell.Style.IsNumeric_Renamed) || string.IsNullOrEmpty(cell.Text))
                {
                    cell.Source = null;
                }
            }
        }

        public void SetTableCellSource(SourceWrapper sourceWrapper, string text, bool isNumeric, int rowIndex, int colIndex)
        {
            var cell = DMTable.get_Cell(rowIndex, colIndex);

            if (cell != null)
            {
                // The pattern match fails on null, so a null sourceWrapper, like a missing cell,
                // leaves the cell untouched.
                if (!(sourceWrapper is SourceWrapper source))
                    return;

                // Superscript and footnote text are blanked and the text range is replaced, so the
                // cell carries only the given text alongside the new source.
                cell.SuperscriptText = "";
                cell.FootnoteText = "";
                cell.TextRange = new DMTextRange(text);
                cell.Style.IsNumeric_Renamed = isNumeric;
                cell.Source = source.LinkSource;
            }
        }
    }
}
