/*
 * Bundles the outcome of parsing a text selection: lines, text, the selection rectangle and its
 * expanded form, words and selected page rectangles. The fields are readonly, but the lists are
 * stored as passed, so their contents can still change.
 */
using System.Collections.Generic;
using BelreVo.SDM.Lib.Models;

namespace BelreVo.SDM.WPF.Model.General
{
    public class SelectionParseResult
    {
        public readonly List<SdmPdfLine> Lines;

        public readonly string Text;

        public readonly Rect Selection;

        /// <summary>
        /// This may be empty; TextSelectionSession draws it only when it is not Empty.
        /// </summary>
        public readonly Rect ExpandedSelection;

        public readonly List<TextExtent> Words;

        public readonly List<PageRect> SelectedPageRects;

        public SelectionParseResult(List<SdmPdfLine> lines, string text, Rect selection, Rect expandedSelection, List<TextExtent> words, List<PageRect> selectedPageRects)
        {
            Lines = lines;
            Text = text;
            Selection = selection;
            ExpandedSelection = expandedSelection;
            Words = words;
            SelectedPageRects = selectedPageRects;
        }
    }
}
