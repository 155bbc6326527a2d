/*
 * Runs undo and redo for a chart's data. DirtyUndoStack records an edit by pushing a view-model
 * snapshot of the given cells and an action name, then clears redo history. Undo and Redo pop a
 * snapshot, pass it to LoadMemento and move state between stacks, while a separate action stack
 * tracks the kind of change on top.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using BelreVo.TaskPane.Panes.Detail.ViewModels;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.Detail.ChartUtilities
{
    public class ChartDataUndoRedoHandler
    {
        private ChartInfoViewModel _chartInfo;
        private ChartDataCaretaker _caretaker;
        private Stack<String> _actionStack;

        public ChartDataUndoRedoHandler(ChartInfoViewModel chartInfo)
        {
            _chartInfo = chartInfo;
            _caretaker = new ChartDataCaretaker();
            _actionStack = new Stack<string>();
        }

        public void DirtyUndoStack(ChartDataGridCellChangedDictionary cellDictionary, string action)
        {
            SetUndoMemento(cellDictionary);
            _actionStack.Push(action);
            // A fresh edit invalidates anything that was undone, so the redo history is dropped.
            _caretaker.ClearRedo();
        }

        public ChartDataMemento Undo()
        {
            try
            {
                ChartDataMemento memento = _caretaker.PopUndoMemento();
                if (memento == null)
                    return memento;

                // Undoing a "columnDelete" action pushes no redo snapshot, so that undo cannot be
                // redone.
                if (GetLastAction() != "columnDelete")
                {
                    // The redo snapshot is taken before LoadMemento applies the undo.
                    SetRedoMemento(memento.State);
                }
                _actionStack.Pop();
                _chartInfo.LoadMemento(memento);
                return memento;
            }
            catch (Exception e)
            {
                // Failures are logged and reported as null, the same as an empty stack.
                TPLogger.Error(e);
                return null;
            }
        }

        public ChartDataMemento Redo()
        {
            try
            {
                ChartDataMemento memento = _caretaker.PopRedoMemento();
                if (memento == null)
                    return memento;

                // Redo records a "redo" action and a new undo snapshot, but unlike DirtyUndoStack
                // it keeps the rest of the redo history.
                _actionStack.Push("redo");
                SetUndoMemento(memento.State);
                _chartInfo.LoadMemento(memento);
                return memento;
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
                return null;
            }
        }

        public string GetLastAction()
        {
            if (_actionStack.Count < 1)
                return null;

            return _actionStack.Peek();
        }

        private void SetUndoMemento(ChartDataGridCellChangedDictionary cellDictionary)
        {
            _caretaker.PushUndoMemento(_chartInfo.SaveMemento(cellDictionary));
        }

        private void SetRedoMemento(ChartDataGridCellChangedDictionary cellDictionary)
        {
            _caretaker.PushRedoMemento(_chartInfo.SaveMemento(cellDictionary));
        }
    }
}
