''' <summary>
''' A uniform random generator whose seed can be both read and set.
''' </summary>
Public Interface ISeedableUniform01RandomGenerator
    Inherits IUniform01RandomGenerator
    Property Seed() As Integer
End Interface
