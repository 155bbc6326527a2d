
/*
 * Represents a Word selection that is only an insertion point. It keeps the Word.Selection and,
 * when the selection is not null, its Start and End positions. SelectedObject is null and
 * Identifier is the fixed "NullObject". IsSameAs ignores position, so moving the caret between
 * insertion points is not reported as a change by WordMonitor's comparison.
 */
namespace BelreVo.Utilities.Office.Word
{
    using Word = Microsoft.Office.Interop.Word;
    /// <summary>
    /// Subclass of WordSelectionInfoBase to handle the selection IP/Insertion Point
    /// </summary>
    public class WordNoSelection : WordSelectionInfoBase
    {
        private readonly Word.Selection     _selection;
        private readonly float              _start;
        private readonly float              _end;

        public WordNoSelection(Word.Selection selection)
        {
            _selection = selection;

            // A null selection leaves Start and End at 0.
            if (selection != null)
            {
                _start = selection.Start;
                _end = selection.End;
            }
        }

        public override Word.Selection WordSelection
        {
            get { return _selection; }
        }

        public override OfficeSelectionType Type
        {
            get { return OfficeSelectionType.NoSelection; }
        }

        public override object SelectedObject
        {
            get { return null; }
        }

        public override string Identifier
        {
            get { return "NullObject"; }
        }

        public float Start
        {
            get { return _start; }
        }
        public float End
        {
            get { return _end; }
        }

        public override bool IsSameAs(OfficeSelectionInfoBase compareObject)
        {
            //Just need another NO SELECTION objected to compare to
            return compareObject.Type == OfficeSelectionType.NoSelection;
        }


    }
}
