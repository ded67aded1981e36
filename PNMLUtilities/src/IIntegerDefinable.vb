''' <summary>
''' Exposes an integer value with a flag recording whether it is set.
''' </summary>
Public Interface IIntegerDefinable
    Property IsDefined() As Boolean
    Property Value() As Integer
End Interface
