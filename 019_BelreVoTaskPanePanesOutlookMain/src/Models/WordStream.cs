using System.Collections.Generic;

namespace BelreVo.TaskPane.Panes.OutlookMain.Models
{
    /// <summary>
    /// Text range
    /// </summary>
    public class TextRange
    {
        public int Index { get; set; }
        public int Length { get; set; }
        public string Contents { get; set; }
    }

    /// <summary>
    ///  Contains an Index and Length field that identify the range of text that comprises a word.
    /// </summary>
    public class WordStream
    {
        private readonly IList<TextRange> _entries;

        /// <summary>
        /// Array of entries that each contain an Index and Length field that identify the range of text that comprises a word.
        /// </summary>
        public IList<TextRange> Entries
        {
            get
            {
                return _entries;
            }
        }
        /// <summary>
        /// Array of entries that comprises a word.
        /// </summary>
        public IList<TextRange> EntriesWithOnlyWords
        {
            get
            {
                IList<TextRange> withOnlyWords = new List<TextRange>();
                foreach (TextRange range in _entries)
                {
                    // Zero-length entries stand for spacing rather than words and are dropped; a
                    // new list is built on every read.
                    if(range.Length > 0)
                    {
                        withOnlyWords.Add(range);
                    }
                }
                return withOnlyWords;
            }
        }

        /// <summary>
        /// Returns true if this word stream has words; otherwise, false
        /// If false, this word stream only had spaces or had no words in it.
        /// </summary>
        public bool ContainsWords
        {
            get
            {
                // A stream with no entries, or only zero-length ones, reports no words.
                foreach(TextRange range in Entries)
                {
                    if(range.Length > 0)
                    {
                        return true;
                    }
                }
                return false;
            }
        }

        /// <summary>
        /// Returns the number of entries in this word stream
        /// </summary>
        public int WordCount
        {
            get
            {
                // Counts every entry, including zero-length ones, so this can exceed the number of
                // entries that hold words.
                int wordCount = 0;
                foreach(TextRange range in Entries)
                {
                    ++wordCount;
                }

                return wordCount;
            }
        }

        /// <summary>
        /// Constructor for a word stream
        /// </summary>
        /// <param name="entries">Text ranges of the stream</param>
        public WordStream(IList<TextRange> entries)
        {
            // The list is stored as given, not copied, so later changes by the caller show
            // through, and a null list makes the properties throw.
            _entries = entries;
        }
    }
}
