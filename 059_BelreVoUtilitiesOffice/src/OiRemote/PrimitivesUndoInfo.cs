using System;

namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// Undo info in relation to the undo stack.
    /// </summary>
    public sealed class PrimitivesUndoInfo
    {
        /// <summary>
        /// Whether to track the undoability or not.
        /// To undo, there must be an action to be undone.
        /// This value defaults to false, so callers must specifically ask to track an undo action.
        /// When tracked, this action is considered undoable and thus will be trackable in the undo stack.
        /// </summary>
        public bool TrackUndo { get; set; }

        /// <summary>
        /// If <see cref="TrackUndo"/> is <c>false</c>, this information will be ignored.
        /// If <see cref="UndoEntryText"/> is left empty, the entry will be shown as "Insert To Range".
        /// Make sure there are less than 256 characters in the entry text. A nonvalid entry will display as "Insert To Range".
        /// </summary>
        public string UndoEntryText { get; set; } = "";
    }
}
