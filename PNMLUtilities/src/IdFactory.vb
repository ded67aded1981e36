''' <summary>
''' Hands out increasing Long ids starting at 1; after Long.MaxValue it raises WrapAround and starts
''' again at 1.
''' </summary>
Public Class IdFactory

  Public Sub New()
    MyBase.New()
  End Sub

  Public Event WrapAround()

  Public ReadOnly Property NextId() As Long
    Get
      If _id = Long.MaxValue Then
        _id = 0
        RaiseEvent WrapAround()
      End If
      _id += 1
      Return _id
    End Get
  End Property

  Private _id As Long = 0

End Class
