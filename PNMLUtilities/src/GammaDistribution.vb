' A gamma distribution stored as a shape (NrExponentialDraws) and a scale (ExponentialMean), with
' Mean as shape·scale and Deviation as √shape·scale. Setting Mean or Deviation rewrites shape and
' scale so that the other one stays the same. A shape of 0 means a constant equal to
' ExponentialMean. Random draws a unit-scale gamma variate of that shape by rejection and rescales
' it.
Imports System.Math

Public Class GammaDistribution
  Implements IProbabilityDistribution

  Public Sub New()
    Mean = 1
    Deviation = 0
  End Sub

  Public Overridable Property NrExponentialDraws() As Double
    Get
      Return _nrExponentialDraws
    End Get
    Set(ByVal value As Double)
      ' While the scale is zero the shape stays pinned at 0; negative shapes are clamped to 0.
      If ExponentialMean = 0 Then
        _nrExponentialDraws = 0
      Else
        _nrExponentialDraws = If(value < 0, 0, value)
      End If
    End Set
  End Property

  Public Overridable Property ExponentialMean() As Double
    Get
      Return _exponentialMean
    End Get
    Set(ByVal value As Double)
      ' A scale of zero or less becomes 0 and also sets the shape to zero.
      _exponentialMean = If(value <= 0, 0, value)
      If _exponentialMean = 0 Then _nrExponentialDraws = 0
    End Set
  End Property

  Public Property Mean() As Double Implements IProbabilityDistribution.Mean
    Get
      If NrExponentialDraws = 0 Then Return ExponentialMean
      Try
        Return ExponentialMean * NrExponentialDraws
      Catch ex As OverflowException
        Return Double.PositiveInfinity
      End Try
    End Get
    Set(ByVal value As Double)
      If value < 0 Then value = 0
      If Mean = value Then Exit Property
      If NrExponentialDraws = 0 Then
        ExponentialMean = value
      Else
        ' Example: shape 4, scale 2 (mean 8, deviation 4); setting Mean to 12 gives scale 3, then
        ' restoring deviation 4 gives scale 4/3 and shape 9.
        Dim currentDeviation As Double = Deviation
        Try
          ExponentialMean = value / NrExponentialDraws
        Catch ex As OverflowException
          ExponentialMean = value
        End Try
        Deviation = currentDeviation 'must preserve shape
      End If
    End Set
  End Property

  Public Property Deviation() As Double Implements IProbabilityDistribution.Deviation
    Get
      Return Sqrt(NrExponentialDraws) * ExponentialMean
    End Get
    Set(ByVal value As Double)
      If value < 0 Then value = 0
      If Deviation = value Then Exit Property
      If value = 0 Then
        ' This collapses the distribution to a constant at the old mean: shape 4, scale 2 becomes
        ' shape 0, scale 8.
        Dim currentMean As Double = Mean
        NrExponentialDraws = 0
        Mean = currentMean
      ElseIf ExponentialMean = 0 Then
        NrExponentialDraws = 0
      Else
        Try
          ' Mean is read before the scale changes. For example, mean 1 and deviation 0.5 give
          ' scale 0.25, then shape 4. The scale is set first because the shape setter forces the
          ' shape to zero while the scale is 0.
          ExponentialMean = value ^ 2 / Mean
        Catch ex As OverflowException
          ExponentialMean = Double.PositiveInfinity
        End Try
        Try
          NrExponentialDraws = (value / ExponentialMean) ^ 2
        Catch ex As Exception
          NrExponentialDraws = 0
        End Try
      End If
    End Set
  End Property

#Region "private"

  Private _exponentialMean, _nrExponentialDraws As Double

#Region "random generation methods"

  Public Overridable Function Random(ByVal gen As IUniform01RandomGenerator) As Double Implements IProbabilityDistribution.Random
    If Deviation = 0 Then Return Mean
    Try
      ' Dividing by the shape and multiplying by Mean is the same as multiplying by the scale.
      Random = Mean * unScaledRandomDevroyeGamma(NrExponentialDraws, gen) / NrExponentialDraws
    Catch ex As Exception
      Random = Mean
    End Try
  End Function

  Private Shared Function unscaledRandomErlang(ByVal nrExponentialDraws As Integer, ByVal gen As IUniform01RandomGenerator) As Double
    Dim res As Double = 0
    For i As Integer = 1 To nrExponentialDraws
      ' Since NextDouble stays below 1, 1-U lies in (0,1] and the log is finite; each term is a
      ' unit-mean exponential.
      res -= Log(1 - gen.NextDouble)
    Next
    Return res
  End Function

  Private Shared Function unScaledRandomDevroyeGamma(ByVal nrExponentialDraws As Double, ByVal gen As IUniform01RandomGenerator) As Double
    Dim a As Double = nrExponentialDraws
    Select Case a

      ' according to random variate generation. L.Devroye. page 410.
      Case 0
        Return 0
      ' For shapes up to 1, the loop retries u^(1/a) and v^(1/(1-a)) until their sum is at most 1,
      ' then x is scaled by a shape-2 draw from the other branch.
      Case Is <= 1
        Dim u As Double
        Dim v As Double
        Dim x As Double
        Dim y As Double
        Do
          u = gen.NextDouble
          v = gen.NextDouble
          x = u ^ (1 / a)
          y = v ^ (1 / (1 - a))
        Loop Until x + y <= 1
        Return x * unScaledRandomDevroyeGamma(2, gen)
      Case Else
        ' For shapes above 1, the candidate b+Y is retried while it is negative or rejected, and a
        ' polynomial test is tried before the log test.
        Dim b As Double = a - 1
        Dim c As Double = 3 * a - 0.75
        Dim u As Double
        Dim v As Double
        Dim W As Double
        Dim Y As Double
        Dim Z As Double
        Dim XX As Double
        Do
          u = gen.NextDouble
          v = gen.NextDouble
          W = u * (1 - u)
          Y = Sqrt(c / W) * (u - 0.5)
          XX = b + Y
          If XX >= 0 Then
            Z = 64 * W ^ 3 * v ^ 2
            If Z <= 1 - (2 * Y ^ 2) / XX Then Exit Do
            If Log(Z) <= 2 * (b * Log(XX / b) - Y) Then Exit Do
          End If
        Loop
        Return XX
    End Select
  End Function

#End Region

#End Region

End Class
