''' <summary>
''' Clamps every value written to a wrapped IDoubleObservable into a minimum–maximum range, and
''' passes definedness, reads and observers straight through to the wrapped object.
''' </summary>
Public Class LtdDoubleObservable
  Implements IDoubleObservable

  Public Sub New(ByVal wrapped As IDoubleObservable, ByVal minimum As Double, ByVal maximum As Double)
    _wrapped = wrapped
    _min = minimum
    _max = maximum
    Me.Value = Me.Value 'ensure a valid value
  End Sub

  Public Property IsDefined() As Boolean Implements IDoubleDefinable.IsDefined
    Get
      Return _wrapped.IsDefined
    End Get
    Set(ByVal value As Boolean)
      _wrapped.IsDefined = value
    End Set
  End Property

  Public Property Value() As Double Implements IDoubleDefinable.Value
    Get
      Return _wrapped.Value
    End Get
    Set(ByVal value As Double)
      ' Example with range 0..10: writing 15 stores 10 and writing -3 stores 0; if the minimum
      ' exceeds the maximum, the maximum wins.
      _wrapped.Value = Math.Min(Math.Max(value, _min), _max)
    End Set
  End Property

  Public Sub AddObserver(ByVal obs As ObserverDelegate) Implements IDoubleObservable.AddObserver
    _wrapped.AddObserver(obs)
  End Sub

  Public Function Clone() As IDoubleObservable Implements IDoubleObservable.Clone
    ' The clone applies the same limits to a clone of the wrapped value.
    Return New LtdDoubleObservable(_wrapped.Clone, _min, _max)
  End Function

#Region "private"

  Private _wrapped As IDoubleObservable
  Private _min, _max As Double

#End Region

End Class
