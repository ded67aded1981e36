''' <summary>
''' Wraps an IUndoManager and reports two kinds of event through callbacks. Every operation is
''' passed on to the wrapped manager, then CanUndo and CanRedo are compared with the last recorded
''' pair, and reflectCanUndoOrRedoChanged runs only if either differs. Undo, UndoAll, Redo and
''' RedoAll first call reflectRestored when the recorded flag said the step was possible.
''' </summary>
Public Class ObservantUndoManager
  Implements IUndoManager

  ReadOnly Property CanUndo() As Boolean Implements IUndoManager.CanUndo
    Get
      Return _observedUndoManager.CanUndo
    End Get
  End Property

  ReadOnly Property CanRedo() As Boolean Implements IUndoManager.CanRedo
    Get
      Return _observedUndoManager.CanRedo
    End Get
  End Property

  Public Sub Clear() Implements IUndoManager.Clear
    _observedUndoManager.Clear()
    signalCanUndoOrRedoIfChanged()
  End Sub

  Public Sub Undo() Implements IUndoManager.Undo
    _observedUndoManager.Undo()
    ' _couldUndo still holds the state from before this call, because it is refreshed only
    ' afterwards; signalling first would lose that state.
    If _couldUndo Then
      _reflectRestored.Invoke()
    End If
    signalCanUndoOrRedoIfChanged()
  End Sub

  Public Sub UndoAll() Implements IUndoManager.UndoAll
    _observedUndoManager.UndoAll()
    If _couldUndo Then
      _reflectRestored.Invoke()
    End If
    signalCanUndoOrRedoIfChanged()
  End Sub

  Public Sub Redo() Implements IUndoManager.Redo
    _observedUndoManager.Redo()
    If _couldRedo Then
      _reflectRestored.Invoke()
    End If
    signalCanUndoOrRedoIfChanged()
  End Sub

  Public Sub RedoAll() Implements IUndoManager.RedoAll
    _observedUndoManager.RedoAll()
    If _couldRedo Then
      _reflectRestored.Invoke()
    End If
    signalCanUndoOrRedoIfChanged()
  End Sub

  Public Sub ToUndo() Implements IUndoManager.ToUndo
    _observedUndoManager.ToUndo()
    signalCanUndoOrRedoIfChanged()
  End Sub

  Public Sub UntoUndo() Implements IUndoManager.UntoUndo
    _observedUndoManager.UntoUndo()
    signalCanUndoOrRedoIfChanged()
  End Sub

  Public Sub New(ByVal um As IUndoManager, _
  ByVal reflectCanUndoOrRedoChanged As ObserverDelegate, _
  ByVal reflectRestored As ObserverDelegate)
    ' All three arguments are needed, because the flags are recorded here and the callbacks are
    ' later invoked without checks.
    If um Is Nothing OrElse reflectCanUndoOrRedoChanged Is Nothing OrElse reflectRestored Is Nothing Then
      Throw New NullReferenceException("BUG: " & Me.GetType.ToString & " constructors don't accept empty arguments")
    Else
      _observedUndoManager = um
      _couldUndo = um.CanUndo
      _couldRedo = um.CanRedo
      _reflectCanUndoOrRedoChanged = reflectCanUndoOrRedoChanged
      _reflectRestored = reflectRestored
    End If
  End Sub

#Region "private"

  Private Sub signalCanUndoOrRedoIfChanged()
    ' Example: going from (True, False) to (False, True) updates both flags and fires the callback
    ' once.
    If _couldUndo = CanUndo AndAlso _couldRedo = CanRedo Then Return
    _couldUndo = CanUndo
    _couldRedo = CanRedo
    _reflectCanUndoOrRedoChanged.Invoke()
  End Sub

  Private _observedUndoManager As IUndoManager
  Private _reflectCanUndoOrRedoChanged As ObserverDelegate
  Private _reflectRestored As ObserverDelegate
  Private _couldUndo, _couldRedo As Boolean

#End Region

End Class
