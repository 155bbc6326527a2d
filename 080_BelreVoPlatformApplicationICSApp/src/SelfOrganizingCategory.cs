using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Application
{
    //This is a node along a self-organizing collections tree branch.
    public abstract class SelfOrganizingNode<T>
    {
        protected SelfOrganizingNode() { }
        
    }
    
    public class SelfOrganizingItem<T> : SelfOrganizingNode<T>
    {
        public T Item { get; }
        public static explicit operator T(SelfOrganizingItem<T> orgedItem) => orgedItem.Item;

        public SelfOrganizingItem(T item)
        {
            if (item == null)
            {
                throw new ArgumentNullException(nameof(item));
            }
            this.Item = item;
        }
    }

    /// <summary>
    /// This is a tree in which each item is filed under nested categories. GetCategory(depth,
    /// value) gives the key for each level, and a null key stores the item at that level. Sibling
    /// categories are unique by Equals on their keys.
    /// </summary>
    public class SelfOrganizingCategory<K, V> : SelfOrganizingNode<V> where K : class, IEquatable<K> where V : IOrganizingItem<K>
    {
        // the depth of this category in the collections tree
        private readonly int _depth;

        public ObservableCollection<SelfOrganizingNode<V>> Children { get; private set; }
        public K Category { get; private set; }

        internal IEnumerable<SelfOrganizingItem<V>> StoredItems =>
            Children.Where(child => child is SelfOrganizingItem<V>).Select(child => child as SelfOrganizingItem<V>);

        internal IEnumerable<SelfOrganizingCategory<K, V>> ChildCategories =>
            Children.Where(child => child is SelfOrganizingCategory<K, V>)
            .Select(child => child as SelfOrganizingCategory<K, V>);

        internal void AddItem(V toAdd)
        {
            // If the key for this depth is null, the item stops here. Otherwise it moves down one
            // level into a child category that matches the key, or a new one that is created.
            var categoryValue = toAdd.GetCategory(_depth, toAdd.OrganizationValue);
            if (null == categoryValue)
            {
                this.Children.Add(new SelfOrganizingItem<V>(toAdd));
                return;
            }
            var childCategory = GetNodeByCategory(categoryValue);
            if (null == childCategory)
            {
                childCategory = new SelfOrganizingCategory<K, V>(_depth + 1, categoryValue);
                this.Children.Add(childCategory);
            }
            childCategory.AddItem(toAdd);
        }

        /// <summary>
        /// This method recursively removes empty categories.
        /// This is to help with the case where you have a potentially empty category.
        /// It removes all of the empty children and then from its parents collection.
        /// </summary>
        internal void PruneTree()
        {
            // The loop runs backwards so that RemoveAt does not shift indexes that are still to be
            // visited. Children are pruned first, so a category holding only empty categories is
            // removed as well.
            for (var i = this.Children.Count - 1; 0 <= i; i--)
            {
                if (this.Children[i] is SelfOrganizingCategory<K, V> childCategory)
                {
                    childCategory.PruneTree();
                    if (0 == childCategory.Children.Count)
                    {
                        this.Children.RemoveAt(i);
                    }
                }
            }
        }

        /// <summary>
        /// This returns null when no child matches; cat is passed to Equals, so a null key just
        /// finds nothing.
        /// </summary>
        internal SelfOrganizingCategory<K, V> GetNodeByCategory(K cat) => ChildCategories.FirstOrDefault(childCat => childCat.Category.Equals(cat));

        /// <summary>
        /// This method is internal to support naive removal of a category by a caller.
        /// </summary>
        /// <param name="toRemove">the items used to find the category to remove</param>
        /// <param name="categoryValue">a category to remove from</param>
        /// <returns></returns>
        internal bool RemoveItem(V toRemove, object categoryValue)
        {
            // A match stored directly at this level is removed first, before the search goes down
            // into child categories.
            var storedItem = StoredItems.FirstOrDefault(item => item.Item.Equals(toRemove));

            if (null != storedItem)
            {
                this.Children.Remove(storedItem);
                return true;
            }
            var categoryKey = toRemove.GetCategory(_depth, categoryValue);
            var childCategory = GetNodeByCategory(categoryKey);

            if (null == childCategory)
            {
                return false;
            }
            if (childCategory.RemoveItem(toRemove, categoryValue))
            {
                // A category left empty after the removal is dropped from its parent, so
                // successful removals never leave empty branches behind.
                if (0 == childCategory.Children.Count)
                {
                    this.Children.Remove(childCategory);
                }
                return true;
            }
            return false;
        }

        /// <summary>
        /// This method is internal to support naive removal of a category by a caller.
        /// </summary>
        /// <param name="toRemove">the items used to find the category to remove</param>
        /// <returns></returns>
        internal bool RemoveItem(V toRemove) => RemoveItem(toRemove, toRemove.OrganizationValue);

        /// <summary>
        /// The search follows the same path as AddItem, so an item whose category keys have changed
        /// since it was added is not found.
        /// </summary>
        internal bool Contains(V item)
        {
            if (StoredItems.Any(orgedItem => orgedItem.Item.Equals(item)))
            {
                return true;
            }

            var categoryKey = item.GetCategory(_depth, item.OrganizationValue);
            var childCategory = this.GetNodeByCategory(categoryKey);
            return (null != childCategory && childCategory.Contains(item));
        }

        internal SelfOrganizingCategory(int depth, K category)
        {
            this._depth = depth;
            this.Category = category;
            this.Children = new ObservableCollection<SelfOrganizingNode<V>>();
        }
    }
}
