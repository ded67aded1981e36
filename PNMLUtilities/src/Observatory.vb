''' <summary>
''' Keeps distinct, non-null observer delegates and invokes them in the order they were registered.
''' </summary>
Public Class Observatory

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub OnChange(ByVal obs As ObserverDelegate)
    If Not obs Is Nothing AndAlso Not _observers.Contains(obs) Then
      _observers.Add(obs)
    End If
  End Sub

  Public Sub Notify()
    Dim obs As ObserverDelegate
    ' Looping over a copy lets an observer register others during Notify without breaking the
    ' loop; the new ones first run on the next Notify.
    For Each obs In DirectCast(_observers.Clone, ArrayList)
      obs.Invoke()
    Next
  End Sub

  Public Function Clone() As Observatory
    Dim res As New Observatory
    Dim obs As ObserverDelegate
    For Each obs In _observers
      res._observers.Add(obs)
    Next
    Return res
  End Function

  Private _observers As New ArrayList

End Class
