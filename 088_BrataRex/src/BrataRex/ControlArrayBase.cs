using System;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;
using EvtaTra.Utilities;

namespace BrataRex
{
    /// <summary>
    /// A control array base. Users should not worry about this.
    /// </summary>
    /// <typeparam name="T">type of controls.</typeparam>
    public class ControlArrayBase<T> : Control, IList<T> where T : Control
    {
        /// <summary>
        /// Sets the index of a control. The index indicates a position in the array.
        /// Ideally, users would not need to call this method directly. The concept of index may differ
        /// among different control arrays.
        /// </summary>
        /// <param name="control">Target control whose index gets set.</param>
        /// <param name="index">Index of a control.</param>
        /// <remarks>Index have to be equal or greater than zero.</remarks>
        public void SetIndex(T control, short index)
        {
            // Widening to int is lossless, so both overloads share the same rules.
            SetIndex(control, Convert.ToInt32(index));
        }
        /// <summary>
        /// Sets the index of a control. The index indicates a position in the array.
        /// Ideally, users would not need to call this method directly. The concept of index may differ
        /// among different control arrays.
        /// </summary>
        /// <param name="control">Target control whose index gets set.</param>
        /// <param name="index">Index of a control.</param>
        /// <remarks>Index have to be equal or greater than zero.</remarks>
        public void SetIndex(T control, int index)
        {
            if (index < 0)
            {
                // Negative indices would break the padding logic below, which assumes indexes
                // start at 0.
                throw new IndexOutOfRangeException("Index has to be equal or greater than zero.");
            }

            // For index 3 in an empty array, three null slots are added before the control lands
            // at index 3.
            if (index >= Count)
            {
                // Insert null items to "reach" the index.
                // This gives some level of support for "non-contiguous index".
                for (var i = Count; i < index; i++)
                {
                    Add(null);
                }
                Add(control);
            }
            else
            {
                // The previous control keeps any handlers that HookUpControlEvents attached, since
                // nothing unhooks them here.
                if (this[index] != null)
                {
                    Logger.LogWarning("Trying to re-assign control in an control array. Previously hooked up event may not be unhooked correctly. Check your code see if the index is wrong.");
                }
                this[index] = control;
            }

            // Runs for both appends and replacements, so a control set twice at one index is
            // hooked twice.
            HookUpControlEvents(control);
        }
        /// <summary>
        /// Gets the lowest index.
        /// </summary>
        public int LBound
        {
            get
            {
                // An empty or all-null array reports 0 here but -1 from UBound, so LBound greater
                // than UBound means no controls.
                if (Count == 0)
                    return 0;

                var i = 0;
                while (i < Count)
                {
                    if (this[i] != null)
                    {
                        return i;
                    }
                    i++;
                }
                return 0;
            }
        }
        /// <summary>
        /// Gets the greatest index.
        /// </summary>
        /// <returns>If there are no controls, -1 is returned.</returns>
        public int UBound
        {
            get
            {
                if (Count == 0)
                    return -1;

                var i = Count - 1;
                while (i >= 0)
                {
                    if (this[i] != null)
                    {
                        return i;
                    }
                    i--;
                }
                return -1;
            }
        }

        protected virtual void HookUpControlEvents(T targetControl)
        {
        }

        /// <summary>
        /// Gets the index of an object.
        /// </summary>
        /// <param name="control">The object that its index is queried.
        /// The control can be of any type as long as it is not null.</param>
        /// <returns>The index of the object. -1 if object is not a control or no control is found.</returns>
        public int GetIndex(object control)
        {
            // Objects of other types, and null, give -1 rather than an exception.
            var c = control as T;
            if (c == null)
            {
                return -1;
            }

            return IndexOf(c);
        }

        // The underlying generic list.
        private readonly List<T> _controls = new List<T>();

        public IEnumerator<T> GetEnumerator()
        {
            return _controls.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return _controls.GetEnumerator();
        }

        /// <summary>
        /// Null is accepted and used as a placeholder for gaps, so Count includes empty slots.
        /// </summary>
        public void Add(T item)
        {
            _controls.Add(item);
        }

        public void Clear()
        {
            _controls.Clear();
        }

        public bool Contains(T item)
        {
            return _controls.Contains(item);
        }

        public void CopyTo(T[] array, int arrayIndex)
        {
            _controls.CopyTo(array, arrayIndex);
        }

        public bool Remove(T item)
        {
            return _controls.Remove(item);
        }

        public int Count
        {
            get
            {
                return _controls.Count;
            }
        }

        /// <summary>
        /// Gets a value indicating whether the underlying collection is read-only. This is always false.
        /// </summary>
        public bool IsReadOnly
        {
            get
            {
                return false;
            }
        }

        public int IndexOf(T item)
        {
            return _controls.IndexOf(item);
        }

        public void Insert(int index, T item)
        {
            _controls.Insert(index, item);
        }

        public void RemoveAt(int index)
        {
            _controls.RemoveAt(index);
        }

        public T this[int index]
        {
            get
            {
                return _controls[index];
            }

            set
            {
                _controls[index] = value;
            }
        }
    }
}
