using System;
using System.Collections.Generic;
using System.Runtime.ConstrainedExecution;
using System.Security;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Application
{
    /// <summary>
    /// This class implements a container which hierarchically sorts a collection of items of type V with a key type K.
    /// It exposes an API which is similiar to a collection and is thus usable with collection functions.
    /// </summary>
    /// <remarks>
    /// This container is not threadsafe, access to it must be externally synchronized.
    /// </remarks>
    /// <typeparam name="K">Type of Collation Key. Must implement IEquatable<T></typeparam>
    /// <typeparam name="V">Type of element in the collection. Must implement the IOrganizingItem<T> interface</typeparam>
    public class SelfOrganizingContainer<K, V> : ObservableObject, ICollection<V> where K : class, IEquatable<K> where V : class, IOrganizingItem<K>
    {
        /// <summary>
        /// Reference to the root of the collation hierarchy
        /// </summary>
        private readonly SelfOrganizingCategory<K, V> _rootNode;
        /// <summary>
        /// Representation of all items in the tree for enumeration
        /// </summary>
        private readonly ICollection<V> _itemsInTree;

        /// <summary>
        /// Returns the Root node of the sorted tree
        /// </summary>
        public SelfOrganizingCategory<K, V> Root
        {
            get { return _rootNode; }
        }

        /// <summary>
        /// Add an item to the tree.
        /// </summary>
        /// <param name="item">The element to add, can not be null</param>
        public void Add(V item)
        {
            if (item == null)
            {
                throw new ArgumentNullException("item");
            }

            // Duplicates are rejected because the tree and the flat list would both hold the item
            // twice, and removing it once would leave a stale copy behind.
            if (this.Contains(item))
            {
                throw new ArgumentException("Tried to add an item that already exists in the container");
            }
            // The flat list is updated before the tree so Count and enumeration see the item as
            // soon as it is placed in a category.
            _itemsInTree.Add(item);
            // The weak wrapper lets the item raise key changes without keeping this container
            // alive through its event list.
            item.OrganizedValueChanged.Add(WeakEventHandler.Wrap<EventHandler<ValueChangedEventArgs<K>>>(this, OnOrganizationValueChange));
            _rootNode.AddItem(item);
        }

        /// <summary>
        ///Determines whether a given element is in the tree
        /// </summary>
        /// <param name="item">Element to check for</param>
        /// <returns>True if the element is in the container otherwise false</returns>
        public bool Contains(V item)
        {
            if (item == null)
            {
                throw new ArgumentNullException("item");
            }
            bool result = _rootNode.Contains(item);

            return result;
        }

        /// <summary>
        /// Copies the elements to an existing array, starting at the specified index
        /// </summary>
        /// <param name="array"></param>
        /// <param name="arrayIndex"></param>
        public void CopyTo(V[] array, int arrayIndex)
        {
            if (array == null)
            {
                throw new ArgumentNullException("array");
            }
            _itemsInTree.CopyTo(array, arrayIndex);
        }

        /// <summary>
        /// Removes all the items from the tree
        /// </summary>
        public void Clear()
        {
            foreach (var item in _itemsInTree)
            {
                // Removal builds a fresh wrapper for the same target and method, so it only takes
                // effect if the event list matches wrappers by those rather than by instance.
                item.OrganizedValueChanged.Remove(WeakEventHandler.Wrap<EventHandler<ValueChangedEventArgs<K>>>(this, OnOrganizationValueChange));
            }
            _itemsInTree.Clear();
            // Clearing the root's children drops every category at once; the root itself stays, so
            // later adds still have a place to start.
            _rootNode.Children.Clear();
        }

        /// <summary>
        /// Removes an element from the tree
        /// </summary>
        /// <param name="item">The element to remove</param>
        /// <returns>If the element was found and removed</returns>
        public bool Remove(V item)
        {
            if (item == null)
            {
                throw new ArgumentNullException("item");
            }
            // The tree decides whether the item was present; the flat list and the subscription
            // are only touched on success, so removing an unknown item leaves both unchanged.
            bool result = _rootNode.RemoveItem(item);
            if (result)
            {
                item.OrganizedValueChanged.Remove(WeakEventHandler.Wrap<EventHandler<ValueChangedEventArgs<K>>>(this, OnOrganizationValueChange));
                _itemsInTree.Remove(item);
            }

            return result;
        }

        /// <summary>
        /// Returns the number of elements contained in the tree
        /// </summary>
        public int Count
        {
            get
            {
                int count = _itemsInTree.Count;

                return count;
            }
        }


        public bool IsReadOnly
        {
            get { return false; }
        }

        /// <summary>
        /// Handler for keeping the tree updated when an element is updated and no longer belongs where it was originally
        /// </summary>
        /// <param name="sender">Action sender</param>
        /// <param name="args">change args</param>
        private void OnOrganizationValueChange(Object sender, ValueChangedEventArgs<K> args)
        {
            // The sender must be an item of type V that this container subscribed to; any other
            // sender fails the cast.
            V element = (V)sender;
            // The old key is passed because the item's current key no longer leads to the category
            // that still holds it.
            _rootNode.RemoveItem(element, args.OldValue);
            _rootNode.AddItem(element);
            // Pruning runs after the re-add so that categories emptied by the move are dropped,
            // while a category the item moved back into is kept.
            _rootNode.PruneTree();
        }

        public SelfOrganizingContainer()
        {
            // The root has depth 0 and the default key of a reference type, which is null, so it
            // never matches a real item key.
            _rootNode = new SelfOrganizingCategory<K,V>(0, default(K));
            _itemsInTree = new List<V>();
        }

        /// <summary>
        /// Returns an enumeration of the items in the collection
        /// </summary>
        public System.Collections.Generic.IEnumerator<V> GetEnumerator()
        {
            // Enumeration runs over the flat list in insertion order, not in tree order; changing
            // the container while enumerating invalidates the enumerator.
            System.Collections.Generic.IEnumerator<V> result = _itemsInTree.GetEnumerator();

            return result;
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            System.Collections.IEnumerator result = GetEnumerator();

            return result;
        }
    }
}
