/*
 * Wraps an FDSChart OLE object found in a Word document, either as an inline shape or as a
 * floating shape. The inline constructor keeps the shape's Range and reads its page position
 * through that range. The floating constructor keeps no range and takes Top and Left straight from
 * the shape. IsSameAs compares two inline charts by range equality and two floating charts by
 * position. IsSameSelectedObject defers to IsSameAs. Highlight, UnHighlight and ChangeToSlide do
 * nothing.
 */
using System;

namespace BelreVo.Utilities.Office.Word
{
    using Word= Microsoft.Office.Interop.Word;
    /// <summary>
    /// Represents a FDSChart control embedded on a Word document
    /// </summary>
    public class ActiveGraphSelection : IActiveObjectSelection
    {
        readonly string _name;
        readonly Microsoft.Office.Interop.Word.OLEFormat _format;
        readonly Microsoft.Office.Interop.Word.Range _range;
        readonly bool _isInline;

        readonly float _top;
        readonly float _left;

        public ActiveGraphSelection(Microsoft.Office.Interop.Word.InlineShape shape)
        {
            // An inline chart is named by its alternative text, while a floating chart uses the
            // shape's Name.
            _name = shape.AlternativeText;
            _format = shape.OLEFormat;

            _range = shape.Range;

            _isInline = true;

            // The position is read through the range and measured relative to the page, the same
            // frame in which a floating shape's Top and Left are given.
            _top = _range.Information[Microsoft.Office.Interop.Word.WdInformation.wdVerticalPositionRelativeToPage];
            _left   = _range.Information[Microsoft.Office.Interop.Word.WdInformation.wdHorizontalPositionRelativeToPage];
        }

        public ActiveGraphSelection(Word.Shape shape)
        {
            _name   = shape.Name;
            _format = shape.OLEFormat;
            // A floating chart keeps a null Range, so the range comparison in IsSameAs must never
            // be reached for it.
            _range  = null;
            _isInline = false;
            _top    = shape.Top;
            _left   = shape.Left;

        }
 

        public string Name
        {
            get { return _name; }
        }

        public Microsoft.Office.Interop.Word.OLEFormat Format
        {
            get { return _format; }
        }

        public int Index
        {
            get {return 0;} // There is no index for a FDSChart
        }

        public float Left
        {
            get { return _left; }
        }

        public float Top
        {
            get { return _top; }
        }

        public Microsoft.Office.Interop.Word.Range Range
        {
            get { return _range; }
        }

        public bool Inline
        {
            get { return _isInline; }
        }

        public void Highlight(System.Drawing.Color color)
        {
        }

        public void UnHighlight()
        {
        }

        public ActiveObjectSelectionType Type
        {
            get { return ActiveObjectSelectionType.WordActiveGraph; }
        }

        public void ChangeToSlide()
        {
        }

        public bool IsSameAs(IActiveObjectSelection other)
        {

            if (other.Type != ActiveObjectSelectionType.WordActiveGraph)
                return false;

            var otherGraph = other as ActiveGraphSelection;
            if (otherGraph == null)
                return false;

            // The check on Inline runs first, so the Range branch below only runs when both charts
            // are inline and both ranges are set.
            if (otherGraph.Inline != Inline)
                return false;

            // For example, two floating charts that both sit at Top 72 and Left 90 compare as the
            // same, even if they are separate shapes.
            return Inline ? otherGraph.Range.IsEqual(Range) : otherGraph.Top == Top && otherGraph.Left == Left;
        }

        public bool IsSameSelectedObject(IActiveObjectSelection other)
        {
            return IsSameAs(other);
        }

    }
}
