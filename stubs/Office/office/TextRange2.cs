// Stands in for Office: a range of the text of a text frame, and the class behind it. A range is text, or the
// paragraphs or the runs of a stretch of text: Count counts its characters, paragraphs or runs, and enumerating it
// gives each one.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("5E7A2B9D-3C18-4F62-A0D4-81B9E6F2C357"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface TextRange2 : _IMsoDispObj, IEnumerable
    {
        string Text { get; set; }

        /// <summary>The 1-based position of the range's first character.</summary>
        int Start { get; }

        int Length { get; }
        int Count { get; }
        float BoundLeft { get; }
        float BoundTop { get; }
        float BoundWidth { get; }
        float BoundHeight { get; }
        Font2 Font { get; }
        ParagraphFormat2 ParagraphFormat { get; }
        MsoLanguageID LanguageID { get; set; }

        /// <summary>The paragraphs from the 1-based Start, Length of them; -1 for all.</summary>
        [IndexerName("Paragraphs")]
        TextRange2 this[int Start = -1, int Length = -1] { get; }

        /// <summary>The runs from the 1-based Start, Length of them; -1 for all: Runs[Start, Length].</summary>
        TextRange2Runs Runs { get; }

        TextRange2 get_Runs(int Start = -1, int Length = -1);

        /// <summary>An item of paragraphs or runs, by its 1-based position.</summary>
        TextRange2 Item(object Index);
    }

    /// <summary>The runs of a range, taken as Runs[Start, Length].</summary>
    public class TextRange2Runs
    {
        private readonly TextRange2Class _range;

        internal TextRange2Runs(TextRange2Class range)
        {
            _range = range;
        }

        [IndexerName("_Default")]
        public TextRange2 this[int Start = -1, int Length = -1] => _range.get_Runs(Start, Length);
    }

    public class TextRange2Class : TextRange2
    {
        internal enum Kind { Text, Paragraphs, Runs }

        private readonly TextStore _store;
        private readonly int _start;
        private int _length;
        private readonly Kind _kind;

        /// <summary>A range of text from the 0-based start.</summary>
        public TextRange2Class(TextStore store, int start, int length) : this(store, start, length, Kind.Text)
        {
        }

        /// <summary>The characters of the range from the 1-based start, length of them; -1 means from the first, or to
        /// the end.</summary>
        public TextRange2Class Characters(int start = -1, int length = -1)
        {
            int first = Math.Min(_start + (start < 1 ? 0 : start - 1), _start + _length);
            int available = _start + _length - first;
            return new TextRange2Class(_store, first, length < 0 ? available : Math.Min(length, available));
        }

        internal TextRange2Class(TextStore store, int start, int length, Kind kind)
        {
            _store = store;
            _start = start;
            _length = length;
            _kind = kind;
        }

        public string Text
        {
            get => _store.Text.Substring(_start, Math.Min(_length, _store.Length - _start));
            set
            {
                _store.Replace(_start, _length, value);
                _length = (value ?? "").Replace("\r\n", "\r").Length;
            }
        }

        public int Start => _start + 1;
        public int Length => _length;

        private List<int[]> Items => _kind == Kind.Paragraphs ? _store.Paragraphs(_start, _length)
            : _kind == Kind.Runs ? _store.Runs(_start, _length)
            : Enumerable.Range(_start, _length).Select(i => new[] { i, 1 }).ToList();

        public int Count => Items.Count;

        private float[] Bounds => _store.Bounds(_start, _length);
        public float BoundLeft => Bounds[0];
        public float BoundTop => Bounds[1];
        public float BoundWidth => Bounds[2];
        public float BoundHeight => Bounds[3];

        public Font2 Font => new Font2Class(_store, _start, _length);
        public ParagraphFormat2 ParagraphFormat => new ParagraphFormat2Class(_store, _start, _length);

        public MsoLanguageID LanguageID
        {
            get => _store.FontAt(_start).LanguageID;
            set => _store.SetFont(_start, _length, f => f.LanguageID = value);
        }

        [IndexerName("Paragraphs")]
        public TextRange2 this[int Start = -1, int Length = -1] => Slice(_store.Paragraphs(_start, _length), Start, Length, Kind.Paragraphs);

        public TextRange2Runs Runs => new TextRange2Runs(this);

        public TextRange2 get_Runs(int Start = -1, int Length = -1) => Slice(_store.Runs(_start, _length), Start, Length, Kind.Runs);

        public TextRange2 Item(object Index)
        {
            var items = Items;
            int index = Convert.ToInt32(Index);
            if (index < 1 || index > items.Count)
                throw new COMException("No item " + Index + ".");
            return new TextRange2Class(_store, items[index - 1][0], items[index - 1][1]);
        }

        /// <summary>Items from the 1-based start, length of them (-1: all, or all from start), as one range that
        /// counts and enumerates them.</summary>
        private TextRange2 Slice(List<int[]> items, int start, int length, Kind kind)
        {
            if (start == -1)
                start = 1;
            if (length == -1)
                length = items.Count - start + 1;
            if (items.Count == 0)
                return new TextRange2Class(_store, _start, 0, kind);
            if (start < 1 || start > items.Count || length < 0)
                throw new COMException("The range has no item " + start + ".");
            var chosen = items.Skip(start - 1).Take(length).ToList();
            if (chosen.Count == 0)
                return new TextRange2Class(_store, items[start - 1][0], 0, kind);
            int from = chosen[0][0], to = chosen[chosen.Count - 1][0] + chosen[chosen.Count - 1][1];
            return new TextRange2Class(_store, from, to - from, kind);
        }

        public IEnumerator GetEnumerator()
        {
            return Items.Select(i => (TextRange2)new TextRange2Class(_store, i[0], i[1])).ToList().GetEnumerator();
        }
    }
}
