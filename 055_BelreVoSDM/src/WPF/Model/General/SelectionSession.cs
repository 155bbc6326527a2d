using System.Collections.Generic;
using System.Drawing;
using BelreVo.SDM.Lib.Models;
using BelreVo.SDM.WPF.Controls.Document;
using BelreVo.SDM.WPF.Manager;
using EvtaTra.Utilities;
using SDMUtilities.Utilities;

namespace BelreVo.SDM.WPF.Model.General
{
    /// <summary>
    ///     A base class for representing a mouse dragging session.
    /// </summary>
    public abstract class SelectionSession
    {
        protected readonly SdmPdfiumViewer _control;

        protected readonly PdfiumDocumentViewer _docViewer;

        protected SelectionPoint? _endPoint;

        protected SelectionPoint? _startPoint;

        private const double MaxDistanceBetweenUpDownPointsToQualifyAsClick = 5;

        protected Point StartPoint
        {
            get
            {
                var point = _startPoint.Value;
                return point.PdfPoint.ToPoint();
            }
        }

        protected Point EndPoint
        {
            get
            {
                var point = _endPoint.Value;
                return point.PdfPoint.ToPoint();
            }
        }

        protected int Page => _startPoint.Value.PdfPoint.Page;

        protected TextHighlightingManager Highlighter => _docViewer.TextHighlightingManager;

        public SelectionSession(PdfiumDocumentViewer viewer, SdmPdfiumViewer pdfControl)
        {
            _control = pdfControl;
            _docViewer = viewer;
        }

        internal void SetStart(Point p)
        {
            _startPoint = new SelectionPoint(p, _control);
        }

        internal void SetEnd(Point p)
        {
            _endPoint = new SelectionPoint(p, _control);
            Render();
        }

        /// <summary>
        ///     True if the user has pressed down but not released the mouse button yes so that a region is still being selected.
        /// </summary>
        public bool HasStart => _startPoint.HasValue;

        /// <summary>
        ///     The user start a new session. Therefore clear away everything. The two selection points are always reset.
        /// </summary>
        public virtual void Clear()
        {
            Highlighter.RemoveAllDefaultHighlights();
            _endPoint = _startPoint = null;
        }

        /// <summary>
        /// Renders the session, which includes drawing rectangles in sdm control and highlighting texts in the control.
        /// </summary>
        public void Render()
        {
            if (IsValidSelection())
            {
                Highlighter.RemoveAllDefaultHighlights();
                Draw();
            }
        }

        /// <summary>
        ///     Returns true if press and release event are within a small distance of each other.
        /// </summary>
        public bool CouldBeAClick()
        {
            return IsValidSelection()
                && _startPoint.Value.ScreenPoint.IsDifferenceWithinTolerance(_endPoint.Value.ScreenPoint, MaxDistanceBetweenUpDownPointsToQualifyAsClick);
        }

        /// <summary>
        ///     The session is valid if there is a start and the start and end point are on the same page.
        /// </summary>
        protected bool IsValidSelection()
        {
            if (!_startPoint.HasValue || !_endPoint.HasValue)
            {
                return false;
            }
            var first = _startPoint.Value.PdfPoint;
            var second = _endPoint.Value.PdfPoint;
            return first.Page == second.Page && first.Page != -1;
        }

        protected abstract void Draw();

        /// <summary>
        /// A helper to add/remove/render rectangles highlighted by a PDF selection session.
        /// </summary>
        protected class RectangleSelector
        {
            private readonly SdmPdfiumViewer _control;
            private List<int> SelectedRects = new List<int>();

            public RectangleSelector(SdmPdfiumViewer control)
            {
                _control = control;
            }

            public void Clear()
            {
                SelectedRects.ForEach(selId => _control.UnhighlightRect(selId));
                SelectedRects.Clear();
            }

            public void Select(int pageNumber, Rect target, BorderFillColor color, bool shouldClearCurrent = true, SdmPdfiumViewer.RotationFrameOfReference rotation = SdmPdfiumViewer.RotationFrameOfReference.NotRotated)
            {
                if (shouldClearCurrent)
                {
                    Clear();
                }
                if (!target.Empty)
                {
                    SelectedRects.Add(_control.HighlightRect(pageNumber, target, color, rotation));
                }
            }
        }

        protected struct SelectionPoint
        {
            public PageCoordinate PdfPoint;
            public Point ScreenPoint;

            public SelectionPoint(Point screenPoint, SdmPdfiumViewer control)
            {
                ScreenPoint = screenPoint;
                PdfPoint = control.GetPageCoordinate(screenPoint);
            }
        }
    }
}
