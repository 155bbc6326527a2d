using System;
using System.Collections.Generic;
using System.Drawing;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.PowerPoint
{
    /// <summary>
    /// Owns temporary rectangles drawn on a slide; they live from construction until Dispose, which
    /// deletes them. Construction never throws: any failure is logged and the instance simply holds
    /// fewer or no boxes.
    /// </summary>
    public class PowerPointHighlighter : IDisposable
    {
        #region Private Members

        /// <summary>
        /// Null both before the first highlight and after UnHighlight; otherwise holds only boxes
        /// that were created successfully.
        /// </summary>
        private List<Shape> _highlightBoxes;

        #endregion Private Members

        public PowerPointHighlighter (
            Slide slide,
            List<Bounds> bounds,
            Color color,
            Modes mode,
            int size = 10
        )
        {
            try
            {
                Highlight(slide, bounds, color, mode, size);
            }
            catch(Exception e)
            {
                OfficeLogger.Error(e);
            }
        }

        #region Highlighting

        /// <summary>
        /// Safe to call more than once, because UnHighlight leaves the list null and a second call
        /// finds nothing to delete.
        /// </summary>
        public void Dispose()
        {
            try
            {
                UnHighlight();
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        public enum Modes
        {
            SolidBox = 0,
            Outline = 1
        }

        /// <summary>
        /// Create a copy of the shape for highlighting that should be removed on root shape
        /// selection change.
        /// </summary>
        private void Highlight (
            Slide slide,
            List<Bounds> bounds,
            Color color,
            Modes mode,
            int size)
        {
            try
            {
                // Clears any earlier boxes first so that repeated highlighting on one instance
                // never leaves orphaned shapes on the slide.
                UnHighlight();
                // A null bounds list leaves nothing highlighted and the list null; an empty list
                // leaves an empty list.
                if (bounds == null)
                {
                    return;
                }
                _highlightBoxes = new List<Shape>();
                foreach (Bounds b in bounds)
                {
                    Shape highlight = null;
                    // Boxes that fail or have negative size are skipped, so the list can be
                    // shorter than the bounds passed in.
                    if (TryCreateHighlightBox(slide, b, color, mode, size, ref highlight))
                    {
                        _highlightBoxes.Add(highlight);
                    }
                }
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
            }
        }

        /// <summary>
        /// Removes shapes created for highlighting
        /// </summary>
        private void UnHighlight ()
        {
            try
            {
                if (_highlightBoxes != null && _highlightBoxes.Count > 0)
                {
                    // Deletion is attempted only while the host still answers ActiveWindow; if it
                    // does not, the shapes are dropped from tracking without being deleted.
                    if (CheckWindow(_highlightBoxes[0].Application as Application))
                    {
                        foreach (Shape highlight in _highlightBoxes)
                        {
                            highlight.Delete();
                        }
                    }
                    _highlightBoxes.Clear();
                }
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
            }
            // Reset even when deletion threw, so a later call never retries against shapes that
            // may already be gone.
            _highlightBoxes = null;
        }

        [System.Diagnostics.DebuggerStepThrough]
        private static bool CheckWindow(Application app)
        {
            try
            {
                // The property is read only to probe whether the COM host responds; a throw means
                // no usable window.
                var win = app.ActiveWindow;
                return true;
            }
            catch
            {
            }
            return false;
        }

        #region Highlight Box Creation

        private bool TryCreateHighlightBox(
            Slide slide,
            Bounds bounds,
            Color color,
            Modes mode,
            int size,
            ref Shape result)
        {
            try
            {
                // Check for bad bounds
                if (bounds.Width < 0 || bounds.Height < 0)
                {
                    return false;
                }
                Shape highlight = slide.Shapes.AddShape(
                    MsoAutoShapeType.msoShapeRectangle,
                    bounds.Left,
                    bounds.Top,
                    bounds.Width,
                    bounds.Height);
                // Both fill and line start fully transparent, and each mode then makes visible
                // only the part it uses.
                highlight.Fill.Transparency = 1.0f;
                highlight.Line.Transparency = 1.0f;

                switch (mode)
                {
                    case Modes.SolidBox:
                        {
                            highlight.Fill.Solid();
                            highlight.Fill.BackColor.RGB = ColorTranslator.ToOle(color);
                            highlight.Fill.ForeColor.RGB = ColorTranslator.ToOle(color);
                            // Set after Solid(), since switching the fill to solid can reset its
                            // transparency.
                            highlight.Fill.Transparency = 0.5f;
                            highlight.Shadow.OffsetX = 0.0f;
                            highlight.Shadow.OffsetY = 0.0f;
                            highlight.Shadow.Visible = MsoTriState.msoFalse;
                            highlight.Shadow.Transparency = 1.0f;
                            highlight.ThreeD.Depth = 0.0f;
                            highlight.ThreeD.Visible = MsoTriState.msoFalse;
                            break;
                        }
                    case Modes.Outline:
                        {
                            // Line weight is in points, so the default size of 10 draws a 10-point
                            // border centred on the bounds edge.
                            highlight.Line.Weight = size;
                            highlight.Line.ForeColor.RGB = ColorTranslator.ToOle(color);
                            highlight.Fill.Visible = MsoTriState.msoFalse;
                            highlight.Line.Transparency = 0.5f;
                            highlight.Shadow.OffsetX = 0.0f;
                            highlight.Shadow.OffsetY = 0.0f;
                            highlight.Shadow.Visible = MsoTriState.msoFalse;
                            highlight.Shadow.Transparency = 1.0f;
                            highlight.ThreeD.Depth = 0.0f;
                            highlight.ThreeD.Visible = MsoTriState.msoFalse;
                            highlight.ThreeD.RotationX = 0.0f;
                            highlight.ThreeD.RotationY = 0.0f;
                            break;
                        }
                    default:
                        {
                            OfficeLogger.Error("Unknown PowerPoint highlight mode");
                            return false;
                        }
                }
                // The suffix is the marker GetIDFromShape uses to leave highlight boxes out of
                // selection identifiers, so it must stay in step with that check.
                highlight.Name += " Highlight";
                result = highlight;
                return true;
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
                return false;
            }
        }

        #endregion Highlight Box Creation

        #endregion Highlighting

        #region Bounds Class

        /// <summary>
        /// A box held as Top, Left, Width, Height in points; every constructor passes values in
        /// that order, Top first.
        /// </summary>
        public class Bounds
        {
            /// <summary>
            /// The following numbers represent the offset from the top and the left of the
            /// slide to the bounds of the box which created from the slides shape.
            ///
            /// Determined by adjusting the values until everything lines up.
            /// </summary>
            private const int SlideTop = 6;
            /// <summary>
            /// With SlideTop 6, SlideLeft 8 and SlidePadding 14, a 720 x 540 slide gives Top 6,
            /// Left 8, Width 706, Height 526.
            /// </summary>
            private const int SlideLeft = 8;

            /// <summary>
            /// Final tweak to the bounds numbers.  This number will expand all of the numbers
            /// outward slightly.  This keeps the highlighting bounds from causing false positives
            /// when a user drags a shape over a table column.  If consecutive columns are 1 pixel
            /// apart and you drag one of those columns, the highlighting tool will no longer tell
            /// you that 2 different columns are highlighted because it is not using the actual decimal
            /// values that are causing the separation.
            ///
            /// There are other ways that we can tweak the actual bounds numbers.
            /// 1. We can lower the slide padding.  This does work, but you start to lose more
            ///    accuracy in the location.
            ///
            /// 2. We can employ some tolerance in the actual bounds `IntersectsWith`
            ///    function.  This is probably more accurate than padding but would be somewhat
            ///    arbitrary.
            ///
            /// 3. We make the bounds of the selection more accurate.  Some of the columns and cells
            ///    have inaccurate text bounds in Powerpoint.  For instance, clicking the cost cell of
            ///    an income statement, say a 2 character number, has the bounds of a 2 character
            ///    number at regular font size.  It is different than the bounds when clicking the
            ///    expense cells to the left of it.  I am not sure what causes this inaccuracy.
            /// </summary>
            private const int SlidePadding = 14;

            public float Left { get; private set; }
            public float Top { get; private set; }
            public float Width { get; private set; }
            public float Height { get; private set; }

            /// <summary>
            /// Throws if the slide's Parent is not a Presentation, because the cast then yields
            /// null.
            /// </summary>
            public Bounds (Slide slide, float incrementFactor = 0.0f)
                : this(
                    new List<float>()
                    {
                        SlideTop,
                        SlideLeft,
                        (slide.Parent as Presentation).PageSetup.SlideWidth - SlidePadding,
                        (slide.Parent as Presentation).PageSetup.SlideHeight - SlidePadding
                    },
                    incrementFactor)
            {
                // intentionally left blank;
            }

            public Bounds (Shape shape, float incrementFactor = 0.0f)
                : this(
                    new List<float>()
                    {
                        shape.Top,
                        shape.Left,
                        shape.Width,
                        shape.Height
                    },
                    incrementFactor)
            {
                // intentionally left blank;
            }

            public Bounds (TextRange textRange, float incrementFactor = 0.0f)
                : this(
                    new List<float>()
                    {
                        textRange.BoundTop,
                        textRange.BoundLeft,
                        textRange.BoundWidth,
                        textRange.BoundHeight
                    },
                    incrementFactor)
            {
                // intentionally left blank;
            }

            /// <summary>
            /// Needs at least four entries ordered Top, Left, Width, Height; fewer entries throw
            /// and any extra entries are ignored.
            /// </summary>
            public Bounds (IList<float> boundDimensions, float incrementFactor = 0.0f)
            {
                Top = boundDimensions[0];
                Left = boundDimensions[1];
                Width = boundDimensions[2];
                Height = boundDimensions[3];

                IncreaseBounds(incrementFactor);
            }

            /// <summary>
            /// Non-float[] items are skipped silently and wrong-length arrays are logged and
            /// skipped, so the result can be empty but is never null.
            /// </summary>
            public static List<Bounds> CreateBoundsFromArray (object[] array)
            {
                var boundsList = new List<Bounds>();
                if (array != null)
                {
                    foreach (object bounds in array)
                    {
                        float[] bound = bounds as float[];
                        if (bound == null) continue;
                        if (bound.Length != 4)
                        {
                            OfficeLogger.Error("Bound object does not have expected size");
                            continue;
                        }
                        boundsList.Add(new Bounds(bound));
                    }
                }
                return boundsList;
            }

            /// <summary>
            /// Grows the box by x on every side, for example Top 10, Height 20 with x = 2 gives Top
            /// 8, Height 24; a negative x shrinks it.
            /// </summary>
            public void IncreaseBounds (float x)
            {
                Top = Top - x;
                Left = Left - x;
                Height = Height + 2 * x;
                Width = Width + 2 * x;
            }

            /// <summary>
            /// Converts table-relative coordinates to slide coordinates; calling it twice applies
            /// the offset twice.
            /// </summary>
            public void AddTableOffSet (Shape tableShape)
            {
                Top = Top + tableShape.Top;
                Left = Left + tableShape.Left;
            }
        }

        #endregion Bounds Class
    }
}
