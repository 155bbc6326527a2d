/*
 * An inner node of the series menu tree that holds its child nodes in an observable collection.
 */
using System.Collections.ObjectModel;

namespace BelreVo.Platform.Application.ICS.Application.SeriesBrowser
{
    public class SeriesSubmenu : SeriesMenuNode
    {
        public ObservableCollection<SeriesMenuNode> MenuItems { get; private set; }

        /// <summary>
        /// Create the id path
        /// </summary>
        public string GetUniqueIdentifer()
        {
            // Uses the same join as a child's Path. For example, Path " :: Rates" and Name "US"
            // give " :: Rates :: US".
            return string.Format("{0} :: {1}", Path, Name);
        }

        public void AddMenuItem(SeriesMenuNode toAdd)
        {
            // Adding does not change the child's Parent or Path, which are fixed by the child's
            // own constructor.
            MenuItems.Add(toAdd);
        }

        public SeriesSubmenu(SeriesMenuNode parent, string name) : base(parent)
        {
            MenuItems = new ObservableCollection<SeriesMenuNode>();
            // Name is set after the base constructor has computed Path, so this node's own name
            // appears only in the Paths of children created afterwards.
            Name = name;
        }
    }
}
