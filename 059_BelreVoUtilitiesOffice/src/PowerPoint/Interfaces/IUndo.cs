/*
 * BeginUndo takes no arguments, while both EndUndo overloads take entry text and one also takes a
 * Presentation, as SetUndoText does.
 */
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.PowerPoint.Interfaces
{
    public interface IUndo
    {
        void BeginUndo();
        void EndUndo(string undoEntryText);
        void EndUndo(string undoEntryText, Presentation presentation);
        void SetUndoText(string undoEntryText, Presentation presentation);
    }
}
