Public Class UndoManager
    Implements IUndoManager

    ' Undo is design based on the assumption that most actions will be
    ' Undone or Redone in the order they are presented.  For this 
    ' reason, the actions are not stored on a stack or queue, but in a
    ' list which can contain both those actions which were performed
    ' and those which were undone.  The current state of the "stack"
    ' is marked by an integer.

    Private _previousStates As ArrayList = New ArrayList()
    ''' <summary>
    ''' -1 means nothing to undo. After two ToUndo calls the list is [A, B] and this is 1.
    ''' </summary>
    Private _toNextUndoResult As Integer = -1
    Private _currentState As IRestorableProvider
    ReadOnly Property CanUndo() As Boolean Implements IUndoManager.CanUndo
        Get
            Return _toNextUndoResult > -1
        End Get
    End Property
    ReadOnly Property CanRedo() As Boolean Implements IUndoManager.CanRedo
        Get
            ' The last entry is the live state saved by the first Undo, so redo stops at Count -
            ' 2.
            Return _toNextUndoResult < _previousStates.Count - 2
        End Get
    End Property

    Public Sub New(ByVal cs As IRestorableProvider)
        _currentState = cs
    End Sub

    ''' <summary>
    ''' Invokes the provider on every read, not once.
    ''' </summary>
    Private ReadOnly Property currentState() As IRestorable
        Get
            If _currentState Is Nothing Then
                Throw New System.ApplicationException("UndoManager created without a state provider")
            Else
                Return _currentState.Invoke
            End If
        End Get
    End Property

    Public Sub Clear() Implements IUndoManager.Clear
        _previousStates.Clear()
        _toNextUndoResult = -1
    End Sub

    Private Sub reallyUndo()

        ' store the current state if it has not been stored yet

        If _toNextUndoResult = _previousStates.Count - 1 Then
            _previousStates.Add(currentState.Backup)
        End If
        _toNextUndoResult -= 1


    End Sub
    Public Sub Undo() Implements IUndoManager.Undo
        If CanUndo() Then
            reallyUndo()
            currentState.Restore(_previousStates(_toNextUndoResult + 1))
        End If
    End Sub

    Private Sub reallyRedo()

        _toNextUndoResult += 1

    End Sub

    Public Sub Redo() Implements IUndoManager.Redo
        If CanRedo() Then

            reallyRedo()

            currentState.Restore(_previousStates(_toNextUndoResult + 1))

        End If
    End Sub

    Public Sub UndoAll() Implements IUndoManager.UndoAll

        If CanUndo() Then
            Do
                reallyUndo()
            Loop While CanUndo()
            ' Only the first step added an entry, and the loop stops at -1, so entry 0 is
            ' restored.
            currentState.Restore(_previousStates(_toNextUndoResult + 1))
        End If

    End Sub

    Public Sub RedoAll() Implements IUndoManager.RedoAll

        If CanRedo() Then
            Do
                reallyRedo()
            Loop While CanRedo()
            currentState.Restore(_previousStates(_toNextUndoResult + 1))
        End If

    End Sub

    Private Sub clearRedos()
        For i As Integer = _previousStates.Count - 1 To _toNextUndoResult + 1 Step -1
            _previousStates.RemoveAt(i)
        Next
    End Sub

    ''' <summary>
    ''' Call this before each change: it drops redo entries, then saves the state Undo returns to.
    ''' </summary>
    Public Sub ToUndo() Implements IUndoManager.ToUndo
        ' delete all state objects from index _toNextUndoResult + 1 upwards
        ' there may be some left or none to delete
        ' this loops from _previousStates.Count -1 down to _toNextUndoResult +1
        clearRedos()

        ' create new state entry
        _previousStates.Add(currentState.Backup)
        _toNextUndoResult += 1

    End Sub

    Public Sub UntoUndo() Implements IUndoManager.UntoUndo
        ' do Undo followed by ToUndo if Undo is legal
        ' otherwise there is no point in doing both since
        ' they would result in no state change
        If CanRedo() OrElse Not CanUndo() Then Exit Sub
        ' Restores nothing: [A, B] at 1 ends as [A] at 0, discarding B.
        reallyUndo()
        clearRedos()
    End Sub

End Class
