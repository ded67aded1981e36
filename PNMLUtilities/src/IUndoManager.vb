''' <summary>
''' Undo and redo history, with availability checks, single and all-step moves, recording and
''' clearing.
''' </summary>
Public Interface IUndoManager
    ReadOnly Property CanUndo() As Boolean
    ReadOnly Property CanRedo() As Boolean
    Sub Undo()
    Sub Redo()
    Sub UndoAll()
    Sub RedoAll()
    Sub ToUndo()
    Sub UntoUndo()
    Sub Clear()
End Interface
