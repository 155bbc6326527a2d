/*
 * Imitates a VBA Collection with two stores: a dictionary from key to item for keyed lookups, and
 * a list keeping insertion order for 1-based positions and enumeration. Add writes to both stores.
 * Item and Remove treat an int index as a position and anything else as a key, and Remove keeps
 * the two stores in step.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using BelreVo.Interop.VBA;
using System.Reflection;
using System.Runtime.InteropServices;


namespace DMUtilities
{
    public class CompatibleCollection : Collection,_Collection
    {

        private readonly Dictionary <Object, Object> _items = new Dictionary<object, object>();
        private readonly List<Object> _list = new List<object>();
        public void Add(ref Object Item, [Optional] ref Object Key, [Optional] ref Object Before, [Optional] ref Object After)
        {
            // An item already present (compared by Equals) is skipped silently; a new item under a
            // key already in use throws ArgumentException.
            if (_list.Contains(Item)) return;
            // Missing is what COM passes for an omitted optional argument; in that case the item
            // itself becomes its key.
            if (Key is Missing || Key == null)
            {
                _items.Add(Item, Item);
            }
            else
            {
                _items.Add(Key, Item);
            }
            _list.Add(Item);

        }
        public void Add(ref Object item)
        {
            object empty = null;
            Add(ref item, ref empty, ref empty, ref empty);
        }


        public int Count()
        {
            return _items.Count;
        }

        public IEnumerator GetEnumerator()
        {

            return _list.GetEnumerator();
        }

        public Object Item(ref object index)
        {
            // Any int is a 1-based position, so 1 returns the first item added; other values are
            // keys, and an absent key throws KeyNotFoundException.
            if (index is int)
            {
                return _list[(int) index - 1];
            }
            return _items[index];
        }
        
        public void Remove(ref Object index)
        {
            if (index is int)
            {
                var item = _list[(int) index-1];
                _list.RemoveAt((int)index-1);
                object keyToRemove = null;
                var found = false;
                foreach (var pair in _items)
                {
                    // Object == compares references, so the entry holding this very instance is
                    // the one removed.
                    if (pair.Value == item)
                    {
                        keyToRemove = pair.Key;
                        found = true;
                        break;
                    }
                }
                if (found) _items.Remove(keyToRemove);
            }
            else
            {
                _list.Remove(_items[index]);
                _items.Remove(index);
            }
        }
    }
}
