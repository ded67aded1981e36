''' <summary>
''' A gamma distribution whose shape is rounded to the nearest integer by Convert.ToInt32, so 3.5
''' becomes 4 and 2.5 becomes 2.
''' </summary>
Public Class ErlangDistribution
  Inherits GammaDistribution

  Public Sub New()
    MyBase.New()
  End Sub

  Public Overrides Property NrExponentialDraws() As Double
    Get
      Return MyBase.NrExponentialDraws
    End Get
    Set(ByVal value As Double)
      MyBase.NrExponentialDraws = Convert.ToInt32(value)
    End Set
  End Property

End Class
