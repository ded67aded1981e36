' Uniform generator whose seed can be set when it is built or later; setting Seed replaces the
' underlying Random, so the sequence starts again from that seed.
Imports System.Math

Public Class SeedableUniform01RandomGenerator
  Inherits Uniform01RandomGenerator
  Implements ISeedableUniform01RandomGenerator

  Public Sub New(ByVal seed As Integer)
    Me.New()
    SetSeed(seed)
    _seed = seed
  End Sub

  Public Sub New()
    MyBase.New()
    _seed = Seed
  End Sub

  Public Property Seed() As Integer Implements ISeedableUniform01RandomGenerator.Seed
    Get
      Return _seed
    End Get
    Set(ByVal value As Integer)
      SetSeed(value)
      _seed = value
    End Set
  End Property

#Region "private"

  Private _seed As Integer

#End Region

End Class
