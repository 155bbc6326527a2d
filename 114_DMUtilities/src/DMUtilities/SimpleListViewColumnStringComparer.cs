/*
 * Orders ListView items by the text of one subitem column, using ordinal comparison that ignores
 * case, and negates the result for any sort order other than Ascending.
 */
using System;
using System.Collections;
using System.Windows.Forms;

namespace DMUtilities
{
    // This class is for comparaisons of listview items with subitems
    public class SimpleListViewColumnStringComparer : IComparer
    {
        private readonly int _columnIndexToCompare;
        private readonly SortOrder _order;

        public SimpleListViewColumnStringComparer(int columnToCompare, SortOrder order)
        {
            _columnIndexToCompare = columnToCompare;
            _order = order;
        }

        public int Compare(object x, object y)
        {
            var itemX = x as ListViewItem;
            var itemY = y as ListViewItem;

            // Anything that is not a ListViewItem, or an item without the column, compares as
            // equal; column 1 needs at least two subitems, since subitem 0 holds the item's own
            // text.
            if (itemX == null || itemY == null) return 0;

            if (itemX.SubItems.Count < (_columnIndexToCompare + 1) ||
                itemY.SubItems.Count < (_columnIndexToCompare + 1)) return 0;

            var orderModifier = (_order == SortOrder.Ascending) ? 1 : -1;
            return StringComparer.OrdinalIgnoreCase.Compare(itemX.SubItems[_columnIndexToCompare].Text, itemY.SubItems[_columnIndexToCompare].Text) * orderModifier;
        }
    }
}
