''' <summary>
''' Boolean values that can be left undefined, plus a variant that tells observers when they change.
''' BooleanDefinable sets out the IsDefined/Value pair. SimpleBooleanDefinable stores the value and
''' puts it back to the constructor's default whenever IsDefined is toggled. BooleanObservable keeps
''' its storage in the base class and calls its Observatory's Notify after each change that takes
''' effect.
''' </summary>
Public MustInherit Class BooleanDefinable
  Public MustOverride Property IsDefined() As Boolean

  Public MustOverride Property Value() As Boolean

End Class

Public Class SimpleBooleanDefinable
  Inherits BooleanDefinable

  Public Sub New(ByVal defaultValue As Boolean)
    _default = defaultValue
    _value = defaultValue
    _isDefined = False
  End Sub

  Public Overrides Property IsDefined() As Boolean
    Get
      Return _isDefined
    End Get
    Set(ByVal value As Boolean)
      ' Toggling in either direction throws away the stored value: with default False, setting
      ' Value to True and then IsDefined to False leaves Value False.
      If _isDefined = value Then Return
      _isDefined = value
      _value = _default
    End Set
  End Property

  Public Overrides Property Value() As Boolean
    Get
      Return _value
    End Get
    Set(ByVal value As Boolean)
      _isDefined = True
      _value = value
    End Set
  End Property

  Private _value As Boolean
  Private _default As Boolean
  Private _isDefined As Boolean

End Class

Public Class BooleanObservable
  Inherits SimpleBooleanDefinable

  Public Sub New(ByVal defaultValue As Boolean)
    MyBase.New(defaultValue)
  End Sub

  Public Sub AddObserver(ByVal obs As ObserverDelegate)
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

  Public Overloads Overrides Property Value() As Boolean
    Get
      Return MyBase.Value
    End Get
    Set(ByVal value As Boolean)
      If MyBase.IsDefined AndAlso MyBase.Value = value Then Return
      MyBase.Value = value
      If Not MyBase.IsDefined Then
        MyBase.IsDefined = True
      Else
        _observers.Notify()
      End If
    End Set
  End Property

  Public Function Clone() As BooleanObservable
    ' The current value becomes the clone's default, and observers are copied only after IsDefined
    ' is set, so making the clone notifies no one.
    Dim res As New BooleanObservable(Value)
    res.IsDefined = IsDefined
    res._observers = _observers.Clone
    Return res
  End Function

  Private _observers As New Observatory

End Class
