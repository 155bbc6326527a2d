/*
 * Orders ListView items when a column header is clicked. Column 0 is compared as integers, and the
 * cell address column is ordered by sheet name, then row number, then column text. Every other
 * column is compared as case-insensitive text. SortColumn and Order come from the base comparer,
 * and Order sets the direction of the result.
 */
using System;
using System.Collections;
using System.Windows.Forms;

namespace BelreVo.BelroRen.LinkedItemWizardForm
{
    using DMUtilities;

    internal class ListViewColumnSorter : ListViewItemComparer
    {
        /// <summary>
        /// Sorting on column 4 does not read that column's own text; it reads the sheet, row and
        /// column values from subitems 10, 13 and 12.
        /// </summary>
        private const int CellAddressIndex = 4;
        private const int SheetNameIndex = 10;
        private const int RowIndex = 13;

        private const int ColumnIndex = 12;
        private readonly CaseInsensitiveComparer _objectCompare;

        internal ListViewColumnSorter()
        {
            // Initialize the CaseInsensitiveComparer object
            _objectCompare = new CaseInsensitiveComparer();
        }

        public override int Compare(object x, object y)
        {
            int compareResult;

            // Cast the objects to be compared to ListViewItem objects
            var listviewX = (ListViewItem)x;
            var listviewY = (ListViewItem)y;

            // Column 0 text must parse as an integer, or Convert.ToInt32 throws a FormatException,
            // empty text included.
            if (SortColumn == 0)
            {
                // Compare the two items
                int firstValue = Convert.ToInt32(listviewX.SubItems[SortColumn].Text);
                compareResult = firstValue.CompareTo(Convert.ToInt32(listviewY.SubItems[SortColumn].Text));
            }
            else if (SortColumn == CellAddressIndex)
            {
                // compare based on sheet + row + column
                compareResult = _objectCompare.Compare(listviewX.SubItems[SheetNameIndex].Text, listviewY.SubItems[SheetNameIndex].Text);
                if (compareResult == 0)
                {
                    string listViewXroworcolumn = listviewX.SubItems[RowIndex].Text;
                    string listViewYroworcolumn = listviewY.SubItems[RowIndex].Text;
                    // Rows are compared as numbers so that row 9 sorts before row 10, which a text
                    // comparison would reverse.
                    compareResult = Convert.ToInt32(listViewXroworcolumn).CompareTo(Convert.ToInt32(listViewYroworcolumn));
                    if (compareResult == 0)
                    {
                        string listViewXC = listviewX.SubItems[ColumnIndex].Text;
                        string listViewYC = listviewY.SubItems[ColumnIndex].Text;
                        // Column values are the last tie-breaker and are compared as text,
                        // ignoring case.
                        compareResult = _objectCompare.Compare(listViewXC, listViewYC);
                    }
                }
            }
            else
            {
                // Compare the two items
                compareResult = _objectCompare.Compare(listviewX.SubItems[SortColumn].Text, listviewY.SubItems[SortColumn].Text);
            }

            // Calculate correct return value based on object comparison
            switch (Order)
            {
                case SortOrder.Ascending:
                    return compareResult;
                case SortOrder.Descending:
                    // Negating the result flips the order; for example, -1 (x before y) becomes 1.
                    return -compareResult;
                // Any other Order, such as SortOrder.None, makes every pair equal, so this
                // comparer imposes no order.
                default:
                    return 0;
            }
        }
    }
}
