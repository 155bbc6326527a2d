/*
 * Holds undo and redo snapshots of chart data on two last-in, first-out stacks.
 */
using System.Collections.Generic;

namespace BelreVo.TaskPane.Panes.Detail.ChartUtilities
{
    internal class ChartDataCaretaker
    {
        private Stack<ChartDataMemento> _undoMementos;
        private Stack<ChartDataMemento> _redoMementos;

        public ChartDataCaretaker()
        {
            _undoMementos = new Stack<ChartDataMemento>();
            _redoMementos = new Stack<ChartDataMemento>();
        }

        public void PushUndoMemento(ChartDataMemento memento)
        {
            _undoMementos.Push(memento);
        }

        public void PushRedoMemento(ChartDataMemento memento)
        {
            _redoMementos.Push(memento);
        }

        /// <summary>
        /// Returns null instead of throwing when nothing is left to undo; ChartDataUndoRedoHandler
        /// checks for that null to stop early.
        /// </summary>
        public ChartDataMemento PopUndoMemento()
        {
            if (_undoMementos.Count == 0)
                return null;
            
            return _undoMementos.Pop();
        }

        public ChartDataMemento PopRedoMemento()
        {
            if (_redoMementos.Count == 0)
                return null;

            return _redoMementos.Pop();
        }

        /// <summary>
        /// Only the redo stack can be cleared here; the undo stack has no clear method and no size
        /// limit.
        /// </summary>
        public void ClearRedo()
        {
            _redoMementos.Clear();
        }
    }
}
