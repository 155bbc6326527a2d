/*
 * Orders ListView rows by one column's text, ignoring case under ordinal comparison. Choosing the
 * same column again flips the direction. SetSortingConditions sets the column and direction that
 * Compare then uses.
 */
using System;
using System.Collections;
using System.Windows.Forms;

namespace DMUtilities
{
    public class ListViewItemComparer : IComparer
    {
        private int _sortColumn;

        protected int SortColumn
        {
            get { return _sortColumn; }
        }

        protected SortOrder Order
        {
            get { return _order; }
        }


        public void SetSortingConditions(int columnNumber)
        {
            // _sortColumn starts at 0, so a first call with 0 flips to descending. Otherwise,
            // picking column 2 gives ascending, picking 2 again gives descending, and a third time
            // gives ascending.
            if (columnNumber != _sortColumn)
            {
                _sortColumn = columnNumber;
                _order = SortOrder.Ascending;
            }
            else
            {
                _order = (_order == SortOrder.Ascending)
                        ? SortOrder.Descending
                        : SortOrder.Ascending;
            }
        }

        public virtual int Compare(Object a, Object b)
        {
            try
            {
                // A non-ListViewItem argument or a column past an item's subitems throws. The
                // catch then returns 0, so the pair counts as equal.
                var result = CompareListViewItemsLexicographically((ListViewItem)a, (ListViewItem)b);
                if (_order == SortOrder.Ascending)
                    return result;
                else
                    return -result;
            }
            catch (Exception)
            {
                return 0;
            }
        }

        private int CompareListViewItemsLexicographically(ListViewItem item1, ListViewItem item2)
        {
            // Descending order comes from Compare negating this result.
            return String.Compare(item1.SubItems[_sortColumn].Text, item2.SubItems[_sortColumn].Text, StringComparison.OrdinalIgnoreCase);
        }

        //-------------------------------------------------------------------
        // Private member variables
        //-------------------------------------------------------------------

        private SortOrder _order = SortOrder.Ascending;
    }
}
