using System.Collections.Generic;
using System.Linq;
using SDMUtilities.Models;

namespace BelreVo.SDM.Lib.Models
{
    /// <summary>
    /// Collection of text extents
    /// </summary>
    /// <seealso cref="System.Collections.Generic.List{BelreVo.SDM.Lib.Models.TextExtent}" />
    public class TextExtentCollection : List<TextExtent>
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="TextExtentCollection" /> class.
        /// </summary>
        /// <param name="pdfTableData">The PDF table data.</param>
        /// <param name="pageNumber">The page number.</param>
        /// <param name="pageRotation">The page rotation.</param>
        public TextExtentCollection(PdfTable pdfTableData, int pageNumber, int pageRotation)
        {
            // Rows are read from index 1 through RowCount inclusive, so Items must hold an entry
            // at index RowCount.
            for (int i = 1; i <= pdfTableData.RowCount; i++)
            {
                // Entries that are not rows, and rows without cells, are skipped rather than
                // raising an error.
                if (!(pdfTableData.Items[i] is PdfTableTR row) || row.TD == null)
                    continue;
                for (int j = 0, columnCount = row.TD.Length; j < columnCount; j++)
                {
                    var cell = row.TD[j];
                    if (cell == null)
                        continue;
                    // The row index is already 1-based, and the column becomes 1-based through j +
                    // 1. Null cells are skipped but still count toward the column numbers of later
                    // cells.
                    Add(new TextExtent(cell, pageRotation, pageNumber, i, j + 1));
                }
            }
        }

        /// <summary>
        /// To the culture depent collection.
        /// </summary>
        /// <returns></returns>
        public IList<ICultureDependent> ToCultureDepentCollection()
        {
            // Builds a new list, so changes to the result do not reach this collection.
            return this.Cast<ICultureDependent>().ToList();
        }
    }


}
