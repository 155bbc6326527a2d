/*
 * Keeps the highlighted character ranges of a Word document, keyed by start, and turns those
 * starting in the visible range into screen rectangles, one per line. The overlay paints these
 * rectangles after each 'Highlights' notification. This view model subscribes to the editor view
 * model's Redraw event and installs itself as that view model's left-click menu handler. A move,
 * resize or zoom hides the highlights and starts a StabilityTrigger, which rebuilds and hashes the
 * rectangles on each check until the sum stops changing, then rebuilds once more and shows them. A
 * left click inside a rectangle passes that highlight's start to the caller-supplied MenuTrigger
 * to get a context menu.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Controls;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Lib.Word
{
    using ContextMenu = System.Windows.Controls.ContextMenu;

    public class WordEditorHighlightViewModel : ViewModelBase
    {
        /// <summary>
        /// Keyed by highlight start, so each start holds at most one highlight and rebuilding walks
        /// the highlights in document order.
        /// </summary>
        private readonly SortedDictionary<int, HighlightPosition> _highlightPositions;
        /// <summary>
        /// Screen-coordinate rectangles for the highlights currently in view, one per line of each
        /// highlight. The overlay paints these, and left clicks are tested against them.
        /// </summary>
        private readonly ISet<HighlightRect> _highlights;

        private readonly WordEditorViewModel _wordEditorViewModel;

        /// <summary>
        /// Called with the RangeStart of the clicked highlight; it returns a menu to attach, or
        /// null for none.
        /// </summary>
        public delegate void MenuTrigger(int rangeStart, out ContextMenu contextMenu);

        public class HighlightPosition
        {
            public readonly int Start;
            public readonly int Length;
            public readonly Color Color;

            public HighlightPosition(int start, int length, Color color)
            {
                Start = start;
                Length = length;
                Color = color;
            }
        }

        public class HighlightRect
        {
            /// <summary>
            /// Start of the owning highlight, not of this line's piece, so every line of a
            /// multi-line highlight reports the same start.
            /// </summary>
            public int RangeStart;
            public WinApi.RECT Rect;
            public Color Color;

            public HighlightRect()
            {
            }

            public HighlightRect(int rangeStart, WinApi.RECT rect, Color color)
            {
                RangeStart = rangeStart;
                Rect = rect;
                Color = color;
            }
        }

        private bool _isHidden;
        private bool _showHighlights;
        /// <summary>
        /// Set while a move or resize is being waited out. During that time AddHighlight leaves
        /// ShowHighlights off, so rectangles are not shown at stale positions.
        /// </summary>
        private bool _pendingRedraw;
        private StabilityTrigger _rangePosStabilityTrigger;

        public MenuTrigger LeftMenuTrigger
        {
            set { _leftMenuTrigger = value; }
        }

        private MenuTrigger _leftMenuTrigger;

        public ISet<HighlightRect> Highlights
        {
            get { return _highlights; }
        }

        public bool ShowHighlights
        {
            get { return _showHighlights; }
            set
            {
                // An unchanged value raises no event, so the overlay is not shown or hidden again
                // for nothing.
                if (value == _showHighlights)
                    return;

                _showHighlights = value;

                OnPropertyChanged("ShowHighlights");
            }
        }

        public bool IsHidden
        {
            get { return _isHidden; }
            set
            {
                if (value == _isHidden)
                    return;

                _isHidden = value;

                OnPropertyChanged("IsHidden");
            }
        }

        public bool Visible
        {
            get { return _showHighlights && !_isHidden; }
        }

        public WordEditorHighlightViewModel(WordEditorViewModel wordEditorViewModel)
        {
            _highlightPositions = new SortedDictionary<int, HighlightPosition>();
            _highlights = new HashSet<HighlightRect>();
            _wordEditorViewModel = wordEditorViewModel;
            _wordEditorViewModel.DocumentChanged += OnWordDocumentChanged;
            _wordEditorViewModel.Redraw += EditorRedraw;
            _wordEditorViewModel.LeftMenuTrigger = OnLeftClickMenuTrigger;
            // The first delegate tests whether rectangle positions have settled, and the second
            // re-shows the highlights. 150 is the initial check frequency; EditorRedraw restores
            // it and TestDocumentRangePositionStable may raise it to 1000.
            _rangePosStabilityTrigger = new StabilityTrigger(TestDocumentRangePositionStable, ConfirmDocumentRangePositionStable, 150);
        }

        /// <summary>
        /// Splits a character range into one rectangle per screen line by querying range positions
        /// and bisecting. Each pass takes the rest of the range from offsetStart. If that rest lies
        /// on the same line as its first character, it is added whole. Otherwise the first half is
        /// probed: if it stays on one line it is added and skipped over, else the probe is halved
        /// and retried. Example: start 10, length 8, line break before 14. The range 10..17 spans
        /// two lines, 10..13 fits and is added, then 14..17 fits and is added.
        /// </summary>
        private void AddRectsForHighlightPosition(HighlightPosition highlightPosition)
        {
            var wordDocument = _wordEditorViewModel.WordDocument;
            if (wordDocument == null) return;

            var start = highlightPosition.Start;
            var length = highlightPosition.Length;

            var rects = new List<HighlightRect>();

            var offsetStart = start;
            var offsetLength = length;

            while (offsetLength > 0)
            {
                var rect = wordDocument.GetScreenPositionOfRange(offsetStart, offsetLength);
                // A zero-area position abandons the whole highlight and discards the pieces
                // already collected.
                if (RectUtil.CalcArea(ref rect) == 0) return;

                if (offsetLength == 1)
                {
                    rects.Add(new HighlightRect(start, rect, highlightPosition.Color));
                    break;
                }

                var firstRectOfLine = wordDocument.GetScreenPositionOfRange(offsetStart, 1);

                if (RectUtil.IsInSameHorizontalSpace(ref firstRectOfLine, ref rect))
                {
                    rects.Add(new HighlightRect(start, rect, highlightPosition.Color));
                    break;
                }

                var offsetMid = offsetStart + (offsetLength/2);

                var _checkMidLine = false;

                if ((offsetMid - offsetStart) > 1)
                {
                    rect = wordDocument.GetScreenPositionOfRange(offsetStart, offsetMid - offsetStart);
                    firstRectOfLine = wordDocument.GetScreenPositionOfRange(offsetStart, 1);

                    if (RectUtil.IsInSameHorizontalSpace(ref firstRectOfLine, ref rect))
                    {
                        _checkMidLine = true;
                    }
                }
                else
                {
                    rect = wordDocument.GetScreenPositionOfRange(offsetStart, 1);
                    _checkMidLine = true;
                }

                if (_checkMidLine)
                {
                    if (RectUtil.CalcArea(ref rect) > 0)
                    {
                        rects.Add(new HighlightRect(start, rect, highlightPosition.Color));
                    }

                    if (offsetStart < offsetMid)
                    {
                        offsetStart = offsetMid;
                    }
                    else
                    {
                        offsetStart += 1;
                    }

                    // The length is recomputed from the full range, so a probe that was halved
                    // earlier does not shrink what is left to cover.
                    offsetLength = length - (offsetStart - start);
                }
                else
                {
                    // Keeps offsetStart and narrows the probe until its first part fits on one
                    // line.
                    offsetLength /= 2;
                }
            }

            if (rects.Count == 0) return;

            if (rects.Count == 1)
            {
                _highlights.Add(rects[0]);
                return;
            }

            // Merges pieces that lie on one line. Each run's first piece is widened in place to
            // the Right of the run's last piece; this works because current references the list
            // element itself.
            var current = rects[0];

            foreach (var rectData in rects)
            {
                if (RectUtil.IsInSameHorizontalSpace(ref current.Rect, ref rectData.Rect))
                {
                    current.Rect.Right = rectData.Rect.Right;
                }
                else
                {
                    current = rectData;
                }
            }

            // This second pass adds only each run's first piece, now widened, and skips zero-area
            // ones.
            current = rects[0];

            if (RectUtil.CalcArea(ref current.Rect) > 0)
            {
                _highlights.Add(current);
            }

            foreach (var rectData in rects)
            {
                if (!RectUtil.IsInSameHorizontalSpace(ref current.Rect, ref rectData.Rect))
                {
                    current = rectData;
                    if (RectUtil.CalcArea(ref current.Rect) > 0)
                    {
                        _highlights.Add(current);
                    }
                }
            }
        }

        /// <summary>
        /// Rebuilds rectangles for highlights whose start lies in the visible range; one that
        /// starts above the view is skipped even if it reaches into the view. minimumStart drops
        /// overlaps. Example: with highlights at 5 (length 10) and 12, the one at 12 starts before
        /// 15 and is skipped.
        /// </summary>
        private void RebuildHighlightsList()
        {
            var wordRange = _wordEditorViewModel.WordDocument.GetRangeInView();
            // With no visible range, the previous rectangles stay in place.
            if (wordRange == null) return;

            _highlights.Clear();

            var minimumStart = -1;

            foreach (var position in _highlightPositions.Keys)
            {
                var highlightPosition = _highlightPositions[position];
                var highlightRangeStart = highlightPosition.Start;

                if (highlightRangeStart >= minimumStart)
                {
                    if (highlightRangeStart >= wordRange.Start && highlightRangeStart < wordRange.End)
                    {
                        AddRectsForHighlightPosition(highlightPosition);
                        minimumStart = highlightPosition.Start + highlightPosition.Length;
                    }
                }
            }
        }

        public void ClearHighlights()
        {
            _highlightPositions.Clear();
            _highlights.Clear();
            RebuildHighlightsList();
            ShowHighlights = false;
            OnPropertyChanged("Highlights");
        }

        public void AddHighlight(int position, int length, Color color)
        {
            // During a pending move or resize, the stability confirmation turns highlights on
            // instead.
            if (!_pendingRedraw && !_showHighlights) ShowHighlights = true;

            if (_highlightPositions.ContainsKey(position))
            {
                var highlightPosition = _highlightPositions[position];

                // A shorter highlight at an existing start is ignored; an equal or longer one
                // replaces it, colour included.
                if (length < highlightPosition.Length) return;

                _highlightPositions.Remove(position);
            }

            _highlightPositions.Add(position, new HighlightPosition(position, length, color));

            RebuildHighlightsList();
            OnPropertyChanged("Highlights");
        }

        public void RemoveHighlight(int position)
        {
            if (!_highlightPositions.ContainsKey(position)) return;

            _highlightPositions.Remove(position);
            RebuildHighlightsList();
            OnPropertyChanged("Highlights");
        }

        public void InvalidateHighlights()
        {
            RebuildHighlightsList();
            OnPropertyChanged("Highlights");
        }

        private void OnLeftClickMenuTrigger(bool enable, Point pos, out ContextMenu contextMenu)
        {
            contextMenu = null;

            if (!enable) return;

            if (_leftMenuTrigger == null) return;

            HighlightRect highlight = null;

            // The first hit wins. HashSet order is unspecified, so among overlapping rectangles
            // any one may be chosen.
            foreach (var rect in _highlights)
            {
                if (RectUtil.Contains(ref rect.Rect, pos.X, pos.Y))
                {
                    highlight = rect;
                    break;
                }
            }

            if (highlight == null) return;

            _leftMenuTrigger(highlight.RangeStart, out contextMenu);
        }

        private void OnWordDocumentChanged(object sender, WordEditorViewModel.DocumentChangedEventArgs args)
        {
        }

        private void EditorRedraw(object sender, WordEditorViewModel.RedrawEventArgs args)
        {
            if (sender != _wordEditorViewModel) return;
            if (_rangePosStabilityTrigger == null) return;

            // A move or resize hides the highlights and waits for positions to settle. The
            // frequency is reset to 150 only when no check is running, so a running check keeps
            // its current rate.
            if (args != null && args.MovedOrResized)
            {
                _pendingRedraw = true;
                ShowHighlights = false;

                if (!_rangePosStabilityTrigger.Running)
                {
                    _rangePosStabilityTrigger.CheckFrequency = 150;
                }

                _rangePosStabilityTrigger.Start();
            }
            else
            {
                // A plain redraw rebuilds at once unless a stability check is running, since that
                // check rebuilds each time anyway.
                if (!_rangePosStabilityTrigger.Running) InvalidateHighlights();
            }
        }

        /// <summary>
        /// Each check rebuilds the rectangles and sums their hashes, and the state carries over
        /// between checks through lastState. A changed sum resets Count; an unchanged one
        /// increments it. With highlights present, a sum H gives Count 0, then 1, then 2, so the
        /// third check returns true. With none, the sum stays 0 and true comes on the eighth check,
        /// at Count 7.
        /// </summary>
        private bool TestDocumentRangePositionStable(ref IDisposable lastState)
        {
            RangePosStabilityState state = null;

            if (lastState != null)
            {
                state = (RangePosStabilityState) lastState;
            }
            else
            {
                state = new RangePosStabilityState();
                lastState = state;
            }

            RebuildHighlightsList();

            var highlightsHash = 0;

            foreach (var highlightRect in Highlights)
            {
                highlightsHash += RectUtil.CalcHashValue(ref highlightRect.Rect);
            }

            if (highlightsHash != state.LastRangeHash)
            {
                if (_highlights.Count == 0)
                {
                    // No rectangles yet, so checks run less often while waiting.
                    _rangePosStabilityTrigger.CheckFrequency = 1000;
                }

                state.LastRangeHash = highlightsHash;
                state.Count = 0;
            }
            else
            {
                ++state.Count;
            }

            return (state.Count > 1 && _highlights.Count > 0) || state.Count > 6;
        }

        private void ConfirmDocumentRangePositionStable(ref IDisposable lastState)
        {
            // Clears the pending flag so that later AddHighlight calls may turn highlights on
            // again.
            _pendingRedraw = false;

            InvalidateHighlights();
            ShowHighlights = true;
        }

        protected override void OnDispose()
        {
            // Detaching stops the editor view model from calling back into this disposed instance.
            if (_wordEditorViewModel != null)
            {
                _wordEditorViewModel.DocumentChanged -= OnWordDocumentChanged;
                _wordEditorViewModel.Redraw -= EditorRedraw;
                _wordEditorViewModel.LeftMenuTrigger = null;
            }

            if (_rangePosStabilityTrigger != null)
            {
                _rangePosStabilityTrigger.Dispose();
                // Nulling the trigger makes EditorRedraw return early for any late redraw.
                _rangePosStabilityTrigger = null;
            }

            _leftMenuTrigger = null;

            base.OnDispose();
        }

        /// <summary>
        /// Holds the last hash sum and the count of unchanged checks between stability checks.
        /// Dispose does nothing; the class implements IDisposable only to fit the lastState
        /// parameter.
        /// </summary>
        private class RangePosStabilityState : IDisposable
        {
            public int LastRangeHash;
            public int Count;

            public RangePosStabilityState()
            {
                // Starting at -1 makes the first check count as a change in the usual case.
                LastRangeHash = -1;
            }

            public void Dispose()
            {
            }
        }
    }
}
