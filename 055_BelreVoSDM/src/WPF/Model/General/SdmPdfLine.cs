/*
 * Groups text extents into lines and answers position queries over those lines.
 * LoadFromTextExtents walks the extents in input order and starts a new line whenever an extent is
 * not on the same line as the first extent of the current line. It then sorts the lines by
 * descending Top, then by Left, sorts each line's extents left to right, and maps every extent id
 * to its final line index. The lookups and bounding-box queries all rely on that mapping and on
 * each line's Top, Bottom, Left and Right.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EvtaTra.Utilities;
using BelreVo.SDM.Lib.Models;

namespace BelreVo.SDM.WPF.Model.General
{
    public class SdmPdfLine : List<TextExtent>
    {
        public class SdmPdfLineSorter : IComparer<SdmPdfLine>
        {
            public int Compare(SdmPdfLine firstLine, SdmPdfLine secondLine)
            {
                // The comparison is negated, so a larger Top sorts first and ties fall back to
                // ascending Left; a line with Top 700 comes before one with Top 680.
                int result = -firstLine.Top.CompareTo(secondLine.Top);
                if (result == 0)
                {
                    result = firstLine.Left.CompareTo(secondLine.Left);
                }
                return result;
            }
        }

        /// <summary>
        /// This hides List.Add instead of overriding it, so only calls made through an SdmPdfLine
        /// reference update Top and Bottom. The collection initializer used in LoadFromTextExtents
        /// resolves to this method.
        /// </summary>
        public new void Add(TextExtent item)
        {
            var location = item.Location;
            // Top keeps the largest top and Bottom the smallest bottom of the extents added so
            // far, starting from the sentinels set in the constructor.
            if (location.Top > Top)
            {
                location = item.Location;
                Top = location.Top;
            }

            location = item.Location;
            if (location.Bottom < Bottom)
            {
                location = item.Location;
                Bottom = location.Bottom;
            }

            base.Add(item);
        }

        public double Top { get; private set; }

        public double Bottom { get; private set; }

        public double Left
        {
            get
            {
                if (Count == 0)
                {
                    return 0;
                }
                // Left and Right read the first and last extents, so they give the line's
                // horizontal span only after SortFromLeftToRight has run.
                return this.First().Location.Left;
            }
        }

        public double Right
        {
            get
            {
                if (Count == 0)
                {
                    return 0;
                }
                return this.Last().Location.Right;
            }
        }

        public SdmPdfLine()
        {
            // These sentinels make the first added extent replace both values; a line that stays
            // empty keeps them.
            Top = double.MinValue;
            Bottom = double.MaxValue;
        }

        public void SortFromLeftToRight()
        {
            Sort(new TextExtentComparer(true));
        }

        public Rect GetBoundingBox()
        {
            // An empty line returns a default Rect, so the sentinel Top and Bottom are never
            // converted.
            if (Count == 0)
            {
                return new Rect();
            }

            return new Rect(this.First().Location.Left, Top.ToInt(), this.Last().Location.Right, Bottom.ToInt());
        }
    }

    public class SdmPdfLineCollection : List<SdmPdfLine>
    {
        /// <summary>
        /// Maps each extent id to the index of its line after sorting. It is filled only by
        /// LoadFromTextExtents, and Dictionary.Add throws if the same id appears twice.
        /// </summary>
        private readonly Dictionary<long, int> _idLineIndexMapping = new Dictionary<long, int>();

        public void LoadFromTextExtents(IEnumerable<TextExtent> textExtents)
        {
            var creatingLine = new SdmPdfLine();
            TextExtent lastExt = null;
            foreach (var ext in textExtents)
            {
                // lastExt changes only when a new line starts, so each later extent is compared
                // with the first extent of its line, not with the extent just before it.
                if (creatingLine.Count == 0)
                {
                    creatingLine.Add(ext);
                    lastExt = ext;
                }
                else if (ext.IsInSameLine(lastExt))
                {
                    creatingLine.Add(ext);
                }
                else
                {
                    Add(creatingLine);
                    creatingLine = new SdmPdfLine { ext };
                    lastExt = ext;
                }
            }

            if (creatingLine.Count != 0)
            {
                Add(creatingLine);
            }

            // Sorting comes before the id mapping is filled, so the recorded indices match the
            // final positions of the lines.
            Sort(new SdmPdfLine.SdmPdfLineSorter()); //Sort Lines from top to bottom
            for (int i = 0; i < Count; i++)
            {
                var line = this[i];
                line.SortFromLeftToRight(); //Sort TextExtents from left to right

                foreach (TextExtent ext in line)
                {
                    _idLineIndexMapping.Add(ext.Id, i);
                }
            }
        }

        public SdmPdfLine GetLineOfTextExtent(TextExtent ext)
        {
            // An extent that is not in the mapping gets a new empty line rather than null.
            var result = new SdmPdfLine();
            if (_idLineIndexMapping.ContainsKey(ext.Id))
            {
                result = this[_idLineIndexMapping[ext.Id]];
            }

            return result;
        }

        public SdmPdfLine GetLineOfTextExtent(TextExtent ext, Direction direction, int skip)
        {
            var result = new SdmPdfLine();
            if (!_idLineIndexMapping.ContainsKey(ext.Id))
            {
                return new SdmPdfLine();
            }

            var lineIndex = _idLineIndexMapping[ext.Id];
            var resultIndex = direction == Direction.Previous ? lineIndex - Math.Abs(skip) : lineIndex + Math.Abs(skip);
            if (resultIndex >= 0 && resultIndex < Count)
            {
                result = this[resultIndex];
            }

            return result;
        }

        public Rect GetBoundingBoxBetweenTextExtents(TextExtent start, TextExtent end)
        {
            var startLine = GetLineOfTextExtent(start);
            var endLine = GetLineOfTextExtent(end);
            // This compares references. Two unknown extents each get their own fresh empty line,
            // so they do not match here; GetLinesBetween then returns null because neither line is
            // in the collection, and the result is an empty Rect.
            if (startLine == endLine)
            {
                // One line
                return new Rect(start.Location.Left, startLine.Top.ToInt(), end.Location.Right, startLine.Bottom.ToInt());
            }

            var linesBetween = GetLinesBetween(startLine, endLine);
            if (linesBetween == null)
            {
                return new Rect();
            }

            // The horizontal extent comes from the widest lines in the range, while the vertical
            // extent runs from the start line's Top to the end line's Bottom.
            return new Rect(GetBoundingBoxLeft(linesBetween), startLine.Top.ToInt(), GetBoundingBoxRight(linesBetween), endLine.Bottom.ToInt());
        }

        public List<SdmPdfLine> GetLinesBetween(SdmPdfLine startLine, SdmPdfLine endLine)
        {
            if (!Contains(startLine))
            {
                Logger.LogWarning("Start line not in the collection.");
                return null;
            }

            if (!Contains(endLine))
            {
                Logger.LogWarning("End line not in the collection.");
                return null;
            }

            var startIndex = Math.Min(IndexOf(startLine), IndexOf(endLine));
            var endIndex = Math.Max(IndexOf(startLine), IndexOf(endLine));
            var result = new List<SdmPdfLine>();
            for (int i = startIndex; i <= endIndex; i++)
            {
                var line = this[i];
                // Only lines whose horizontal span overlaps the start line's span are kept, and
                // the start and end lines are always kept. If the start line spans 100 to 300, a
                // line spanning 350 to 500 is dropped.
                if (!(line.Left > startLine.Right || line.Right < startLine.Left) || line == startLine || line == endLine)
                {
                    result.Add(line);
                }
            }

            return result;
        }

        private static int GetBoundingBoxLeft(IEnumerable<SdmPdfLine> lines)
        {
            // The start and end lines are always part of the input, so the int.MaxValue starting
            // value is always replaced; the comparison uses the double value and the stored result
            // is converted with ToInt.
            var min = int.MaxValue;
            foreach (var line in lines)
            {
                if (line.Left < min)
                {
                    min = line.Left.ToInt();
                }
            }

            return min;
        }

        private static int GetBoundingBoxRight(IEnumerable<SdmPdfLine> lines)
        {
            var max = int.MinValue;
            foreach (var line in lines)
            {
                if (line.Right > max)
                {
                    max = line.Right.ToInt();
                }
            }
            return max;
        }
    }
}
