/*
 * Routed event arguments for a tab move, carrying the moved item, its starting index and its
 * target index, all set by the internal constructor and read-only afterwards.
 */
using System.Windows;

namespace BelreVo.Platform.Presentation
{
    #region TabMovedEventArgs
    public class TabMovedEventArgs : RoutedEventArgs
    {
        internal TabMovedEventArgs(int fromIndex, int toIndex, object item)
        {
            FromIndex = fromIndex;
            ToIndex = toIndex;
            MoveItem = item;
        }

        public int FromIndex { get; private set; }
        public int ToIndex { get; private set; }
        public object MoveItem { get; private set; }
    }
    #endregion
}
