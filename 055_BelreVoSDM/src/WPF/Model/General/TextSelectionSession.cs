/*
 * A drag session that selects text on one page. Each render unrotates the two points and orders
 * them so the earlier one comes first. It then asks the page for the text selection, keeps the
 * resulting page rectangles and a flowing text extent, and highlights the rectangles. Clear drops
 * all of this together with any debug rectangles. When the debug setting is on, the raw selection
 * rectangle and the expanded one are also drawn.
 */
using System.Collections.Generic;
using System.Drawing;
using BelreVo.SDM.Lib.Models;
using BelreVo.SDM.WPF.Controls.Document;
using SDMUtilities.Utilities;

namespace BelreVo.SDM.WPF.Model.General
{
    public class TextSelectionSession : SelectionSession
    {
        /// <summary>
        /// This is null until the first valid render and again after Clear; while it is null,
        /// CopyOfSelectedRects returns null.
        /// </summary>
        private List<PageRect> _selectedRects;
        private readonly RectangleSelector _selDebug;
        private FlowingTextExtent _selectedTextExtent;

        public TextSelectionSession(PdfiumDocumentViewer viewer, SdmPdfiumViewer pdfControl) : base(viewer, pdfControl)
        {
            _selDebug = new RectangleSelector(pdfControl);
        }

        /// <summary>
        ///     Return a copy of the selected rectangles for consumption.
        /// </summary>
        public List<PageRect> CopyOfSelectedRects
        {
            get
            {
                // The field is read once into a local, so the null check and the copy use the same
                // list.
                var selectedRects = _selectedRects;
                return selectedRects == null ? null : new List<PageRect>(selectedRects); //return a copy
            }
        }

        public override void Clear()
        {
            base.Clear();
            _selectedTextExtent = null;
            _selectedRects = null;
            _selDebug.Clear();
        }

        protected override void Draw()
        {
            SelectFromStartToEnd();
        }

        /// <summary>
        ///     Returns the text extent selected in the current session.
        /// </summary>
        public TextExtent GetTextExtent()
        {
            return _selectedTextExtent;
        }

        private void SelectFromStartToEnd()
        {
            Point start;
            Point end;
            // The points are put in order so the page always receives the earlier point first,
            // whichever way the mouse was dragged.
            GetUnrotatedAndSortedPoints(out start, out end);

            var beginEndPointResult = _docViewer.GetSdmPdfPage(Page).GetTextSelection(start, end);

            _selectedRects = beginEndPointResult.SelectedPageRects;
            _selectedTextExtent = new FlowingTextExtent(beginEndPointResult.Text, start, end, Page);

            // Render has already removed the default highlights before Draw runs, so this shows
            // only the current selection.
            Highlighter.AddHighlight(_selectedRects, BorderFillColor.HighlightColor);

            // Sometimes we need to show the original large selection rectangle in case we had made a mistake when trying to interpret the text. This is for debugging.
            if (DebugSettings.ShowSelectionRectangle)
            {
                // This first call clears any earlier debug rectangles; the second call passes
                // false so the first rectangle stays.
                _selDebug.Select(Page, beginEndPointResult.Selection, BorderFillColor.SelectionRectColor);
                if (!beginEndPointResult.ExpandedSelection.Empty)
                {
                    _selDebug.Select(Page, beginEndPointResult.ExpandedSelection, BorderFillColor.ExpandedRectColor, false);
                }
            }
        }

        private void GetUnrotatedAndSortedPoints(out Point first, out Point second)
        {
            var pdfPointf1 = _control.UnRotate(Page, StartPoint);
            var pdfPointf2 = _control.UnRotate(Page, EndPoint);

            // IsBefore decides which point counts as the start, so a drag made backward gives the
            // same pair as a forward one.
            bool startPointBeforeEndPoint = pdfPointf1.IsBefore(pdfPointf2);

            first = Point.Round(startPointBeforeEndPoint ? pdfPointf1 : pdfPointf2);
            second = Point.Round(startPointBeforeEndPoint ? pdfPointf2 : pdfPointf1);
        }
    }
}
