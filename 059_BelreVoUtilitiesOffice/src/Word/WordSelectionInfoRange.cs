using System;
using Microsoft.Office.Interop.Word;

namespace BelreVo.Utilities.Office.Word
{
    /// <summary>
    /// Word specific OfficeSelectionInfoBase implementation which describes a
    /// Word object which has a VBA range.
    /// </summary>
    public class WordSelectionInfoRange : WordSelectionInfoBase
    {
        private readonly Range _selectedRange;
        private readonly Selection _selection;
        private int _end;
        private int _start;
        private String _docName;

        internal WordSelectionInfoRange(Selection selection)
        {
            _selection = selection;
            // Start, End and the document name are copied now, so the comparison uses values from
            // the time of capture and not live COM values.
            _selectedRange = selection.Range;
            _start = selection.Range.Start;
            _end = selection.Range.End;

            _docName = selection.Document.Name;
        }
        
        /// <returns>The type of the selection.</returns>
        public override OfficeSelectionType Type
        {
            get { return OfficeSelectionType.WordRange; }
        }

        /// <returns>The actual Word Range object itself which represents the
        /// selection.</returns>
        public override object SelectedObject
        {
            get { return _selectedRange; }
        }

        /// <returns>The underlying Word Selection object.</returns>
        public override Selection WordSelection
        {
            get { return _selection; }
        }

        public Microsoft.Office.Interop.Word.InlineShapes InlineShapes
        {
            get { return _selection.InlineShapes; }
        }

        public Microsoft.Office.Interop.Word.ShapeRange ShapeRange
        {
            get { return _selection.Range.ShapeRange; }
        }
        /// <returns>The selection start.</returns>
        public int SelectionStart
        {
            get { return _start;  }
        }

        /// <returns>The selection end.</returns>
        public int SelectionEnd
        {
            get { return _end; }
        }

        /// <returns>The doc name.</returns>
        public string DocName
        {
            get { return _docName; }
        }

        /// <summary>
        /// This method checks to see if the current word selection is the same
        /// as another word selectino.
        /// </summary>
        /// <param name="compareObject">The oscio.</param>
        /// <returns>True if the current sel is the same as the sel specified.</returns>
        public override bool IsSameAs(OfficeSelectionInfoBase compareObject)
        {
            // The Type check runs first, so a null compareObject throws here instead of returning
            // false.
            if (compareObject.Type != OfficeSelectionType.WordRange)
                return false;
            
            WordSelectionInfoRange wsir = compareObject as WordSelectionInfoRange;
            if (wsir == null)
                return false;
            
            // Two selections are the same when the start, end and document name all match; a
            // different window on the same document with the same range counts as the same.
            return (wsir.SelectionStart == SelectionStart && wsir.SelectionEnd == SelectionEnd && wsir.DocName == DocName);
        }
    }
}
