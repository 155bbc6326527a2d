using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace BelreVo.TaskPane.Panes.Insert
{
    /// <summary>
    /// A text written in pieces, some of which stand for objects (a formula's arguments): the map
    /// keeps each such node by the index its text starts at, so a position in the text leads back
    /// to the node written there.
    /// </summary>
    public class SourcedString
    {
        private readonly StringBuilder _text = new StringBuilder();

        public SortedList<int, object> Map { get; } = new SortedList<int, object>();

        public void AddString(string text)
        {
            _text.Append(text);
        }

        public void AddNode(object node)
        {
            Map[_text.Length] = node;
            _text.Append(node?.ToString());
        }

        /// <summary>Inserts the node's text at the index; the nodes after it move along.</summary>
        public void InsertPlaceholder(object node, int index)
        {
            string text = node?.ToString() ?? "";
            foreach (var entry in Map.Where(entry => entry.Key >= index).Reverse().ToList())
            {
                Map.Remove(entry.Key);
                Map[entry.Key + text.Length] = entry.Value;
            }
            _text.Insert(index, text);
            Map[index] = node;
        }

        /// <summary>
        /// The node written at or last before the index, with the index its text starts at; null
        /// when no node starts there or before.
        /// </summary>
        public object NodeAtOrBefore(int index, ref int nodeIndex)
        {
            object node = null;
            foreach (var entry in Map)
            {
                if (entry.Key > index)
                {
                    break;
                }
                node = entry.Value;
                nodeIndex = entry.Key;
            }
            return node;
        }

        public override string ToString()
        {
            return _text.ToString();
        }
    }
}
