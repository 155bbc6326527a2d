/*
 * Tracks which highlights are currently drawn through an ITextHighlighter, so they can later be
 * removed by location, by color or all at once. Each add path wraps a rectangle in a
 * rectangle-style TextSelection. The selection is recorded only when the highlighter does not
 * return -1. A removal drops a selection from the list only when the highlighter reports success,
 * so failed unhighlights stay tracked.
 */
using System.Collections.Generic;
using System.Linq;
using EvtaTra.Utilities;
using BelreVo.SDM.Lib.Models;
using BelreVo.SDM.WPF.Model.General;
using BelreVo.SDM.WPF.Model.Interface;
using BelreVo.SDM.WPF.ViewModels;

namespace BelreVo.SDM.WPF.Manager
{
    public class TextHighlightingManager
    {
        public TextHighlightingManager(ITextHighlighter highlighter)
        {
            _highlighter = highlighter;
        }

        public void AddHighlight(PageRect location, BorderFillColor color)
        {
            AddHighlight(new TextSelection(this, color, location, HighlightStyle.Rectangle));
        }

        public void AddHighlight(TextExtent text, BorderFillColor color)
        {
            AddHighlight(text.Location, color);
        }

        /// <summary>
        /// Each block is highlighted on its own; a failed block is logged and the rest still
        /// proceed.
        /// </summary>
        public void AddHighlight(IEnumerable<PageRect> blocks, BorderFillColor color)
        {
            foreach (var location in blocks)
            {
                AddHighlight(location, color);
            }
        }

        private void AddHighlight(TextSelection selection)
        {
            if (_highlighter.HighlightTextExtent(selection) == -1)
            {
                Logger.LogWarning("Failed to highlight text extent");
                return;
            }

            _currentActiveTextSelections.Add(selection);
        }

        public void RemoveHighlights(PageRect location)
        {
            // ToList takes a snapshot, because RemoveHighlights removes from the same list while
            // enumerating its argument.
            List<TextSelection> selections = _currentActiveTextSelections.Where(selection => selection.Location.Equals(location)).ToList();
            RemoveHighlights(selections);
        }

        public void RemoveHighlights(BorderFillColor color)
        {
            var selections = GetHighlightsWithColor(color);
            RemoveHighlights(selections);
        }

        /// <summary>
        /// Passing the live tracking list itself would make the foreach fail on removal;
        /// UnhighlightAll passes a copy for this reason.
        /// </summary>
        public void RemoveHighlights(IEnumerable<TextSelection> selections)
        {
            foreach (TextSelection selection in selections)
            {
                if (_highlighter.UnhightlightTextExtent(selection))
                {
                    _currentActiveTextSelections.Remove(selection);
                }
                else
                {
                    Logger.LogDebug($"Failed to unhighlight selection at index: {selection.Index}");
                }
            }
        }

        public void UnhighlightAll()
        {
            RemoveHighlights(new List<TextSelection>(_currentActiveTextSelections));
        }

        public void RemoveAllDefaultHighlights()
        {
            RemoveHighlights(BorderFillColor.HighlightColor);
        }

        public void RemoveAllDefaultSelections()
        {
            RemoveHighlights(BorderFillColor.SelectionColor);
        }
      
        

        public bool IsLocationAlreadyHighlighted(PageRect location)
        {
            // Matching uses Location.Equals, the same test used by RemoveHighlights for a
            // location.
            return _currentActiveTextSelections.Any(selection => selection.Location.Equals(location));
        }

        public int GetSelectionIndex(TextSelection selection)
        {
            // Returns -1 when the selection is not currently tracked.
            return _currentActiveTextSelections.IndexOf(selection);
        }

        // Utility methods
        private List<TextSelection> GetHighlightsWithColor(BorderFillColor color) =>
          _currentActiveTextSelections.Where(selection => selection.Color.Equals(color)).ToList();

        private readonly List<TextSelection> _currentActiveTextSelections = new List<TextSelection>();
        private readonly ITextHighlighter _highlighter; 
    }
}
