''' <summary>
''' Exposes a double value with a flag recording whether it is set.
''' </summary>
Public Interface IDoubleDefinable
    Property IsDefined() As Boolean
    Property Value() As Double
End Interface
