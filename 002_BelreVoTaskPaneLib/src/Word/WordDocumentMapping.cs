using System;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Office.Interop.Word;
using BelreVo.Utilities.Office.Word;

namespace BelreVo.TaskPane.Lib.Word
{
    /// <summary>
    /// Represents translation between the doc Range space and the plain-text body space
    /// </summary>
    /// <remarks>
    /// The plain-text/body uses a sentinelish character (valid chars stop at 0x19) to mark paragraphs
    /// Output from document to text loses track of these, so we create a map between the document
    /// indices and the text indices so we can find the appropriate document range when needed
    /// </remarks>
    public class WordDocumentMapping
    {
        /// <summary>
        /// Keys are offsets of each segment in the body text; values are the matching document
        /// ranges.
        /// </summary>
        private readonly IDictionary<int, WordRange> _docIndexByTextPosition;
        private readonly List<int> _textPositions;

        /// <summary>
        /// The reverse map: keys are document start positions, values are the segment's span in the
        /// body text.
        /// </summary>
        private readonly IDictionary<int, WordRange> _textPositionByDocIndex;
        private readonly List<int> _docIndices;

        private readonly StringBuilder _bodyOfText;
        private string _checkSum;

        public string BodyOfText
        {
            get
            {
                if (_bodyOfText == null)
                    return null;
                return _bodyOfText.ToString();
            }
        }

        /// <summary>
        /// The checksum of the document this mapping was built from
        /// </summary>
        public string CheckSum
        {
            get
            {
                return _checkSum ?? "";
            }
        }

        public static WordDocumentMapping Create(Document document)
        {
            var result = new WordDocumentMapping();
            result.Init(document);
            return result;
        }

        /// <summary>
        /// Initializes an unpopulated instance of the class, where init has to be called later.
        /// </summary>
        protected WordDocumentMapping()
        {
            _docIndexByTextPosition = new Dictionary<int, WordRange>();
            _textPositions = new List<int>();

            _textPositionByDocIndex = new Dictionary<int, WordRange>();
            _docIndices = new List<int>();

            _bodyOfText = new StringBuilder();
        }

        private void AddRange(Document document, int start, int end)
        {
            string text = document.Range(start, end).Text;
            if (text == null) return;

            // Leading whitespace is trimmed here, which is why the start is advanced below to the
            // first character that matches.
            string strippedText = text.Trim();
            if (strippedText.Length == 0) return;

            // Replace known bad chars with our sentinel value
            strippedText = Regex.Replace(strippedText, @"[\x00-\x19]", "\x1e");

            // For example, a range starting at 10 whose text begins with two spaces moves start to
            // 12, where the first kept character sits.
            while (start < end)
            {
                string portion = document.Range(start, start + 1).Text;
                if (portion != null && strippedText.StartsWith(portion, StringComparison.Ordinal))
                    break;

                start++;
            }

            if (start >= end) return;

            // The range length equals the cleaned text's length, so it assumes one document
            // position per character.
            var posRange = new WordRange(start, start + strippedText.Length);
            int textIndex = _bodyOfText.Length;
            // Each segment is followed by one sentinel, so a segment's offset equals the body
            // length before it is appended.
            _bodyOfText.Append(strippedText + "\x1e");
            _docIndexByTextPosition.Add(textIndex, posRange);
        }

