/*
 * Holds one PowerPoint active field: its formula, format, GUID, value, slide, text ranges and
 * bounds. It builds the field's marker syntax and draws or removes a solid-box
 * PowerPointHighlighter on the slide. It can compare itself with another selection either in full
 * or by GUID only.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using Microsoft.Office.Interop.PowerPoint;
namespace BelreVo.Utilities.Office.PowerPoint
{
    public class ActiveFieldSelection : IActiveFieldSelection
    {
        /// <summary>
        /// Name is filled from the formula, so Name and Formula always match.
        /// </summary>
        private readonly string _name;
        private readonly string _format;
        private readonly string _formula;
        private readonly string _guid;
        private readonly string _value;
        private readonly Slide _slide;
        private readonly int _slideIndex;
        private readonly List<PowerPointHighlighter.Bounds> _highlightbounds;
        private readonly List<PowerPointHighlighter.Bounds> _outlinebounds;
        private PowerPointHighlighter _highlighter;
        private readonly List<TextRange> _textRanges;

        public ActiveFieldSelection(PowerPointApplication pptApp, string format, string formula, string guid, string value,
            int slideIndex, List<PowerPointHighlighter.Bounds> bounds, List<TextRange> textRanges)
        {
            _name = formula;
            _format = format;
            _formula = formula;
            _guid = guid;
            _value = value;
            // slideIndex is used directly as the index into the active presentation's Slides
            // collection.
            _slide = pptApp.ActivePresentation.Slides[slideIndex];
            _slideIndex = slideIndex;
            _highlightbounds = bounds;
            _outlinebounds = bounds;
            _textRanges = textRanges;

            for (int i = 0; i < bounds.Count; i++)
            {
                _outlinebounds[i].IncreaseBounds(2.0f);
                _highlightbounds[i].IncreaseBounds(-2.0f);
            }
        }

        public string Name => _name;

        public string Format => _format;

        public string Formula => _formula;

        public int Index => _slideIndex;

        public string Guid => _guid;

        public string Value => _value;

        /// <summary>
        /// Top and Left come from the first highlight bound, or NaN when there are none. Since NaN
        /// fails the &lt; 1.0f tests in IsSameAs, two such selections are never the same.
        /// </summary>
        public float Top => _highlightbounds.Count > 0 ? _highlightbounds[0].Top : float.NaN;

        public float Left => _highlightbounds.Count > 0 ? _highlightbounds[0].Left : float.NaN;

        public List<TextRange> TextRanges => _textRanges;

        /// <summary>
        /// For example, Formula "A1" with Format "0.00" gives "&lt;!A1 FORMAT:0.00!&gt;", and a
        /// blank format gives "&lt;!A1!&gt;".
        /// </summary>
        public string Syntax
        {
            get
            {
                var result = "<!" + Formula;
                if (!string.IsNullOrWhiteSpace(Format))
                {
                    result += $" FORMAT:{Format}";
                }

                result += "!>";

                return result;
            }
        }

        public void Highlight(Color color)
        {
            try
            {
                // The old highlighter is removed first, so at most one exists for this field.
                UnHighlight();
                _highlighter = new PowerPointHighlighter(_slide, _highlightbounds, color, PowerPointHighlighter.Modes.SolidBox, 10);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        public void UnHighlight()
        {
            try
            {
                _highlighter?.Dispose();
                // Cleared after Dispose, so a second UnHighlight does nothing.
                _highlighter = null;
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        public ActiveObjectSelectionType Type => ActiveObjectSelectionType.PptActiveField;

        public bool IsSameAs(IActiveObjectSelection other)
        {
            // Matches require the same GUID, syntax and value, and Left and Top within one unit of
            // each other.
            if (other.Type != ActiveObjectSelectionType.PptActiveField)
                return false;
            var newSel = other as ActiveFieldSelection;
            if (newSel == null)
                return false;
            return newSel.Guid == Guid &&
                   newSel.Syntax == Syntax &&
                   newSel.Value == Value &&
                   Math.Abs(newSel.Left - Left) < 1.0f &&
                   Math.Abs(newSel.Top - Top) < 1.0f;
        }

        /// <summary>
        /// Unlike IsSameAs, this skips the Type check and compares only the GUID.
        /// </summary>
        public bool IsSameSelectedObject(IActiveObjectSelection other)
        {
            var otherSelection = other as ActiveFieldSelection;
            if (otherSelection == null)
                return false;

            // If the GUID is the same, the highlighting hasn't changed
            return otherSelection.Guid == Guid;
        }
    }
}
