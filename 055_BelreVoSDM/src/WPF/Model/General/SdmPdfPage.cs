/*
 * Turns one PDF page into characters, words and lines, and uses them to answer selection, hit-test
 * and table-cell queries. The constructor runs three steps in a fixed order. Characters are read
 * from the document first, then grouped into words at whitespace, then grouped into lines; each
 * step reads what the one before it built. Table cells are parsed lazily the first time a table
 * query needs them, through the table extractor passed in. The word list, fonts and page
 * dimensions can be written out as XML, and the XmlRoot and XmlElement attributes shape that
 * output.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using System.Xml.Serialization;
using EvtaTra.Utilities;
using DMUtilities;
using BelreVo.SDM.Lib.Models;
using BelreVo.SDM.Lib.Utilities;
using BelreVo.SDM.WPF.Model.Interface;
using PdfiumViewer;
using SDMUtilities.Utilities;
using PerformanceLogger = SDMUtilities.Utilities.PerformanceLogger;
using Point = System.Drawing.Point;
using Rect = BelreVo.SDM.Lib.Models.Rect;
#pragma warning disable 652
#pragma warning disable 1591

namespace BelreVo.SDM.WPF.Model.General
{
    [XmlType(AnonymousType = true)]
    [XmlRoot("FDSINDEX", Namespace = "", IsNullable = false)]
    public class SdmPdfPage
    {
        /// <summary>
        /// One unit of padding is added on every side of each word and character-range box, so
        /// words are stored and compared by their padded rectangles.
        /// </summary>
        private static readonly Thickness DefaultBoundingBoxPadding = new Thickness(1);

        private readonly int _pageNumber;
        private readonly IPdfTableInfoExtractor _tableExtractor;
        /// <summary>
        /// The number of characters that produced a location, which is also the length of
        /// _characters; word parsing iterates up to this value.
        /// </summary>
        private int _characterCount;
        /// <summary>
        /// Stays null until ParseTableInfo first runs; table queries use the null state as the "not
        /// parsed yet" flag.
        /// </summary>
        private Dictionary<TableElementInfo, long> _tableCellSignatureTextExtentIdMapping;
        private SdmPdfPageDimensionInfoCollection _pageDimensionInfo;

        private readonly List<SdmPdfCharacter> _characters = new List<SdmPdfCharacter>();
        private readonly SdmPdfLineCollection _lines = new SdmPdfLineCollection();
        /// <summary>
        /// Words are keyed by their padded box, so a second word with exactly the same box is
        /// dropped and never reaches the line list or the page content.
        /// </summary>
        private readonly Dictionary<Rect, TextExtent> _locationWordsMapping = new Dictionary<Rect, TextExtent>();
        /// <summary>
        /// Table cell extents are keyed by bounding box, and a cell with an empty or already used
        /// box is left out of this map.
        /// </summary>
        private readonly Dictionary<Rect, TextExtent> _locationTableWordsMapping = new Dictionary<Rect, TextExtent>();
        private SdmPdfPageContent _pageContent = new SdmPdfPageContent();

        [XmlElement("WORD")]
        public SdmPdfPageContent PageContent
        {
            get { return _pageContent; }
            set { _pageContent = value; }
        }

        /// <summary>
        /// Parses the page as soon as the object is built, so every word and line query can be used
        /// right after construction.
        /// </summary>
        public SdmPdfPage(IPdfDocument pdfDocument, int pageNumber, IPdfTableInfoExtractor extractor)
        {
            _pageNumber = pageNumber;
            _tableExtractor = extractor;
            ParseRawPage(pdfDocument);
        }

        /// <summary>
        /// Parameterless constructor for XmlSerializer; it parses nothing and leaves the page
        /// dimension info unset.
        /// </summary>
        public SdmPdfPage()
        {
        }

        /// <summary>
        /// Merges the locations of characters offset through offset+length-1 into one box. A length
        /// of 0 or 1 yields only the character at offset; an offset outside the character list
        /// throws from the list indexer.
        /// </summary>
        public Rect GetCharacterBounds(int offset, int length)
        {
            Rect bounds = _characters[offset].Location;
            for (int i = offset + 1; i < offset + length; i++)
            {
                bounds = bounds.MergeWith(_characters[i].Location);
            }
            return bounds.AddPadding(DefaultBoundingBoxPadding);
        }

        public SdmPdfLine GetLineOfTextExtent(TextExtent ext)
        {
            return _lines.GetLineOfTextExtent(ext);
        }

        public SdmPdfLine GetLineOfTextExtent(TextExtent ext, Direction direction, int skip)
        {
            return _lines.GetLineOfTextExtent(ext, direction, skip);
        }

        public IList<TextExtent> GetTextExtentsFromPoint(Point point)
        {
            return GetTextExtentsFromPoint(UIExtensions.ToWpfPoint(point));
        }

        /// <summary>
        /// Scans every word box linearly and converts the point to integers first. Overlapping word
        /// boxes can all match, so the result may hold several extents or none.
        /// </summary>
        public IList<TextExtent> GetTextExtentsFromPoint(System.Windows.Point point)
        {
            var result = new List<TextExtent>();
            foreach (Rect rect in _locationWordsMapping.Keys)
            {
                if (rect.Contains(GlobalExtensions.ToInt(point.X), GlobalExtensions.ToInt(point.Y)))
                {
                    result.Add(_locationWordsMapping[rect]);
                }
            }
            return result;
        }

        /// <summary>
        /// Builds one highlight rectangle per selected line. Lines strictly between the start and
        /// end lines are taken whole. On the start line, words ending left of startX are skipped.
        /// On the end line, the first word whose Right reaches endX ends the run; it is included
        /// only if its Left is not past endX.
        /// </summary>
        private IEnumerable<Rect> CreateSelectionRects(List<SdmPdfLine> sortedLinesInSelection, Point start, Point end)
        {
            var rects = new List<Rect>();
            int startX = start.X;
            int endX = end.X;
            for (int i = 0; i < sortedLinesInSelection.Count; i++)
            {
                SdmPdfLine line = sortedLinesInSelection[i];
                bool isStartLine = start.Y <= line.Top && start.Y >= line.Bottom;
                bool isEndLine = end.Y <= line.Top && end.Y >= line.Bottom;
                // When both points fall on the same line, the X values are ordered so that
                // dragging right-to-left still selects. For example, start.X 40 and end.X 10
                // become startX 10 and endX 40.
                if (isStartLine && isEndLine)
                {
                    startX = Math.Min(start.X, end.X);
                    endX = Math.Max(start.X, end.X);
                }

                if (!isStartLine && !isEndLine)
                {
                    rects.Add(line.GetBoundingBox());
                    continue;
                }

                TextExtent merged = TextExtent.Null;
                foreach (TextExtent word in line)
                {
                    if (isStartLine)
                    {
                        if (startX > word.Location.Right)
                        {
                            continue;
                        }
                        // This clears only the local flag. Once the first word at or past startX
                        // is found, the rest of the line is taken without further start checks.
                        isStartLine = false;
                    }

                    bool isLastWord = false;
                    if (isEndLine && word.Location.Right >= endX)
                    {
                        if (word.Location.Left > endX)
                        {
                            break;
                        }
                        isLastWord = true;
                    }

                    merged = merged.Empty ? word : merged.MergeWith(word);
                    if (isLastWord)
                    {
                        break;
                    }
                }
                rects.Add(merged.Location.BoundingBox);
            }
            return rects;
        }

        /// <summary>
        /// Selection runs in three passes. First, every word whose line-height box is in range
        /// becomes a candidate. Next, the selection rectangle grows across the candidates' line
        /// boxes. Last, the marked candidates supply the text, the sorted lines and the per-line
        /// highlight rects.
        /// </summary>
        public SelectionParseResult GetTextSelection(Point start, Point end)
        {
            PdfUtilities.SortByTopMost(ref start, ref end);
            var selectedLines = new HashSet<SdmPdfLine>();
            var selectedWords = new List<TextExtent>();

            // Each word's box is stretched vertically to its line's box before the range test, so
            // a word shorter than its line is still hit anywhere within the line's height.
            List<CandidateTextExtent> candidates = _locationWordsMapping.Values
                .Select(textExtent =>
                {
                    SdmPdfLine line = GetLineOfTextExtent(textExtent);
                    Rect lineRect = line.GetBoundingBox();
                    Rect expandedRect = textExtent.GetVerticallyExpandedRect(lineRect);
                    if (!IsInRange(start, end, expandedRect))
                    {
                        return null;
                    }
                    return new CandidateTextExtent(textExtent, lineRect, line);
                })
                .Where(candidate => candidate != null)
                .ToList();

            var selectionRect = new Rect(start, end);
            // This call marks candidates through their IsSelected flag, and the loop below reads
            // those marks, so the call has to come first.
            Rect boundingRect = GetBoundingRectForIntersects(candidates, selectionRect);

            foreach (CandidateTextExtent candidate in candidates.Where(candidate => candidate.IsSelected))
            {
                selectedLines.Add(candidate.Line);
                selectedWords.Add(candidate.Word);
            }

            // Words are joined with single spaces in the order the word map yields them, not in
            // the sorted line order.
            string text = string.Join(" ", selectedWords.Select(word => word.Text));
            List<SdmPdfLine> sortedLines = selectedLines.ToList();
            sortedLines.Sort(new SdmPdfLine.SdmPdfLineSorter());
            List<PageRect> selectionRects = CreateSelectionRects(sortedLines, start, end)
                .Select(rect => new PageRect(rect, _pageNumber))
                .ToList();

            return new SelectionParseResult(sortedLines, text, selectionRect, boundingRect, selectedWords, selectionRects);
        }

        /// <summary>
        /// Grows the rectangle until nothing changes. Each unselected candidate whose line box
        /// touches the current rectangle is marked and its line box merged in. A merge can bring
        /// more lines into contact, so the pass repeats until a full pass adds nothing.
        /// </summary>
        private Rect GetBoundingRectForIntersects(List<CandidateTextExtent> wordsInSelectionRange, Rect intersectRect)
        {
            Rect current = intersectRect;
            Rect previous;
            do
            {
                previous = current;
                foreach (CandidateTextExtent word in wordsInSelectionRange.Where(word => !word.IsSelected))
                {
                    if (word.LineRect.IntersectsWith(current))
                    {
                        word.IsSelected = true;
                        current = current.MergeWith(word.LineRect);
                    }
                }
            } while (current != previous);
            return current;
        }

        /// <summary>
        /// The test assumes Y grows upward with start as the upper point. It needs vertical overlap
        /// between [end.Y, start.Y] and [rect.Bottom, rect.Top], then horizontal limits on the
        /// boundary lines only. Example: rect Left 10, Right 20, Bottom 100, Top 110, with start
        /// (25,105) and end (5,105). That is a single line, so startX is 5 and endX is 25, and both
        /// X checks pass, so the word is in range.
        /// </summary>
        private bool IsInRange(Point start, Point end, Rect rect)
        {
            if (start.Y < rect.Bottom)
            {
                return false;
            }
            if (end.Y > rect.Top)
            {
                return false;
            }

            bool startsInRect = start.Y <= rect.Top;
            bool endsInRect = end.Y >= rect.Bottom;
            bool isSingleLine = startsInRect && endsInRect;
            int startX = isSingleLine ? Math.Min(start.X, end.X) : start.X;
            int endX = isSingleLine ? Math.Max(start.X, end.X) : end.X;

            // On the line where the selection starts, a word ending at or before startX lies
            // wholly to the left of the start, so it is excluded.
            if (startsInRect && startX >= rect.Right)
            {
                return false;
            }
            if (endsInRect && endX <= rect.Left)
            {
                return false;
            }
            return true;
        }

        public IList<TextExtent> GetProcessedTextExtents()
        {
            return _locationWordsMapping.Values.ToList();
        }

        /// <summary>
        /// Triggers the lazy table parse, so the first call can be slow.
        /// </summary>
        public IList<TextExtent> GetProcessedTableTextExtents()
        {
            ParseTableInfoIfNecessary();
            return _locationTableWordsMapping.Values.ToList();
        }

        public string GetContentXml()
        {
            return XmlHelper.ToXmlString(this);
        }

        public string GetPageDimensionXml()
        {
            return _pageDimensionInfo.ToFormattedXmlString();
        }

        /// <summary>
        /// Finds the cell's extent id by signature, then searches the table extents for that id. A
        /// cell with an empty or duplicate box has an id but no entry in the table map, so it also
        /// comes back as TextExtent.Null.
        /// </summary>
        public TextExtent GetTextExtentFromTableCellSignature(TableElementInfo signature)
        {
            ParseTableInfoIfNecessary();
            if (_tableCellSignatureTextExtentIdMapping == null)
            {
                Logger.LogError("_tableCellSignatureTextExtentIdMapping is still null.", null);
                return TextExtent.Null;
            }

            if (!_tableCellSignatureTextExtentIdMapping.ContainsKey(signature))
            {
                return TextExtent.Null;
            }

            long blockId = _tableCellSignatureTextExtentIdMapping[signature];
            foreach (TextExtent ext in GetProcessedTableTextExtents().Where(ext => ext.Id == blockId))
            {
                return ext;
            }
            return TextExtent.Null;
        }

        /// <summary>
        /// Closes the word held in the buffer at a whitespace character or at the end of the page.
        /// The word's characters are the buffer length positions just before characterIndex. For
        /// "ab c" at the space (index 2), that gives start 0, end 2 and the font of character 1.
        /// </summary>
        private void ParseWordBreaker(StringBuilder currentStringBuffer, ref bool isInWord, int characterIndex, Rect currentBoundingBox)
        {
            if (currentStringBuffer.Length == 0 || characterIndex == 0)
            {
                return;
            }

            try
            {
                Rect paddedBox = currentBoundingBox.AddPadding(DefaultBoundingBoxPadding);
                var word = new TextExtent(currentStringBuffer.ToString(), new PageRect(paddedBox, _pageNumber), 0);
                // Word indices are the position the word will take in PageContent.Words, and each
                // word links to the next slot.
                int wordIndex = PageContent.Words.Count;
                int nextWordIndex = PageContent.Words.Count + 1;
                int startCharacterIndex = characterIndex - currentStringBuffer.Length;
                int endCharacterIndex = characterIndex;
                int fontId = _characters[endCharacterIndex - 1].FontId;
                if (!_locationWordsMapping.ContainsKey(paddedBox))
                {
                    _locationWordsMapping.Add(paddedBox, word);
                    PageContent.Words.Add(new SdmPdfWord(_pageNumber, 0, wordIndex, nextWordIndex, startCharacterIndex, endCharacterIndex, fontId, word.Text, paddedBox));
                }
            }
            catch (Exception ex)
            {
                Logger.LogError("Failed to parse and add word text extent", ex);
            }

            // The buffer is cleared and the word state reset even when adding the word failed, so
            // one bad word does not run into the next.
            currentStringBuffer.Clear();
            isInWord = false;
        }

        /// <summary>
        /// The first non-whitespace character after a break starts a new box. Later characters
        /// extend that box by merging their locations.
        /// </summary>
        private void HandleNormalCharacter(StringBuilder currentStringBuffer, ref bool isInWord, int characterIndex, ref Rect currentBoundingBox)
        {
            if (isInWord)
            {
                currentBoundingBox = currentBoundingBox.MergeWith(_characters[characterIndex].Location);
                currentStringBuffer.Append(_characters[characterIndex].Character);
                return;
            }

            isInWord = true;
            currentStringBuffer.Append(_characters[characterIndex].Character);
            currentBoundingBox = _characters[characterIndex].Location;
        }

        /// <summary>
        /// Reads each character's bounds, rounds them away from zero to integers, and records the
        /// character with a font id derived from its rounded size. A character whose bounds throw
        /// is skipped, so positions in _characters do not match the document's character indices
        /// after a skip.
        /// </summary>
        private void ParseCharactersInfoForPage(IPdfDocument pdfDocument)
        {
            IList<PdfCharacterInformation> characterInfos = pdfDocument.GetCharacterInformation(_pageNumber);
            int count = characterInfos.Count;
            int skipped = 0;
            bool fontSizeFailureLogged = false;
            Rect pageBoundingBox = Rect.MergeInitializer;

            using (new PerformanceLogger($"Parsing character info for page {_pageNumber} with {count} characters on the page"))
            {
                for (int i = 0; i < count; i++)
                {
                    Rect location;
                    try
                    {
                        RectangleF bounds = characterInfos[i].Bounds;
                        location = new Rect(
                            (int)Math.Round(bounds.Left, MidpointRounding.AwayFromZero),
                            (int)Math.Round(bounds.Bottom, MidpointRounding.AwayFromZero),
                            (int)Math.Round(bounds.Right, MidpointRounding.AwayFromZero),
                            (int)Math.Round(bounds.Top, MidpointRounding.AwayFromZero));
                    }
                    catch (Exception)
                    {
                        skipped++;
                        continue;
                    }

                    // The page bounding box is the union of all character boxes that parsed.
                    pageBoundingBox = pageBoundingBox.MergeWith(location);

                    string character = characterInfos[i].Character.ToString();
                    // A null/empty or U+FFFE character is stored as a space, which makes it a word
                    // break in ParseWordsInPage.
                    if (string.IsNullOrEmpty(character) || characterInfos[i].Character == '\uFFFE')
                    {
                        character = " ";
                    }

                    // If the font size cannot be read, the size stays 0 and the failure is logged
                    // once per page.
                    int fontSize = 0;
                    try
                    {
                        fontSize = (int)Math.Round(characterInfos[i].FontSize);
                    }
                    catch
                    {
                        if (!fontSizeFailureLogged)
                        {
                            Logger.LogDebug($"GetFontSize failed at index {i} on page {_pageNumber}", null, 3);
                            fontSizeFailureLogged = true;
                        }
                    }

                    int fontId = SdmPdfFont.GetFontId("", fontSize);
                    _characters.Add(new SdmPdfCharacter(character[0], location, i, fontId));
                }

                // Takes the fonts gathered by the GetFontId calls above, so it must run after the
                // character loop.
                PageContent.Fonts = SdmPdfFont.GetFontListAndClearCache();
                _characterCount = count - skipped;

                if (skipped > 0)
                {
                    Logger.LogError("Skipped character in document: " + _tableExtractor.DocumentPath, null);
                }

                float pageHeight = _tableExtractor.PageHeight(_pageNumber);
                float pageWidth = _tableExtractor.PageWidth(_pageNumber);

                // With no usable characters, the bounding box falls back to the whole page as
                // reported by the table extractor.
                if (_characterCount <= 0)
                {
                    pageBoundingBox = new Rect(0, GlobalExtensions.ToInt(pageHeight), GlobalExtensions.ToInt(pageWidth), 0);
                }

                // If content reaches above the reported page height, the width and height are
                // treated as swapped before the dimensions are stored.
                if (pageHeight < pageBoundingBox.Top)
                {
                    float swap = pageWidth;
                    pageWidth = pageHeight;
                    pageHeight = swap;
                }

                var pageRect = new SdmPdfRect(pageHeight, pageWidth);
                var boundingBoxRect = new SdmPdfRect(pageBoundingBox);
                _pageDimensionInfo = new SdmPdfPageDimensionInfoCollection(
                    new SdmPdfPageDimensionInfo(pageRect, "PGDIM", _pageNumber),
                    new SdmPdfPageDimensionInfo(boundingBoxRect, "BBOX", _pageNumber));
            }
        }

        /// <summary>
        /// Walks the characters once, splitting at whitespace. The final ParseWordBreaker call at
        /// _characterCount flushes a last word that has no trailing space.
        /// </summary>
        private void ParseWordsInPage()
        {
            bool isInWord = false;
            var buffer = new StringBuilder();
            Rect boundingBox = default(Rect);
            for (int i = 0; i < _characterCount; i++)
            {
                if (char.IsWhiteSpace(_characters[i].Character))
                {
                    ParseWordBreaker(buffer, ref isInWord, i, boundingBox);
                }
                else
                {
                    HandleNormalCharacter(buffer, ref isInWord, i, ref boundingBox);
                }
            }
            ParseWordBreaker(buffer, ref isInWord, _characterCount, boundingBox);
        }

        /// <summary>
        /// The order matters: word parsing reads _characters and _characterCount, and line parsing
        /// reads the word map.
        /// </summary>
        private void ParseRawPage(IPdfDocument pdfDocument)
        {
            using (AppEnvironment.Instance.ShowAsyncProgressBar())
            {
                ParseCharactersInfoForPage(pdfDocument);
                ParseWordsInPage();
                ParseLines();
            }
        }

        private void ParseLines()
        {
            _lines.LoadFromTextExtents(_locationWordsMapping.Values);
        }

        public void ParseTableInfoIfNecessary()
        {
            if (_tableCellSignatureTextExtentIdMapping == null)
            {
                ParseTableInfo();
            }

            if (_tableCellSignatureTextExtentIdMapping == null)
            {
                Logger.LogWarning("Failed to parse table info. The following operation may not behave correctly.");
            }
        }

        /// <summary>
        /// The mapping is assigned before any parsing, so after the first attempt it is never null
        /// and a failed parse is not retried. Any exception inside the try, including a duplicate
        /// signature under the custom comparer, is logged and stops the rest of the tables, leaving
        /// the mapping partly filled.
        /// </summary>
        private void ParseTableInfo()
        {
            using (new PerformanceLogger("Parse table info for page"))
            {
                _tableCellSignatureTextExtentIdMapping = new Dictionary<TableElementInfo, long>(new TableTextExtentIDEqualityComparer());
                int tableCount = _tableExtractor.TableCountInPage(_pageNumber);
                try
                {
                    for (int tableIndex = 0; tableIndex < tableCount; tableIndex++)
                    {
                        string tableXml = _tableExtractor.GetPdfTableInXmlString(_pageNumber, tableIndex);
                        if (string.IsNullOrEmpty(tableXml))
                        {
                            continue;
                        }

                        int rotation = 0;
                        var sanitizingStream = new XmlSanitizingStream(tableXml);
                        var table = SerializerFactory.GetSerializer(typeof(PdfTable)).Deserialize(sanitizingStream) as PdfTable;
                        if (table == null)
                        {
                            continue;
                        }

                        int rowCount = table.RowCount;
                        int columnCount = table.Columncount;
                        if (rowCount == 0 || columnCount == 0)
                        {
                            continue;
                        }

                        // Rows are read from Items indices 1 through rowCount, and the signature
                        // stores a zero-based row index (rowIndex - 1).
                        for (int rowIndex = 1; rowIndex <= rowCount; rowIndex++)
                        {
                            var row = table.Items[rowIndex] as PdfTableTR;
                            if (row == null || row.TD == null)
                            {
                                continue;
                            }

                            int cellCount = row.TD.Length;
                            for (int columnIndex = 0; columnIndex < cellCount; columnIndex++)
                            {
                                PdfTableTRTD cell = row.TD[columnIndex];
                                if (cell == null)
                                {
                                    continue;
                                }

                                var signature = new TableElementInfo(_pageNumber, tableIndex, rowIndex - 1, columnIndex);
                                var cellExtent = new TextExtent(cell, rotation, _pageNumber, -1, -1)
                                {
                                    TableRotation = rotation,
                                    TableIndex = signature.TableIndex,
                                    TableRowIndex = signature.TableRowIndex,
                                    TableColumnIndex = signature.TableColumnIndex,
                                    TableRowCount = rowCount,
                                    TableColumnCount = columnCount
                                };
                                _tableCellSignatureTextExtentIdMapping.Add(signature, cellExtent.Id);

                                if (!cellExtent.Location.BoundingBox.Empty && !_locationTableWordsMapping.ContainsKey(cellExtent.Location.BoundingBox))
                                {
                                    _locationTableWordsMapping.Add(cellExtent.Location.BoundingBox, cellExtent);
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogError(ex);
                }
            }
        }

        public IList<Rect> GetAllWordsRects()
        {
            var rects = new List<Rect>();
            foreach (TextExtent word in _locationWordsMapping.Values)
            {
                rects.Add(word.Location.BoundingBox);
            }
            return rects;
        }

        public IList<Rect> GetAllLinesRects()
        {
            var rects = new List<Rect>();
            foreach (SdmPdfLine line in _lines)
            {
                rects.Add(line.GetBoundingBox());
            }
            return rects;
        }

        /// <summary>
        /// Writes the content and dimension XML under names stamped to the second. FileMode.Create
        /// overwrites a file of the same name, so two calls in the same second share names.
        /// </summary>
        public void OutputXmlFiles(string path = "c:\\SandBox")
        {
            string timestamp = DateTime.Now.ToString("MM-dd-yy hh-mm-ss");
            string contentPath = Path.Combine(path, "page_content " + timestamp + ".xml");
            string dimensionPath = Path.Combine(path, "page_dimension " + timestamp + ".xml");
            XmlHelper.ToXmlFile(this, contentPath);

            string dimensionXml = _pageDimensionInfo.ToFormattedXmlString();
            using (var stream = new FileStream(dimensionPath, FileMode.Create))
            using (var writer = new StreamWriter(stream))
            {
                writer.Write(dimensionXml);
            }
        }

        /// <summary>
        /// A word that is in range, together with its line and line box. IsSelected is changed in
        /// place by GetBoundingRectForIntersects.
        /// </summary>
        private class CandidateTextExtent
        {
            public bool IsSelected;
            public readonly SdmPdfLine Line;
            public readonly Rect LineRect;
            public readonly TextExtent Word;

            public CandidateTextExtent(TextExtent word, Rect lineRect, SdmPdfLine line)
            {
                Word = word;
                LineRect = lineRect;
                Line = line;
            }
        }
    }
}