        /// <summary>
        /// Initializes the doc/text mapping.  This walks through the document paragraph by paragraph, doing some basic
        /// normalization (stripping flat whitespace) as well as collecting any fields and line-feed indices within
        /// each paragraph by mapping the start and end of the field result, and index of the line-feed to the 
        /// appropriate doc index
        /// </summary>
        protected void Init(Document document)
        {
            // clear the current object if reusing it
            _bodyOfText.Clear();
            _docIndexByTextPosition.Clear();
            _textPositions.Clear();
            _textPositionByDocIndex.Clear();
            _docIndices.Clear();
            var paragraphIndices = new List<int>();
            var paraResults = new Dictionary<int, int>();
            var paraResultEnds = new Dictionary<int, int>();

            foreach (Paragraph paragraph in document.Content.Paragraphs)
            {
                Range paraRange = paragraph.Range;
                int paraStart = paraRange.Start;
                int paraEnd = paraRange.End;

                paragraphIndices.Clear();
                paraResults.Clear();
                paraResultEnds.Clear();

                if (paraRange.Fields.Count > 0)
                {
                    foreach (Field paraField in paraRange.Fields)
                    {
                        int fieldStart = paraField.Code.Start;
                        int fieldDataEnd = paraField.Result.End;
                        // Only fields lying wholly inside this paragraph are used; they are keyed
                        // by the field code's start.
                        if (fieldStart >= paraStart && paraStart < fieldDataEnd &&
                            fieldDataEnd <= paraEnd && paraEnd > fieldStart)
                        {
                            paraResults[fieldStart] = paraField.Result.Start;
                            paraResultEnds[fieldStart] = fieldDataEnd;
                        }
                    }
                }

                if (paraResults.Count > 0)
                {
                    paragraphIndices = new List<int>(paraResultEnds.Keys);
                    paragraphIndices.Sort();

                    int start = paraStart;
                    foreach (int fieldStart in paragraphIndices)
                    {
                        int fieldEnd = paraResultEnds[fieldStart];
                        // A field ending before the current cursor lies inside an earlier field
                        // and is skipped.
                        if (fieldEnd < start)
                        {
                            continue;
                        }
                        if (start < fieldStart)
                        {
                            AddRange(document, start, fieldStart);
                        }
                        // The field's result text is mapped, not its code, so the body shows what
                        // the reader sees.
                        AddRange(document, paraResults[fieldStart], fieldEnd);
                        start = fieldEnd + 1;
                    }

                    if (start < paraEnd)
                    {
                        // The trailing text after the last field is added; it is taken from the
                        // cursor, so a nested last field does not repeat the outer field's tail.
                        AddRange(document, start, paraEnd);
                    }
                }
                else
                {
                    AddRange(document, paraStart, paraEnd);
                }
            }

            // Keys come out in insertion order, which is ascending because segments are appended
            // in document order.
            _textPositions.AddRange(_docIndexByTextPosition.Keys);

            bool reachedMax = false;
            int oldIndex = -1;
            var iter = _textPositions.GetEnumerator();

            while (!reachedMax)
            {
                int currentIndex;
                if (iter.MoveNext())
                {
                    currentIndex = iter.Current;
                }
                else
                {
                    // The final segment ends at the body length, closing its span after the loop
                    // runs out of keys.
                    currentIndex = _bodyOfText.Length;
                    reachedMax = true;
                }

                if (oldIndex >= 0)
                {
                    WordRange posRange = _docIndexByTextPosition[oldIndex];
                    var range = new WordRange(oldIndex, currentIndex);
                    // Each body span runs from one segment's offset up to the next, so it includes
                    // the trailing sentinel.
                    _textPositionByDocIndex.Add(posRange.Start, range);
                }

                if (!reachedMax)
                    oldIndex = currentIndex;
            }

            _docIndices.AddRange(_textPositionByDocIndex.Keys);

            _checkSum = WordDocumentChecksum.Calc(document);
        }

        private int BinarySearchForLocation(IDictionary<int, WordRange> mapping, List<int> mappingKeys, int location)
        {
            if (mapping == null || mapping.Count <= 0 || mappingKeys == null || mappingKeys.Count <= 0)
                return -1;

            WordRange range;
            int index;

            // if we're using a "mapped" string and the translated index in the mapped string doesn't have a 
            // beginning mapping, we need to find the closest mapping to that location, and then use the offset 
            // from the original mapping to find the appropriate location.
            if (!mapping.ContainsKey(location))
            {
                int lower = 0;
                int upper = mappingKeys.Count - 1;
                int key;
                while (true)
                {
                    // Keys are searched for the segment whose span holds the location; the result
                    // is an offset into that segment.
                    int index2 = lower;
                    if (lower != upper)
                        index2 += (upper - lower)/2;
                    key = mappingKeys[index2];

                    range = mapping[key];
                    int rangeUpper = key + range.Length;

                    // With key 40 and length 12, location 45 falls in the segment and gives offset
                    // 5.
                    if (key <= location && location < rangeUpper)
                    {
                        index = key;
                        break;
                    }

                    if (location > key)
                        lower = index2 + 1;
                    else
                        upper = index2 - 1;

                    if (lower > upper)
                        return -1;
                }

                // The matched key is turned into an offset from the segment start.
                index = location - index;

            }
            else
            {
                range = mapping[location];
                index = 0;
            }

            if (index < 0)
                return -1;

            int docLocation = range.Start + index;
            // Returns -1 when the offset runs past the end of the mapped range.
            if (range.End < docLocation)
                return -1;

            return docLocation;
        }

        /// <summary>
        /// Returns the raw doc index associated with a "mapped" string index (using the body of text)
        /// </summary>
        /// <param name="location">The "mapped" doc body index</param>
        /// <returns>The associated doc index</returns>
        public int GetRangeStartAtTextPos(int location)
        {
            return BinarySearchForLocation(_docIndexByTextPosition, _textPositions, location);
        }

        public int GetTextStartAtRangePos(int location)
        {
            return BinarySearchForLocation(_textPositionByDocIndex, _docIndices, location);
        }

    }
}
