/*
 * Wraps a PowerPoint shape as a selectable active graph, taking its name, parent slide and slide
 * index once, at construction. Highlight keeps at most one outline highlighter by disposing the
 * previous one before creating a new one, and UnHighlight releases it. Two selections match when
 * both are graphs with the same shape name and the same stored slide index.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.PowerPoint
{
    public class ActiveGraphSelection : IActiveObjectSelection
    {
        private readonly string _name;
        private readonly Shape _AGShape;
        private readonly Slide _slide;
        private readonly int _slideIndex;
        private PowerPointHighlighter _highlighter;

        public ActiveGraphSelection(Shape shape)
        {
            _name = shape.Name;
            _AGShape = shape;
            _slide = shape.Parent as Slide;
            // If the parent is not a Slide, _slide is null and the index falls back to 0. The int
            // is read only once, so Index does not follow later slide moves.
            _slideIndex = _slide?.SlideIndex ?? 0;
        }

        public string Name => _name;

        public Shape AGShape => _AGShape;

        public int Index => _slideIndex;

        /// <summary>
        /// Unlike Index, this reads the slide again on every call.
        /// </summary>
        public int SlideID => _slide.SlideID;

        public float Left => _AGShape.Left;

        public float Top => _AGShape.Top;

        public void Highlight(Color color)
        {
            try
            {
                // Any earlier outline is disposed first so repeated calls do not stack
                // highlighters; if the constructor below throws, the field stays null.
                UnHighlight();

                var bounds = new PowerPointHighlighter.Bounds(_AGShape, -2);
                _highlighter = new PowerPointHighlighter(_slide, new List<PowerPointHighlighter.Bounds> { bounds }, color, PowerPointHighlighter.Modes.Outline, 10);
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
                // Clearing the field makes a second UnHighlight do nothing.
                _highlighter = null;
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        public ActiveObjectSelectionType Type => ActiveObjectSelectionType.PptActiveGraph;

        public void ChangeToSlide()
        {
            if (_slide == null) return;

            dynamic activeWindow = _AGShape.Application.ActiveWindow;
            // GotoSlide is given the slide's current index, not the stored _slideIndex.
            activeWindow.View.GotoSlide(_slide.SlideIndex);
        }

        public bool IsSameAs(IActiveObjectSelection other)
        {
            if (other.Type != ActiveObjectSelectionType.PptActiveGraph) return false;

            if (other is not ActiveGraphSelection ag) return false;

            // Two shapes with the same name on the same slide compare as equal.
            return ag.Name == Name && ag.Index == Index;
        }

        public bool IsSameSelectedObject(IActiveObjectSelection other)
        {
            return IsSameAs(other);
        }
    }
}
