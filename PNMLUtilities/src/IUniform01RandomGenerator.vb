''' <summary>
''' Supplies random integers and doubles through the read-only properties Next and NextDouble.
''' </summary>
Public Interface IUniform01RandomGenerator
    ReadOnly Property [Next]() As Integer
    ReadOnly Property NextDouble() As Double
End Interface
