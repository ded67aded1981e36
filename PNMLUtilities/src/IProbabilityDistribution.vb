''' <summary>
''' Describes a distribution by mean and deviation, drawing samples from a supplied generator.
''' </summary>
Public Interface IProbabilityDistribution
    Property Mean() As Double
    Property Deviation() As Double
    Function Random(ByVal gen As IUniform01RandomGenerator) As Double
End Interface
