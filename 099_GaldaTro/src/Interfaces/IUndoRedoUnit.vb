' Contract for a reversible unit of work with parameterless Redo and Undo.
Namespace Interfaces
    Public Interface IUndoRedoUnit
        Sub Redo()
        Sub Undo()
    End Interface
End Namespace
