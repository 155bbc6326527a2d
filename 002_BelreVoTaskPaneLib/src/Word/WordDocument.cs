using System;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Word;
using Microsoft.Office.Interop.Word;

namespace BelreVo.TaskPane.Lib.Word
{
    /// <summary>
    /// Represents a Word document displayed by the taskpane.
    /// </summary>
    public partial class WordDocument
    {
        private string _checkSum;
        private WordDocumentMapping _mapping;
        private readonly WordWindowRef _wordWindowRef;

        /// <summary>
        /// The checksum of the Word document.
        /// </summary>
        public string CheckSum
        {
          get { return _checkSum; }
          set { _checkSum = value; }
        }

        public WordDocumentMapping Mapping
        {
            get
            {
                // The mapping is rebuilt when its document checksum differs from this document's,
                // so the checksum must be updated for text changes to show.
                if ((_mapping == null) || (string.Compare(_mapping.CheckSum, _checkSum, 
                                                          StringComparison.Ordinal) != 0))
                {
                    if (!_wordWindowRef.IsValid)
                      return null;

                    Window window = _wordWindowRef.Window;
                    if (window == null)
                      return null;

                    _mapping = WordDocumentMapping.Create(window.Document);
                }
                return _mapping;
            }
        }

        public string Text
        {
            get
            {
                if (Mapping == null)
                    return null;
                return Mapping.BodyOfText;
            }
        }

        /// <summary>
        /// Identifies the currently visible range in the Word document window
        /// </summary>
        /// <returns>The range covered by the window in the Word document, or null in the event of an error</returns>
        public WordRange GetRangeInView()
        {
            Window window = _wordWindowRef.Window;
            if (window == null)
                return null; // WINWORD is dead

            // The corners of the editor window rectangle are taken as the first and last visible
            // points.
            WinApi.RECT rect = WinApi.GetWindowRect( _wordWindowRef.WindowHandle );

            Range rStart = window.RangeFromPoint(rect.Left, rect.Top);
            if (rStart == null)
                return null;
            Range rEnd = window.RangeFromPoint(rect.Right, rect.Bottom);
            if (rEnd == null)
                return null;

            // Spans from the start of the top-left range to the end of the bottom-right range, in
            // document positions.
            return new WordRange(rStart.Start, rEnd.End);
        }

        /// <summary>
        /// Returns the screen co-ordinates of the specified range (ie where it will appear on the screen).
        /// </summary>
        /// <param name="position">The position (in the visible text of the Word document) of the start of the range</param>
        /// <param name="length">The length of the range</param>
        /// <returns>The range onscreen, or a zeroed range if not on screen or something went wrong</returns>
        public WinApi.RECT GetScreenPositionOfRange(int position, int length)
        {
            var screenPos = new WinApi.RECT() { Top = 0, Left = 0, Bottom = 0, Right = 0 };
            Window window = _wordWindowRef.Window;
            if (window == null)
                return screenPos; // WINWORD is dead

            try
            {
                Document document = window.Document;

                int left;
                int top;
                int width;
                int height;
                // Position and length are in document Range units, not in mapped text indices.
                Range range = document.Range(position, position + length);
                window.GetPoint(out left, out top, out width, out height, range);

                screenPos.Top = top;
                screenPos.Left = left;
                screenPos.Bottom = top + height;
                screenPos.Right = left + width;
            }
            catch (System.Runtime.InteropServices.COMException)
            {
                // the position passed in isn't on the screen, so we'll return the *empty* rect
            }

            return screenPos;
        }

        public WordDocument(WordWindowRef wordWindowRef)
        {
            _wordWindowRef = wordWindowRef;

            Window window = _wordWindowRef.Window;
            if (window != null)
            {
                // The checksum is computed only when a window exists; otherwise it stays null and
                // Mapping compares against null.
                _checkSum = WordDocumentChecksum.Calc(window.Document);
            }
        }
    }
}
