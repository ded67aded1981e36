''' <summary>
''' Double values that can be left undefined, plus an observable variant exposed through
''' IDoubleObservable. SimpleDoubleDefinable keeps the value, the default and the defined flag, and
''' any change of IsDefined puts the default back. DoubleObservable uses that storage and runs every
''' registered observer after a change. Clone gives an independent value whose Observatory holds the
''' same observer delegates.
''' </summary>
Public MustInherit Class DoubleDefinable
  Implements IDoubleDefinable

  Public MustOverride Property IsDefined() As Boolean Implements IDoubleDefinable.IsDefined

  Public MustOverride Property Value() As Double Implements IDoubleDefinable.Value


End Class

Public Class SimpleDoubleDefinable
  Inherits DoubleDefinable

  Public Sub New(ByVal defaultValue As Double)
    _default = defaultValue
    _value = defaultValue
    _isDefined = False
  End Sub

  Public Overrides Property IsDefined() As Boolean
    Get
      Return _isDefined
    End Get
    Set(ByVal value As Boolean)
      ' Setting the same flag again does nothing; otherwise the value is reset, e.g. default 0,
      ' Value 2.5, then IsDefined False gives 0.
      If _isDefined = value Then Return
      _isDefined = value
      _value = _default
    End Set
  End Property

  Public Overrides Property Value() As Double
    Get
      Return _value
    End Get
    Set(ByVal value As Double)
      _isDefined = True
      _value = value
    End Set
  End Property

  Private _value As Double
  Private _default As Double
  Private _isDefined As Boolean

End Class

Public Class DoubleObservable
  Inherits SimpleDoubleDefinable
  Implements IDoubleObservable

  Public Sub New(ByVal defaultValue As Double)
    MyBase.New(defaultValue)
  End Sub

  ''' <summary>
  ''' Observatory.OnChange ignores Nothing and delegates that are already registered.
  ''' </summary>
  Public Sub AddObserver(ByVal obs As ObserverDelegate) Implements IDoubleObservable.AddObserver
    _observers.OnChange(obs)
  End Sub

  Public Overloads Overrides Property IsDefined() As Boolean
    Get
      Return MyBase.IsDefined
    End Get
    Set(ByVal value As Boolean)
      If MyBase.IsDefined = value Then Return
      MyBase.IsDefined = value
      _observers.Notify()
    End Set
  End Property

  Public Overloads Overrides Property Value() As Double
    Get
      Return MyBase.Value
    End Get
    Set(ByVal value As Double)
      ' Equality is exact, so 0.1+0.2 written over 0.3 counts as a change and notifies, and so
      ' does NaN written over NaN.
      If MyBase.IsDefined AndAlso MyBase.Value = value Then Return
      MyBase.Value = value
      If Not MyBase.IsDefined Then
        MyBase.IsDefined = True
      Else
        _observers.Notify()
      End If
    End Set
  End Property

  Public Function Clone() As IDoubleObservable Implements IDoubleObservable.Clone
    Dim res As New DoubleObservable(Value)
    res.IsDefined = IsDefined
    res._observers = _observers.Clone
    Return res
  End Function

  Private _observers As New Observatory

End Class
