using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Core.Collections
{
    /// <summary>
    /// Binary min-heap in a list: the item the comparer ranks lowest sits at index 0, and the
    /// children of index i are at 2i+1 and 2i+2. Equal items may come out in any order.
    /// </summary>
    public class PriorityQueue<T>
    {
        private List<T> data;
        private readonly IComparer<T> _comparer;
        public PriorityQueue(IComparer<T> priorityFunction)
        {
            Contract.Requires(null != priorityFunction);
            this._comparer = priorityFunction;
            data = new List<T>();
        }

        public void Enqueue(T item)
        {
            Contract.Requires(null != item);
            data.Add(item);

            var current_child_index = data.Count - 1;
            while (current_child_index > 0)
            {
                // Integer division maps both children to one parent, e.g. 3 and 4 both give 1.
                var parent_index = (current_child_index - 1) / 2; // parent index
                if (_comparer.Compare(data[current_child_index], data[parent_index]) >= 0)
                {
                    break; // child item is larger than (or equal) parent so we're done
                }

                var tmp = data[current_child_index];
                data[current_child_index] = data[parent_index];
                data[parent_index] = tmp;
                current_child_index = parent_index;
            }
        }

        public T Dequeue()
        {
            // assumes pq is not empty; up to calling code
            var last = data.Count - 1; // last element index
            // An empty queue throws here from the list indexer. With one item the root is
            // overwritten by itself and removed, and the loop exits at once.
            var front = data[0]; // fetch the front
            data[0] = data[last];
            data.RemoveAt(last);
            --last;

            var parent_index = 0; // parent index. start at front of pq
            while (true)
            {
                var child_index = parent_index * 2 + 1; // left child index of parent
                if (child_index > last) break; // end of pq reached

                var rightChild = child_index + 1;
                // Swap with the smaller child so the new parent is no greater than the other
                // child.
                if (rightChild <= last && _comparer.Compare(data[rightChild], data[child_index]) < 0)
                {
                    child_index = rightChild;
                }

                if (_comparer.Compare(data[parent_index], data[child_index]) <= 0) break; // parent is less than both bottom children, so we are done

                var tmp = data[parent_index];
                data[parent_index] = data[child_index];
                data[child_index] = tmp;
                parent_index = child_index; // onto the next layer
            }

            return front;
        }

        public T Peek()
        {
            // Throws on an empty queue, like Dequeue.
            return data[0];
        }

        public int Count()
        {
            return data.Count;
        }

        public bool Any()
        {
            return data.Count > 0;
        }

        public override string ToString()
        {
            Contract.Ensures(Contract.Result<string>() != null);
            string s = "";
            // Items print in storage order, not in dequeue order.
            for (var i = 0; i < data.Count; ++i)
                s += data[i].ToString() + " ";
            s += "count = " + data.Count;
            return s;
        }

        /// <summary>
        /// Checks every parent against both children; an empty heap counts as consistent.
        /// </summary>
        public bool IsConsistent()
        {
            // is the heap property true for all data?
            if (data.Count == 0) return true;
            var last = data.Count - 1; // last index
            for (int parent_index = 0; parent_index < data.Count; parent_index++) // each parent index
            {
                var child_index = 2 * parent_index + 1; // left child index
                if (child_index <= last)
                {
                    if (_comparer.Compare(data[parent_index], data[child_index]) > 0)
                        return false; // if parent is bigger than child
                }

                var right_child = 2 * parent_index + 2; // right child 
                if (right_child <= last)
                {
                    if (_comparer.Compare(data[parent_index], data[right_child]) > 0) return false;
                }
            }

            return true; // It's consistent!
        }
    }
}
