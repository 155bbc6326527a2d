// Stands in for Office (PowerPoint): the tags (name and value) of a shape, slide or presentation, and the
// class behind them. Names are kept in upper case, as Office keeps them.
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("8F24E0B7-3D41-4C6A-9B2E-5E1D7A0C4F63")]
    public interface Tags
    {
        int Count { get; }

        /// <summary>The value of a tag, or an empty string when none has that name.</summary>
        [IndexerName("_Default")]
        string this[string Name] { get; }

        /// <summary>As the indexer, for callers that name the member.</summary>
        string Item(string Name);

        void Add(string Name, string Value);
        void Delete(string Name);

        /// <summary>The name of the 1-based Index-th tag.</summary>
        string Name(int Index);

        string Value(int Index);
    }

    public class TagsClass : Tags
    {
        private readonly List<KeyValuePair<string, string>> _tags = new List<KeyValuePair<string, string>>();

        public int Count => _tags.Count;

        [IndexerName("_Default")]
        public string this[string Name]
        {
            get
            {
                int i = IndexOf(Name);
                return i < 0 ? "" : _tags[i].Value;
            }
        }

        public string Item(string Name) => this[Name];

        public void Add(string Name, string Value)
        {
            int i = IndexOf(Name);
            var tag = new KeyValuePair<string, string>(Name.ToUpperInvariant(), Value ?? "");
            if (i < 0)
                _tags.Add(tag);
            else
                _tags[i] = tag;
        }

        public void Delete(string Name)
        {
            int i = IndexOf(Name);
            if (i >= 0)
                _tags.RemoveAt(i);
        }

        public string Name(int Index) => At(Index).Key;

        public string Value(int Index) => At(Index).Value;

        private KeyValuePair<string, string> At(int index)
        {
            if (index < 1 || index > _tags.Count)
                throw new COMException("No tag " + index + ".");
            return _tags[index - 1];
        }

        private int IndexOf(string name)
        {
            return _tags.FindIndex(t => string.Equals(t.Key, name, StringComparison.OrdinalIgnoreCase));
        }
    }
}
